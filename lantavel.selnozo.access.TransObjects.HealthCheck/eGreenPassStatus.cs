using System;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// Result of the on-site health pass check stored with a scan. Bits 4, 16 and 32 are read as
    /// full, API-failure and partial override (TransObjects Util.GetGreenPassResultString).
    /// </summary>
    [Flags]
    public enum eGreenPassStatus : Int32
    {
        unset = 0,
        OnSiteGreenPassed = 1,
        Success = 2,
        NotOK = 8
    }
}
