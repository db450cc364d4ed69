/*
 * Holds the bindable state of the scan page: HID mode, camera and soft scan button visibility,
 * sync and visual feedback flags, and page and resume state. Each setter stores its value and
 * raises a change notification. Construction runs Initialize, which calls UpdatePageFlags to seed
 * the HID and button flags from SettingsService. Some flags depend on each other: setting
 * IsHIDModeActive also sets IsCameraHidden and pushes a scan icon to the header. The soft button
 * setter and SetIsCameraHidden read IsHIDModeActive, so HID mode has to be set before them.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PageScanModel : BindableBase
    {
        public PageScanModel()
        {
            Initialize();
        }

        public void Initialize()
        {
            UpdatePageFlags();
        }

        /// <summary>
        /// Looked up through the singleton on every read rather than cached, so the soft button
        /// setter always sees the current instance.
        /// </summary>
        private SettingsService _settings => Singleton<SettingsService>.Instance;

        #region Properties

        private Color _visualFeedbackColor;

        public Color VisualFeedbackColor
        {
            get => _visualFeedbackColor;
            set
            {
                _visualFeedbackColor = value;
                OnPropertyChanged(nameof(VisualFeedbackColor));
            }
        }

        private bool _isSoftScanButtonVisible;

        public bool IsSoftScanButtonVisible
        {
            get => _isSoftScanButtonVisible;
            set
            {
                // The stored value is the requested value combined with three conditions, all of
                // which must hold. For example, setting true while HID mode is active stores
                // false. The result is computed only at set time, so a later change to HID mode or
                // to the settings leaves it as it was until the setter runs again.
                _isSoftScanButtonVisible = value && _settings.ShouldShowSoftButton && !IsHIDModeActive && _settings.IsHardwareScannerAvailable;
                OnPropertyChanged(nameof(IsSoftScanButtonVisible));
            }
        }

        private bool _isSoftScanButtonMovable;

        public bool IsSoftScanButtonMovable
        {
            get => _isSoftScanButtonMovable;
            set
            {
                _isSoftScanButtonMovable = value;
                OnPropertyChanged(nameof(IsSoftScanButtonMovable));
            }
        }

        private bool _isSoftScanButtonDimmed;

        public bool IsSoftScanButtonDimmed
        {
            get => _isSoftScanButtonDimmed;
            set
            {
                _isSoftScanButtonDimmed = value;
                OnPropertyChanged(nameof(IsSoftScanButtonDimmed));
            }
        }

        private bool _isHIDModeActive;

        public bool IsHIDModeActive
        {
            get => _isHIDModeActive;
            set
            {
                _isHIDModeActive = value;
                // Entering HID mode hides the camera and leaving it shows the camera again, and
                // this overwrites any value set earlier through SetIsCameraHidden.
                IsCameraHidden = value;
                OnPropertyChanged(nameof(IsHIDModeActive));
                // The null-conditional call does nothing when no handler is assigned; otherwise
                // the header gets one of two icon codes, chosen by the new mode.
                HeaderViewModel.SetScanIcon?.Invoke(value ? "f464" :
                                      "f11c");
            }
        }

        private bool _isSyncRunning;

        public bool IsSyncRunning
        {
            get => _isSyncRunning;
            set
            {
                _isSyncRunning = value;
                OnPropertyChanged(nameof(IsSyncRunning));
            }
        }

        private bool _isVisualFeedbackVisible;

        public bool IsVisualFeedbackVisible
        {
            get => _isVisualFeedbackVisible;
            set
            {
                _isVisualFeedbackVisible = value;
                OnPropertyChanged(nameof(IsVisualFeedbackVisible));
            }
        }

        private bool _IsHIDAllowed;

        public bool IsHIDAllowed
        {
            get { return _IsHIDAllowed; }
            set
            {
                _IsHIDAllowed = value;
                OnPropertyChanged(nameof(IsHIDAllowed));
            }
        }

        private bool _IsScanningAllowed;

        public bool IsScanningAllowed
        {
            get { return _IsScanningAllowed; }
            set
            {
                _IsScanningAllowed = value;
                OnPropertyChanged(nameof(IsScanningAllowed));
            }
        }
        
        private bool _IsCameraHidden;
        public bool IsCameraHidden
        {
            get { return _IsCameraHidden; }
            set
            {
                _IsCameraHidden = value;
                OnPropertyChanged(nameof(IsCameraHidden));
            }
        }

        public void SetIsCameraHidden(bool value)
        {
            Singleton<Logger>.Instance.Info($"{nameof(PageScanModel)}.{nameof(SetIsCameraHidden)} : launched with value {value} ");
            // HID mode forces the camera hidden whatever is requested. With value false and HID
            // mode on, the result is true; with HID mode off, the result is the value as passed.
            IsCameraHidden = value || IsHIDModeActive;
            Singleton<Logger>.Instance.Info($"{nameof(PageScanModel)}.{nameof(SetIsCameraHidden)} : finished with value {IsCameraHidden} ");
        }


        private bool? _isPageVisible;
        public bool? IsPageVisible
        {
            get { return _isPageVisible; }
            set
            {
                _isPageVisible = value;
                OnPropertyChanged(nameof(IsPageVisible));
            }
        }

        private bool? _isAppResumed;
        public bool? IsAppResumed
        {
            get { return _isAppResumed; }
            set
            {
                _isAppResumed = value;
                OnPropertyChanged(nameof(IsAppResumed));
            }
        }

        #endregion

        #region Methods

        public void UpdatePageFlags()
        {
            try
            {
                // These settings are read as static members on SettingsService, while the soft
                // button setter reads instance members through _settings.
                IsHIDModeActive = SettingsService.IsHIDModeDefault;
                IsHIDAllowed = !SettingsService.IsHIDSwitchDisabled;
                // The IsHIDModeActive setter already set this same value, so this raises a second
                // notification with no change.
                IsCameraHidden = _isHIDModeActive;
                // This must run after IsHIDModeActive is set, because the setter reads it. When
                // HID is the default, false is passed and the button stays hidden. Otherwise the
                // result depends on the settings flags checked in the setter.
                IsSoftScanButtonVisible = !SettingsService.IsHIDModeDefault;
            }
            catch (Exception ex)
            {
                // Only the stack trace is logged. Assignments made before the failure keep their
                // new values.
                Singleton<Logger>.Instance.Error(ex.StackTrace);
            }
        }

        #endregion
    }
}
