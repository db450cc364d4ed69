/*
 * Provides the data for an event list dialog. EventBasicData holds one event's title, local day,
 * month-year and time strings, an index and a status color, and EventListModel holds a list of
 * them with a last-updated text, a visibility flag and translated labels. Both inherit
 * BindableBase and raise change notifications from their setters. EventListModel also implements
 * IDialogModelTemplate through plain auto-properties that decide which dialog buttons are shown
 * and enabled.
 */
using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class EventBasicData : BindableBase
    {
        private int _index;
        private string _eventTitle;
        private string _eventDayLocal;
        private string _eventMonthYearLocal;
        private string _eventTimeLocal;
        private Color _eventStatusColor;

        /// <summary>
        /// Index of event
        /// </summary>
        public int Index
        {
            get { return _index; }
            set
            {
                _index = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Event title
        /// </summary>
        public string EventTitle
        {
            get { return _eventTitle; }
            set
            {
                _eventTitle = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Event day of Start Date (in local time zone)
        /// </summary>
        public string EventDayLocal
        {
            get { return _eventDayLocal; }
            set
            {
                _eventDayLocal = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Event month/year of Start Data (in local time zone)
        /// </summary>
        public string EventMonthYearLocal
        {
            get { return _eventMonthYearLocal; }
            set
            {
                _eventMonthYearLocal = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Event start time of Start Date (in local time zone)
        /// </summary>
        public string EventTimeLocal
        {
            get { return _eventTimeLocal; }
            set
            {
                _eventTimeLocal = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Icon for clock display
        /// </summary>
        public string IconClock
        {
            get { return "\uf017"; }
        }

        /// <summary>
        /// Event Status color (not on sale yet, on sale now, sold out)
        /// </summary>
        public Color EventStatusColor
        {
            get { return _eventStatusColor; }
            set
            {
                _eventStatusColor = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Starts every text field as an empty string and the color as transparent, so a new item
        /// binds to blank text with no color rather than null; Index stays 0.
        /// </summary>
        public EventBasicData()
        {
            _eventTitle = "";
            _eventStatusColor = Color.Transparent;
            _eventDayLocal = "";
            _eventMonthYearLocal = "";
            _eventTimeLocal = "";
        }

    }

    public class EventListModel : BindableBase, IDialogModelTemplate

    {
        #region Backing fields

        private List<EventBasicData> _events;
        private bool _isFormVisible;
        private string _lastUpdatedText;

        #endregion

        public EventListModel()
        {
            // Starts with an empty list so a bound view never sees null.
            Events = new List<EventBasicData>();
        }
        #region Properties

        /// <summary>
        /// A notification fires only when the whole list is replaced; items added to the current
        /// List are not seen by a bound view, so assign a new list to refresh it.
        /// </summary>
        public List<EventBasicData> Events
        {
            get { return _events; }
            set
            {
                _events = value;
                OnPropertyChanged();
            }
        }

        public string LastUpdatedText
        {
            get { return _lastUpdatedText; }
            set
            {
                _lastUpdatedText = value;
                OnPropertyChanged();
            }
        }

        public bool IsFormVisible
        {
            get { return _isFormVisible; }
            set
            {
                _isFormVisible = value;
                OnPropertyChanged();
            }
        }

        public string TitleIcon
        {
            get { return "\uf022"; }
        }

        #endregion

        #region Labels

        public string TitleLabel
        {
            get { return "EventList".Translate(); }
        }

        /// <summary>
        /// Both button labels use the same Close key.
        /// </summary>
        public string NegativeButtonLabel
        {
            get { return "Close".Translate(); }
        }

        public string PositiveButtonLabel
        {
            get { return "Close".Translate(); }
        }

        #endregion

        #region IDialogModelTemplate Implementation

        /// <summary>
        /// By default the negative button is hidden and the positive button is visible and enabled.
        /// These auto-properties raise no change notification, so values set after binding do not
        /// reach the view.
        /// </summary>
        public bool IsNegativeButtonVisible { get; set; }
        public bool IsNegativeButtonEnabled { get; set; } = true;

        public bool IsPositiveButtonVisible { get; set; } = true;
        public bool IsPositiveButtonEnabled { get; set; } = true;

        #endregion

    }

}
