/*
 * Parses a BaerCode barcode: Base64 text holding a two-byte version followed by a CBOR COSE signed
 * message, whose payload is itself an AES-GCM encrypted COSE message. ParseBarcodeInternal first
 * reads the outer structure and records the signature, the key id and the bytes the signature
 * covers. It then fetches key material for that key id from the public-key provider and uses that
 * key's AES key to decrypt the inner payload. From the decrypted payload it fills in the name, the
 * birth date and results taken from the newest certificate entry. Because decryption needs the
 * provider's key, a missing key makes the parse itself fail. Later, BarcodeBase.ParseBarcode calls
 * VerifySignature with the key found for the same key id.
 */
using lantavel.selnozo.access.TransObjects.HealthCheck.Cbor;
using Org.BouncyCastle.Asn1.Kisa;
using Org.BouncyCastle.Crypto.Modes;
using Org.BouncyCastle.Math;
using System;
using System.Diagnostics;
using System.Linq;
using System.Security.Cryptography;
using System.Text;

namespace lantavel.selnozo.access.TransObjects.HealthCheck.Barcodes
{
    /// <summary>
    /// BaerCode parser with no fixed key and no online API, so signature checks go through the
    /// provider lookup and restriction check in BarcodeBase.ParseBarcode.
    /// </summary>
    internal class BaerCodeBarcode : BarcodeBase
    {
        internal BaerCodeBarcode(string inStr) : base(inStr)
        {
        }
        internal BaerCodeBarcode(string inStr, IPublicKeyProvider pubKeyProvider) : base(inStr, pubKeyProvider)
        {
        }
        internal override bool HasFixedPublicKey()
        {
            return false;
        }
        internal override bool SupportsAPICall()
        {
            return false;
        }
        /// <summary>
        /// Passes this instance's provider on, so that a parser cloned by BarcodeFactory from the
        /// prototype can still decrypt and verify.
        /// </summary>
        internal override BarcodeBase CreateNewInstance(string inStr)
        {
            return new BaerCodeBarcode(inStr, _PubKeyProvider);
        }
        protected internal override GreenPassData ParseBarcodeInternal(string inStr)
        {
            Stopwatch sw = Stopwatch.StartNew();
            byte[] transcodedData = Convert.FromBase64String(inStr);
            // The first two bytes are a little-endian version number, and only 1 is accepted: 0x01
            // 0x00 gives (0 << 8) + 1 = 1, while 0x00 0x01 gives 256 and is rejected. Non-Base64
            // input or fewer than two bytes throws, which IsOfType reads as "not this type".
            if ((transcodedData[1] << 8) + transcodedData[0] != 1)
                throw new Exception("BaerCode version not supported");

            GreenPassData ret = new GreenPassData();
            ret.Issuer = eGreenPassIssuer.BaerCode;
            ret.SupportsSignatureValidation = true;

            byte[] data = new byte[transcodedData.Length - 2];
            Buffer.BlockCopy(transcodedData, 2, data, 0, data.Length);

            CborDecoder decoder = new CborDecoder(data);
            CborItem inner = decoder.Decode();

            inner = inner.GetInner();
            // The outer message is read as an array where index 0 is the protected header, 2 the
            // payload and 3 the signer list; index 1 is not read.
            CborItem[] decodedItem = inner.AsArray();

            // OBJECT structure =====================

            // decode protected header     
            byte[] protHeader = decodedItem[0].AsBytes();

            // decode signed payload (CWT)
            byte[] payload = decodedItem[2].AsBytes();

            // Object unprotected headers
            CborItem[] objUnProtHeaders = decodedItem[3].AsArray();
            // Only the first signer entry is used; its element 0 is read as bytes, 1 as a header
            // map and 2 as the signature.
            CborItem item = objUnProtHeaders[0];
            CborItem[] objUnProtHeader = item.AsArray();

            // Signer unprotected headers
            item = objUnProtHeader[1];
            CborDictionary dictSignerUnProtHeader = item.AsDict();

            // decode signature algo
            byte[] signAlgo = objUnProtHeader[0].AsBytes();

            // decode signature
            byte[] signature = objUnProtHeader[2].AsBytes();
            ret.Signature = Convert.ToBase64String(signature);

            // extract kid from signer unprotected header
            item = dictSignerUnProtHeader[(byte)eHeaderParam.KID];
            byte[] kid = item.AsBytes();
            ret.PublicKeyID = Convert.ToBase64String(kid);


            // ------------- Create a Primary identifier once and store it -----------
            byte[] ciborHash = MD5.Create().ComputeHash(payload);
            // The identifier is the Base64 MD5 hash of the encrypted payload, joined to the key id
            // by "|", so equal payload and key id give an equal identifier.
            ret.PrimaryIdentifier = Convert.ToBase64String(ciborHash) + "|" + ret.PublicKeyID;


            // The signed bytes are stored as Base64 now, so VerifySignature can check them later
            // without parsing the barcode again.
            byte[] sign1Payload = CoseHelper.GenerateSignaturePayload(protHeader, signAlgo, payload);
            ret.PayloadForSignatureChecks = Convert.ToBase64String(sign1Payload);

            // This lookup cannot wait for verification, because the AES key needed to read the
            // personal data comes from the same PublicKeyData.
            PublicKeyData pubKeyData = _PubKeyProvider.GetMatchingPublicKey(eGreenPassIssuer.BaerCode, ret.PublicKeyID);
            if (pubKeyData == null)
            {
                throw new Exception("Public key not found");
            }

            // Now decode the real encrypted payload (CWT)
            // CWT structure :
            // decode decoded payload


            decoder = new CborDecoder(payload);
            inner = decoder.Decode();
            inner = inner.GetInner();
            CborItem[] decodedPayload = inner.AsArray();

            // decode protected headers
            byte[] protectedHeader = decodedPayload[0].AsBytes();
            // decode nonce
            item = decodedPayload[1].AsDict()[(byte)5];
            byte[] nonce = item.AsBytes();
            // decode cipherdata
            byte[] cipherdata = decodedPayload[2].AsBytes();

            // The inner protected header is bound in as authenticated data, so any change to it
            // makes the GCM tag check fail.
            byte[] cipher_add_data = ConstructAdditionalData(protectedHeader);
            // decrypt encrypted CWT content
            decoder = new CborDecoder(DecryptPayload(pubKeyData.AESKey, nonce, cipherdata, cipher_add_data));
            // The plaintext is a CBOR array: 0 is the first name, 1 the last name, 2 the birth
            // date in Unix seconds, 4 the certificate list, and 6 a boolean read below; 3 and 5
            // are not read.
            CborItem[] decryptedCWT = decoder.Decode().AsArray();

            // decode first name
            ret.FirstName = decryptedCWT[0].AsString();

            // decode last name
            ret.LastName = decryptedCWT[1].AsString();

            // decode date of birth
            long iDOB = decryptedCWT[2].AsInt64();

            ret.DateOfBirth = Util.DateTimeFromUnixSeconds(iDOB);

            // decode certificates list
            CborItem[] certList = decryptedCWT[4].AsArray();
            // Each certificate is an array of a procedure code and a Unix-seconds date. Recoverd
            // is set if any entry is a recovery. The other fields are written only when an entry's
            // date is strictly later than TestDateUTC, so they follow the latest entry, and on
            // equal dates the earlier-listed entry wins.
            for (int i = 0; i < certList.Length; i++)
            {
                CborItem[] curCert = certList[i].AsArray();
                uint iTypeOfProcedure = curCert[0].AsUInt32();
                DateTime testDateUTC = Util.DateTimeFromUnixSeconds(curCert[1].AsInt64());

                eGreenPassTypeOfProof curTypeOfProof = ParseBaerCodeProcedureTypeOfProof(iTypeOfProcedure);

                if (curTypeOfProof == eGreenPassTypeOfProof.Recovery)
                    ret.Recoverd = true;


                if (ret.TestDateUTC < testDateUTC)
                {
                    ret.TestDateUTC = testDateUTC;
                    ret.TypeOfProof = curTypeOfProof;
                    // Field 6 is read in opposite senses: vaccination and recovery take it
                    // directly, while tests and code 0 take its inverse. A code mapped to Unset
                    // leaves Negative unchanged.
                    if (curTypeOfProof == eGreenPassTypeOfProof.Recovery || curTypeOfProof == eGreenPassTypeOfProof.Vaccination)
                    {
                        ret.Negative = decryptedCWT[6].AsBool();
                    }
                    else if (curTypeOfProof == eGreenPassTypeOfProof.Antibody_Test ||
                             curTypeOfProof == eGreenPassTypeOfProof.Antigen_Test ||
                             curTypeOfProof == eGreenPassTypeOfProof.PCR_Test ||
                             curTypeOfProof == eGreenPassTypeOfProof.Unknown_Or_Implicit)
                    {
                        ret.Negative = !decryptedCWT[6].AsBool();
                    }
                    if (curTypeOfProof == eGreenPassTypeOfProof.Vaccination)
                    {
                        // Counts only vaccination entries that advance TestDateUTC. Starting from
                        // an earlier TestDateUTC, codes 3 then 5 with rising dates give 2 and
                        // Moderna; the same codes with falling dates give 1 and BiontechPfizer.
                        ret.NoOfVaccinations++;
                        ret.VaccineType = ParseBaerCodeProcedureVaccineIdentifier(iTypeOfProcedure);
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Code 0 maps to unknown, 1 to antigen, 2 to PCR, 3 to 6 to vaccination and 7 to recovery;
        /// any other code gives Unset, and no code yields Antibody_Test.
        /// </summary>
        private eGreenPassTypeOfProof ParseBaerCodeProcedureTypeOfProof(uint type)
        {
            switch (type)
            {
                case 0: return eGreenPassTypeOfProof.Unknown_Or_Implicit;
                case 1: return eGreenPassTypeOfProof.Antigen_Test;
                case 2: return eGreenPassTypeOfProof.PCR_Test;
                case 3:
                case 4:
                case 5:
                case 6: return eGreenPassTypeOfProof.Vaccination;
                case 7: return eGreenPassTypeOfProof.Recovery;
                default: return eGreenPassTypeOfProof.Unset;
            }
        }

        private eVaccineIdentifier ParseBaerCodeProcedureVaccineIdentifier(uint type)
        {
            switch (type)
            {
                // 3: Impfung mit Biontech/Pfizer,
                case 3: return eVaccineIdentifier.BiontechPfizer;
                // 4: Impfung mit Johnson&Johnson,
                case 4: return eVaccineIdentifier.JohnsonJohnson;
                // 5: Impfung mit Moderna,
                case 5: return eVaccineIdentifier.Moderna;
                // 6: Impfung mit AstraZeneca.
                case 6: return eVaccineIdentifier.AstraZeneca;
                default: return eVaccineIdentifier.Other_or_Unknown;
            }
        }

        /// <summary>
        /// Builds the COSE Enc_structure as raw CBOR: a three-element array made of the text
        /// "Encrypt0", the protected header as a byte string, and an empty external-data byte
        /// string. For example, a 3-byte header gives 1 + 1 + 8 + 4 + 1 = 15 bytes.
        /// </summary>
        private byte[] ConstructAdditionalData(byte[] encProtHeader)
        {
            byte[] hex_header = new byte[] { 0x83 };
            byte[] hex_tag0 = new byte[] { 0x68 }; // 104, len 8
            byte[] tag0 = Encoding.UTF8.GetBytes("Encrypt0");

            byte[] bytesProtHeader = CborEncoder.encodeBytes(encProtHeader);

            byte[] emptyExternalAad = new byte[] { 0x40 };

            byte[] ret = new byte[hex_header.Length + hex_tag0.Length + tag0.Length + bytesProtHeader.Length + emptyExternalAad.Length];
            Buffer.BlockCopy(hex_header, 0, ret, 0, hex_header.Length);
            Buffer.BlockCopy(hex_tag0, 0, ret, hex_header.Length, hex_tag0.Length);
            Buffer.BlockCopy(tag0, 0, ret, hex_header.Length + hex_tag0.Length, tag0.Length);
            Buffer.BlockCopy(bytesProtHeader, 0, ret, hex_header.Length + hex_tag0.Length + tag0.Length, bytesProtHeader.Length);
            Buffer.BlockCopy(emptyExternalAad, 0, ret, hex_header.Length + hex_tag0.Length + tag0.Length + bytesProtHeader.Length, emptyExternalAad.Length);
            return ret;
        }
        /// <summary>
        /// Decrypts with AES-GCM and a 128-bit tag. GetOutputSize excludes the 16 tag bytes when
        /// decrypting, and DoFinal throws on a tag mismatch, so a wrong key or altered data fails
        /// the parse.
        /// </summary>
        private byte[] DecryptPayload(byte[] key, byte[] iv, byte[] payload, byte[] addData)
        {
            GcmBlockCipher cipher = new GcmBlockCipher(new Org.BouncyCastle.Crypto.Engines.AesEngine());
            cipher.Init(false, new Org.BouncyCastle.Crypto.Parameters.AeadParameters(
                new Org.BouncyCastle.Crypto.Parameters.KeyParameter(key),
                128, iv, addData));

            byte[] decryptedBytes = new byte[cipher.GetOutputSize(payload.Length)];
            int retLen = cipher.ProcessBytes(payload, 0, payload.Length, decryptedBytes, 0);
            cipher.DoFinal(decryptedBytes, retLen);
            return decryptedBytes;
        }
        /// <summary>
        /// Returns false if no key is given or if any step throws, for example on bad Base64;
        /// otherwise it returns the result of the P-521 check.
        /// </summary>
        protected override bool VerifySignature(GreenPassData data, PublicKeyData pubKeyData, Stopwatch sw)
        {
            if (pubKeyData == null)
                return false;
            try
            {
                byte[] payload = Convert.FromBase64String(data.PayloadForSignatureChecks);
                byte[] signature = Convert.FromBase64String(data.Signature);

                // Sign 1 reads each coordinate as an unsigned big-endian magnitude, so a leading
                // byte of 0x80 or above is not taken as negative.
                BigInteger x = new BigInteger(1, pubKeyData.ECDSA_X);
                BigInteger y = new BigInteger(1, pubKeyData.ECDSA_Y);

                bool signedProof = lantavel.selnozo.access.TransObjects.HealthCheck.Cbor.CoseHelper.VerifyEC521Signature(payload, signature, x, y);

                return signedProof;
            }
            catch (Exception e)
            {
                return false;
            }
        }

        /// <summary>
        /// SupportsAPICall is false for this type, and calling this method throws
        /// NotImplementedException.
        /// </summary>
        internal override void CallAPI(GreenPassData data, int timeout_ms)
        {
            throw new NotImplementedException();
        }
    }
}
