/*
 * View model for a login configuration page: it fills a BaseConfigurationModel from saved
 * settings, typed input or scanned barcodes, then writes it into the settings singleton to start a
 * fresh logon. A configuration barcode is checked for expiry, and one of two decryption routines,
 * chosen by its URL, recovers its password before its fields are copied into Model. A Wi-Fi code,
 * or Wi-Fi data inside a configuration barcode, first joins a network; WiFiConnectionStateChanged
 * reports progress and calls OnLogon once connected or when the countdown ends. OnLogon validates
 * Model and asks whether to save credentials, and ActionSheetResult then persists the
 * configuration, shuts down the session and opens the loading view. Model.DisableSettings acts as
 * a busy flag across these steps, and the page must call OnAppearing and OnDisappearing so the
 * Wi-Fi handler is attached only while it is shown.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.selnozo.access.TransObjects;
using System;
using System.ComponentModel.DataAnnotations;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Views.ErrorPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingPage;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.LoginConfigPage
{
    public class LoginConfigViewModel
    {
        private readonly IWifiSettings _wifiSettings;
        /// <summary>
        /// Placed in Model.Password when saved credentials exist, so the stored password never
        /// reaches the form. It holds a GUID created once per process, so a typed password is very
        /// unlikely to equal it. ActionSheetResult compares against it to keep the saved credential
        /// and change only the user name.
        /// </summary>
        private static string UNCHANGED_STRING = $"UNCHANGED-{Guid.NewGuid()}";

        public BaseConfigurationModel Model { get; set; }

        /// <summary>
        /// Each read of these properties builds a new Command around its handler.
        /// </summary>
        public ICommand LogonCommand => new Command(OnLogon);
        public ICommand TorchClickCommand => new Command(() => Model.IsTorchOn = !Model.IsTorchOn);
        public ICommand ManualConfigCommand => new Command(OnManualConfigButton);
        public ICommand ShowMoreTapped => new Command(OnShowMoreTapped);

        public ICommand BarcodeReceivedCommand =>
            new Command<IBarcodeModel>(BarcodeReceived);

        /// <summary>
        /// Lets OnAppearing load saved data only once, so coming back to the page does not
        /// overwrite values typed or scanned in the meantime.
        /// </summary>
        private bool _firsttime = true;

        public LoginConfigViewModel()
        {
            Model = new BaseConfigurationModel();
            // May be null; the Wi-Fi paths check for this and fall back to calling OnLogon
            // directly.
            _wifiSettings = SessionService.WiFiSettingsService;
        }

        /// <summary>
        /// Copies the stored configuration into Model unless there is none or its validity has
        /// passed. For example, a ConfigurationValid of one hour ago returns before any field is
        /// filled, so the form stays empty. Exceptions are logged and not rethrown.
        /// </summary>
        private void SetSavedLoginData()
        {
            try
            {
                if (Singleton<SettingsService>.Instance.Config == null)
                    return;
                if (Singleton<SettingsService>.Instance.Config.ConfigurationValid.HasValue &&
                    Singleton<SettingsService>.Instance.Config.ConfigurationValid.Value <= DateTime.Now)
                    return;

                Model.Url = Singleton<SettingsService>.Instance.Config.ServerURL;
                // The terminal number is stored as an int and shown as text; ActionSheetResult
                // parses it back.
                Model.TerminalNo = Singleton<SettingsService>.Instance.Config.TerminalNr.ToString();
                if (Singleton<SettingsService>.Instance.Config.UserCredentials != null)
                {
                    Model.Password = UNCHANGED_STRING;
                    Model.Username = Singleton<SettingsService>.Instance.Config.UserCredentials.User;
                }

                Model.Restriction = Singleton<SettingsService>.Instance.Config.EventRestriction;
                if (Singleton<SettingsService>.Instance.Config.ConfigurationValid.HasValue)
                    Model.Validity = Singleton<SettingsService>.Instance.Config.ConfigurationValid.Value;
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error(
                    $"BaseConfigurationViewModel.SetSavedLoginData: Error - {ex.Message}");
            }
        }

        private void OnLogon()
        {
            // With no validation errors the user is asked about saving credentials, and
            // ActionSheetResult continues. Otherwise all errors are shown in one message box.
            var validationResults = Model.GetValidationResult();

            if (!validationResults.Any())
            {
                var yes = "Yes".Translate();
                var no = "No".Translate();

                MessageBoxService.AskForConfirmation(ActionSheetResult,
                    "SaveCredentials".Translate(), "", yes, no);
            }
            else
            {
                // The text starts with a newline, and each translated error is followed by two.
                // Errors "A" and "B" therefore give a newline, then "A", a blank line, "B" and a
                // blank line.
                var messages = Environment.NewLine;

                validationResults.ForEach(x => { messages += $"{x.ErrorMessage.Translate()}{Environment.NewLine}{Environment.NewLine}"; });

                MessageBoxService.DisplayMessageResult(
                    OnErrorDismissed,
                    "Error".Translate(),
                    messages,
                    "OK"
                );
            }
        }

        private void ActionSheetResult(bool? result)
        {
            // A null answer saves nothing and only re-enables the settings.
            if (result == null)
            {
                Model.DisableSettings = false;
                return;
            }

            if (result.Value)
            {
                Singleton<SettingsService>.Instance.Config.SaveUserCredentials = true;
            }

            if (!result.Value)
            {
                Singleton<SettingsService>.Instance.Config.SaveUserCredentials = false;
            }

            // A terminal number that does not parse, such as "12a", is stored as 0.
            int.TryParse(Model.TerminalNo, out int terminalNr);
            Singleton<SettingsService>.Instance.Config.ServerURL = Model.Url.FixUrl();
            Singleton<SettingsService>.Instance.Config.TerminalNr = terminalNr;
            // The sentinel means the password was never edited, so the existing credential object
            // is kept with only its user replaced. SetSavedLoginData sets the sentinel only when
            // UserCredentials is non-null. Any other password builds a new symmetric credential
            // under the name "LastTriedLogin".
            if (Model.Password.Equals(UNCHANGED_STRING))
            {
                Singleton<SettingsService>.Instance.Config.UserCredentials.User = Model.Username;
            }
            else
            {
                Singleton<SettingsService>.Instance.Config.UserCredentials = CredentialService.CreateSymetricCredential(
                    "LastTriedLogin", Model.Username, Model.Password);
            }

            // The new configuration starts with no cached credentials, auto-login off and no last
            // events sync time, and the session's AreasReverted flag is reset. All of this is
            // saved before the session shuts down and the loading view opens.
            Singleton<SettingsService>.Instance.Config.Credentials = Array.Empty<Credential>();
            Singleton<SettingsService>.Instance.Config.ConfigurationValid = Model.Validity;
            Singleton<SettingsService>.Instance.EventRestriction = Model.Restriction;
            Singleton<SessionService>.Instance.Session.AreasReverted = false;
            Singleton<SettingsService>.Instance.Config.AutoLoginEnabled = false;
            Singleton<SettingsService>.Instance.Config.LastEventsSyncUTC = null;
            Singleton<SettingsService>.Instance.SaveConfig();
            Model.DisableSettings = false;
            Singleton<SessionService>.Instance.Session.Shutdown(null, null);
            new LoadingView(true).Navigate();
        }

        private void OnManualConfigButton()
        {
            PageExtension.LoadConfigPage(true, true);
        }

        /// <summary>
        /// Handles a scan from the page. Configuration barcodes fill Model and lead to a logon,
        /// Wi-Fi codes connect to a network, and anything else is ignored.
        /// </summary>
        public void BarcodeReceived(IBarcodeModel Barcode)
        {
            // While a previous scan is still being processed, later scans are dropped.
            if (Model.DisableSettings)
                return;

            Model.DisableSettings = true;

            var barcodeData = Barcode.Barcode;

            try
            {
                if (!string.IsNullOrEmpty(barcodeData) &&
                    ConfigBarcodeHandler.CheckConfigBarcode(barcodeData))
                {
                    // CheckConfigBarcode only recognises the code. ExtractBarcodeData parses it,
                    // and any exception it throws ends up in the catch below.
                    var config = new ConfigBarcodeHandler().ExtractBarcodeData(
                        barcodeData, true, CryptoService.Sha25);

                    // On expiry, CheckExpiration has already opened an error page, so nothing else
                    // is done here.
                    if (!CheckExpiration(config))
                        return;

                    string clearPassword = null;

                    if ((string.IsNullOrEmpty(config.Url) ? "" : config.Url).ToLower().Contains("service.asmx"))
                    {
                        clearPassword = TryDecryptPass(config);
                    }
                    else
                    {
                        clearPassword = TryDecryptLightPass(config);
                    }


                    Model.Password = clearPassword;
                    Model.Username = config.Username.Trim();
                    Model.Url = config.Url.Trim();
                    Model.TerminalNo = config.Terminal.ToString();
                    // Zero means the configuration has no end date. Otherwise the UTC value is
                    // converted to local time, matching the local DateTime.Now check in
                    // SetSavedLoginData.
                    if (config.ConfigValidUntil != 0)
                    {
                        Model.Validity = config.ConfigValidUntilUTC.ToLocalTime();
                    }
                    else
                    {
                        Model.Validity = null;
                    }
                    if (config.EventRestriction != null)
                    {
                        Model.Restriction = config.EventRestriction;
                    }
                    else
                    {
                        // A missing restriction is stored as an empty string rather than null.
                        Model.Restriction = "";
                    }

                    // With Wi-Fi data, WiFiConnectionStateChanged starts the logon once the network
                    // connects or the countdown runs out; otherwise OnLogon follows straight away.
                    if (!string.IsNullOrEmpty(config.WIFIssid) && _wifiSettings != null)
                    {
                        // The barcode's auth type is mapped to eWIFIAuthType by name. A name with
                        // no match makes Enum.Parse throw, and the catch below reports it.
                        var wifiNetworkSettings = new WiFiNetworkSettingsModel
                        (
                            config.WIFIssid,
                            config.DecryptedWifiPassword,
                            (eWIFIAuthType)Enum.Parse(typeof(eWIFIAuthType), config.WIFIAuthType.ToString())
                        );
                        // The handler leaves after each attempt's logon, so it is subscribed again.
                        _wifiSettings.OnStateChanged -= WiFiConnectionStateChanged;
                        _wifiSettings.OnStateChanged += WiFiConnectionStateChanged;
                        _wifiSettings.SetAndConnectWifi(wifiNetworkSettings);
                    }
                    else
                    {
                        OnLogon();
                    }
                }
                else if (!string.IsNullOrEmpty(barcodeData) &&
                         ConfigBarcodeHandler.CheckWifiCode(barcodeData))
                {
                    // The dialog is shown before connecting, so progress events have a visible
                    // place to appear.
                    Model.IsWifiDialogVisible = true;
                    ConnectWifi(barcodeData);
                }
                else
                {
                    // Empty or unrecognised data re-enables scanning at once.
                    Model.DisableSettings = false;
                }
            }
            catch (Exception ex)
            {
                // An EVACException shows its translated error code; any other exception shows its
                // raw message. The log records the sender, the barcode length and the symbology,
                // but not the barcode text.
                string msg = "";
                if (ex is EVACException exception)
                    msg = exception.errorCode.Translate();
                else
                    msg = ex.Message;

                MessageBoxService.DisplayMessageResult(
                    OnErrorDismissed,
                    "Error".Translate(),
                    msg,
                    null
                );

                Singleton<Logger>.Instance.Error(
                    $"BaseConfigurationViewModel.BarcodeReceived: " +
                    $"sender '{Barcode?.Sender}', barcode length '{Barcode?.Barcode?.Length}', symbology '{Barcode?.Symbology}'. {msg}");
            }
        }

        /// <summary>
        /// Takes the first available source: a non-empty DecryptedPassword, then
        /// V1EncryptedPassword, then V2EncryptedPassword. If none is set, the result is null.
        /// </summary>
        private string TryDecryptPass(ConfigBarcode config)
        {
            try
            {
                string clearPassword = null;

                if (!string.IsNullOrEmpty(config.DecryptedPassword))
                {
                    clearPassword = config.DecryptedPassword.Trim();
                }
                else if (config.V1EncryptedPassword != null)
                {
                    clearPassword = Util.dP(config.V1EncryptedPassword.Trim());
                }
                else if (config.V2EncryptedPassword != null)
                {
                    clearPassword = Util.dP(config.V2EncryptedPassword.Trim());
                }

                return clearPassword;
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error(
                    $"BaseConfigurationViewModel.TryDecryptPass: {ex.Message}");
                // If decryption throws, the light routine is tried with the same barcode.
                return TryDecryptLightPass(config);
            }
        }

        /// <summary>
        /// Uses the same source order as TryDecryptPass, but the light routine also takes the
        /// terminal number.
        /// </summary>
        private string TryDecryptLightPass(ConfigBarcode config)
        {
            try
            {
                string clearPassword = null;

                if (!string.IsNullOrEmpty(config.DecryptedPassword))
                {
                    clearPassword = config.DecryptedPassword.Trim();
                }
                else if (config.V1EncryptedPassword != null)
                {
                    clearPassword = Util.dP_Light(config.V1EncryptedPassword.Trim(), config.Terminal);
                }
                else if (config.V2EncryptedPassword != null)
                {
                    clearPassword = Util.dP_Light(config.V2EncryptedPassword.Trim(), config.Terminal);
                }

                return clearPassword;
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error(
                    $"BaseConfigurationViewModel.TryDecryptLightPass: {ex.Message}");
                // Failure gives a null password rather than an exception, so BarcodeReceived still
                // fills the other fields.
                return null;
            }
        }

        /// <summary>
        /// Clearing the busy flag here allows the next scan or logon attempt.
        /// </summary>
        private void OnErrorDismissed()
        {
            Model.DisableSettings = false;
        }

        /// <summary>
        /// A value of 0 means no limit. The barcode's own expiry is checked before the
        /// configuration's expiry, both against UtcNow, and whichever fails first chooses the error
        /// page.
        /// </summary>
        private bool CheckExpiration(ConfigBarcode config)
        {
            if (config.BarcodeValidUntil != 0 &&
                config.BarcodeValidUntilUTC <= DateTime.UtcNow)
            {
                new ErrorView(new EVACException(EVACException.eErrorCode.CL_Config_Barcode_Expired)).LoadPage();
                return false;
            }

            if (config.ConfigValidUntil != 0 &&
                config.ConfigValidUntilUTC <= DateTime.UtcNow)
            {
                new ErrorView(new EVACException(EVACException.eErrorCode.CL_Config_Expired)).LoadPage();
                return false;
            }

            return true;
        }

        private void ConnectWifi(string wifiCode)
        {
            // The SSID and password are pulled out of a Wi-Fi code shaped like
            // "S:name;P:secret;T:WPA;". They are handed on unquoted: the Wi-Fi settings quote
            // them where the platform wants it. If a field is missing, Regex.Match returns an
            // empty match, which gives "".
            var networkName =
                Regex.Match(wifiCode, "(?<=S:)((?:[^;?\"$[\\]+])|(?:\\[\\;,:]))+(?<!\\;)(?=;)").ToString();
            var password =
                Regex.Match(wifiCode, "(?<=P:)((?:\\[\\;,:])|(?:[^;]))+(?<!\\;)(?=;)").ToString();
            // "T:WPA;" gives "WPA". Enum.Parse is case-sensitive, so the name must match
            // eWIFIAuthType exactly; a missing T field gives "", and Enum.Parse then throws into
            // BarcodeReceived's catch.
            var networkType = Regex.Match(wifiCode, "(?<=T:)[a-zA-Z]+(?=;)").ToString();

            if (_wifiSettings != null)
            {
                var wifiNetworkSettings = new WiFiNetworkSettingsModel(networkName, password,
                    (eWIFIAuthType)Enum.Parse(typeof(eWIFIAuthType), networkType));
                // The handler leaves after each attempt's logon, so it is subscribed again.
                _wifiSettings.OnStateChanged -= WiFiConnectionStateChanged;
                _wifiSettings.OnStateChanged += WiFiConnectionStateChanged;
                _wifiSettings.SetAndConnectWifi(wifiNetworkSettings);
            }
            else
            {
                OnLogon();
            }
        }

        /// <summary>
        /// Mirrors each Wi-Fi state event in Model: network name, translated state, seconds
        /// remaining and an icon.
        /// </summary>
        private void WiFiConnectionStateChanged(object sender, WiFiNetworkSettingsModel wifiState)
        {
            if (!Model.IsWifiDialogVisible)
                Model.IsWifiDialogVisible = true;

            Model.WifiConnection = wifiState.NetworkName;
            Model.WifiState = wifiState.StateString.Translate("Connection");
            Model.WifiProgress = wifiState.SecondsRemaining.ToString();
            if (wifiState.State == WiFiNetworkState.Connected)
                Model.WiFiImage = "wifion.png";
            // State is tested as flags, so any of Disconnected, NotFound or TimedOut switches to
            // the off icon.
            if ((wifiState.State & (WiFiNetworkState.Disconnected | WiFiNetworkState.NotFound |
                                    WiFiNetworkState.TimedOut)) > 0)
                Model.WiFiImage = "wifioff.png";
            // The handler unsubscribes before calling OnLogon, so a later state event cannot start
            // a second logon for the same attempt; the next Wi-Fi code subscribes it again.
            if (wifiState.SecondsRemaining == 0 || wifiState.State == WiFiNetworkState.Connected)
            {
                Model.WifiProgress = "";
                _wifiSettings.OnStateChanged -= WiFiConnectionStateChanged;
                Model.IsWifiDialogVisible = false;
                OnLogon();
            }
        }

        private void OnShowMoreTapped()
        {
            // The label offers the next action: while the extra text is shown it reads "MoreInfo",
            // and while hidden it reads "LessInfo" just before the text appears.
            if (Model.IsInfoRestTextShown)
            {
                Model.InfoShowMoreText = "MoreInfo".Translate();
                Model.InfoShowMoreIcon = "f078";
            }
            else
            {
                Model.InfoShowMoreText = "LessInfo".Translate();
                Model.InfoShowMoreIcon = "f077";
            }

            Model.IsInfoRestTextShown = !Model.IsInfoRestTextShown;
        }

        internal void OnDisappearing()
        {
            // Detaching here keeps a hidden page from reacting to Wi-Fi events; OnAppearing
            // attaches the handler again.
            if (_wifiSettings != null)
                _wifiSettings.OnStateChanged -= WiFiConnectionStateChanged;
            Model.IsPageVisible = false;
        }

        internal void OnAppearing()
        {
            if (_wifiSettings != null)
                _wifiSettings.OnStateChanged += WiFiConnectionStateChanged;
            if (_firsttime)
            {
                _firsttime = false;
                SetSavedLoginData();
            }

            Model.IsPageVisible = true;
            // Model is written to the log through its string form.
            Singleton<Logger>.Instance.Info($"BaseConfigurationViewModel.OnAppearing: finished - {Model}");
        }
    }
}
