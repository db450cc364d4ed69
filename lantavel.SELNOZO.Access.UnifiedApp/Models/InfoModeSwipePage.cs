/*
 * Holds the data shown on one info-mode page. Stored strings for the headers, the expected scan
 * result and the event, customer and seat details notify through BindableBase. The scan-history
 * list is a plain property, and the remaining read-only members are computed on every read: two
 * visibility flags, the current area names from the session singleton, and translated labels.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using System.Collections.Generic;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class InfoModeSwipePage : BindableBase
    {
        /// <summary>
        /// Neither replacing this list nor adding to it raises a change, so bindings see new rows
        /// only when they read the property again.
        /// </summary>
        public List<InfoModeScanHistory> ScanHistoryList { get; set; }

        /// <summary>
        /// The backing field is named _infoModeSubHeader, not after the property.
        /// </summary>
        public string InfoSubHeader
        {
            get
            {
                return _infoModeSubHeader;
            }
            set
            {
                _infoModeSubHeader = value; 
                OnPropertyChanged("InfoSubHeader");
            }
        }

        public string ExpectedScanResult
        {
            get
            {
                return _expectedScanResult;
            }
            set
            {
                _expectedScanResult = value; 
                OnPropertyChanged("ExpectedScanResult");
            }
        }

        public Color ExpectedResultColor
        {
            get
            {
                return _expectedResultColor;
            }
            set
            {
                _expectedResultColor = value;
                OnPropertyChanged("ExpectedResultColor");
            }
        }

        public string ExpectedResultIcon
        {
            get
            {
                return _expectedResultIcon;
            }
            set
            {
                _expectedResultIcon = value;
                OnPropertyChanged("ExpectedResultIcon");
            }
        }

        public string EventTitle
        {
            get
            {
                return _eventTitle;
            }
            set
            {
                _eventTitle = value;
                OnPropertyChanged("EventTitle");
            }
        }

        public string EventDate
        {
            get
            {
                return _eventDate;
            }
            set
            {
                _eventDate = value;
                OnPropertyChanged("EventDate");
            }
        }

        public string EventTime
        {
            get
            {
                return _eventTime;
            }
            set
            {
                _eventTime = value;
                OnPropertyChanged("EventTime");
            }
        }

        public string CustomerName
        {
            get
            {
                return _customerName;
            }
            set
            {
                _customerName = value;
                OnPropertyChanged("CustomerName");
            }
        }

        public string SeatInfo
        {
            get
            {
                return _seatInfo;
            }
            set
            {
                _seatInfo = value;
                OnPropertyChanged("SeatInfo");
            }
        }

        public string HistoryHeader
        {
            get
            {
                return _historyHeader;
            }
            set
            {
                _historyHeader = value;
                OnPropertyChanged("HistoryHeader");
            }
        }

        /// <summary>
        /// Computed on every read and false for a null or empty CustomerName. The CustomerName
        /// setter raises only "CustomerName", so a binding to this flag is not told when it
        /// changes.
        /// </summary>
        public bool IsCustomerDataVisible
        {
            get
            {
                return !string.IsNullOrEmpty(CustomerName);
            }
        }

        /// <summary>
        /// Behaves the same way for SeatInfo: false when SeatInfo is null or empty, and no change
        /// is raised when SeatInfo is set.
        /// </summary>
        public bool IsSeatInfoVisible
        {
            get
            {
                return !string.IsNullOrEmpty(SeatInfo);
            }
        }

        /// <summary>
        /// Each read goes to SessionService's current session, so the value follows the session but
        /// raises no change when the session's area changes.
        /// </summary>
        public string CurrentArea
        {
            get
            {
                return Singleton<SessionService>.Instance.Session.CurSourceAreaName;
            }
        }

        public string TargetArea
        {
            get
            {
                return Singleton<SessionService>.Instance.Session.CurTargetAreaName;
            }
        }

        /// <summary>
        /// This label and the ones below are translated again on every read, so they show a new
        /// language only when bindings re-read them.
        /// </summary>
        public string SourceAreaLabel
        {
            get
            {
                return "SourceArea".Translate();
            }
        }

        public string TargetAreaLabel
        {
            get
            {
                return "TargetArea".Translate();
            }
        }

        public string NextScanResultLabel
        {
            get
            {
                return "NextScanWouldResultIn".Translate();
            }
        }

        public string EventLabel
        {
            get
            {
                return "Event".Translate();
            }
        }

        /// <summary>
        /// Backing fields for the notifying properties above. The computed properties have no
        /// fields.
        /// </summary>
        private string _infoModeSubHeader;
        private string _expectedScanResult;
        private Color _expectedResultColor;
        private string _expectedResultIcon;
        private string _eventTitle;
        private string _eventDate;
        private string _eventTime;
        private string _customerName;
        private string _seatInfo;
        private string _historyHeader;
    }
}
