/*
 * Base for the barcode parsers: each subclass supplies the format-specific parse, signature check
 * and capability flags, and ParseBarcode runs them in a fixed order on the raw string stored at
 * construction. Parsing comes first. Only afterwards, if checking was requested and the parsed
 * data supports it, is a key fetched from the provider, tested against its restriction and passed
 * to VerifySignature. IsOfType reuses the same parse as a format test.
 */
using lantavel.selnozo.access.TransObjects.HealthCheck.Cbor;
using System;
using BigInteger = System.Numerics.BigInteger;
namespace lantavel.selnozo.access.TransObjects.HealthCheck.Barcodes
{
    internal abstract class BarcodeBase
    {
        protected string _RawString;
        protected IPublicKeyProvider _PubKeyProvider;

        internal abstract BarcodeBase CreateNewInstance(string inStr);
        internal abstract bool HasFixedPublicKey();
        internal abstract bool SupportsAPICall();
        internal abstract void CallAPI(GreenPassData data, int timeout_ms);
        protected internal abstract GreenPassData ParseBarcodeInternal(string inStr);
        protected abstract bool VerifySignature(GreenPassData data, PublicKeyData pubKey, System.Diagnostics.Stopwatch sw);

        /// <summary>
        /// Ctor for parser instance.
        /// </summary>
        /// <param name="inStr">Raw string data for the parser</param>
        protected internal BarcodeBase(string inStr)
        {
            _RawString = inStr;
        }
        protected internal BarcodeBase(string inStr, IPublicKeyProvider publicKeyProvider)
        {
            _RawString = inStr;
            _PubKeyProvider = publicKeyProvider;
        }
        internal void SetPublicKeyProvider(IPublicKeyProvider publicKeyProvider)
        {
            _PubKeyProvider = publicKeyProvider;
        }

        /// <summary>
        /// Returns a Gree Pass Data Object containing source signature validation.
        /// </summary>
        internal GreenPassData ParseBarcode(bool checkSignatureIfSupported, System.Diagnostics.Stopwatch sw)
        {
            GreenPassData ret = null;
            ret = ParseBarcodeInternal(_RawString);
            // When checking is off or unsupported, SignedProof keeps whatever the parse left in
            // it.
            if (checkSignatureIfSupported)
            {
                if (ret.SupportsSignatureValidation)
                {
                    PublicKeyData pubKeyData = null;
                    try
                    {
                        // Parsers with a fixed key skip the provider and the restriction check,
                        // and VerifySignature then receives null as the key.
                        if (!HasFixedPublicKey())
                        {
                            // important: do not call API for signature check!
                            if (_PubKeyProvider == null)
                                throw new System.ApplicationException("Please provide a public key provider");

                            pubKeyData = _PubKeyProvider.GetMatchingPublicKey(ret.Issuer, ret.PublicKeyID);
                            if (pubKeyData == null)
                                throw new PublicKeyNotFoundException();
                            if (!VerifyPubKeyRestriction(pubKeyData, ret.TypeOfProof))
                                throw new PublicKeyRestrictionException();
                        }

                        ret.SignedProof = VerifySignature(ret, pubKeyData, sw);
                    }
                    catch (PublicKeyException e)
                    {
                        ret.SignedProof = false;
                    }
                }
            }
            ret.SupportsAPICall = SupportsAPICall();
            return ret;
        }

        /// <summary>
        /// An Unset restriction allows any proof type, and Unknown_Or_Implicit allows only
        /// antibody, antigen and PCR tests. Any other restriction must equal the proof type
        /// exactly, so a PCR_Test key rejects a Vaccination proof.
        /// </summary>
        protected virtual bool VerifyPubKeyRestriction(PublicKeyData pubKey, eGreenPassTypeOfProof typeOfProof)
        {
            switch (pubKey.Restriction)
            {
                case eGreenPassTypeOfProof.Unset:
                    return true;
                case eGreenPassTypeOfProof.Unknown_Or_Implicit:
                    if (typeOfProof == eGreenPassTypeOfProof.Antibody_Test || typeOfProof == eGreenPassTypeOfProof.Antigen_Test || typeOfProof == eGreenPassTypeOfProof.PCR_Test)
                        return true;
                    break;
                default:
                    return (pubKey.Restriction == typeOfProof);
            }
            return false;
        }

        /// <summary>
        /// Format test used by BarcodeFactory, where any exception or a null result means "not this
        /// type". It runs the full ParseBarcodeInternal, so it costs as much as a real parse and
        /// needs a working provider for types that decrypt.
        /// </summary>
        internal bool IsOfType(string inStr)
        {
            try
            {
                if (ParseBarcodeInternal(inStr) == null)
                    return false;
                else
                    return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }
}
