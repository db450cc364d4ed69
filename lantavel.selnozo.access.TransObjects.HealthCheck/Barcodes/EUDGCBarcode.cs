/*
 * Turns an "HC1:" text into GreenPassData by stripping the prefix, Base45-decoding, decompressing
 * and CBOR-decoding a COSE_Sign1 array of protected header bytes, unprotected header map, payload
 * and signature. ParseBarcodeInternal stores the algorithm name, key ID, signature and the signed
 * bytes as Base64 strings on the data object, and VerifySignature later reads exactly those
 * strings. Hence parsing must run before verification. LifebrainBarcode and RockDocBarcode reuse
 * the whole parse and change only Prefix and Issuer.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;

using Org.BouncyCastle.Crypto;

using lantavel.selnozo.access.TransObjects.HealthCheck.Cbor;

namespace lantavel.selnozo.access.TransObjects.HealthCheck.Barcodes
{
    /// <summary>
    /// Parser for the EU digital COVID certificate: "HC1:" + Base45 of zlib-compressed COSE_Sign1
    /// whose CWT payload holds the certificate under claim -260. Built like CHLightBarcode; the key
    /// comes from the key provider by the key ID of the COSE header.
    /// </summary>
    internal class EUDGCBarcode : BarcodeBase
    {
        #region Constructors

        internal EUDGCBarcode(string inStr, IPublicKeyProvider pubKeyProvider) : base(inStr, pubKeyProvider)
        {
        }

        #endregion

        #region Base Properties

        /// <summary>
        /// The copy gets the same key provider, so every instance parsed from it looks keys up in
        /// one place.
        /// </summary>
        internal override BarcodeBase CreateNewInstance(string inStr)
        {
            return new EUDGCBarcode(inStr, _PubKeyProvider);
        }

        /// <summary>
        /// False because the key is not fixed per class; it depends on the key ID found in each
        /// certificate's header.
        /// </summary>
        internal override bool HasFixedPublicKey()
        {
            return false;
        }

        internal override bool SupportsAPICall()
        {
            return false;
        }

        internal override void CallAPI(GreenPassData data, int timeout_ms)
        {
            throw new NotImplementedException();
        }

        /// <summary>
        /// Compared against the start of the input and cut off before Base45 decoding, so its
        /// length must match the literal exactly.
        /// </summary>
        protected virtual string Prefix
        {
            get { return "HC1:"; }
        }

        protected virtual eGreenPassIssuer Issuer
        {
            get { return eGreenPassIssuer.EUDGC; }
        }

        #endregion

        #region Parse Barcode

        protected internal override GreenPassData ParseBarcodeInternal(string inStr)
        {
            // Unlike the light certificate, the prefix is required.
            if (!inStr.StartsWith(Prefix))
            {
                throw new Exception("Invalid prefix");
            }
            // Skipping Prefix.Length characters leaves only Base45 text; a character outside the
            // Base45 alphabet or a bad length throws a FormatException.
            byte[] uncompressed = CHLightBarcode.Decompress(Base45.Decode(inStr.Substring(Prefix.Length)));

            GreenPassData data = new GreenPassData();
            data.Issuer = Issuer;
            data.SupportsSignatureValidation = true;

            // The COSE_Sign1 tag is optional here.
            CborItem[] sign1Array = new CborDecoder(uncompressed).Decode().GetInner().AsArray();

            // The protected header stays as raw bytes because the signature covers those exact
            // bytes; only a decoded copy is used for look-ups. An empty byte string means no
            // protected parameters.
            byte[] protAttrBytes = sign1Array[0].AsBytes();
            Dictionary<object, CborItem> protAttributes = protAttrBytes.Length != 0 ? new CborDecoder(protAttrBytes).Decode().AsDict() : new CborDictionary();
            // The unprotected header is read only when it is a map; any other item gives an empty
            // dictionary.
            Dictionary<object, CborItem> unprotAttributes = sign1Array[1].Type == CborType.Map ? sign1Array[1].AsDict() : new CborDictionary();

            // The key ID and algorithm are looked up in the protected header first.
            CborItem item;
            byte[] kid = null;
            // The || short-circuits, so a KID in the protected header wins and the unprotected one
            // is only a fallback. With no KID at all, PublicKeyID ends up null.
            if (protAttributes.TryGetValue((byte)eHeaderParam.KID, out item) || unprotAttributes.TryGetValue((byte)eHeaderParam.KID, out item))
            {
                kid = item.AsBytes();
            }
            // The && makes this throw only when ALG is in neither header. Otherwise item holds ALG
            // from the first map that has it, for example -7, which eAlgorithms names ECDSA_256.
            if (!protAttributes.TryGetValue((byte)eHeaderParam.ALG, out item) && !unprotAttributes.TryGetValue((byte)eHeaderParam.ALG, out item))
            {
                throw new Exception("No algorithm ID stored in the headers");
            }
            data.SignatureAlgorithmName = CHLightBarcode.GetAlgorithmName(item.AsInt32());
            data.PublicKeyID = (kid != null) ? Convert.ToBase64String(kid) : null;

            byte[] payload = sign1Array[2].AsBytes();
            data.Signature = Convert.ToBase64String(sign1Array[3].AsBytes());
            // Built from the untouched protected bytes and the payload, so verification checks the
            // same bytes that were signed.
            data.PayloadForSignatureChecks = Convert.ToBase64String(CoseHelper.GenerateSignature1Payload(protAttrBytes, null, payload));
            // Base64 of a 16-byte MD5 digest is always 24 characters. It identifies the
            // certificate by its payload content.
            data.PrimaryIdentifier = Convert.ToBase64String(System.Security.Cryptography.MD5.Create().ComputeHash(payload));

            // GetInner accepts the payload with or without an outer CBOR tag.
            Dictionary<object, CborItem> CWT = new CborDecoder(payload).Decode().GetInner().AsDict();
            if (CWT.TryGetValue((byte)eCWTHeaderParam.ISS, out item))
            {
                data.Country = item.AsString();
            }
            // EXP is required; a missing claim throws KeyNotFoundException, while ISS above is
            // optional.
            data.ExpirationDateUTC = Util.DateTimeFromUnixSeconds(CWT[(byte)eCWTHeaderParam.EXP].AsInt64());

            // Claim -260 holds the certificate.
            Dictionary<object, CborItem> cert = CWT[(short)-260].AsDict()[(byte)eHCertType.eu_dgc_v1].AsDict();

            // The date of birth is required and read as a date-only string.
            data.DateOfBirth = Util.DateTimeFromDateOnlyString(cert["dob"].AsString());
            Dictionary<object, CborItem> namValues = cert["nam"].AsDict();
            // "fn" is used when present, else "fnt". With neither, LastName stays unset, which
            // makes ContainsFullPersonalData false.
            if (namValues.TryGetValue("fn", out item) || namValues.TryGetValue("fnt", out item))
            {
                data.LastName = item.AsString();
            }
            if (namValues.TryGetValue("gn", out item) || namValues.TryGetValue("gnt", out item))
            {
                data.FirstName = item.AsString();
            }

            // A certificate holds one entry of vaccination ("v"), test ("t") or recovery ("r").
            if (cert.TryGetValue("v", out item))
            {
                // Only the first array entry is read; any further vaccination entries are ignored.
                Dictionary<object, CborItem> v = item.AsArray()[0].AsDict();
                data.TypeOfProof = eGreenPassTypeOfProof.Vaccination;
                data.Negative = true;
                // Dose number and total are narrowed to byte, so "dn" 2 of "sd" 2 gives 2 and 2.
                data.NoOfVaccinations = (byte)v["dn"].AsInt32();
                data.TotalNoOfVaccinations = (byte)v["sd"].AsInt32();
                data.TestDateUTC = Util.DateTimeFromDateOnlyString(v["dt"].AsString());
                data.VaccineNameText = v["mp"].AsString();
                data.VaccineType = GetVaccineIdentifier(data.VaccineNameText);
                data.SecondaryIdentifier = v["ci"].AsString();
            }
            else if (cert.TryGetValue("t", out item))
            {
                Dictionary<object, CborItem> t = item.AsArray()[0].AsDict();
                // Unknown test type codes do not throw; they map to Unknown_Or_Implicit.
                data.TypeOfProof = GetTestType(t["tt"].AsString());
                // 260415000 is "not detected".
                data.Negative = (t["tr"].AsString() == "260415000");
                // The sample time carries its own offset, so 10:00+02:00 is stored as 08:00 UTC.
                data.TestDateUTC = DateTimeOffset.Parse(t["sc"].AsString(), CultureInfo.InvariantCulture).UtcDateTime;
                data.SecondaryIdentifier = t["ci"].AsString();
            }
            else if (cert.TryGetValue("r", out item))
            {
                Dictionary<object, CborItem> r = item.AsArray()[0].AsDict();
                data.TypeOfProof = eGreenPassTypeOfProof.Recovery;
                data.Recoverd = true;
                data.Negative = true;
                data.TestDateUTC = Util.DateTimeFromDateOnlyString(r["fr"].AsString());
                data.SecondaryIdentifier = r["ci"].AsString();
            }
            else
            {
                // The checks run in the order v, t, r, so a certificate holding several kinds is
                // read as the first one found.
                throw new Exception("Certificate holds no vaccination, test or recovery");
            }
            // The text is the enum member name, for example "PCR_Test".
            data.TypeOfProofText = data.TypeOfProof.ToString();

            return data;
        }

        /// <summary>
        /// Test types of the EU value set: LP6464-4 is a nucleic acid (PCR) test, LP217198-3 a
        /// rapid antigen test.
        /// </summary>
        private static eGreenPassTypeOfProof GetTestType(string tt)
        {
            // Exact, case-sensitive string match.
            switch (tt)
            {
                case "LP6464-4": return eGreenPassTypeOfProof.PCR_Test;
                case "LP217198-3": return eGreenPassTypeOfProof.Antigen_Test;
                default: return eGreenPassTypeOfProof.Unknown_Or_Implicit;
            }
        }

        /// <summary>
        /// Medicinal products of the EU value set (EMA authorisation numbers).
        /// </summary>
        private static eVaccineIdentifier GetVaccineIdentifier(string mp)
        {
            // Any product code not listed gives Other_or_Unknown instead of failing.
            switch (mp)
            {
                case "EU/1/20/1528": return eVaccineIdentifier.BiontechPfizer;
                case "EU/1/20/1525": return eVaccineIdentifier.JohnsonJohnson;
                case "EU/1/20/1507": return eVaccineIdentifier.Moderna;
                case "EU/1/21/1529": return eVaccineIdentifier.AstraZeneca;
                default: return eVaccineIdentifier.Other_or_Unknown;
            }
        }

        #endregion

        #region Signature Checks

        /// <summary>
        /// Checks the signature with the key ParseBarcode found for the key ID.
        /// </summary>
        protected override bool VerifySignature(GreenPassData data, PublicKeyData pubKey, Stopwatch sw)
        {
            // With no key for the key ID, the signature counts as invalid rather than throwing.
            if (pubKey == null)
                return false;
            // Any failure, such as malformed Base64 or an unusable key, also yields false, so
            // callers only ever see true or false.
            try
            {
                AsymmetricKeyParameter keyParameter = CHLightBarcode.GetKeyParameter(pubKey);
                return CoseHelper.VerifySignature(Convert.FromBase64String(data.PayloadForSignatureChecks), Convert.FromBase64String(data.Signature), keyParameter, data.SignatureAlgorithmName);
            }
            catch (Exception)
            {
                return false;
            }
        }

        #endregion
    }
}
