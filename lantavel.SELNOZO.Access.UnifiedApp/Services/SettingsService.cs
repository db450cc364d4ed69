/*
 * Serves as the app's single access point for terminal settings. It reads and writes the
 * configuration that IniDataService holds, and it reads session state from SessionService. Static
 * and instance properties both read that configuration through the singletons, so every reader
 * sees the same data, and most setters save right after they write. After an online logon,
 * RefreshConfig copies the server's terminal configuration into it, saves it with credentials,
 * then reconfigures the hardware scanner and the NFC reader from the updated values.
 * GetClientSettings builds the ClientSettings used to connect: it takes the server URI and
 * terminal number, falling back to the last known values when auto login is on, and it creates a
 * client key the first time.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using lantavel.selnozo.access.TransObjects;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Constants;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using Xamarin.Essentials;
using Xamarin.Forms;
using TransDef = lantavel.selnozo.access.TransObjects.TransDef;
using HealthCheck = lantavel.selnozo.access.TransObjects.HealthCheck;
using eTerminalConfigFlags = lantavel.selnozo.access.TransObjects.TransDef.eTerminalConfigFlags;
using IConfiguration = lantavel.SELNOZO.Access.UnifiedApp.Abstractions.IClientSettings;
using Credential = lantavel.SELNOZO.Access.UnifiedApp.Models.Credential;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    /// <summary>
    /// Static members get the shared instance through Singleton&lt;SettingsService&gt;.Instance, so
    /// the static and instance properties read the same configuration object.
    /// </summary>
    public sealed class SettingsService : Singleton<SettingsService>
    {
        /// <summary>
        /// Held only in memory: unlike the other soft-button settings, it is never written to
        /// Config or saved.
        /// </summary>
        private bool _isSoftButtonMovable;
        private ClientSession _session => Singleton<SessionService>.Instance.Session;
        /// <summary>
        /// Read again from IniDataService on every access, so a replaced Data object is seen at
        /// once; nothing is cached here.
        /// </summary>
        internal IConfiguration Config => Singleton<IniDataService>.Instance.Data;
        internal ClientSettings SessionClientSettings => Singleton<SessionService>.Instance.Session.ClientSettings;
        internal bool AutoLoginEnabled => Config.AutoLoginEnabled;

        /// <summary>
        /// The stored value is a plain int and is cast to the flags enum here, so HasFlag and the
        /// bit tests below work on whatever bits the server sent in terminalConfig.Flags.
        /// </summary>
        internal eTerminalConfigFlags TerminalConfigFlags => (eTerminalConfigFlags) Config.TerminalFlags;
        
        /// <summary>
        /// Switching is allowed only when the terminal configuration permits it and the session's
        /// rights also permit it; either one false blocks it.
        /// </summary>
        internal static bool CanSwitchArea
        {
            get
            {
                return Singleton<SettingsService>.Instance.Config.areaSwitchable &&
                       Singleton<SessionService>.Instance.Session.AreasSwitchablePerRight;
            }
        }

        /// <summary>
        /// Every allowance except scanModeOnly counts as enabled, so both scanModeAndInfoMode and
        /// infoModeOnly return true.
        /// </summary>
        internal static bool IsInfoModeEnabled => Singleton<SettingsService>.Instance.Config.InfoModeALlowance != TransDef.eInfoModeAllowance.scanModeOnly;

        /// <summary>
        /// A stored PIN of zero means no PIN is enrolled.
        /// </summary>
        internal static bool PinEnrolled => Singleton<SettingsService>.Instance.Config.SettingsPIN != 0;

        internal static bool IsStatisticVisible
        {
            get
            {
                // Each statistic is a bit in EntryStatsVisibility, tested by masking and comparing
                // the result to zero.
                var isTotalsVisible = ((int)Singleton<SettingsService>.Instance.Config.EntryStatsVisibility & (int)TransDef.eEntryStatsVisibility.Totals);
                var isPercentVisible = ((int)Singleton<SettingsService>.Instance.Config.EntryStatsVisibility & (int)TransDef.eEntryStatsVisibility.PercentageOnly);
                // True when at least one of the two bits is set, and false only when both Totals
                // and PercentageOnly are clear.
                return !isPercentVisible.Equals(0) || !isTotalsVisible.Equals(0);
            }
        }

        internal static bool IsPercentageStatVisible => ((int)Singleton<SettingsService>.Instance.Config.EntryStatsVisibility & (int)TransDef.eEntryStatsVisibility.PercentageOnly) > 0;

        internal static bool IsTotalsStatVisible => ((int)Singleton<SettingsService>.Instance.Config.EntryStatsVisibility & (int)TransDef.eEntryStatsVisibility.Totals) > 0;

        internal static TransDef.eLanguage Language => Singleton<SettingsService>.Instance.Config.Language;

        internal static bool IsBackButtonSpecialHandled
        {
            get
            {
                // The getter ignores configuration and always returns true.
                return true;
            }
        }

        internal static bool IsHIDModeDefault => Convert.ToBoolean(Singleton<SettingsService>.Instance.Config.HIDModeAsDefault);

        internal static bool IsHIDSwitchDisabled => Convert.ToBoolean(Singleton<SettingsService>.Instance.Config.DisableHIDSwitch);

        /// <summary>
        /// The domain green pass settings are stored as an int by LoadDataFromOnlineConfig and cast
        /// back to the enum here.
        /// </summary>
        internal static HealthCheck.eGreenPassSettings DomainGreenPassSettings => 
            (HealthCheck.eGreenPassSettings) Singleton<SettingsService>.Instance.Config.DomainGreenPassSettings;

        internal static HealthCheck.GreenPassDetails DomainGreenPassDetails => Singleton<SettingsService>.Instance.Config.DomainGreenPassDetails;
        internal bool FlickerResponse => Config.flickerResponse;
        internal int FlickerDuration_ms => Config.FlickerDuration_ms;
        internal int ScanResultFadeOut_s => Config.ResultFadeout_s;
        internal ClientSession.eSyncMode SyncMode => Config.syncMode;
        internal int SyncInterval_s => Config.SyncInterval_s;
        internal int TerminalNr => Config.TerminalNr;
        internal static int ScanCommitTimeout_s => Singleton<SettingsService>.Instance.Config.ScanCommitTimeout_s;
        internal int DoubleScanTrapTime_s => Config.DoubleScanTrapTime_s;
        internal bool AcousticResponse => Config.acousticResponse;
        internal int DoubleScanWarningTimeout_s => Config.DoubleScanWarningTimeout_s;

        /// <summary>
        /// A hardware scanner counts as available whenever SessionService holds a scanner instance.
        /// </summary>
        internal bool IsHardwareScannerAvailable => SessionService.Scanner != null;

        /// <summary>
        /// Static helper for testing any single terminal flag against the current configuration.
        /// </summary>
        internal static bool TerminalConfigHasFlag(eTerminalConfigFlags flag)
        {
            return Singleton<SettingsService>.Instance.TerminalConfigFlags.HasFlag(flag);
        }

        internal static bool IsGreenPassValidateInstantly
        {
            get
            {
                return Singleton<SettingsService>.Instance.TerminalConfigFlags.HasFlag(eTerminalConfigFlags.CheckGreenPassInstantly);
            }
        }

        internal static bool IsPersoValidateInstantly
        {
            get
            {
                return Singleton<SettingsService>.Instance.TerminalConfigFlags.HasFlag(
                    eTerminalConfigFlags.ValidateCheckinInstantly);
            }
        }

        internal static bool IsCountingModeEnabled
        {
            get
            {
                return Singleton<SettingsService>.Instance.TerminalConfigFlags.HasFlag(
                    eTerminalConfigFlags.CountingModeEnabled);
            }
        }

        /// <summary>
        /// Counting mode needs both the terminal flag and a non-empty counting barcode; with the
        /// flag set and no barcode it stays ineligible.
        /// </summary>
        internal static bool IsCountingModeEligible
        {
            get { return IsCountingModeEnabled && !string.IsNullOrEmpty(Singleton<SettingsService>.Instance.Config.CountingBarcode); }
        }


        internal static string CountingBarcode
        {
            get { return Singleton<SettingsService>.Instance.Config.CountingBarcode; }
        }

        /// <summary>
        /// Builds a new list on each call: GreenPass first if CheckGreenPassInstantly is set, then
        /// Personalization if ValidateCheckinInstantly is set. With neither flag set it returns an
        /// empty list.
        /// </summary>
        internal static IList<BarcodeType> ValidateInstantlyList
        {
            get
            {
                var enumerableList = new List<BarcodeType>();
                if (Singleton<SettingsService>.Instance.TerminalConfigFlags.HasFlag(eTerminalConfigFlags.CheckGreenPassInstantly))
                {
                    enumerableList.Add(BarcodeType.GreenPass);
                }

                if (Singleton<SettingsService>.Instance.TerminalConfigFlags.HasFlag(eTerminalConfigFlags.ValidateCheckinInstantly))
                {
                    enumerableList.Add(BarcodeType.Personalization);
                }

                return enumerableList;
            }
        }

        /// <summary>
        /// Holds at most GreenPass, which is present only when AutoCommitValidGreenPass is set. A
        /// new list is built on each read.
        /// </summary>
        internal static IList<BarcodeType> AutoCommitList
        {
            get
            {
                var enumerableList = new List<BarcodeType>();
                if (Singleton<SettingsService>.Instance.TerminalConfigFlags.HasFlag(eTerminalConfigFlags.AutoCommitValidGreenPass))
                {
                    enumerableList.Add(BarcodeType.GreenPass);
                }

                return enumerableList;
            }
        }

        internal static bool IsInfoModeActive
        {
            get { return Singleton<SettingsService>.Instance.Config.InfoModeActive; }
            set
            {
                // The setter cannot turn info mode off while the allowance is infoModeOnly. It is then
                // forced back to true before saving.
                Singleton<SettingsService>.Instance.Config.InfoModeActive = value ||
                                                                            Singleton<SettingsService>.Instance.Config
                                                                                .InfoModeALlowance ==
                                                                            TransDef.eInfoModeAllowance.infoModeOnly;
                // Saves through the instance so the forced value is written at once.
                Singleton<SettingsService>.Instance.SaveConfig();
            }
        }

        /// <summary>
        /// The stored flag can be true only when CanSwitchArea also holds; setting true without
        /// switch rights stores false.
        /// </summary>
        internal static bool IsCheckOutActive
        {
            get { return Singleton<SettingsService>.Instance.Config.CheckOutActive; }
            set
            {
                Singleton<SettingsService>.Instance.Config.CheckOutActive = value && CanSwitchArea;
                Singleton<SettingsService>.Instance.SaveConfig();
            }
        }

        /// <summary>
        /// Setting it saves the configuration right away, so each area change is persisted.
        /// </summary>
        internal static int CurrentAreaChange
        {
            get { return Singleton<SettingsService>.Instance.Config.CurrentAreaChange;}
            set
            {
                Singleton<SettingsService>.Instance.Config.CurrentAreaChange = value;
                Singleton<SettingsService>.Instance.SaveConfig();
            }
        }

        /// <summary>
        /// A stored display time of zero means none was set, and the fade-out time is used instead.
        /// For example, with ScanResultsDisplayTime_s 0 and ResultFadeout_s 5 the getter returns 5;
        /// with 3 it returns 3.
        /// </summary>
        internal int ScanResultDisplayTime
        {
            get
            {
                return Config.ScanResultsDisplayTime_s == 0 ? Config.ResultFadeout_s : Config.ScanResultsDisplayTime_s;
            }
            set
            {
                Config.ScanResultsDisplayTime_s = value;
                Singleton<IniDataService>.Instance.SaveConfig();
            }
        }

        /// <summary>
        /// Reading this property also sets KeepScreenOn to the opposite of EnergySaving, so the
        /// screen stays on only while energy saving is off.
        /// </summary>
        internal bool IsEnergySavingActive
        {
            get
            {
                Xamarin.Essentials.DeviceDisplay.KeepScreenOn = !Config.EnergySaving;
                return Config.EnergySaving;
            }
            set
            {
                Config.EnergySaving = value;
                this.SaveConfig();
            }
        }

        internal string SelectedSupport
        {
            get => Config.SelectedSupport;
            set
            {
                Config.SelectedSupport = value;
                Singleton<IniDataService>.Instance.SaveConfig();
            }
        }

        /// <summary>
        /// Visibility is stored inside the SoftButtonStatus object, so this setter changes that
        /// object in place and saves the whole configuration.
        /// </summary>
        internal bool ShouldShowSoftButton { get => Config.SoftButtonStatus.Visibility; set
            {
                Config.SoftButtonStatus.Visibility = value;
                Singleton<IniDataService>.Instance.SaveConfig();
            }
        }

        internal bool IsSoftButtonMovable { get => _isSoftButtonMovable; set => _isSoftButtonMovable = value; }

        internal SoftButtonStatus SoftButtonStatus
        {
            get => Config.SoftButtonStatus; 
            set
            {
                Config.SoftButtonStatus = value;
                Singleton<IniDataService>.Instance.SaveConfig();
            }
        }
        /// <summary>
        /// Like the other persisted UI settings, each write is saved at once through
        /// IniDataService.
        /// </summary>
        internal bool IsRotatedActivated { get => Config.IsRotatedActivated; 
            set
            {
                Config.IsRotatedActivated = value;
                Singleton<IniDataService>.Instance.SaveConfig();
            }
        }

        internal bool ShouldLoadShowIntro
        {
            get => Config.IsShowIntroActive;
            set
            {
                Config.IsShowIntroActive = value;
                Singleton<IniDataService>.Instance.SaveConfig();
            }
        }

        /// <summary>
        /// Nullable, so a null value can mark that no events sync is stored.
        /// </summary>
        internal DateTime? LastEventsSyncUTC
        {
            get => Config.LastEventsSyncUTC;
            set
            {
                Config.LastEventsSyncUTC = value;
                Singleton<IniDataService>.Instance.SaveConfig();
            }
        }

        internal DateTime ClientUpdateDismissedUTC
        {
            get => Config.ClientUpdateNotificationDismissedUTC;
            set 
            {
                Config.ClientUpdateNotificationDismissedUTC = value;
                Singleton<IniDataService>.Instance.SaveConfig();
            }
        }

        /// <summary>
        /// Asks DevicePermissionService each time with false as the argument; the result is not
        /// stored.
        /// </summary>
        internal bool ShouldLoadPermissionPage => DevicePermissionService.NeedsToLoadPermissionPage(false);


        /// <summary>
        /// Unlike most setters here, this one does not call SaveConfig, so the new value stays in
        /// memory until some other call saves the configuration.
        /// </summary>
        internal string EventRestriction
        {
            get => Config.EventRestriction;
            set => Config.EventRestriction = value;
        }

        /// <summary>
        /// Builds the logon welcome text from the session's bytes. It returns an empty string if
        /// the session is not initialized, if the bytes are null or shorter than 3, or if the text
        /// is blank.
        /// </summary>
        internal string WelcomeMessage
        {
            get
            {
                try
                {
                    if (!_session.IsInitialized)
                    {
                        return "";
                    }
                    var welcomeBytes = _session.LogonResult.WelcomeMessage;
                    // Fewer than 3 bytes leaves nothing to decode once the first two are skipped.
                    if (welcomeBytes == null || (welcomeBytes != null && welcomeBytes.Length < 3))
                    {
                        return "";
                    }
                    // Decodes from offset 2 to the end as UTF-8 and removes NUL characters. For
                    // example, a 5-byte array decodes its last 3 bytes.
                    var welcomeString = System.Text.Encoding.UTF8.GetString(welcomeBytes, 2, welcomeBytes.Length - 2)
                        .Replace("\0", "");
                    if (welcomeString.Trim().Length == 0)
                    {
                        return "";
                    }
                    return welcomeString;
                }catch{}
                // Any exception while reading the session or decoding also ends up returning an
                // empty string.
                return "";
            }
        }

        /// <summary>
        /// Compares case-insensitively by lowercasing the package name before checking for the
        /// substring.
        /// </summary>
        internal bool IsMobileClient => AppInfo.PackageName.ToLower().Contains("mobileclient");

        /// <summary>
        /// Only a Granted status counts; every other permission status returns false.
        /// </summary>
        internal bool HasStoragePersmission
        {
            get
            {
                IDevicePermission storeagePermission = new PermissionStorage();
                if (storeagePermission.CheckPermissionStatus() == Plugin.Permissions.Abstractions.PermissionStatus.Granted)
                {
                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// A new settings object is built on each read from the configured symbology list and the
        /// disable-others switch, so it always mirrors the current configuration.
        /// </summary>
        internal ScannerSymbologySettings CurrentSymbologySetting => 
            new ScannerSymbologySettings()
            {
                Symbologies = Config.SymbologyInfos,
                DisableOthers = Config.disableOtherSymbologies
            };

        /// <summary>
        /// Input that does not parse as an integer is rejected before any comparison. Parsing drops
        /// leading zeros, so "0042" matches a stored PIN of 42.
        /// </summary>
        internal static bool CheckSettingsPin(string pin)
        {
            if (!int.TryParse(pin, out int pinNr))
            {
                return false;
            }
            return pinNr == Singleton<SettingsService>.Instance.Config.SettingsPIN;
        }

        /// <summary>
        /// The password is updated in both the live session settings and the stored configuration,
        /// so the two stay the same, and then the configuration is saved.
        /// </summary>
        internal void UpdatePassword(string password)
        {
            SessionClientSettings.UserCredentials.UpdatePassword(password);
            Config.UserCredentials.UpdatePassword(password);
            Singleton<IniDataService>.Instance.SaveConfig();
        }

        /// <summary>
        /// Maps the configured engine to the app's engine type: Default maps to ZXing, Scandit maps
        /// to Scandit, and any other value gives NotSet.
        /// </summary>
        public ScanEngineType GetSoftwareScanEngineSetting()
        {
            switch (Config.ScanEngine)
            {
                case (TransDef.eScanEngine.Default):
                    return ScanEngineType.ZXing;
                case (TransDef.eScanEngine.Scandit):
                    return ScanEngineType.Scandit;
                default:
                    return ScanEngineType.NotSet;
            }
        }

        /// <summary>
        /// Runtime platforms other than Android and iOS are reported as unknown.
        /// </summary>
        private TransDef.eClientOSType GetEClientOSType()
        {
            switch (Device.RuntimePlatform)
            {
                case Device.Android:
                    return TransDef.eClientOSType.Android;
                case Device.iOS:
                    return TransDef.eClientOSType.iOS;
                default:
                    return TransDef.eClientOSType.unknown;
            }
        }

        /// <summary>
        /// The order matters: the online terminal configuration is copied into Config first, then
        /// persisted with credentials, and only then are the scanner symbologies and NFC reader
        /// applied, because both read the values just loaded.
        /// </summary>
        internal void RefreshConfig()
        {
            Singleton<Logger>.Instance.Info("SettingsService.RefreshConfig - launched");
            LoadDataFromOnlineConfig();
            Singleton<IniDataService>.Instance.PersistConfigWithCredentials();
            SetScannerSymbologies();
            SetNFCReader();
        }

        public void SaveConfig()
        {
            Singleton<IniDataService>.Instance.SaveConfig();
        }

        /// <summary>
        /// Returns null when no configuration is loaded; otherwise it builds a new ClientSettings
        /// from the configuration, device information and constant paths.
        /// </summary>
        internal ClientSettings GetClientSettings()
        {
            if (Config == null)
            {
                return null;
            }
            Singleton<Logger>.Instance.Info("SettingsService.GetClientSettings - launched");
            // GetClientVersion returns 0 if building the version number fails.
            var intClientVersion = GetClientVersion();
            var settings = new ClientSettings
            {
                ClientKind = TransDef.eClientKind.AccessApp,
                Language = Config.Language,
                LocalDBPath = Path.Combine(ConfigConstants.GLOBAL_PATH, ConfigConstants.LOCAL_DB),
                ServerUri = GetUri(),
                SynchronizationMode = Config.syncMode,
                Timeout_ms = ConfigConstants.CLIENTTIMEOUT_MS,
                SyncInterval_s = Config.SyncInterval_s,
                ScanMode = Config.ScanMode,
                ConnectionCheckTimeout_ms = Config.ConnectionCheckerTimeout_ms,
                ClientKey = GetOrWriteClientKey(),
                EntryStatusVisibility = Config.EntryStatsVisibility,
                MediaPath = Path.Combine(ConfigConstants.GLOBAL_PATH, ConfigConstants.MEDIA_PATH),
                PersistorFilePath = Path.Combine(ConfigConstants.GLOBAL_PATH, ConfigConstants.FILE_LOGIN_CONFIG),
                ScanCommitTimeout_s = Config.ScanCommitTimeout_s,
                ClientVersion = intClientVersion,
                ClientOSType = GetEClientOSType(),
                OSDetails = DeviceInfo.VersionString,
                TerminalConfigFlags = (eTerminalConfigFlags) Config.TerminalFlags,
                DeviceID = SessionService.DeviceId.Get(),
                DeviceInfo = string.Format("{0}, {1}, {2}, {3}, {4}", DeviceInfo.Manufacturer,
                    DeviceInfo.Model, DeviceInfo.Name, DeviceInfo.DeviceType, DeviceInfo.Idiom),
                EventUUID = Config.EventRestriction,
                UserCredentials = CredentialService.GetUserCredential(GetTerminal())
            };

            // The KeepScreenOn change is queued to the main thread rather than applied inline, and
            // it may run after settings is returned.
            Device.BeginInvokeOnMainThread(() =>
            {
                Xamarin.Essentials.DeviceDisplay.KeepScreenOn = !Config.EnergySaving;
            });

            return settings;
        }

        /// <summary>
        /// Prefers the configured server URL. When that is empty, it uses the last server URL only
        /// if auto login is enabled. Any exception while building the Uri, for example from a
        /// malformed string, gives null.
        /// </summary>
        private Uri GetUri()
        {
            try
            {
                var gotServerUrl = Config.ServerURL;
                if (!string.IsNullOrEmpty(gotServerUrl))
                {
                    return new Uri(gotServerUrl.FixUrl());
                }
                else
                {
                    if (!AutoLoginEnabled)
                    {
                        return null;
                    }

                    var lastServerUrl = Config.LastServerURL;
                    if (string.IsNullOrEmpty(lastServerUrl))
                    {
                        return null;
                    }
                    return new Uri(lastServerUrl.FixUrl());
                }
            }
            catch { }
            return null;
        }

        /// <summary>
        /// Follows the same fallback as GetUri: a positive configured terminal number wins,
        /// otherwise the last terminal number is used only when auto login is on and it is
        /// positive. In every other case it returns 0.
        /// </summary>
        private int GetTerminal()
        {
            try
            {
                var gotServerTerminalNr = Config.TerminalNr;
                if (gotServerTerminalNr > 0)
                {
                    return gotServerTerminalNr;
                }
                else
                {
                    if (!AutoLoginEnabled)
                    {
                        return 0;
                    }

                    var lastTerminalNr = Config.LastTerminalNr;
                    if (lastTerminalNr <= 0)
                    {
                        return 0;
                    }
                    return lastTerminalNr;
                }
            }
            catch { }
            return 0;
        }

        /// <summary>
        /// Clears the persisted session credentials first, then resets every login-related field in
        /// the configuration and saves once at the end.
        /// </summary>
        internal void DeleteLoginData()
        {
            Singleton<Logger>.Instance.Info("SettingsService.DeleteLoginData - launched");
            Singleton<SessionService>.Instance.Session.DeletePersistedCredentials();

            Config.UserCredentials = null;
            Config.ServerURL = "";
            Config.TerminalNr = 0;
            Config.ConfigurationValid = null;
            Config.EventRestriction = "";
            Config.AutoLoginEnabled = false;
            Config.Credentials = Array.Empty<Credential>();
            Singleton<IniDataService>.Instance.SaveConfig();
        }

        /// <summary>
        /// Returns without changes when the session has no terminal configuration. Otherwise it
        /// overwrites the local settings with the server's values; it does not save, which is left
        /// to the caller, RefreshConfig.
        /// </summary>
        private void LoadDataFromOnlineConfig()
        {
            Singleton<Logger>.Instance.Info($"SettingsService.LoadDataFromOnlineConfig : launched. GotTerminalConfig: {_session.GotTerminalConfig}");
            if (!_session.GotTerminalConfig)
            {
                return;
            }
            var terminalConfig = Singleton<SessionService>.Instance.Session.OnlineLogonTerminalConfig;
            // The database path is deserialized up front so an empty result can be detected below
            // and the current path kept.
            var tempDbPath = ClientSession.DeSerializeString(terminalConfig.DatabasePath);
            Config.Language = terminalConfig.Language;
            Config.acousticResponse = Convert.ToBoolean(terminalConfig.AcousticResponse);
            Config.areaSwitchable = Convert.ToBoolean(terminalConfig.AreaSwitchable);
            Config.areaSwitchPerDoubleclick = Convert.ToBoolean(terminalConfig.AreaSwitchablePerDoubleclick);
            Config.AutoLoginEnabled = Convert.ToBoolean(terminalConfig.AutoLogin);
            Config.disableOtherSymbologies = Convert.ToBoolean(terminalConfig.DisableAllOtherSymbologies);
            Config.DoubleScanTrapTime_s = terminalConfig.DoubleScanTrapTime_s;
            Config.flickerResponse = Convert.ToBoolean(terminalConfig.VisibleFeedbackBoost);
            // The server sends seconds and the configuration stores milliseconds, so 5 becomes
            // 5000.
            Config.ConnectionCheckerTimeout_ms = terminalConfig.ConnectionCheckerTimeout_s * 1000;
            Config.ScanMode = terminalConfig.ScanMode;
            Config.EntryStatsVisibility = terminalConfig.EntryStatsVisibility;
            Config.syncMode = terminalConfig.Syncmode;
            Config.FlickerDuration_ms = terminalConfig.FlickerDuration_ms;
            Config.UseMobilePrinter = Convert.ToBoolean(terminalConfig.UseMobilePrinter);
            Config.InfoModeALlowance = terminalConfig.InfoModeAllowance;
            Config.DoubleScanWarningTimeout_s = terminalConfig.DoubleScanWarningTimeout_s;
            Config.ResultFadeout_s = terminalConfig.ResultFadeout_s;
            Config.ScanCommitTimeout_s = terminalConfig.ScanCommitTimeout_s;
            Config.SettingsPIN = terminalConfig.SettingPIN;
            // Symbologies come from SymbologyService rather than from terminalConfig.
            Config.SymbologyInfos = SymbologyService.GetSessionSymbologies();
            Config.ScanEngine = terminalConfig.ScanEngine;
            Config.HIDModeAsDefault = terminalConfig.HIDModeAsDefault;
            Config.DisableHIDSwitch = terminalConfig.DisableHIDSwitch;
            Config.TerminalFlags = (int) terminalConfig.Flags;
            Config.DomainGreenPassDetails = terminalConfig.DomainGreenPassDetails;
            Config.DomainGreenPassSettings = (int) terminalConfig.DomainGreenPassSettings;
            Config.CountingBarcode = terminalConfig.CountingBarcode;
            // Set to a fixed value on every load, whatever the server sent.
            Config.UpdateReminderSkipDisplayHours = 8;


            // A server interval of zero keeps the locally stored sync interval rather than
            // overwriting it.
            if (terminalConfig.SyncInterval_s != 0)
            {
                Config.SyncInterval_s = terminalConfig.SyncInterval_s;
            }

            //if the tmp db path is empty, then don't change it
            if (!string.IsNullOrEmpty(tempDbPath))
            {
                Config.DatabasePath = tempDbPath;
            }

            // scanModeAndInfoMode leaves the user's current info-mode choice alone. infoModeOnly forces
            // info mode on and scanModeOnly forces it off.
            if (Config.InfoModeALlowance != TransDef.eInfoModeAllowance.scanModeAndInfoMode)
            {
                if (Config.InfoModeALlowance == TransDef.eInfoModeAllowance.infoModeOnly)
                {
                    Config.InfoModeActive = true;
                }

                if (Config.InfoModeALlowance == TransDef.eInfoModeAllowance.scanModeOnly)
                {
                    Config.InfoModeActive = false;
                }
            }
            
            Singleton<Logger>.Instance.Info("SettingsService.LoadDataFromOnlineConfig : finished successful");
        }

        /// <summary>
        /// Logging and applying the symbologies are wrapped so that a scanner failure is only
        /// logged and does not stop RefreshConfig.
        /// </summary>
        private void SetScannerSymbologies()
        {
            try
            {
                Singleton<Logger>.Instance.Info(
                    $"SettingsService.SetScannerSymbologies invoked. HasHardwareScanner: {Singleton<SettingsService>.Instance.IsHardwareScannerAvailable}");

                Singleton<Logger>.Instance.Info(
                    $"SettingsService.SetScannerSymbologies - SetSymbologies: {CurrentSymbologySetting}");

                // Terminals without a hardware scanner skip this step; the configuration still
                // holds the symbologies.
                if (SessionService.Scanner != null)
                {
                    SessionService.Scanner.SetSymbologies(CurrentSymbologySetting);
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("SettingsService.SetScannerSymbologies - Error: " + ex.Message);
            }
        }

        /// <summary>
        /// Only Android runs this. The reader is stopped and dropped when the EnableNFCReader bit
        /// is clear, left as it is if it already exists, and otherwise created and started.
        /// </summary>
        private void SetNFCReader()
        {
            if (Device.RuntimePlatform != Device.Android)
            {
                return;
            }

            // Tests the bit directly: a masked value of zero means NFC is disabled for this
            // terminal.
            if (((int)TerminalConfigFlags & (int)eTerminalConfigFlags.EnableNFCReader) <= 0)
            {
                SessionService.NfcService?.StopListening();
                SessionService.NfcService = null;
                return;
            }

            // An existing service is kept as it is, so repeated refreshes do not start it a second
            // time.
            if (SessionService.NfcService != null)
            {
                return;
            }
            try
            {
                SessionService.NfcService = DependencyService.Get<INfcService>();
                SessionService.NfcService?.StartListening();
            }
            catch
            {
                // If resolving or starting the service throws, the reference is cleared, so the
                // next refresh tries again.
                SessionService.NfcService = null;
            }
        }

        /// <summary>
        /// A stored key of zero means no key exists yet. The key is then built once from the
        /// current Unix time in milliseconds plus a random 0 to 999 and saved, and later calls
        /// return the stored key unchanged.
        /// </summary>
        private long GetOrWriteClientKey()
        {
            Singleton<Logger>.Instance.Info("SettingsService.GetOrWriteClientKey : launched");
            if (Config.ClientKey == 0)
            {
                var r = new Random();
                Config.ClientKey = (long)((DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalMilliseconds + r.Next(1000));
                Singleton<IniDataService>.Instance.SaveConfig();
            }
            return Config.ClientKey;
        }

        private int GetClientVersion()
        {
            try
            {
                var major = StringExtension.AddZeroPrefixToVersion(AppInfo.Version.Major, 2);
                var minor = StringExtension.AddZeroPrefixToVersion(AppInfo.Version.Minor, 2);
                var build = StringExtension.AddZeroPrefixToVersion(AppInfo.Version.Build, 2);
                var revison = StringExtension.AddZeroPrefixToVersion(AppInfo.Version.Revision, 2);
                // The TryParse result is ignored, so a string that does not parse leaves
                // intClientVersion at 0.
                int.TryParse(major + minor + build + revison, out int intClientVersion);
                return intClientVersion;
            }
            catch { }
            return 0;
        }
    }
}
