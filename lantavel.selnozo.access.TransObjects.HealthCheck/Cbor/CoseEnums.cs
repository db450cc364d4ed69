namespace lantavel.selnozo.access.TransObjects.HealthCheck.Cbor
{
    /// <summary>
    /// CBOR tags of COSE/CWT structures (RFC 9052, RFC 8392).
    /// </summary>
    public enum eCOSEType
    {
        COSE_Sign1 = 18,
        CWT = 61
    }

    /// <summary>
    /// COSE header parameter labels.
    /// </summary>
    public enum eHeaderParam
    {
        ALG = 1,
        KID = 4
    }

    /// <summary>
    /// CWT claim keys.
    /// </summary>
    public enum eCWTHeaderParam
    {
        ISS = 1,
        EXP = 4,
        IAT = 6
    }

    /// <summary>
    /// Keys inside the health certificate claim (-260 for the EU certificate).
    /// </summary>
    public enum eHCertType
    {
        eu_dgc_v1 = 1
    }

    /// <summary>
    /// COSE algorithm identifiers.
    /// </summary>
    public enum eAlgorithms
    {
        ECDSA_256 = -7,
        ECDSA_384 = -35,
        ECDSA_512 = -36,
        RSASSA_PSS_256 = -37,
        RSASSA_PSS_384 = -38,
        RSASSA_PSS_512 = -39
    }
}
