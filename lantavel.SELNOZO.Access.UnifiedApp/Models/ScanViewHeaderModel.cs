/*
 * Backs the scan page header with bindable state: area names, statistics, sync progress and
 * status, header texts and icons, and scan mode flags. Every writable property stores its value
 * and raises a change notification, with two exceptions. SyncStatusOK announces only the color it
 * derives, and DecryptionKeyPresent's getter reads the current session. The chip labels are
 * translated on each read, and RefreshTranslations raises their names so bindings fetch them again
 * in the current language. The field initializers give the header its starting state until the
 * page sets the properties.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;

using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class ScanViewHeaderModel : BindableBase
    {
        private string _sourceArea;

        private string _targetArea;

        private string _statistics;

        private double _progress;

        private string _connectionStatus;

        /// <summary>
        /// Translated once when the instance is built, so after a language change this text stays
        /// as it was until the property is set again.
        /// </summary>
        private string _syncDownloadingStatus = "SynchronizingEvents".Translate() + "...";

        /// <summary>
        /// Starts true, but the color below stays transparent until SyncStatusOK is first assigned,
        /// because only that setter computes it.
        /// </summary>
        private bool _syncStatusOK = true;

        private bool _isInfoActive;

        private bool _isSyncRunning;

        private bool _isSyncStaticImageVisible;

        private bool _isStatisticVisible;

        private Color _syncStatusColor = Color.Transparent;

        /// <summary>
        /// Same code that ScannerModel passes to the header's SetScanIcon callback when HID mode is
        /// off.
        /// </summary>
        private string _headerScanIcon = "f11c";

        private string _headerIcon;

        private string _headerSyncIcon = "\uF2F1";

        private string _headerTitle;

        private string _headerDescription;

        private bool _isProgressVisible;

        /// <summary>
        /// Both sync images start from the same image name, which the implicit string conversion
        /// turns into an ImageSource.
        /// </summary>
        private ImageSource _headerSyncStaticImage = "ic_sync_green";

        private ImageSource _headerSyncImage = "ic_sync_green";

        /// <summary>
        /// Both check-in flags start true; the second field is exposed by the property
        /// IsOnlyCheckInActive, whose name differs from the field's.
        /// </summary>
        private bool _isCheckInActive = true;

        private bool _isCheckInOnlyActive = true;

        bool _isSyncHeaderFullVisible = true;

        bool _isHidAllowed;

        public ScanViewHeaderModel()
        {
        }

        public string SourceArea
        {
            get { return _sourceArea; }
            set
            {
                _sourceArea = value;
                OnPropertyChanged(nameof(SourceArea));
            }
        }

        public string TargetArea
        {
            get { return _targetArea; }
            set
            {
                _targetArea = value;
                OnPropertyChanged(nameof(TargetArea));
            }
        }

        public string Statistics
        {
            get { return _statistics; }
            set
            {
                _statistics = value;
                OnPropertyChanged(nameof(Statistics));
            }
        }

        /// <summary>
        /// Stored as given; the model does not clamp it to any range.
        /// </summary>
        public double Progress
        {
            get { return _progress; }
            set
            {
                _progress = value;
                OnPropertyChanged(nameof(Progress));
            }
        }

        public string SyncDownloadingStatus
        {
            get { return _syncDownloadingStatus; }
            set
            {
                _syncDownloadingStatus = value;
                OnPropertyChanged(nameof(SyncDownloadingStatus));
            }
        }

        /// <summary>
        /// The getter reads the session service each time, so the value is never stored here. The
        /// setter discards its argument and only raises the notification, which makes bindings
        /// re-read the session. For example, after the session gains a key, assigning any value
        /// here makes the view show true.
        /// </summary>
        public bool DecryptionKeyPresent
        {
            get => SessionService.Instance.Session.DecryptionKeyPresent;
            set => OnPropertyChanged(nameof(DecryptionKeyPresent));
        }


        public string ConnectionStatus
        {
            get { return _connectionStatus; }
            set
            {
                _connectionStatus = value;
                OnPropertyChanged(nameof(ConnectionStatus));
            }
        }

        /// <summary>
        /// Derives SyncStatusColor from the new value: true picks the success text color, false the
        /// error text color. The only notification comes from the SyncStatusColor setter, so a
        /// binding to SyncStatusOK itself is never told of a change.
        /// </summary>
        public bool SyncStatusOK
        {
            get { return _syncStatusOK; }
            set
            {
                _syncStatusOK = value;
                SyncStatusColor = _syncStatusOK
                     ? StylesHelper.GetTextSuccessColor()
                     : StylesHelper.GetTextErrorColor();
            }
        }

        public Color SyncStatusColor
        {
            get { return _syncStatusColor; }
            set
            {
                _syncStatusColor = value;
                OnPropertyChanged(nameof(SyncStatusColor));
            }
        }

        public string HeaderScanIcon
        {
            get { return _headerScanIcon; }
            set
            {
                _headerScanIcon = value;
                OnPropertyChanged(nameof(HeaderScanIcon));
            }
        }

        public string HeaderTitle
        {
            get { return _headerTitle; }
            set
            {
                _headerTitle = value;
                OnPropertyChanged(nameof(HeaderTitle));
            }
        }

        public string HeaderDescription
        {
            get { return _headerDescription; }
            set
            {
                _headerDescription = value;
                OnPropertyChanged(nameof(HeaderDescription));
            }
        }

        public string HeaderIcon
        {
            get { return _headerIcon; }
            set
            {
                _headerIcon = value;
                OnPropertyChanged(nameof(HeaderIcon));
            }
        }

        public ImageSource HeaderSyncStaticImage
        {
            get { return _headerSyncStaticImage; }
            set
            {
                _headerSyncStaticImage = value;
                OnPropertyChanged(nameof(HeaderSyncStaticImage));
            }
        }
        
        public ImageSource HeaderSyncImage
        {
            get { return _headerSyncImage; }
            set
            {
                _headerSyncImage = value;
                OnPropertyChanged(nameof(HeaderSyncImage));
            }
        }

        public string HeaderSyncIcon
        {
            get => _headerSyncIcon;
            set
            {
                _headerSyncIcon = value;
                OnPropertyChanged(nameof(HeaderSyncIcon));
            }
        }

        public bool IsCheckInActive
        {
            get => _isCheckInActive;
            set
            {
                _isCheckInActive = value;
                OnPropertyChanged(nameof(IsCheckInActive));
            }
        }

        public bool IsOnlyCheckInActive
        {
            get => _isCheckInOnlyActive;
            set
            {
                _isCheckInOnlyActive = value;
                OnPropertyChanged(nameof(IsOnlyCheckInActive));
            }
        }

        public bool IsInfoActive
        {
            get { return _isInfoActive; }
            set
            {
                _isInfoActive = value;
                OnPropertyChanged(nameof(IsInfoActive));
            }
        }


        public bool IsSyncRunning
        {
            get { return _isSyncRunning; }
            set
            {
                _isSyncRunning = value;
                OnPropertyChanged(nameof(IsSyncRunning));
            }
        }

        /// <summary>
        /// Starts true, unlike the other visibility flags in this model, which start false.
        /// </summary>
        public bool IsSyncHeaderFullVisible
        {
            get => _isSyncHeaderFullVisible;
            set
            {
                _isSyncHeaderFullVisible = value;
                OnPropertyChanged(nameof(IsSyncHeaderFullVisible));
            }
        }

        public bool IsSyncStaticImageVisible
        {
            get => _isSyncStaticImageVisible;
            set
            {
                _isSyncStaticImageVisible = value;
                OnPropertyChanged(nameof(IsSyncStaticImageVisible));
            }
        }

        public bool IsStatisticVisible
        {
            get => _isStatisticVisible;
            set
            {
                _isStatisticVisible = value;
                OnPropertyChanged(nameof(IsStatisticVisible));
            }
        }

        public bool IsProgressVisible
        {
            get => _isProgressVisible;
            set
            {
                _isProgressVisible = value;
                OnPropertyChanged(nameof(IsProgressVisible));
            }
        }

        public bool IsHIDAllowed
        {
            get => _isHidAllowed;
            set
            {
                _isHidAllowed = value;
                OnPropertyChanged(nameof(IsHIDAllowed));
            }
        }

        // LABELS OF CHIPS FOR SCAN MODES
        public string InfoCheckOutActiveText
        {
            // These six labels have no backing fields, so each read looks the key up through
            // Translate and follows the active language.
            get { return "InfoAndCheckOutActive".Translate(); }
        }

        public string CheckOutActiveText
        {
            get { return "CheckOutActive".Translate(); }
        }

        public string InfoModeActiveText
        {
            get { return "InfoModeActive".Translate(); }
        }

        public string InfoCheckOutActiveDesc
        {
            get { return "InfoAndCheckOutActiveDesc".Translate(); }
        }

        public string CheckOutActiveDesc
        {
            get { return "CheckOutActiveDesc".Translate(); }
        }

        public string InfoModeActiveDesc
        {
            get { return "InfoModeActiveDesc".Translate(); }
        }


        /// <summary>
        /// Raises change notifications for the six chip label properties without changing any
        /// state, so bound views call the getters again and pick up the current translation. Other
        /// translated texts, such as SyncDownloadingStatus, are not refreshed here.
        /// </summary>
        internal void RefreshTranslations()
        {
            OnPropertyChanged(nameof(CheckOutActiveText));
            OnPropertyChanged(nameof(CheckOutActiveDesc));
            OnPropertyChanged(nameof(InfoModeActiveText));
            OnPropertyChanged(nameof(InfoModeActiveDesc));
            OnPropertyChanged(nameof(InfoCheckOutActiveText));
            OnPropertyChanged(nameof(InfoCheckOutActiveDesc));
        }
    }
}
