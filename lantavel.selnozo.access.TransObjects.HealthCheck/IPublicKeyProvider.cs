using System.Collections.Generic;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// Supplies the issuers' public keys to the barcode parsers.
    /// </summary>
    public interface IPublicKeyProvider
    {
        PublicKeyData GetMatchingPublicKey(eGreenPassIssuer issuer, string keyID);
        List<PublicKeyData> GetAllPublicKeys(eGreenPassIssuer issuer);
    }
}
