using Newtonsoft.Json.Linq;
using System;
using System.IO;
using System.Net;

namespace lantavel.selnozo.access.TransObjects.HealthCheck.Barcodes
{
    /// <summary>
    /// Parser for RockDoc certificates. Inferred format: the EU certificate structure with the
    /// prefix "RD1:", signed with a key the key provider holds under the RockDoc issuer; the
    /// certificate can also be confirmed by the RockDoc API.
    /// </summary>
    internal class RockDocBarcode : EUDGCBarcode
    {
        /// <summary>
        /// Base URL of the RockDoc check API; the certificate identifier is appended. No API call
        /// is possible while it is unset.
        /// </summary>
        internal static string ApiBaseUrl = null;

        internal RockDocBarcode(string inStr, IPublicKeyProvider pubKeyProvider) : base(inStr, pubKeyProvider)
        {
        }

        internal override BarcodeBase CreateNewInstance(string inStr)
        {
            return new RockDocBarcode(inStr, _PubKeyProvider);
        }

        internal override bool SupportsAPICall()
        {
            return true;
        }

        protected override string Prefix
        {
            get { return "RD1:"; }
        }

        protected override eGreenPassIssuer Issuer
        {
            get { return eGreenPassIssuer.RockDoc; }
        }

        /// <summary>
        /// GET ApiBaseUrl + certificate identifier, answered with JSON {"valid": true|false}. Throws
        /// when the API is unset, unreachable or does not confirm the certificate.
        /// </summary>
        internal override void CallAPI(GreenPassData data, int timeout_ms)
        {
            if (string.IsNullOrEmpty(ApiBaseUrl))
                throw new InvalidOperationException("RockDoc API URL is not set");
            WebRequest request = WebRequest.Create(ApiBaseUrl + Uri.EscapeDataString(data.SecondaryIdentifier ?? ""));
            request.Timeout = timeout_ms;
            using (WebResponse response = request.GetResponse())
            using (StreamReader reader = new StreamReader(response.GetResponseStream()))
            {
                if (!(bool)JObject.Parse(reader.ReadToEnd())["valid"])
                    throw new Exception("Certificate not confirmed by the RockDoc API");
            }
        }
    }
}
