/*
 * Holds the state of the settings and connection page for data binding: login credentials, server
 * and terminal values, remote logging switches, configuration validity, Wi-Fi dialog state and
 * info panel text. Each writable property stores its value and raises a change notification
 * through the inherited OnPropertyChanged. Two setters also write other properties: setting
 * Validity rewrites ValidityText, and setting IsWifiDialogVisible sets DisableSettings.
 * GetValidationResult runs the data annotations on Username, Password, Url and TerminalNo against
 * a ValidationContext built once in the constructor. Label properties call Translate on each read
 * and raise no notification of their own.
 */
using System;
using System.Collections.Generic;
using System.Runtime.CompilerServices;
using System.ComponentModel.DataAnnotations;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using Xamarin.Forms;
using ZXing.Mobile;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class BaseConfigurationModel : ValidationBase
    {
        #region Backingfields
        private string _username;
        private string _password;
        private string _url;
        private bool _isPageVisible;
        private string _terminal;
        private string _remoteLoggingUrl;
        private bool _remoteLoggingEnabled;
        private bool _disableSettings;
        private bool _isScanningDisabled;
        private DateTime? _validity;
        private string _restriction;
        private bool _isTorchOn;
        private string _wifiConnection;
        private string _wifiState;
        private string _wifiProgress;
        private bool _isWifiDialogVisible;
        private bool _isInfoRestTextShown;
        /// <summary>
        /// Initial Wi-Fi image; the string becomes an ImageSource through the implicit string
        /// conversion in Xamarin.Forms, which treats it as a file name.
        /// </summary>
        private ImageSource _wifiImage = "wifirun_0.png";
        private IEnumerable<ImageSource> _wifiImages;
        private string _validityText;
        /// <summary>
        /// Translated once, when the instance is built, so a later language change does not alter
        /// this text unless the setter is called again.
        /// </summary>
        private string _infoShowMoreText = "MoreInfo".Translate();
        private string _infoShowMoreIcon = "\uf078";
        /// <summary>
        /// Created once in the constructor with this object as its instance, and reused by every
        /// GetValidationResult call.
        /// </summary>
        private ValidationContext _validationContext;
        private MobileBarcodeScanningOptions _zxingOptions;
        #endregion

        public BaseConfigurationModel()
        {
            _validationContext = new ValidationContext(this);
        }

        /// <summary>
        /// Returns every failed validation, or an empty list when the model is valid. The
        /// ErrorMessage values come back as written (keys such as PleaseEnterUserName); nothing
        /// here translates them.
        /// </summary>
        public List<ValidationResult> GetValidationResult()
        {
            var res = new List<ValidationResult>();
            // Passing true validates all attributes on each property, not only Required; without
            // it the Uri and RegularExpression checks would never run. The bool result is ignored
            // because the filled list carries the outcome.
            Validator.TryValidateObject(this, _validationContext, res, true);

            return res;
        }

        #region Viewmodel elements
        /// <summary>
        /// AllowEmptyStrings false makes null, empty and whitespace-only names all fail.
        /// </summary>
        [Required(AllowEmptyStrings = false, ErrorMessage = "PleaseEnterUserName")]
        public string Username
        {
            get { return _username; }
            set
            {
                _username = value;
                OnPropertyChanged();
            }
        }
        
        [Required(AllowEmptyStrings = false, ErrorMessage = "PleaseEnterPassword")]
        public string Password
        {
            get { return _password; }
            set
            {
                _password = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// An empty value fails Required with PleaseEnterURL and the Validator then skips the
        /// remaining attributes of this property, so the Uri check only reports on non-empty input.
        /// </summary>
        [Required(AllowEmptyStrings = false, ErrorMessage = "PleaseEnterURL")]
        [Uri(ErrorMessage = "InvalidURL")]
        public string Url
        {
            get { return _url; }
            set
            {
                _url = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Accepts digit-only strings with at least one non-zero digit: "12" and "007" pass, "0",
        /// "000" and "12a" fail. An empty value fails Required instead, so EnterTerminalNo is
        /// reported rather than TerminalNrInvalid.
        /// </summary>
        [RegularExpression("^\\d*[1-9]\\d*$", ErrorMessage = "TerminalNrInvalid")]
        [Required(AllowEmptyStrings = false, ErrorMessage = "EnterTerminalNo")]
        public string TerminalNo
        {
            get { return _terminal; }
            set
            {
                _terminal = value;
                OnPropertyChanged();
            }
        }

        public string RemoteLoggingURL
        {
            get { return _remoteLoggingUrl; }
            set
            {
                _remoteLoggingUrl = value;
                OnPropertyChanged();
            }
        }

        public bool RemoteLoggingEnabled
        {
            get { return _remoteLoggingEnabled; }
            set
            {
                _remoteLoggingEnabled = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Configuration validity
        /// </summary>
        public DateTime? Validity
        {
            get
            {
                if (_validity == null)
                    return null;

                return _validity;
            }
            set
            {
                _validity = value;
                OnPropertyChanged();
                // Keeps ValidityText in step: null gives an empty string, otherwise the date
                // formatted with the current culture. A value assigned directly to ValidityText is
                // overwritten on the next Validity set.
                ValidityText = _validity == null ? "" : _validity.ToString();
            }
        }

        public string ValidityText
        {
            get { return _validityText; }
            set
            {
                _validityText = value;
                OnPropertyChanged();
            }
        }

        public string Restriction
        {
            get { return _restriction; }
            set
            {
                _restriction = value;
                OnPropertyChanged();
            }
        }

        public bool IsTorchOn
        {
            get { return _isTorchOn; }
            set
            {
                _isTorchOn = value;
                OnPropertyChanged();
            }
        }

        public bool DisableSettings
        {
            get { return _disableSettings; }
            set
            {
                // Notifies only when the value changes, so repeated writes of the same value from
                // IsWifiDialogVisible raise no extra events.
                if (_disableSettings != value)
                {
                    _disableSettings = value;
                    OnPropertyChanged();
                }
            }
        }

        public bool IsScanningDisabled
        {
            get { return _isScanningDisabled; }
            set
            {
                _isScanningDisabled = value;
                OnPropertyChanged();
            }
        }

        public string WifiConnection
        {
            get { return _wifiConnection; }
            set
            {
                _wifiConnection = value;
                OnPropertyChanged();
            }
        }

        public string WifiState
        {
            get { return _wifiState; }
            set
            {
                _wifiState = value;
                OnPropertyChanged();
            }
        }

        public string WifiProgress
        {
            get { return _wifiProgress; }
            set
            {
                _wifiProgress = value;
                OnPropertyChanged();
            }
        }

        public bool IsWifiDialogVisible
        {
            get { return _isWifiDialogVisible; }
            set
            {
                _isWifiDialogVisible = value;
                OnPropertyChanged();
                // Showing the Wi-Fi dialog disables settings and hiding it enables them again,
                // overwriting whatever DisableSettings held before.
                DisableSettings = value;
            }
        }

        public ImageSource WiFiImage
        {
            get { return _wifiImage; }
            set { _wifiImage = value; OnPropertyChanged(); }
        }

        public IEnumerable<ImageSource> WiFiImages
        {
            get { return _wifiImages; }
            set { _wifiImages = value; OnPropertyChanged(); }
        }

        public string InfoShowMoreText
        {
            get { return _infoShowMoreText; }
            set { _infoShowMoreText = value; OnPropertyChanged(); }
        }

        public string InfoShowMoreIcon
        {
            get { return _infoShowMoreIcon; }
            set { _infoShowMoreIcon = value; OnPropertyChanged(); }
        }

        public bool IsInfoRestTextShown
        {
            get { return _isInfoRestTextShown; }
            set { _isInfoRestTextShown = value; OnPropertyChanged(); }
        }

        public bool IsPageVisible
        {
            get { return _isPageVisible; }
            set { _isPageVisible = value; OnPropertyChanged(); }
        }

        public MobileBarcodeScanningOptions ZXingOptions
        {
            get { return _zxingOptions; }
            set { _zxingOptions = value; OnPropertyChanged(); }
        }
        #endregion

        #region Labels (Keys for translations)
        /// <summary>
        /// These labels are translated on every read; nothing raises PropertyChanged for them, so a
        /// bound view keeps the text it read when it bound.
        /// </summary>
        public string Title
        {
            get { return "Settings".Translate(); }
        }

        public string AppConnect
        {
            get { return "AppConnect".Translate();  }
        }

        public string LoginButton
        {
            get { return "Login".Translate(); }
        }

        public string UsernameLabel {
            get { return "Username".Translate(); }
        }

        public string PasswordLabel {
            get { return "EnterPassword".Translate(); }
        }

        public string UrlLabel {
            get { return "ServerURL".Translate(); }
        }

        public string TerminalLabel
        {
            get { return "Terminal".Translate(); }
        }

        public string RestrictionLabel
        {
            get { return "EventRestriction".Translate(); }
        }

        public string ValidityLabel
        {
            get { return "ConfigurationValidity".Translate(); }
        }

        public string RemoteLoggingURLLabel {
            get
            {
                return "RemoteLoggingURL".Translate();
            }
        }

        public string RemoteLoggingEnabledLabel {
            get
            {
                return "RemoteLoggingEnabled".Translate();
            }
        }
        #endregion

        #region Info Labels

        public string ManualConfigLabel
        {
            get { return "ManualConfig".Translate(); }
        }

        public string InfoTitle
        {
            get { return "AppConnect".Translate(); }
        }

        public string InfoPreviewText
        {
            get { return "AppConnectDescription".Translate(); }
        }

        public string InfoRestText
        {
            get { return "AppConnectDescriptionExt".Translate(); }
        }

        #endregion

        /// <summary>
        /// Builds a one-line bracketed dump for logging, using translated labels as keys for the
        /// configuration values and fixed names for the flags. Password is left out; Validity is
        /// formatted with the current culture and shows as empty quotes when null.
        /// </summary>
        public override string ToString()
        {
            return "BaseConfigurationModel: " +
                   "[" + UsernameLabel + ":'" + Username + "']" +
                   "[" + UrlLabel + ":'" + Url + "']" +
                   "[" + TerminalLabel + ":'" + TerminalNo + "']" +
                   "[" + RemoteLoggingURLLabel + ":'" + RemoteLoggingURL + "']" +
                   $"[{RemoteLoggingEnabledLabel}:'{RemoteLoggingEnabled}']" +
                   $"[{ValidityLabel}:'{Validity}']" +
                   "[" + RestrictionLabel + ":'" + Restriction + "']" +
                   "[Title:'" + Title + "']" +
                   "[AppConnect:'" + AppConnect + "']" +
                   "[LoginButton:'" + LoginButton + "']" +
                   $"[{"IsTorchOn"}:'{IsTorchOn}']" +
                   $"[{"DisableSettings"}:'{DisableSettings}']" +
                   $"[{"IsWifiDialogVisible"}:'{IsWifiDialogVisible}']" +
                   $"[{"IsInfoRestTextShown"}:'{IsInfoRestTextShown}']" +
                   "[ManualConfigLabel:'" + ManualConfigLabel + "']";
        }
    }
}
