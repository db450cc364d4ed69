using System;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// Issuer of a health pass. Combined as a bit set (allowed issuers); member names are also used
    /// as directory names for stored keys.
    /// </summary>
    [Flags]
    public enum eGreenPassIssuer : Int32
    {
        Unset = 0,
        LifeBrain = 1,
        RockDoc = 2,
        BaerCode = 4,
        EUDGC = 8,
        CHLight = 16
    }
}
