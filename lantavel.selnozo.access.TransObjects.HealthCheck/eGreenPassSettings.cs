/*
 * Defines the health pass settings bit set and maps its five per-issuer bits onto the
 * eGreenPassIssuer bit set; the two enums give each issuer a different bit value, so the mapping
 * tests each bit in turn rather than casting one value to the other.
 */
using System;

namespace lantavel.selnozo.access.TransObjects.HealthCheck
{
    /// <summary>
    /// Health pass settings of an event or ticket, sent as Int32 bit set.
    /// </summary>
    [Flags]
    public enum eGreenPassSettings : Int32
    {
        Unset = 0,
        GreenPass_Required = 1,
        AcknowledgeAllIssuers = 2,
        UseApiFallback = 4,
        IsLifeBrainAllowed = 8,
        IsRocDocApiEnabled = 16,
        IsBaerCodeAllowed = 32,
        ConfirmScan = 64,
        IsEUDGCAllowed = 128,
        IsCHLightAllowed = 256,
        GreenPassScanEnabled = 512,
        GreenPassScanDisabled = 1024,
        OverrideEnabled = 2048,
        ApiFailureOverrideEnabled = 4096,
        MissingTestCriteriaOverrideEnabled = 8192,
        IsErrorOverrideAllowed = 16384,
        UseNoPocData = 32768,
        UseNoTicketData = 65536
    }

    public static class eGreenPassSettingsExtensions
    {
        /// <summary>
        /// Maps the per-issuer bits of the settings to the issuer bit set.
        /// </summary>
        public static eGreenPassIssuer GetAllowedIssuers(this eGreenPassSettings settings)
        {
            // Example: settings 136 (IsLifeBrainAllowed 8 plus IsEUDGCAllowed 128) give LifeBrain
            // 1 plus EUDGC 8, i.e. issuers 9; settings with none of the five bits, Unset included,
            // give Unset. No other bit, AcknowledgeAllIssuers included, is read here.
            eGreenPassIssuer ret = eGreenPassIssuer.Unset;
            if ((settings & eGreenPassSettings.IsLifeBrainAllowed) != 0)
                ret |= eGreenPassIssuer.LifeBrain;
            if ((settings & eGreenPassSettings.IsRocDocApiEnabled) != 0)
                ret |= eGreenPassIssuer.RockDoc;
            if ((settings & eGreenPassSettings.IsBaerCodeAllowed) != 0)
                ret |= eGreenPassIssuer.BaerCode;
            if ((settings & eGreenPassSettings.IsEUDGCAllowed) != 0)
                ret |= eGreenPassIssuer.EUDGC;
            if ((settings & eGreenPassSettings.IsCHLightAllowed) != 0)
                ret |= eGreenPassIssuer.CHLight;
            return ret;
        }
    }
}
