/*
 * Downloads a JSON config and then the CBOR-encoded, COSE-style signed bundle whose URL the config
 * names. It checks the bundle's signature against a PEM key from the config's key URL. Only after
 * that check does it turn the payload's key list into a dictionary indexed by a key ID derived
 * from each key. Network, decoding and lookup failures propagate as exceptions, and a failed
 * signature check throws, so callers get either the verified set or no result.
 */
using lantavel.selnozo.access.TransObjects.HealthCheck.Cbor;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    internal class BaerCodePubKeyFetcher
    {
        /// <summary>
        /// URL of the JSON config that names the bundle and key URLs; settable so that it can
        /// point at another host.
        /// </summary>
        internal static string ConfigURL = "https://scan.baercode.de/config/target_host.json";

        internal static Dictionary<string, FetchedPubKeyData> FetchPublicKeys()
        {
            string configURL = ConfigURL;

            // This sets the process-wide protocol for every later WebRequest, not only for the
            // requests in this class.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            string bundleURL;
            string keyURL;
            string authorityCN;
            using (Stream stream = WebRequest.Create(configURL).GetResponse().GetResponseStream())
            {
                using (StreamReader reader = new StreamReader(stream))
                {
                    string cfgJson = reader.ReadToEnd();

                    // GetJSONField returns an empty string for an absent field, so a missing URL
                    // shows up as an exception from WebRequest.Create further down, not here.
                    bundleURL = GetJSONField(cfgJson, "bundleURL").Trim();
                    keyURL = GetJSONField(cfgJson, "keyURL").Trim();
                    authorityCN = GetJSONField(cfgJson, "authorityCN").Trim();
                }
            }

            CborItem bundleItem;
            CborItem[] bundleParts;
            CborItem[] signatureParts;
            byte[] protectedPart;
            byte[] payload;
            byte[] unprotectedPart;
            byte[] signatureBytes;
            using (MemoryStream st = new MemoryStream())
            {
                using (WebResponse bundleResponse = WebRequest.Create(bundleURL).GetResponse())
                using (Stream bundleStream = bundleResponse.GetResponseStream())
                {
                    bundleStream.CopyTo(st);
                }
                // The response is buffered completely because the decoder takes a byte array.
                // GetInner unwraps the top-level item before it is read as an array.
                bundleItem = new CborDecoder(st.ToArray()).Decode();
                bundleItem = bundleItem.GetInner();
                bundleParts = bundleItem.AsArray();
            }

            // Element 0 is the bundle's protected header, element 2 the payload and element 3 the
            // signer list. Only the first signer is used, and its elements 0 and 2 feed the
            // signature check.
            protectedPart = bundleParts[0].AsBytes();
            payload = bundleParts[2].AsBytes();
            signatureParts = bundleParts[3].AsArray()[0].AsArray();
            unprotectedPart = signatureParts[0].AsBytes();
            signatureBytes = signatureParts[2].AsBytes();

            using (StreamReader reader = new StreamReader(WebRequest.Create(keyURL).GetResponse().GetResponseStream()))
            {
                // The signed bytes are rebuilt from these three parts, so any change to the
                // indexes above makes verification fail.
                byte[] dataToSign = CoseHelper.GenerateSignaturePayload(protectedPart, unprotectedPart, payload);
                if (!CoseHelper.VerifyPemSignature(dataToSign, signatureBytes, reader, authorityCN, true))
                {
                    throw new Exception("Signature validation failed");
                }
            }

            // The payload is decoded a second time, now as a map, and only after its signature has
            // been accepted.
            bundleItem = new CborDecoder(payload).Decode();
            var pl = bundleItem.AsDict();

            var p1 = pl["Version"].AsUInt32();
            var p2 = pl["Date"].AsUInt32();
            var p3 = pl["Keys"];
            var keys = p3.AsArray();

            Dictionary<string, FetchedPubKeyData> passKeydata = new Dictionary<string, FetchedPubKeyData>();

            foreach (var testKey in keys)
            {
                // Each key entry is an array: credential type, symmetric key, then the ECDSA X and
                // Y coordinates.
                CborItem[] c = testKey.AsArray();

                int credType = c[0].AsInt32();
                var symkey = c[1].AsBytes(); //AES-256-GCM
                var ECDSA_x = c[2].AsBytes();
                var ECDSA_y = c[3].AsBytes();

                FetchedPubKeyData newKey = new FetchedPubKeyData();
                newKey.SymKey = symkey;
                newKey.ECDSA_X = ECDSA_x;
                newKey.ECDSA_Y = ECDSA_y;
                // Type 1 limits the key to vaccinations and type 2 maps to Unknown_Or_Implicit.
                // Any other type leaves the restriction at FetchedPubKeyData's default.
                if (credType == 1)
                {
                    newKey.TypeOfProofRestriction = eGreenPassTypeOfProof.Vaccination;
                }
                if (credType == 2)
                {
                    newKey.TypeOfProofRestriction = eGreenPassTypeOfProof.Unknown_Or_Implicit;
                }
                // The key ID is the Base64 of the last 16 bytes of X. For a 32-byte X, bytes 16 to
                // 31 give a 24-character ID. An X shorter than 16 bytes makes BlockCopy throw.
                byte[] keyidbintmp = new byte[16];
                Buffer.BlockCopy(ECDSA_x, ECDSA_x.Length - keyidbintmp.Length, keyidbintmp, 0, keyidbintmp.Length);
                newKey.KeyID = Convert.ToBase64String(keyidbintmp);

                // When two keys share an ID, the first one read wins.
                if (!passKeydata.ContainsKey(newKey.KeyID))
                {
                    passKeydata.Add(newKey.KeyID, newKey);
                }
            }

            return passKeydata;
        }

        /// <summary>
        /// Extracts a quoted value by text search, not by JSON parsing. For "keyURL" (6 chars) in
        /// "keyURL":"abc", the search for the closing quote starts at firstChar+11, past the
        /// value's opening quote at firstChar+9. The substring "keyURL":"abc then loses the field
        /// prefix and all quotes, which leaves abc. An absent field or any exception yields an
        /// empty string.
        /// </summary>
        private static string GetJSONField(string fullString, string fieldName)
        {
            try
            {
                if (!fullString.Contains(fieldName))
                {
                    return "";
                }
                int firstChar = fullString.IndexOf("\"" + fieldName + "\":");
                int lastChar = fullString.IndexOf("\"", firstChar + 5 + fieldName.Length);

                if (firstChar == lastChar)
                {
                    return "";
                }

                return fullString.Substring(firstChar, lastChar - firstChar).Replace("\"" + fieldName + "\":", "").Replace("\"", "");
            }
            catch (Exception)
            {
                return "";
            }
        }
        private enum eBaerCodeCredType
        {
            Unspecified = 0,
            Vaccine = 1,
            NegativeTest = 2,
            CredTypeInvalid = 3
        }
    }
}
