/*
 * Downloads the key list for the EUDGC and CHLight issuers page by page, following the server's
 * X-Next-Since cursor until it reports being up to date. Each certificate is converted into key
 * data indexed by key ID. The issuer decides which certificates are kept: CHLight keeps only
 * light-certificate keys (use "l") and EUDGC keeps all the others. Any other issuer gets null.
 * Newtonsoft.Json fills the Cert records, and ToFetchedPubKeyData maps them.
 */
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    internal class CHPubKeyFetcher
    {
        /// <summary>
        /// URL of the key list updates; settable so that it can point at another host.
        /// </summary>
        internal static string KeysUpdatesURL = "https://www.cc.bit.admin.ch/trust/v1/keys/updates";

        internal static Dictionary<string, FetchedPubKeyData> FetchPublicKeys(eGreenPassIssuer issuer)
        {
            switch (issuer)
            {
                case eGreenPassIssuer.EUDGC:
                case eGreenPassIssuer.CHLight:
                    string accessToken = "YOUR_ACCESS_TOKEN";

                    string url = KeysUpdatesURL;

                    ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;


                    // One dictionary spans all pages, so a key ID already seen on an earlier page
                    // keeps its first entry.
                    Dictionary<string, FetchedPubKeyData> passKeydata = new Dictionary<string, FetchedPubKeyData>();


                    bool isComplete = false;
                    // This is null on the first request, and String.Format renders it as an empty
                    // since parameter. After that it holds the last parsed X-Next-Since value.
                    long? since = null;
                    while (!isComplete)
                    {
                        string fullUrl = string.Format("{0}?certFormat=IOS&since={1}", url, since);
                        var request = WebRequest.Create(fullUrl);
                        request.Headers.Add("Authorization", "Bearer " + accessToken);
                        var response = request.GetResponse();
                        //X-Next-Since, Content-Length, Up-To-Date
                        string upToDateString = response.Headers.Get("Up-To-Date");
                        // Convert.ToBoolean accepts only "True" or "False" in any case and throws
                        // on anything else. Setting isComplete does not skip this page; it only
                        // ends the loop after the page is processed.
                        if (upToDateString != null && Convert.ToBoolean(upToDateString))
                        {
                            isComplete = true;
                        }

                        string nextSince = response.Headers.Get("X-Next-Since");
                        // A missing or non-numeric cursor also ends paging after this page,
                        // because there is no value to request the next page with.
                        if (nextSince != null && long.TryParse(nextSince, out long roSince))
                        {
                            since = roSince;
                        }
                        else
                        {
                            isComplete = true;
                        }

                        using (Stream stream = response.GetResponseStream())
                        {
                            using (StreamReader reader = new StreamReader(stream))
                            {
                                KeyList keyList = JsonConvert.DeserializeObject<KeyList>(reader.ReadToEnd());
                                // An empty or unreadable page stops paging at once. The break
                                // leaves the while loop, not only the using blocks.
                                if (keyList?.Certs == null || keyList.Certs.Count == 0)
                                {
                                    isComplete = true;
                                    break;
                                }

                                if (issuer == eGreenPassIssuer.CHLight)
                                {
                                    keyList.Certs.RemoveAll(c => c.Use != "l");
                                }
                                else if (issuer == eGreenPassIssuer.EUDGC)
                                {
                                    keyList.Certs.RemoveAll(c => c.Use == "l");
                                }

                                foreach (var pKey in keyList.Certs)
                                {
                                    var pData = pKey.ToFetchedPubKeyData();
                                    // Only light keys get a country here. ToFetchedPubKeyData does
                                    // not set one, so EUDGC keys keep the default.
                                    if (issuer == eGreenPassIssuer.CHLight)
                                    {
                                        pData.Country = "CH";
                                    }
                                    if (!passKeydata.ContainsKey(pData.KeyID))
                                    {
                                        passKeydata.Add(pData.KeyID, pData);
                                    }
                                }
                            }
                        }
                    }

                    return passKeydata;
            }
            // Reached for every issuer other than EUDGC and CHLight.
            return null;
        }

        private class KeyList
        {
            [JsonProperty("certs")]
            public List<Cert> Certs { get; set; }
        }

        private class Cert
        {
            // Eindeutige ID innerhalb der Hauptschlüsselliste (Base64)
            [JsonProperty("keyId")]
            public string KeyId { get; set; }

            // Anwendung: v – Impfung, r – genesene Person, t – Test-Zertifikat, sig – für signaturbasierte QR-Codes, l – für Light Zertifikate
            [JsonProperty("use")]
            public string Use { get; set; }

            // Algorithmus des Public key: RSA für RSA-Schlüssel und ES für ECDSA-Schlüssel
            [JsonProperty("alg")]
            public string Alg { get; set; }

            // Modulus bei RSA-Schlüsseln (Base64)
            [JsonProperty("n")]
            public string N { get; set; }

            // Exponentbei RSA-Schlüsseln (Base64)
            [JsonProperty("e")]
            public string E { get; set; }

            // ASN.1-encodierung des Public key (Base64)
            [JsonProperty("subjectPublicKeyInfo")]
            public string SubjectPublicKeyInfo { get; set; }

            // Elliptische Kurve bei ECDSA-Schlüsseln
            [JsonProperty("crv")]
            public string Crv { get; set; }

            // Öffentlicher X-Koordinatenpunkt bei ECDSA-Schlüsseln (Base64)
            [JsonProperty("x")]
            public string X { get; set; }

            // Öffentlicher Y-Koordinatenpunkt bei ECDSA-Schlüsseln (Base64)
            [JsonProperty("y")]
            public string Y { get; set; }

            /// <summary>
            /// Only curve P-256 gets a curve name (prime256v1); every other curve gets null. Use
            /// values r, t and v, in any case, map to Recovery, Unknown_Or_Implicit and
            /// Vaccination, and all other values, including sig and l, map to Unset. Use must not
            /// be null, because it is lowercased. X and Y are Base64-decoded when present, while
            /// SubjectPublicKeyInfo is kept as its Base64 string in RSAPublicKey.
            /// </summary>
            public FetchedPubKeyData ToFetchedPubKeyData()
            {
                string eCurveName = null;
                if (Crv == "P-256")
                {
                    eCurveName = "prime256v1";
                }

                eGreenPassTypeOfProof type = eGreenPassTypeOfProof.Unset;
                switch (Use.ToLower())
                {
                    case "r":
                        type = eGreenPassTypeOfProof.Recovery;
                        break;
                    case "t":
                        type = eGreenPassTypeOfProof.Unknown_Or_Implicit;
                        break;
                    case "v":
                        type = eGreenPassTypeOfProof.Vaccination;
                        break;
                    default:
                        type = eGreenPassTypeOfProof.Unset;
                        break;
                }

                FetchedPubKeyData data = new FetchedPubKeyData()
                {
                    KeyID = KeyId,
                    ECCurve = eCurveName,
                    ECDSA_X = X != null ? Convert.FromBase64String(X) : null,
                    ECDSA_Y = Y != null ? Convert.FromBase64String(Y) : null,
                    RSAPublicKey = SubjectPublicKeyInfo,
                    TypeOfProofRestriction = type
                };

                return data;
            }
        }
    }
}
