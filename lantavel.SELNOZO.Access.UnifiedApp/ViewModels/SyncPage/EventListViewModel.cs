/*
 * Turns a list of synced events into display rows and shows them in a dialog whose positive button
 * hides it again. Each new instance stores its ShowEventList in the static ShowForm, so other code
 * can open the dialog without holding a reference, and the most recently created instance receives
 * those calls.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Windows.Input;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SyncPage
{
    public class EventListViewModel : IDialogViewModelTemplate
    {
        #region Properties

        /// <summary>
        /// Static, so it holds only one target at a time; it stays null until an instance is
        /// created, which is why callers use ?.Invoke.
        /// </summary>
        public static Action<IList<EventData>> ShowForm;
        
        public ICommand NegativeButtonCommand => null;
        public ICommand PositiveButtonCommand => new Command(PositiveButtonTapped);

        public EventListModel Model { get; private set; }
        #endregion Properties

        #region Constructor

        public EventListViewModel()
        {
            this.Model = new EventListModel();
            ShowForm = ShowEventList;
        }

        #endregion Constructor

        #region Methods

        public void ShowEventList(IList<EventData> list)
        {
            try
            {
                // A null or empty list leaves the dialog closed and the model unchanged.
                if (list == null || (list != null && list.Count == 0)) return;

                DateTime? lastUpdateDate = Singleton<SettingsService>.Instance.LastEventsSyncUTC;
                // Without a stored last sync time, LastUpdatedText keeps whatever it held before.
                if (lastUpdateDate != null
                    && lastUpdateDate.HasValue)
                    this.Model.LastUpdatedText = string.Format(
                        "{0}: {1}",
                        TranslateExtension.Translate("LastRefresh"),
                        lastUpdateDate.Value.ToLocalTime());
                List<EventBasicData> eventBasicDataList = new List<EventBasicData>();
                foreach (EventData eventData in list)
                {
                    DateTime t = eventData.EventDateUTC.ToLocalTime();
                    string monthName =
                        CultureInfo.CurrentCulture.DateTimeFormat.GetAbbreviatedMonthName(t.Month);
                    // Hour and minute are padded to two digits, so 9:05 local shows as "09:05";
                    // the month is the current culture's abbreviated name followed by the year.
                    string hourString =
                        t.Hour < 10 ? string.Format("0{0}", t.Hour) : string.Format("{0}", t.Hour);
                    string minuteString = t.Minute < 10
                        ? string.Format("0{0}", t.Minute)
                        : string.Format("{0}", t.Minute);

                    // Index is the position IndexOf finds, so an event equal to an earlier one
                    // gets the earlier position.
                    EventBasicData eventBasicData = new EventBasicData()
                    {
                        Index = list.IndexOf(eventData),
                        EventTitle = eventData.EventTitle,
                        EventDayLocal = t.Day.ToString(),
                        EventMonthYearLocal =
                            string.Format("{0} {1}", monthName, t.Year),
                        EventTimeLocal = hourString + ":" + minuteString,
                        EventStatusColor =
                            eventData.EventIsActive ? Color.Green : Color.Red
                    };
                    eventBasicDataList.Add(eventBasicData);
                }

                // Events and IsFormVisible are assigned only after every row is built, so a
                // failure on any event is logged below and leaves the dialog as it was.
                Model.Events = eventBasicDataList;
                Model.IsFormVisible = true;
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error(
                    "EventListViewModel.TranslateEventList: Error - " + ex.Message);
            }
        }

        private void PositiveButtonTapped()
        {
            Model.IsFormVisible = false;
        }

        #endregion Methods
    }
}
