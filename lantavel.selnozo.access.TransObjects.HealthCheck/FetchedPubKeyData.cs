namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// One key as read from an issuer's key list.
    /// </summary>
    internal class FetchedPubKeyData
    {
        public string KeyID;
        public string Country;
        public string ECCurve;
        public string RSAPublicKey;
        public byte[] SymKey;
        public byte[] ECDSA_X;
        public byte[] ECDSA_Y;
        public eGreenPassTypeOfProof TypeOfProofRestriction;
    }
}
