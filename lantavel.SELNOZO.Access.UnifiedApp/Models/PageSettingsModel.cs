/*
 * Supplies the bindable state and localized texts for the settings screen, building on
 * PagePINModel. Most bindable properties keep their own backing field and raise a change
 * notification on every assignment, even when the value is unchanged. IsRotated, the scanner flags
 * and the expiry flag instead read SettingsService through its singleton each time they are read.
 * IsSoftScanButtonVisible is filled from that service once, in the constructor. The label
 * properties call TranslateExtension.Translate on every read, so a binding that re-reads them gets
 * the current translation.
 */
using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Essentials;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// Settings page model. It builds on PagePINModel and exposes settings, device info and
    /// localized labels.
    /// </summary>
    public class PageSettingsModel : PagePINModel
    {
        /// <summary>
        /// Assigns through the property setter rather than the field, so a change notification is
        /// raised during construction as well.
        /// </summary>
        public PageSettingsModel()
        {
            // Taken once from settings at construction. The change is not written back through
            // this property.
            IsSoftScanButtonVisible = Singleton<SettingsService>.Instance.ShouldShowSoftButton;
        }

        #region Properties

        #region Bindable properties

        /// <summary>
        /// ValidityDate and ValidityTime are plain strings that nothing in this class fills. They
        /// show whatever the page code assigns, paired with ValidityLabelText.
        /// </summary>
        private string _validityDate;
        public string ValidityDate
        {
            get => _validityDate;
            set
            {
                _validityDate = value;
                OnPropertyChanged(nameof(ValidityDate));
            }
        }

        private string _validityTime;
        public string ValidityTime
        {
            get => _validityTime;
            set
            {
                _validityTime = value;
                OnPropertyChanged(nameof(ValidityTime));
            }
        }

        private string _deviceName;

        public string DeviceName
        {
            get => _deviceName;
            set
            {
                _deviceName = value;
                OnPropertyChanged(nameof(DeviceName));
            }
        }

        private bool _isEnergySavingActivated;

        public bool IsEnergySavingActivated
        {
            get => _isEnergySavingActivated;
            set
            {
                _isEnergySavingActivated = value;
                OnPropertyChanged(nameof(IsEnergySavingActivated));
            }
        }

        /// <summary>
        /// Stored as an int with no range check against ResultsDisplayValues, and the class does
        /// not keep the two in step.
        /// </summary>
        private int _selectedResultsDisplay;

        public int SelectedResultsDisplay
        {
            get => _selectedResultsDisplay;
            set
            {
                _selectedResultsDisplay = value;
                OnPropertyChanged(nameof(SelectedResultsDisplay));
            }
        }

        /// <summary>
        /// Always the inverse of IsHardwareScanner, because both read the same setting.
        /// </summary>
        public bool IsSoftwareScanner => !Singleton<SettingsService>.Instance.IsHardwareScannerAvailable;

        /// <summary>
        /// Read fresh on each access and never cached. Because nothing in this class raises a
        /// notification for this name or for IsSoftwareScanner, a changed setting reaches the UI
        /// only when the binding re-reads the property.
        /// </summary>
        public bool IsHardwareScanner => Singleton<SettingsService>.Instance.IsHardwareScannerAvailable;

        /// <summary>
        /// Passes straight through to SettingsService, so the value is shared with every other
        /// reader of that setting.
        /// </summary>
        public bool IsRotated
        {
            // The value lives only in SettingsService and there is no backing field here.
            get => Singleton<SettingsService>.Instance.IsRotatedActivated;
            set
            {
                // The service is written before the notification is raised, so a handler that
                // re-reads IsRotated already sees the new value.
                Singleton<SettingsService>.Instance.IsRotatedActivated = value;
                OnPropertyChanged(nameof(IsRotated));
            }

        }


        private bool _IsSoftScanButtonVisible;
        public bool IsSoftScanButtonVisible
        {
            get { return _IsSoftScanButtonVisible; }
            set
            {
                _IsSoftScanButtonVisible = value;
                OnPropertyChanged(nameof(IsSoftScanButtonVisible));
            }
        }


        /// <summary>
        /// True whenever an expiry value exists, including a past one. It reads Config without a
        /// null check.
        /// </summary>
        public bool IsConfigExpiryPresent => Singleton<SettingsService>.Instance.Config.ConfigurationValid.HasValue;


        /// <summary>
        /// The notification fires only when the whole list is replaced. Adding to or removing from
        /// the current List raises nothing, because List&lt;T&gt; has no change events.
        /// </summary>
        private List<string> _resultsDisplayValues;

        public List<string> ResultsDisplayValues
        {
            get => _resultsDisplayValues;
            set
            {
                _resultsDisplayValues = value;
                OnPropertyChanged(nameof(ResultsDisplayValues));
            }
        }

        #endregion

        #region UI Localization
        /// <summary>
        /// Each label is translated on every read and never cached. None of these properties raises
        /// a notification, so bound text changes only when the binding reads it again.
        /// </summary>
        public string Title => TranslateExtension.Translate("Settings");

        public string DeviceLabelText => TranslateExtension.Translate("Device");

        public string DeleteButtonText => TranslateExtension.Translate("DeleteConfig");

		/// <summary>
		/// Key "ConfigScan" is translated here like the other labels.
		/// </summary>
		public string ConfigScanButtonText => TranslateExtension.Translate("ConfigScan");

        public string EnergySavingLabelText => TranslateExtension.Translate("ActivateEnergySaving");

        public string ResultsDisplayLabelText => TranslateExtension.Translate("ResultsDisplay");

        public string SofScanShowLabelText => TranslateExtension.Translate("SoftScanButtonShow");

        public string SoftScanMoveLabelText => TranslateExtension.Translate("SoftScanButtonMove");

        public string ScreenRotateLabelText => TranslateExtension.Translate("Rotate");

        public string HelpLabelText => TranslateExtension.Translate("Help");

        public string FAQLabelText => TranslateExtension.Translate("FAQ");

        public string TourLabelText => TranslateExtension.Translate("ViewTour");

        public string SupportLabelText => TranslateExtension.Translate("PhoneSupport");

        public string GiveFeedbackLabelText => TranslateExtension.Translate("GiveFeedback");

        public string LegalNoticeLabelText => TranslateExtension.Translate("LegalNotice");

        public string TermsLabelText => TranslateExtension.Translate("AGB");

        /// <summary>
        /// Example: name "App", version "2.1" and build "45" give "App 2.1 (45)".
        /// </summary>
        public string AppName => $"{AppInfo.Name} {AppInfo.VersionString} ({AppInfo.BuildString})";

        public string ValidityLabelText => TranslateExtension.Translate("ConfigurationValidity");
        #endregion
        #endregion
    }
}
