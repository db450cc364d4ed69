namespace lantavel.selnozo.access.TransObjects.HealthCheck.Barcodes
{
    /// <summary>
    /// Parser for Lifebrain test certificates. Inferred format: the EU certificate structure with
    /// the prefix "LB1:", signed with a key the key provider holds under the LifeBrain issuer.
    /// </summary>
    internal class LifebrainBarcode : EUDGCBarcode
    {
        internal LifebrainBarcode(string inStr, IPublicKeyProvider pubKeyProvider) : base(inStr, pubKeyProvider)
        {
        }

        internal override BarcodeBase CreateNewInstance(string inStr)
        {
            return new LifebrainBarcode(inStr, _PubKeyProvider);
        }

        protected override string Prefix
        {
            get { return "LB1:"; }
        }

        protected override eGreenPassIssuer Issuer
        {
            get { return eGreenPassIssuer.LifeBrain; }
        }
    }
}
