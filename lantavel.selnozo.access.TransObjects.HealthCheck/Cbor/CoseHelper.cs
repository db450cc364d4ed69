/*
 * Provides COSE signature helpers built on BouncyCastle. The Generate methods assemble the exact
 * CBOR bytes a COSE signature covers. The Verify methods check a signature over such bytes, taking
 * the key as P-521 coordinates, a key object, a PEM or DER certificate, or encoded public-key
 * bytes. For ECDSA they first turn the R||S signature into DER through PrepareSignature, and every
 * Verify method returns false instead of throwing.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.Nist;
using Org.BouncyCastle.Asn1.Sec;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Asn1.X9;
using Org.BouncyCastle.Asn1.TeleTrust;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Parameters;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.Utilities.IO.Pem;
using Org.BouncyCastle.X509;
using lantavel.selnozo.access.TransObjects.HealthCheck;

namespace lantavel.selnozo.access.TransObjects.HealthCheck.Cbor
{
    public class CoseHelper
    {
        /// <summary>
        /// Builds a five-element Sig_structure: the "Signature" context text, then protHeader,
        /// signAlgo, an empty external-data byte string, and the payload, each array wrapped as a
        /// CBOR byte string. The bytes must match the signer's encoding exactly, since any
        /// difference changes what is verified.
        /// </summary>
        public static byte[] GenerateSignaturePayload(byte[] protHeader, byte[] signAlgo, byte[] encPayload)
        {
            byte[] hex_header = new byte[] { 0x85 };
            byte[] hex_tag0 = new byte[] { 0x69 }; // 105, len 9
            byte[] tag0 = Encoding.UTF8.GetBytes("Signature");

            byte[] encProtHeader = CborEncoder.encodeBytes(protHeader);
            byte[] encSignAlgo = CborEncoder.encodeBytes(signAlgo);

            byte[] emptyExternalAad = new byte[] { 0x40 };

            byte[] encBytesPayload = CborEncoder.encodeBytes(encPayload);

            byte[] ret = new byte[hex_header.Length + hex_tag0.Length + tag0.Length + encProtHeader.Length + encSignAlgo.Length + emptyExternalAad.Length + encBytesPayload.Length];
            Buffer.BlockCopy(hex_header, 0, ret, 0, hex_header.Length);
            Buffer.BlockCopy(hex_tag0, 0, ret, hex_header.Length, hex_tag0.Length);
            Buffer.BlockCopy(tag0, 0, ret, hex_header.Length + hex_tag0.Length, tag0.Length);
            Buffer.BlockCopy(encProtHeader, 0, ret, hex_header.Length + hex_tag0.Length + tag0.Length, encProtHeader.Length);
            Buffer.BlockCopy(encSignAlgo, 0, ret, hex_header.Length + hex_tag0.Length + tag0.Length + encProtHeader.Length, encSignAlgo.Length);
            Buffer.BlockCopy(emptyExternalAad, 0, ret, hex_header.Length + hex_tag0.Length + tag0.Length + encProtHeader.Length + encSignAlgo.Length, emptyExternalAad.Length);
            Buffer.BlockCopy(encBytesPayload, 0, ret, hex_header.Length + hex_tag0.Length + tag0.Length + encProtHeader.Length + encSignAlgo.Length + emptyExternalAad.Length, encBytesPayload.Length);
            return ret;
        }
        /// <summary>
        /// Builds the four-element single-signer form from "Signature1", protHeader, exData as
        /// external data, and the payload; a null or empty exData becomes 0x40.
        /// </summary>
        public static byte[] GenerateSignature1Payload(byte[] protHeader, byte[] exData, byte[] encPayload)
        {
            byte[] hex_header = new byte[] { 0x84 };
            byte[] hex_tag0 = new byte[] { 0x6A }; // 106, len 10
            byte[] tag0 = Encoding.UTF8.GetBytes("Signature1");

            byte[] encProtHeader = CborEncoder.encodeBytes(protHeader);

            byte[] encExData = CborEncoder.encodeBytes(exData);


            byte[] encBytesPayload = CborEncoder.encodeBytes(encPayload);

            byte[] ret = new byte[hex_header.Length + hex_tag0.Length + tag0.Length + encProtHeader.Length + encExData.Length + encBytesPayload.Length];
            Buffer.BlockCopy(hex_header, 0, ret, 0, hex_header.Length);
            Buffer.BlockCopy(hex_tag0, 0, ret, hex_header.Length, hex_tag0.Length);
            Buffer.BlockCopy(tag0, 0, ret, hex_header.Length + hex_tag0.Length, tag0.Length);
            Buffer.BlockCopy(encProtHeader, 0, ret, hex_header.Length + hex_tag0.Length + tag0.Length, encProtHeader.Length);
            Buffer.BlockCopy(encExData, 0, ret, hex_header.Length + hex_tag0.Length + tag0.Length + encProtHeader.Length, encExData.Length);
            Buffer.BlockCopy(encBytesPayload, 0, ret, hex_header.Length + hex_tag0.Length + tag0.Length + encProtHeader.Length + encExData.Length, encBytesPayload.Length);
            return ret;
        }

        /// <summary>
        /// Verify EC 521 Signature in R||S format
        /// </summary>
        public static bool VerifyEC521Signature(byte[] message, byte[] sig, BigInteger x, BigInteger y)
        {
            try
            {
                // The BouncyCastle ECDSA signer expects a DER SEQUENCE of r and s, so the raw
                // signature is converted first.
                byte[] derSig = PrepareSignature(sig);
                var pnistP521 = NistNamedCurves.GetByName("P-521");
                var domainParameters = new ECDomainParameters(pnistP521.Curve, pnistP521.G, pnistP521.N, pnistP521.H, pnistP521.GetSeed());

                // x and y must form a point on P-521; the signer hashes with SHA-512 itself, so
                // message is the unhashed signed bytes.
                ECPublicKeyParameters ecpk = new ECPublicKeyParameters(pnistP521.Curve.CreatePoint(x, y), domainParameters);

                ISigner verifier = SignerUtilities.GetSigner("SHA-512withECDSA");
                verifier.Init(false, ecpk);
                verifier.BlockUpdate(message, 0, message.Length);
                bool ret = verifier.VerifySignature(derSig);
                return ret;

            }
            catch (Exception e)
            {
                return false;
            }
        }
        public static bool VerifySignature(byte[] message, byte[] sig, AsymmetricKeyParameter pubkeyParam, string algoName)
        {
            try
            {
                // The R||S conversion happens only when the signer name contains "ECDSA"; other
                // signatures are passed through unchanged.
                if (algoName != null && algoName.Contains("ECDSA"))
                {
                    sig = PrepareSignature(sig);
                }

                ISigner sgn = SignerUtilities.GetSigner(algoName);
                sgn.Init(false, pubkeyParam);
                sgn.BlockUpdate(message, 0, message.Length);
                bool ret = sgn.VerifySignature(sig);

                return ret;
            }
            catch (Exception e)
            {
                return false;
            }
        }

        public static bool VerifyPemSignature(byte[] message, byte[] sig, TextReader pem, string subjectName, bool checkValidity)
        {
            try
            {
                // Reads only the first PEM block and passes its decoded content on as DER
                // certificate bytes.
                PemReader pr = new PemReader(pem);
                PemObject po = pr.ReadPemObject();
                return VerifyPemSignature(message, sig, po.Content, subjectName, checkValidity);
            }
            catch (Exception e)
            {
                return false;
            }
        }

        /// <summary>
        /// Checks in this order: parse the certificate, optionally reject it outside its validity
        /// period, optionally require subjectName among its CN values, then verify with an
        /// algorithm derived from its key. Any failure returns false.
        /// </summary>
        public static bool VerifyPemSignature(byte[] message, byte[] sig, byte[] pem, string subjectName, bool checkValidity)
        {
            try
            {
                X509CertificateParser parser = new X509CertificateParser();
                X509Certificate cert = parser.ReadCertificate(pem);
                if (checkValidity)
                    cert.CheckValidity();
                if (subjectName != null)
                {
                    if (!cert.SubjectDN.GetValueList(X509Name.CN).Contains(subjectName))
                        throw new Exception("SubjectDN does not match");
                }
                AsymmetricKeyParameter pkey = cert.GetPublicKey();
                string algoName = signerNameFromParameters(pkey);
                if (algoName != null && algoName.Contains("ECDSA"))
                {
                    sig = PrepareSignature(sig);
                }

                ISigner sgn = SignerUtilities.GetSigner(algoName);
                sgn.Init(false, pkey);
                sgn.BlockUpdate(message, 0, message.Length);
                bool ret = sgn.VerifySignature(sig);
                return ret;
            }
            catch (Exception e)
            {
                return false;
            }
        }

        public static bool VerifyPubKeySignature(byte[] message, byte[] sig, byte[] key, string algoName)
        {
            try
            {
                if (algoName != null && algoName.Contains("ECDSA"))
                {
                    sig = PrepareSignature(sig);
                }

                // CreateKey expects DER-encoded SubjectPublicKeyInfo bytes.
                AsymmetricKeyParameter pkey = PublicKeyFactory.CreateKey(key);
                ISigner sgn = SignerUtilities.GetSigner(algoName);
                sgn.Init(false, pkey);
                sgn.BlockUpdate(message, 0, message.Length);
                bool ret = sgn.VerifySignature(sig);
                return ret;
            }
            catch (Exception e)
            {
                return false;
            }
        }

        /// <summary>
        /// Picks the digest from the EC field size: 256, 384 and 521 bits give SHA-256, SHA-384 and
        /// SHA-512 with ECDSA. Non-EC keys and other sizes throw NotImplementedException, which
        /// VerifyPemSignature turns into false.
        /// </summary>
        private static string signerNameFromParameters(ICipherParameters param)
        {
            if (param is ECKeyParameters eck)
            {
                int size = eck.Parameters.Curve.FieldSize;
                if (size == 256)
                    return "SHA-256/ECDSA";
                else if (size == 384)
                    return "SHA-384/ECDSA";
                else if (size == 521)
                    return "SHA-512/ECDSA";
            }
            throw new NotImplementedException();
        }

        /// <summary>
        /// Splits R||S into two equal halves and encodes them as SEQUENCE { INTEGER r, INTEGER s }.
        /// BigInteger(byte[]) reads two's complement, so a half with its top bit set gets a zero
        /// byte in front. For a 132-byte signature, r is bytes 0 to 65, and if byte 0 is 0x81, r
        /// becomes 67 bytes starting 0x00 0x81.
        /// </summary>
        private static byte[] PrepareSignature(byte[] plainSig)
        {
            int rPrepPlus = plainSig[0] >> 7;
            int sPrepPlus = plainSig[plainSig.Length / 2] >> 7;
            byte[] r = new byte[plainSig.Length / 2 + rPrepPlus];
            byte[] s = new byte[plainSig.Length / 2 + sPrepPlus];
            Array.Copy(plainSig, 0, r, rPrepPlus, plainSig.Length / 2);
            Array.Copy(plainSig, plainSig.Length / 2, s, sPrepPlus, plainSig.Length / 2);

            return new DerSequence(new Asn1Encodable[] {
                new DerInteger(new BigInteger(r)),
                new DerInteger(new BigInteger(s))
            }).GetDerEncoded();
        }
    }
}
