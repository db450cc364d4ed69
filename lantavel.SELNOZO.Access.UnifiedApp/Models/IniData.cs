/*
 * Holds the client's persisted settings as plain get/set properties behind IClientSettings, with
 * their starting values given by initializers. The green-pass details are the exception: they live
 * only as a serialized string, and a wrapping property parses that string on each read and
 * serializes on each write. Nothing here checks ranges or ties one field to another.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Constants;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using lantavel.selnozo.access.TransObjects.HealthCheck;
using static lantavel.selnozo.access.TransObjects.TransDef;
using System;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// Stored configuration of the device. The initial values below apply when a stored file leaves
    /// a field out.
    /// </summary>
    public class IniData : IClientSettings
    {
        /// <summary>
        /// Without an initializer this holds the enum's zero value. The same applies to every
        /// member below that has no initializer: numbers start at 0, booleans at false and
        /// references at null.
        /// </summary>
        public eScanMode ScanMode { get; set; }
        public eLanguage Language { get; set; } = eLanguage.en;
        public string UserName { get; set; } = "";
        public string ServerURL { get; set; } = "";
        public string LastServerURL { get; set; } = "";
        public string EventRestriction { get; set; } = "";
        public int TerminalNr { get; set; }
        /// <summary>
        /// Set explicitly to 0, which is also the value TerminalNr gets without an initializer.
        /// </summary>
        public int LastTerminalNr { get; set; } = 0;
        public bool AutoLoginEnabled { get; set; } = false;
        /// <summary>
        /// Null means no date has been set, and both nullable dates start that way.
        /// </summary>
        public DateTime? ConfigurationValid { get; set; } = null;
        public DateTime? LastEventsSyncUTC { get; set; } = null;
        public int SyncInterval_s { get; set; } = 10;
        public eSyncMode syncMode { get; set; } = eSyncMode.auto;
        public bool acousticResponse { get; set; } = true;
        /// <summary>
        /// Default symbologies and credentials come from the services each time an instance is
        /// created.
        /// </summary>
        public SymbologyInfo[] SymbologyInfos { get; set; } = SymbologyService.GetDefault();

        public bool areaSwitchable { get; set; }
        public bool areaSwitchPerDoubleclick { get; set; }
        public bool flickerResponse { get; set; }
        public bool disableOtherSymbologies { get; set; }
        public int ResultFadeout_s { get; set; }
        public int ScanResultsDisplayTime_s { get; set; }

        /// <summary>
        /// This is a verbatim string, so the backslash is a literal character of the path.
        /// </summary>
        public string DatabasePath { get; set; } = @"\evacDB130000.sdf";

        public int CurrentAreaChange { get; set; } = -1;

        public int DoubleScanTrapTime_s { get; set; } = 2;
        public int DoubleScanWarningTimeout_s { get; set; } = 10;
        /// <summary>
        /// The starting value comes from ConfigConstants, so changing that constant changes the
        /// default for every new instance.
        /// </summary>
        public int ScanCommitTimeout_s { get; set; } = ConfigConstants.SCANCOMMITTIMEOUT_S;
        public int FlickerDuration_ms { get; set; } = 100;
        public int ConnectionCheckerTimeout_ms { get; set; } = 1000;

        public Credential[] Credentials { get; set; } = CredentialService.GetDefaultCredentials();
        public bool UseMobilePrinter { get; set; }
        public eEntryStatsVisibility EntryStatsVisibility { get; set; }
        public eInfoModeAllowance InfoModeALlowance { get; set; }
        public int SettingsPIN { get; set; }
        public bool FirstStartUp { get; set; } = true;
        public int syncDLRecords { get; set; } = 5000;
        public bool fullScreen { get; set; } = true;
        public bool InfoModeActive { get; set; }
        public bool CheckOutActive { get; set; }
        public int MultiPermissionSeatCount { get; set; } = 5;
        public eMC75A6RFID MC75A6RFID { get; set; }
        public long ClientKey { get; set; }
        public string PublicKeyB64 { get; set; } = "";
        public bool AdditionalDataSupported { get; set; }
        public eScanEngine ScanEngine { get; set; }
        public int HIDModeAsDefault { get; set; }
        public int DisableHIDSwitch { get; set; }
        public bool EnergySaving { get; set; }
        public bool IsRotatedActivated { get; set; }
        public string LastPrinterComPort { get; set; } = "";
        /// <summary>
        /// Nullable, so null can be stored as a third state apart from true and false.
        /// </summary>
        public bool? IsHardwareScannerAvailable { get; set; }
        public Credential UserCredentials { get; set; }
        public Credential LastUserCredentials { get; set; }
        /// <summary>
        /// Each instance gets its own new SoftButtonStatus object.
        /// </summary>
        public SoftButtonStatus SoftButtonStatus { get; set; } = new SoftButtonStatus();
        public bool SaveUserCredentials { get; set; }
        public bool CheckedForSyravioConfig { get; set; }
        public bool SyravioConfigMigrated { get; set; }
        public bool MobileClientConfigMigrated { get; set; }
        public bool IsShowIntroActive { get; set; } = true;
        public int TerminalFlags { get; set; }
        /// <summary>
        /// Backed only by DomainGreenPassDetailsString. Every get parses the string again into a
        /// new object, so changes to that object are lost unless it is assigned back.
        /// </summary>
        public GreenPassDetails DomainGreenPassDetails
        {
            get
            {
                // DomainGreenPassDetailsString has no initializer, so until it is set this passes
                // null to FromString.
                return GreenPassDetails.FromString(DomainGreenPassDetailsString);
            }
            set
            {
                // Assigning null stores an empty string, not null.
                if (value == null)
                {
                    DomainGreenPassDetailsString = "";
                    // The return keeps the null value from reaching SerializeToString.
                    return;
                }
                // Each write replaces the whole stored string; nothing is merged with the earlier
                // details.
                DomainGreenPassDetailsString = value.SerializeToString();
            }
        }
        /// <summary>
        /// This string is the persisted form of the property above. Keep the two in step.
        /// </summary>
        public string DomainGreenPassDetailsString { get; set; }
        /// <summary>
        /// Stored as a plain int, which is 0 when no value is set.
        /// </summary>
        public int DomainGreenPassSettings { get; set; }
        public string SelectedSupport { get; set; } = "xx";
        /// <summary>
        /// Not nullable, so an unset value is DateTime.MinValue rather than null.
        /// </summary>
        public DateTime ClientUpdateNotificationDismissedUTC { get; set; }
        public int UpdateReminderSkipDisplayHours { get; set; } = 8;
        public string CountingBarcode { get; set; } = "";
    }
}
