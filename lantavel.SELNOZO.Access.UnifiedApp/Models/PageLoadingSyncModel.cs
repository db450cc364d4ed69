/*
 * Holds the state of a synchronization and loading page built on the PIN model. This covers status
 * and sync texts, a progress percentage, an event list and its count, a result image, a text color
 * and many visibility flags, each raising a change notification when set. The constructor reads
 * the theme and warning colors from StylesHelper and the welcome message from the SettingsService
 * singleton. Setting WelcomeMessage also drives IsWelcomeMessageVisible. Several fields start with
 * non-default values, so before any caller sets them, loading is on, the static part is visible
 * and the status shows a translated synchronizing text.
 */
using System.Collections.Generic;
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using lantavel.SELNOZO.Access.UnifiedApp.Services;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PageLoadingSyncModel : PagePINModel
    {
        /// <summary>
        /// Read once from StylesHelper in the constructor. Both are readonly, so later style
        /// changes do not reach them.
        /// </summary>
        internal readonly Color ThemeColor;
        internal readonly Color YellowColor;

        Color _textColor;
        string _syncStatusText;
        string _icon;
        bool _IsOffline;
        bool _isProgressVisible;
        bool _isDescriptionTextVisible;
        bool _isScanButtonVisible;
        bool _isConfigButtonVisible;
        bool _isEventListButtonVisible;
        bool _isEventListVisible;
        ImageSource _resultImage;
        /// <summary>
        /// Translated once when the object is created, not on each read like the label properties
        /// at the end of the class.
        /// </summary>
        string _statusText = "SynchronizingEvents".Translate();
        string _descriptionText;
        bool _isLoading = true;
        double _percentage;
        long _eventCount;
        List<EventBasicData> _events;
        bool _isWelcomeMessageVisible;
        string _welcomeMessage;
        string _lastSyncEventsDate;

        public PageLoadingSyncModel()
        {
            // TextColor goes through its setter, so the initial theme color is announced. _events
            // and _resultImage are set on the fields directly and raise no notification while the
            // object is still being built.
            ThemeColor = StylesHelper.GetThemeColor();
            YellowColor = StylesHelper.GetIconWarningColor();
            TextColor = ThemeColor;

            _events = new List<EventBasicData>();
            // The cast uses ImageSource's implicit conversion from string to turn the name into an
            // image source.
            _resultImage = (ImageSource)"ic_sync_complete";

            // Going through the setter also sets IsWelcomeMessageVisible, so a null or empty
            // message from settings hides the message.
            WelcomeMessage = Singleton<SettingsService>.Instance.WelcomeMessage;
        }

        public string LastSyncEventsDate
        {
            get => _lastSyncEventsDate;
            set
            {
                _lastSyncEventsDate = value;
                OnPropertyChanged(nameof(LastSyncEventsDate));
            }
        }

        public string WelcomeMessage
        {
            get => _welcomeMessage;
            set
            {
                _welcomeMessage = value;
                OnPropertyChanged(nameof(WelcomeMessage));

                // A derived flag: null or "" gives false, and any other text gives true. Setting
                // IsWelcomeMessageVisible directly afterwards overrides it until the next
                // WelcomeMessage assignment.
                IsWelcomeMessageVisible = !string.IsNullOrEmpty(value);
            }
        }

        bool _isStaticVisible = true;
        public bool IsStaticVisible
        {
            get => _isStaticVisible;
            set
            {
                _isStaticVisible = value;
                OnPropertyChanged(nameof(IsStaticVisible));
            }
        }

        public bool IsWelcomeMessageVisible
        {
            get => _isWelcomeMessageVisible;
            set
            {
                _isWelcomeMessageVisible = value;
                OnPropertyChanged(nameof(IsWelcomeMessageVisible));
            }
        }

        public List<EventBasicData> Events
        {
            get => _events;
            set
            {
                _events = value;
                OnPropertyChanged(nameof(Events));
            }
        }

        /// <summary>
        /// Set independently of Events; the count is not computed from the list here.
        /// </summary>
        public long EventCount
        {
            get => _eventCount;
            set
            {
                _eventCount = value;
                OnPropertyChanged(nameof(EventCount));
            }
        }

        public ImageSource ResultImage
        {
            get => _resultImage;
            set
            {
                _resultImage = value;
                OnPropertyChanged(nameof(ResultImage));
            }
        }

        /// <summary>
        /// Stored as given, with no range enforced.
        /// </summary>
        public double Percentage
        {
            get => _percentage;
            set
            {
                _percentage = value;
                OnPropertyChanged(nameof(Percentage));
            }
        }

        public string StatusText
        {
            get => _statusText;
            set
            {
                _statusText = value;
                OnPropertyChanged(nameof(StatusText));
            }
        }

        public string SyncStatusText
        {
            get => _syncStatusText;
            set
            {
                _syncStatusText = value;
                OnPropertyChanged(nameof(SyncStatusText));
            }
        }

        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                _isLoading = value;
                OnPropertyChanged(nameof(IsLoading));
            }
        }

        public string Icon
        {
            get => _icon;
            set
            {
                _icon = value;
                OnPropertyChanged(nameof(Icon));
            }
        }

        public Color TextColor
        {
            get => _textColor;
            set
            {
                _textColor = value;
                OnPropertyChanged(nameof(TextColor));
            }
        }

        public bool IsOffline
        {
            get => _IsOffline;
            set
            {
                _IsOffline = value;
                OnPropertyChanged(nameof(IsOffline));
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

        public bool IsDescriptionTextVisible
        {
            get => _isDescriptionTextVisible;
            set
            {
                _isDescriptionTextVisible = value;
                OnPropertyChanged(nameof(IsDescriptionTextVisible));
            }
        }

        public string DescriptionText
        {
            get => _descriptionText;
            set
            {
                _descriptionText = value;
                OnPropertyChanged(nameof(DescriptionText));
            }
        }

        public bool IsScanButtonVisible
        {
            get => _isScanButtonVisible;
            set
            {
                _isScanButtonVisible = value;
                OnPropertyChanged(nameof(IsScanButtonVisible));
            }
        }

        public bool IsConfigButtonVisible
        {
            get => _isConfigButtonVisible;
            set
            {
                _isConfigButtonVisible = value;
                OnPropertyChanged(nameof(IsConfigButtonVisible));
            }
        }

        public bool IsEventListButtonVisible
        {
            get => _isEventListButtonVisible;
            set
            {
                _isEventListButtonVisible = value;
                OnPropertyChanged(nameof(IsEventListButtonVisible));
            }
        }

        public bool IsEventListVisible
        {
            get => _isEventListVisible;
            set
            {
                _isEventListVisible = value;
                OnPropertyChanged(nameof(IsEventListVisible));
            }
        }

        /// <summary>
        /// Reads the settings singleton on each get. When a hardware scanner is available this
        /// gives the "ManualConfig" text, and otherwise "ConfigScan". A change in availability
        /// raises no notification for this property, so bindings see it only when they read again.
        /// </summary>
        public string ConfigButtonText => !Singleton<SettingsService>.Instance.IsHardwareScannerAvailable 
            ? "ConfigScan".Translate() : "ManualConfig".Translate();

        public string StartScanButtonText => "ScanTickets".Translate();

        public string EventListButtonText => "ShowEventList".Translate();

        public string EventListTitle => "EventList".Translate();

        public string Close => "Close".Translate();

        public string OfflineStatusText => "Offline".Translate();

        /// <summary>
        /// Joins two translations with a space. The second call passes "ConnectionStatus" as an
        /// extra argument to Translate.
        /// </summary>
        public string SyncOfflineStatusText => "Synchronization".Translate() + " " + "offline".Translate("ConnectionStatus");

        /// <summary>
        /// Ends with a colon and a space, so a value can be appended after it.
        /// </summary>
        public string Synchronized => "Synchronized".Translate() + ": ";
    }
}
