/*
 * Declares the device settings as read/write properties: server connection, scan behaviour,
 * timings, display options, credentials and update reminders. Every member has both a getter and a
 * setter. Several types come from the TransObjects namespaces, such as the TransDef enums and
 * ClientSession.eSyncMode.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.selnozo.access.TransObjects;
using lantavel.selnozo.access.TransObjects.HealthCheck;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// The stored configuration of the device as the services read and write it.
    /// </summary>
    public interface IClientSettings
    {
        TransDef.eScanMode ScanMode { get; set; }
        TransDef.eLanguage Language { get; set; }
        string ServerURL { get; set; }
        string LastServerURL { get; set; }
        string EventRestriction { get; set; }
        int TerminalNr { get; set; }
        int LastTerminalNr { get; set; }
        bool AutoLoginEnabled { get; set; }
        DateTime? ConfigurationValid { get; set; }
        DateTime? LastEventsSyncUTC { get; set; }
        int SyncInterval_s { get; set; }
        ClientSession.eSyncMode syncMode { get; set; }
        bool acousticResponse { get; set; }
        SymbologyInfo[] SymbologyInfos { get; set; }
        bool areaSwitchable { get; set; }
        bool areaSwitchPerDoubleclick { get; set; }
        bool flickerResponse { get; set; }
        bool disableOtherSymbologies { get; set; }
        int ResultFadeout_s { get; set; }
        int ScanResultsDisplayTime_s { get; set; }
        string DatabasePath { get; set; }
        int CurrentAreaChange { get; set; }
        int DoubleScanTrapTime_s { get; set; }
        int DoubleScanWarningTimeout_s { get; set; }
        int ScanCommitTimeout_s { get; set; }
        int FlickerDuration_ms { get; set; }
        int ConnectionCheckerTimeout_ms { get; set; }
        Credential[] Credentials { get; set; }
        bool UseMobilePrinter { get; set; }
        TransDef.eEntryStatsVisibility EntryStatsVisibility { get; set; }
        TransDef.eInfoModeAllowance InfoModeALlowance { get; set; }
        /// <summary>
        /// Held as an int, so leading zeros are not kept: a PIN entered as 0123 is stored and
        /// compared as 123.
        /// </summary>
        int SettingsPIN { get; set; }
        bool InfoModeActive { get; set; }
        bool CheckOutActive { get; set; }
        /// <summary>
        /// Not nullable, while SyravioConfigReaderService.GetClientKey returns long?, so a
        /// migration has to choose a value for the null case before assigning it here.
        /// </summary>
        long ClientKey { get; set; }
        TransDef.eScanEngine ScanEngine { get; set; }
        /// <summary>
        /// This and DisableHIDSwitch are typed int, not bool, unlike switches such as EnergySaving,
        /// so any integer can be stored in them.
        /// </summary>
        int HIDModeAsDefault { get; set; }
        int DisableHIDSwitch { get; set; }
        bool EnergySaving { get; set; }
        bool IsRotatedActivated { get; set; }
        Credential UserCredentials { get; set; }
        SoftButtonStatus SoftButtonStatus { get; set; }
        bool SaveUserCredentials { get; set; }
        bool IsShowIntroActive { get; set; }
        int TerminalFlags { get; set; }
        GreenPassDetails DomainGreenPassDetails { get; set; }
        int DomainGreenPassSettings { get; set; }
        string SelectedSupport { get; set; }
        /// <summary>
        /// Not nullable, unlike ConfigurationValid and LastEventsSyncUTC, so a "never dismissed"
        /// state has to be some DateTime value such as default(DateTime).
        /// </summary>
        DateTime ClientUpdateNotificationDismissedUTC { get; set; }
        int UpdateReminderSkipDisplayHours { get; set; }
        string CountingBarcode { get; set; }
    }
}
