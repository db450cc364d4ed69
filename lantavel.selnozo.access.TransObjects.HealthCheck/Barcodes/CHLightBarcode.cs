/*
 * Parses a light health-certificate barcode and later checks its signature. ParseBarcodeInternal
 * strips an optional prefix, Base45-decodes the text and inflates it if it is zlib data. It then
 * decodes the CBOR COSE_Sign1 structure into a GreenPassData holding key id, country, algorithm
 * name, signature, signed bytes, an MD5-based identifier, issue and expiry times, birth date and
 * names. VerifySignature reads only the Base64 signature and signed bytes that parsing stored, so
 * parsing must come first. It fetches candidate keys from the shared _PubKeyProvider and turns
 * each into a BouncyCastle EC or RSA key through GetKeyParameter.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

using Org.BouncyCastle.Asn1.Iana;
using Org.BouncyCastle.Asn1.Sec;
using Org.BouncyCastle.Asn1.X9;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Math.EC;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Crypto.Signers;
using Org.BouncyCastle.Crypto.Encodings;

using lantavel.selnozo.access.TransObjects.HealthCheck.Cbor;

using ComponentAce.Compression.Libs.zlib;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Utilities;

namespace lantavel.selnozo.access.TransObjects.HealthCheck.Barcodes
{
    /// <summary>
    /// Keys are never fixed and no online API is offered, so signature checks always go through the
    /// key provider held by the base class.
    /// </summary>
    internal class CHLightBarcode : BarcodeBase
    {
        #region Constructors

        internal CHLightBarcode(string inStr) : base(inStr)
        {
        }

        internal CHLightBarcode(string inStr, IPublicKeyProvider pubKeyProvider) : base(inStr, pubKeyProvider)
        {
        }

        #endregion

        #region Base Properties

        internal override BarcodeBase CreateNewInstance(string inStr)
        {
            // The key provider is handed on so that the new instance checks signatures against the
            // same keys.
            return new CHLightBarcode(inStr, _PubKeyProvider);
        }

        internal override bool HasFixedPublicKey()
        {
            return false;
        }

        #endregion

        #region Parse Barcode

        internal override bool SupportsAPICall()
        {
            return false;
        }

        /// <summary>
        /// Only reached if a caller ignores SupportsAPICall returning false, and then it throws.
        /// </summary>
        internal override void CallAPI(GreenPassData data, int timeout_ms)
        {
            throw new NotImplementedException();
        }


        /// <summary>
        /// Each step indexes CBOR structures directly, so a missing map entry or array element
        /// throws instead of leaving a field empty.
        /// </summary>
        protected internal override GreenPassData ParseBarcodeInternal(string inStr)
        {
            byte[] compressed = Base45.Decode(ValidatePrefix(inStr));
            byte[] uncompressed = Decompress(compressed);

            GreenPassData data = new GreenPassData();
            data.Issuer = eGreenPassIssuer.CHLight;
            data.SupportsSignatureValidation = true;
            data.TypeOfProof = eGreenPassTypeOfProof.LightCertificate;
            // Every light certificate is reported as negative; nothing in the payload is checked
            // for this.
            data.Negative = true;

            CborItem coseSign1 = new CborDecoder(uncompressed).Decode();
            if (coseSign1.Tag != (int) eCOSEType.COSE_Sign1)
            {
                throw new Exception("Invalid COSE_Sign1 Tag");
            }

            // The COSE_Sign1 array is read as protected header bytes, unprotected header map,
            // payload bytes and signature, in that order.
            CborItem[] sign1Array = coseSign1.GetInner().AsArray();

            Dictionary<object, CborItem> protAttributes = new Dictionary<object, CborItem>();
            byte[] protAttrBytes = sign1Array[0].AsBytes();
            // An empty protected header leaves an empty dictionary, which then fails the algorithm
            // check below.
            if (protAttrBytes.Length != 0)
            {
                CborItem item = new CborDecoder(protAttrBytes).Decode();
                protAttributes = item.AsDict();
            }

            byte[] kid = null;
            int alg = 0;
            if (protAttributes.ContainsKey((byte) eHeaderParam.KID))
            {
                CborItem item = protAttributes[(byte) eHeaderParam.KID];
                kid = item.AsBytes();
            }

            // The algorithm must sit in the protected header. An alg found only in the unprotected
            // map is not accepted.
            if (protAttributes.ContainsKey((byte) eHeaderParam.ALG))
            {
                CborItem item = protAttributes[(byte) eHeaderParam.ALG];
                alg = item.AsInt32();
            }
            else
            {
                throw new Exception("No algorithm ID stored in protected attributes - cannot sign");
            }

            CborItem unprotAttributes = sign1Array[1];
            // A key id in the protected header wins, and the unprotected map is only searched when
            // none was found there.
            if (kid == null)
            {
                Dictionary<object, CborItem> dict = unprotAttributes.AsDict();
                if (dict.ContainsKey((byte) eHeaderParam.KID))
                {
                    CborItem item = dict[(byte) eHeaderParam.KID];
                    kid = item.AsBytes();
                }
            }

            byte[] payload = sign1Array[2].AsBytes();
            CborItem cwtCborItem = new CborDecoder(payload).Decode();
            // The payload must be a plain map or a map wrapped in the CWT tag. For example, a CBOR
            // array or any other tag is rejected here.
            if ((cwtCborItem.Type != CborType.Map) && (cwtCborItem.Type != CborType.Tag || cwtCborItem.Tag != (int) eCOSEType.CWT))
            {
                throw new Exception("Invalid CWT payload");
            }

            Dictionary<object, CborItem> CWT = 
                (cwtCborItem.Type != CborType.Map)
                    ? cwtCborItem.GetInner().AsDict()
                    : cwtCborItem.AsDict();

            // The dictionary indexer throws KeyNotFoundException when ISS is absent, so the check
            // below only sees a present issuer entry.
            CborItem issuerItem = CWT[(byte) eCWTHeaderParam.ISS];
            string country = issuerItem.AsString();
            if ((kid == null) && (country == null))
            {
                throw new Exception("Barcode does not contain keyID or country. Cannot find certificate");
            }

            data.PublicKeyID = (kid != null) ? Convert.ToBase64String(kid) : null;
            data.Country = country;
            // An unknown algorithm id gives a null name, which is stored as is.
            data.SignatureAlgorithmName = GetAlgorithmName(alg);

            byte[] signature = sign1Array[3].AsBytes();
            data.Signature = Convert.ToBase64String(signature);
            // The signed bytes are rebuilt from the protected header bytes exactly as received,
            // not re-encoded, so byte-level differences in the header still verify.
            data.PayloadForSignatureChecks = Convert.ToBase64String(CoseHelper.GenerateSignature1Payload(protAttrBytes, null, payload));

            // MD5 of the payload serves as a stable identifier: the same payload always yields the
            // same Base64 string.
            byte[] hashAsIdentifier = System.Security.Cryptography.MD5.Create().ComputeHash(payload);
            data.PrimaryIdentifier = Convert.ToBase64String(hashAsIdentifier);

            CborItem timeItem = CWT[(byte) eCWTHeaderParam.IAT];
            // The issued-at and expiry claims are Unix seconds. For example, 0 maps through the
            // helper to the epoch.
            DateTime dateTime = Util.DateTimeFromUnixSeconds(timeItem.AsInt64());
            data.TestDateUTC = dateTime;

            timeItem = CWT[(byte) eCWTHeaderParam.EXP];
            DateTime expDateTime = Util.DateTimeFromUnixSeconds(timeItem.AsInt64());
            data.ExpirationDateUTC = expDateTime;

            // The certificate claim is looked up with a short key and its inner entry with a byte
            // key. A missing entry at either level throws.
            CborItem HCetItem = CWT[(short)-250];
            CborItem hCertItem2 = HCetItem.AsDict()[(byte)eHCertType.eu_dgc_v1];

            Dictionary<object, CborItem> euGreenPassData = hCertItem2.AsDict();

            data.DateOfBirth = Util.DateTimeFromDateOnlyString(euGreenPassData["dob"].AsString());

            CborItem nam = euGreenPassData["nam"];
            Dictionary<object, CborItem> namValues = nam.AsDict();
            // The standard family-name field is preferred and the transliterated one is the
            // fallback. If neither exists, LastName stays unset.
            if (namValues.TryGetValue("fn", out CborItem item2))
            {
                data.LastName = item2.AsString();
            } else if (namValues.TryGetValue("fnt", out item2))
            {
                data.LastName = item2.AsString();
            }

            if (namValues.TryGetValue("gn", out item2))
            {
                data.FirstName = item2.AsString();
            } else if (namValues.TryGetValue("gnt", out item2))
            {
                data.FirstName = item2.AsString();
            }

            return data;
        }

        #endregion

        #region Signature Checks

        /// <summary>
        /// Builds a list of candidate keys and returns true on the first key that verifies. It
        /// returns false when none do.
        /// </summary>
        protected override bool VerifySignature(GreenPassData data, PublicKeyData publicKeyData, Stopwatch sw)
        {
            List<PublicKeyData> pubKeyData = new List<PublicKeyData>();

            if (data.PublicKeyID != null)
            {
                PublicKeyData tmp = _PubKeyProvider.GetMatchingPublicKey(
                    eGreenPassIssuer.CHLight, 
                    data.PublicKeyID
                );

                // Falls back to the EUDGC issuer when the CHLight lookup finds nothing or finds an
                // entry with neither an EC X coordinate nor a non-empty RSA key.
                if ((tmp == null) || ((tmp.ECDSA_X == null) && ((tmp.RSAPubKey == null) || (tmp.RSAPubKey == "")))) 
                {
                    tmp = _PubKeyProvider.GetMatchingPublicKey(
                        eGreenPassIssuer.EUDGC,
                        data.PublicKeyID
                    );
                }

                // The result may still be null. Reading its Country then throws inside the try
                // below, and that candidate is skipped.
                pubKeyData.Add(tmp);
            }
            else
            {
                // Without a key id, every key of both issuers is tried, CHLight first.
                pubKeyData.AddRange(_PubKeyProvider.GetAllPublicKeys(eGreenPassIssuer.CHLight));
                pubKeyData.AddRange(_PubKeyProvider.GetAllPublicKeys(eGreenPassIssuer.EUDGC));
            }

            byte[] toBeSigned = Convert.FromBase64String(data.PayloadForSignatureChecks);
            byte[] signature = Convert.FromBase64String(data.Signature);

            foreach (PublicKeyData keyData in pubKeyData)
            {
                try
                {
                    // Keys are filtered by country only when both the barcode and the key name
                    // one. A missing country on either side lets the key through.
                    if (
                        (data.Country != null) && 
                        (keyData.Country != null) && 
                        (data.Country != keyData.Country)
                        )
                    {
                        continue;
                    }

                    AsymmetricKeyParameter keyParameter = GetKeyParameter(keyData);

                    if (CoseHelper.VerifySignature(toBeSigned, signature, keyParameter, data.SignatureAlgorithmName))
                    {
                        return true;
                    }
                }
                catch (Exception)
                {
                }
            }

            return false;
        }

        /// <summary>
        /// A named curve takes precedence over an RSA key. When neither is set, the result is null.
        /// </summary>
        internal static AsymmetricKeyParameter GetKeyParameter(PublicKeyData key)
        {
            if ((key.ECCurve != null) && (key.ECCurve.Length != 0))
            {
                // The sign argument 1 reads the coordinate bytes as an unsigned big-endian
                // magnitude, so a leading byte of 0x80 or more does not make the value negative.
                BigInteger x = new BigInteger(1, key.ECDSA_X);
                BigInteger y = new BigInteger(1, key.ECDSA_Y);

                // The curve is looked up by name in BouncyCastle's named-curve table. The domain
                // parameters are then rebuilt from its curve, generator, order, cofactor and seed.
                X9ECParameters curveData = ECNamedCurveTable.GetByName(key.ECCurve);
                ECPoint point = curveData.Curve.CreatePoint(x, y);

                ECDomainParameters parameters = new ECDomainParameters(
                    curveData.Curve,
                    curveData.G,
                    curveData.N,
                    curveData.H,
                    curveData.GetSeed()
                );

                return new ECPublicKeyParameters(point, parameters);
            }

            if ((key.RSAPubKey != null) && (key.RSAPubKey.Length != 0))
            {
                // The Base64 text is decoded as DER and must form a sequence. A cast failure
                // throws.
                DerSequence keyAsn1 = (DerSequence)Org.BouncyCastle.Asn1.Asn1Object.FromByteArray(
                    ((DerSequence)Org.BouncyCastle.Asn1.Asn1Object.FromByteArray(
                        Convert.FromBase64String(key.RSAPubKey)
                    )).GetEncoded()
                );

                DerInteger modInt = null;
                DerInteger expInt = null;

                // This is the bare RSAPublicKey form, a sequence starting with modulus and
                // exponent.
                if (keyAsn1.Count >= 2 && keyAsn1[0] is DerInteger && keyAsn1[1] is DerInteger)
                {
                    modInt = (DerInteger)keyAsn1[0];
                    expInt = (DerInteger)keyAsn1[1];
                }
                else
                {
                    // Otherwise the top-level items are searched. A bit string, as in a
                    // SubjectPublicKeyInfo, is parsed as DER, and the first sequence starting with
                    // two integers is taken as modulus and exponent.
                    foreach (Asn1Encodable item in keyAsn1)
                    {
                        Asn1Encodable item2 = item;
                        if (item2 is DerBitString derBitString)
                        {
                            item2 = Asn1Object.FromByteArray(derBitString.GetBytes());
                        }

                        if (item2 is DerSequence s && s.Count >= 2 && s[0] is DerInteger && s[1] is DerInteger)
                        {
                            modInt = (DerInteger)s[0];
                            expInt = (DerInteger)s[1];
                            break;
                        }
                    }
                }

                if (modInt == null || expInt == null)
                {
                    throw new Exception("Could not decode modulus and/or exponent of RSA public key");
                }

                // The first argument false marks a public key. PositiveValue reads each integer as
                // non-negative.
                return new RsaKeyParameters(false, modInt.PositiveValue, expInt.PositiveValue);
            }

            return null;
        }

        /// <summary>
        /// Strips the prefix when present and passes any other string through unchanged, for Base45
        /// decoding to accept or reject.
        /// </summary>
        private string ValidatePrefix(string inStr)
        {
            string prefix = "LT1:";

            if (inStr.StartsWith(prefix))
            {
                return inStr.Substring(prefix.Length);
            }

            return inStr;
        }

        internal static byte[] Decompress(byte[] compressed)
        {
            // 0x78 is the usual first byte of a zlib stream. Any other first byte means the data
            // is returned untouched, and an empty array throws here.
            if (compressed[0] == 0x78)
            {
                using (MemoryStream uncompressedStream = new MemoryStream())
                {
                    using (MemoryStream compressedStream = new MemoryStream(compressed))

                    using (ZInputStream zlibStream = new ZInputStream(compressedStream))
                    {
                        int count;
                        byte[] buffer = new byte[2048];

                        // The data is inflated in 2048-byte chunks until read returns zero or
                        // less.
                        while ((count = zlibStream.read(buffer, 0, buffer.Length)) > 0)
                        {
                            uncompressedStream.Write(buffer, 0, count);
                        }
                        return uncompressedStream.ToArray();
                    }
                }
            }
            else
            {
                return compressed;
            }
        }


        /// <summary>
        /// Maps a COSE algorithm id to the signer name passed to CoseHelper.VerifySignature. ECDSA
        /// and RSASSA-PSS each come with SHA-256, SHA-384 or SHA-512, and any other id returns
        /// null.
        /// </summary>
        internal static string GetAlgorithmName(int algoID)
        {
            switch (algoID)
            {
                case (int)eAlgorithms.ECDSA_256:
                    return "SHA256withECDSA";

                case (int)eAlgorithms.ECDSA_384:
                    return "SHA384withECDSA";

                case (int)eAlgorithms.ECDSA_512:
                    return "SHA512withECDSA";

                case (int)eAlgorithms.RSASSA_PSS_256:
                    return "SHA256withRSA/PSS";

                case (int)eAlgorithms.RSASSA_PSS_384:
                    return "SHA384withRSA/PSS";

                case (int)eAlgorithms.RSASSA_PSS_512:
                    return "SHA512withRSA/PSS";
            }

            return null;
        }

        #endregion
    }
}
