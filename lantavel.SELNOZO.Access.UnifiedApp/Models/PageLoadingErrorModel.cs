/*
 * Extends the PIN model with state for an error screen shown while loading. It holds a status text
 * and description plus visibility flags for login, manual settings, try-again and change-password
 * actions, and each of these raises a change notification when set. Translated button texts and a
 * fixed icon file name complete it. Because it derives from PagePINModel, the PIN entry and its
 * labels are available on the same object.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PageLoadingErrorModel : PagePINModel
    {
        private string _statusText;
        private string _statusDescription;
        private bool _isLoginExplicitVisible;
        private bool _isManualSettingsVisible;
        private bool _isTryAgainVisible;
        /// <summary>
        /// Backs IsLoginExplicitlyVisible, which is a separate flag from IsLoginExplicitVisible;
        /// setting one does not change the other.
        /// </summary>
        private bool _IsLoginExplicitlyVisible;
        private bool _isChangePasswordVisible;

        public string StatusText
        {
            get => _statusText;
            set
            {
                _statusText = value;
                OnPropertyChanged(nameof(StatusText));
            }
        }

        public string StatusDescription
        {
            get => _statusDescription;
            set
            {
                _statusDescription = value;
                OnPropertyChanged(nameof(StatusDescription));
            }
        }

        public bool IsLoginExplicitVisible
        {
            get => _isLoginExplicitVisible;
            set
            {
                _isLoginExplicitVisible = value;
                OnPropertyChanged(nameof(IsLoginExplicitVisible));
            }
        }

        public bool IsManualSettingsVisible
        {
            get => _isManualSettingsVisible;
            set
            {
                _isManualSettingsVisible = value;
                OnPropertyChanged(nameof(IsManualSettingsVisible));
            }
        }

        public bool IsTryAgainVisible
        {
            get => _isTryAgainVisible;
            set
            {
                _isTryAgainVisible = value;
                OnPropertyChanged(nameof(IsTryAgainVisible));
            }
        }

        public bool IsLoginExplicitlyVisible
        {
            get => _IsLoginExplicitlyVisible;
            set
            {
                _IsLoginExplicitlyVisible = value;
                OnPropertyChanged(nameof(IsLoginExplicitlyVisible));
            }
        }

        public bool IsChangePasswordVisible
        {
            get => _isChangePasswordVisible;
            set
            {
                _isChangePasswordVisible = value;
                OnPropertyChanged(nameof(IsChangePasswordVisible));
            } 
        }

        public string RestartText => "Restart".Translate();

        /// <summary>
        /// A fixed image file name, not a translated text.
        /// </summary>
        public string Icon => "wow_smiley.png";

        public string LoginExplicitlyText => "LoginExplicitly".Translate();

        public string ManualSettingsButtonText => "ManualConfig".Translate();

        /// <summary>
        /// The try-again button takes its text from the "ScanAgain" key.
        /// </summary>
        public string TryAgainButtonText => "ScanAgain".Translate();
    }
}
