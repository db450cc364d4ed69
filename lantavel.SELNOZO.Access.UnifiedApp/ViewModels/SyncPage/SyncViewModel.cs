/*
 * Drives the sync page: once the page appears, it reads the session's synced events and the sync
 * settings, and shows either a finished status or a loading status. While sync is still running,
 * it hands its handlers for percentage, event-list and error updates to SyncFrontendService. A
 * finished status shows either how many days remain until the next future event, or the synced
 * count with a five-second countdown that navigates to scanning by itself. The user can also tap
 * scan, config (behind an optional PIN) or the event list. Every navigation away detaches the sync
 * handlers, and _canClick lets only one navigation go through per instance.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using lantavel.selnozo.access.TransObjects;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using static lantavel.selnozo.access.TransObjects.EVACException;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Views.ErrorPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingScanPage;
using Xamarin.Forms;
using Timer = System.Timers.Timer;
using Xamarin.Essentials;
using System.Linq;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SyncPage
{
    public class SyncViewModel
    {
        #region Properties

        public PageLoadingSyncModel Model { get; }

        public ICommand StartScanning => new Command(OnStartScanning);
        public ICommand ConfigTapCommand => new Command(OnConfigTapped);
        public ICommand EventListTapCommand => new Command(OnEventListTapped);
        public ICommand EnterPINCommand => new Command(OnPINEntered);
        public ICommand CancelPINCommand => new Command(OnCancelPINTapped);
        #endregion Properties

        #region Fields

        private bool _isRelogonCalled = false;
        /// <summary>
        /// Set by TranslateEventList; when true, SetStatus shows the synced state even if the next
        /// event starts on a later day.
        /// </summary>
        private bool _hasActiveEvents = false;
        /// <summary>
        /// Guards OnStartScanning and GotToConfigPage; nothing in this class sets it back to true,
        /// so after either of them navigates, both are blocked for this instance.
        /// </summary>
        private bool _canClick = true;

        #region Timer

        private Timer _autoStartScanTimer;
        private Timer _startupTimer;
        #endregion Timer

        #endregion Fields

        #region Constructor

        public SyncViewModel()
        {
            this.Model = new PageLoadingSyncModel();
            this.SetTimers();
        }

        #endregion Constructor

        #region Methods

        /// <summary>
        /// Starts the 200 ms one-shot startup timer, whose handler StartupElapsed fills the model.
        /// </summary>
        internal void OnAppearing()
        {
            this._startupTimer?.Start();
        }
        /// <summary>
        /// Each callback is a single assigned delegate, so this replaces any earlier subscriber
        /// instead of adding to it.
        /// </summary>
        private void SetSyncDelegates()
        {
            Singleton<SyncFrontendService>.Instance.OnSyncedEventListChanged = this.SyncedEventListChanged;
            Singleton<SyncFrontendService>.Instance.OnSyncPercentageChanged = this.SyncPercentageChanged;
            Singleton<SyncFrontendService>.Instance.OnSyncErrorOccured = this.SyncErrorOccured;
        }

        /// <summary>
        /// Called before each navigation away, so updates from a sync that is still running no
        /// longer reach this page's model.
        /// </summary>
        private void RemoveSyncDelegates()
        {
            Singleton<SyncFrontendService>.Instance.OnSyncedEventListChanged = null;
            Singleton<SyncFrontendService>.Instance.OnSyncPercentageChanged = null;
            Singleton<SyncFrontendService>.Instance.OnSyncErrorOccured = null;
        }

        private void SetTimers()
        {
            // Both timers fire only once (AutoReset false) and start disabled; OnAppearing starts
            // the startup timer and SetEventsSyncronized starts the auto-scan timer.
            this._autoStartScanTimer = new Timer(5000.0)
            {
                AutoReset = false,
                Enabled = false
            };
            // This is the only place the handler is attached; StopTimer removes it, so after
            // StopTimer a later Start of this timer no longer triggers a scan.
            this._autoStartScanTimer.Elapsed += AutoStartScanElapsed;

            this._startupTimer = new Timer(200D)
            {
                AutoReset = false,
                Enabled = false
            };
            this._startupTimer.Elapsed += StartupElapsed;
        }

        /// <summary>
        /// Returns true when the status shown is final (no synced events, offline, or sync already
        /// at 100 % or more). Returns false while sync is still running or after an exception;
        /// StartupElapsed attaches the sync callbacks only on false. The returned Task is always
        /// already completed.
        /// </summary>
        private Task<bool> SetModel()
        {
            try
            {
                //start syncfrontend
                Singleton<SyncFrontendService>.Instance.StartSyncFrontend();

                bool isFastSyncMode = Singleton<SettingsService>.Instance.Config.syncMode == eSyncMode.auto;
                bool isLocallyLogon = Singleton<SessionService>.Instance.Session.LocallyLoggedOn;

                // Offline when logged on locally or when the sync mode is not auto; if both hold,
                // OfflineStatusText wins because it is assigned second.
                Model.IsOffline = isLocallyLogon | !isFastSyncMode;

                if (!isFastSyncMode)
                {
                    Model.SyncStatusText = Model.SyncOfflineStatusText;
                }

                if (isLocallyLogon)
                {
                    Model.SyncStatusText = Model.OfflineStatusText;
                }

                var list = Singleton<SessionService>.Instance.Session.GetSyncedEventList();
                // With no events the count becomes 0 and the final status follows without
                // TranslateEventList, so Model.Events and _hasActiveEvents keep their earlier
                // values.
                if (list.IsNullOrEmpty())
                {
                    Model.EventCount = 0;
                    SetStatus(false);
                    return Task.FromResult(true);
                }
                // TranslateEventList must run before SetStatus because it sets _hasActiveEvents,
                // which SetStatus reads.
                TranslateEventList(list);
                Model.EventCount = list.Count;
                if (Model.IsOffline)
                {
                    SetStatus(false);
                    return Task.FromResult(true);
                }
                // Sync had already finished before this page subscribed, so the stored percentage
                // is copied and the final status is shown.
                if (Singleton<SyncFrontendService>.Instance.Percentage >= 100)
                {
                    Model.Percentage = Singleton<SyncFrontendService>.Instance.Percentage;
                    SetStatus(false);
                    return Task.FromResult(true);
                }

                // Sync is still running: show loading and fall through to return false so the
                // callbacks get attached.
                SetStatus(true);
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error(
                    "SyncViewModel.SetSynchronizationModel: Error - " + ex.Message);
            }
            return Task.FromResult(false);
        }

        private void AutoStartScanElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            OnStartScanning();
        }

        private async void StartupElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            this._startupTimer?.Stop();
            if (!await this.SetModel())
                this.SetSyncDelegates();
        }

        /// <summary>
        /// Reached both from the scan command and from the auto-scan timer; once one of them has
        /// navigated, _canClick turns the other into a no-op.
        /// </summary>
        private void OnStartScanning()
        {
            if (!_canClick)
                return;
            Singleton<Logger>.Instance.Info("SyncViewModel.OnStartScanning : launched");
            try
            {
                this.RemoveSyncDelegates();
                _canClick = false;

                this.StopTimer();
                new LoadingScanView().Navigate();
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"SyncViewModel.OnStartScanning : {ex.InnerException}");
            }
        }

        private void OnConfigTapped()
        {
            Singleton<Logger>.Instance.Info("SyncViewModel.OnConfigTapped : launched");
            // The auto-scan timer is stopped before the PIN view or config page appears, so it
            // cannot switch to scanning in the meantime.
            this.StopTimer();
            // With no PIN enrolled the config page opens directly; otherwise OnPINEntered opens it
            // once the PIN matches.
            if (SettingsService.PinEnrolled)
            {
                Model.IsPinViewVisible = true;
                return;
            }
                GotToConfigPage();
        }

        private void OnEventListTapped()
        {
            try
            {
                List<EventData> syncedEventList = Singleton<SessionService>.Instance.Session.GetSyncedEventList();
                // Opens the dialog through the static hook of the most recently created
                // EventListViewModel; nothing happens if none exists, and ShowEventList ignores a
                // null or empty list.
                EventListViewModel.ShowForm?.Invoke(syncedEventList);
                this.StopTimer();
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("SyncViewModel.OnEventListTapped - Error: " + ex.Message);
            }
        }

        private void SetStatus(bool isLoading)
        {
            try
            {
                Model.TextColor = Model.ThemeColor;
                if (isLoading)
                {
                    if (!Model.IsLoading)
                        Model.IsLoading = true;
                    // During loading the scan button appears once some progress has been reported,
                    // e.g. at 1 % but not at 0 %.
                    if (Model.Percentage > 0)
                        Model.IsScanButtonVisible = true;
                    Model.StatusText = TranslateExtension.Translate("SynchronizingEvents");
                }
                else
                {
                    Model.IsLoading = false;
                    DateTime? lastSyncDate = Singleton<SettingsService>.Instance
                        .LastEventsSyncUTC;
                    // A missing value and default(DateTime) both display "-".
                    Model.LastSyncEventsDate = (lastSyncDate.HasValue
                        && lastSyncDate.Value != new DateTime()
                        ? lastSyncDate.Value.ToLocalTime().ToString()
                        : "-");
                    DateTime nextEventStartsAt = Singleton<SessionService>.Instance.Session.NextEventStartsAtUTC;
                    // Compares calendar dates in UTC, so a next event later today does not count
                    // as future. The future-events view is used only when no synced event is
                    // active; otherwise the synced view and the auto-scan countdown follow.
                    if (nextEventStartsAt.Date > DateTime.UtcNow.Date
                        && !_hasActiveEvents)
                    {
                        this.SetHasFutureEvents(nextEventStartsAt);
                    }
                    else
                    {
                        Model.IsScanButtonVisible = true;
                        this.SetEventsSyncronized();
                    }
                    
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Info(
                    $"SyncViewModel.SetStatus: Error! isLoading: {isLoading}, {ex.Message}");
            }
        }

        private void SetHasFutureEvents(DateTime nextEvent)
        {
            Model.TextColor = Model.YellowColor;
            Model.IsDescriptionTextVisible = true;
            Model.IsConfigButtonVisible = true;
            Model.IsProgressVisible = false;
            Model.IsScanButtonVisible = false;
            Model.IsEventListButtonVisible = false;
            Model.ResultImage = (ImageSource)"ic_no_active_events";
            // Both dates are cut to midnight, so the difference is a whole number of days: an
            // event two days ahead gives 2 and the plural text, one day ahead gives the singular
            // text.
            var diffMonth = (nextEvent.Date - DateTime.UtcNow.Date).TotalDays;
            Model.DescriptionText = "NoActiveEvent".Translate();
            if (diffMonth == 1)
                Model.StatusText = string.Format("NextEventInDay".Translate(), 1);
            else
                Model.StatusText = string.Format("NextEventInDays".Translate(), diffMonth);
        }

        private void SetEventsSyncronized()
        {
            Model.ResultImage = (ImageSource)"ic_sync_complete";
            Model.IsScanButtonVisible = true;
            // The event-list button shows only when Events has at least one row.
            Model.IsEventListButtonVisible = Model.Events.Any();
            Model.TextColor = Model.ThemeColor;
            if (Model.EventCount == 1L)
                Model.StatusText = string.Format("EventSynchronized".Translate(), 1);
            else
                Model.StatusText = string.Format("EventsSynchronized".Translate(),
                    Model.EventCount);
            // Starts the five-second one-shot countdown to OnStartScanning; it has no effect once
            // StopTimer has detached the handler.
            _autoStartScanTimer?.Start();
        }

        /// <summary>
        /// Also sets _hasActiveEvents. Unlike EventListViewModel, the month is numeric and hour and
        /// minute are not zero-padded, so 9:05 local gives "9:5".
        /// </summary>
        private void TranslateEventList(IList<EventData> list)
        {
            try
            {
                _hasActiveEvents = list.Any(x => x.EventIsActive);
                List<EventBasicData> eventBasicDataList = new List<EventBasicData>();
                foreach (EventData eventData in list)
                {
                    DateTime t = eventData.EventDateUTC.ToLocalTime();
                    EventBasicData eventBasicData = new EventBasicData()
                    {
                        Index = list.IndexOf(eventData),
                        EventTitle = eventData.EventTitle,
                        EventDayLocal = t.Day.ToString(),
                        EventMonthYearLocal = t.Month + "." + t.Year.ToString(),
                        EventTimeLocal = string.Format("{0}:{1}", t.Hour, t.Minute),
                        EventStatusColor = eventData.EventIsActive ? Color.Green : Color.Red
                    };
                    eventBasicDataList.Add(eventBasicData);
                }

                Model.Events = eventBasicDataList;
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error(
                    "SyncViewModel.TranslateEventList: Error - " + ex.Message);
            }
        }

        private void OnPINEntered()
        {
            // A wrong PIN clears the entry and shows the wrong-PIN message, leaving the PIN view
            // open for another try.
            if (!SettingsService.CheckSettingsPin(Model.PIN))
            {
                Model.PIN = "";
                MessageBoxService.DisplayMessage(
                    "Error".Translate(),
                    eErrorCode.CL_Wrong_Settings_Pin.Translate());
                return;
            }
            else
            {
                Model.IsPinViewVisible = false;
                Model.PIN = "";
                GotToConfigPage();
            }
        }
        private void OnCancelPINTapped()
        {
            Model.IsPinViewVisible = false;
        }

        /// <summary>
        /// Shares _canClick with OnStartScanning, so only the first of the two navigations goes
        /// through.
        /// </summary>
        private void GotToConfigPage()
        {
            if (!_canClick)
                return;
            Singleton<Logger>.Instance.Info("SyncViewModel.GotToConfigPage : launched");
            _canClick = false;
            RemoveSyncDelegates();
            PageExtension.LoadConfigPage();
        }

        private void StopTimer()
        {
            try
            {
                if (this._autoStartScanTimer == null)
                    return;
                this._autoStartScanTimer.Stop();
                // Detaching the handler, not just stopping the timer, keeps a later Start in
                // SetEventsSyncronized from navigating to scanning.
                this._autoStartScanTimer.Elapsed -= AutoStartScanElapsed;
                this._autoStartScanTimer.Enabled = false;
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error(
                    "SyncViewModel.StopTimer - Error: " + ex.Message);
            }
        }

        private void SyncErrorOccured(Exception ex)
        {
            Singleton<Logger>.Instance.Info(
                $"SyncViewModel.SyncErrorOccured (IsRelogonAlreadyCalled: {this._isRelogonCalled}):  {ex.Message}");

            try
            {
                if (this._isRelogonCalled) return;
                Singleton<SessionService>.Instance.Session.SetSyncFrontend(null);

                // An EVACException first shows an info message with its translated error code, and
                // the error page opens from the message callback; any other exception goes
                // straight to the error page.
                if (ex is EVACException eVACException)
                    MessageBoxService.DisplayMessageResult((() =>
                        {
                            new ErrorView(ex).Navigate();
                        }), 
                        "Info".Translate(),
                        eVACException.errorCode.Translate());
                else
                    new ErrorView(ex).Navigate();
            }
            catch (Exception ex2)
            {
                Singleton<Logger>.Instance.Error(
                    "SyncViewModel.SyncErrorOccured : Error throwing " + ex.Message + "! " + ex2.Message);
            }
        }

        /// <summary>
        /// Runs on the thread pool: 100 or more gives the final status, 1 to 99 the loading status,
        /// and 0 or below only stores the percentage.
        /// </summary>
        private async void SyncPercentageChanged(int percentage)
        {
            await Task.Run(() =>
            {
                Singleton<Logger>.Instance.Info(
                    $"SyncViewModel.SyncPercentageChanged : GotPercentage: {percentage}");
                Model.Percentage = percentage;
                if (percentage >= 100)
                {
                    SetStatus(false);
                }
                else if (percentage > 0) SetStatus(true);
            }).ConfigureAwait(false);
        }

        /// <summary>
        /// A null list is handled like an empty one. An empty list ends loading with the final
        /// status; a non-empty one only refreshes the rows and count, leaving the status to the
        /// percentage callback.
        /// </summary>
        private async void SyncedEventListChanged(List<EventData> eventList)
        {
            await Task.Run(() =>
            {
                if (eventList != null)
                {
                    int count = eventList.Count;
                    Singleton<Logger>.Instance.Info(
                        $"SyncViewModel.SyncedEventListChanged : GotEventCount: {count}");
                    Model.EventCount = count;
                    TranslateEventList(eventList);
                    if (count == 0)
                        SetStatus(false);
                }
                else
                {
                    Singleton<Logger>.Instance.Info(
                        "SyncViewModel.SyncedEventListChanged with null : GotEventCount: 0");
                    Model.EventCount = 0L;
                    SetStatus(false);
                }
            }).ConfigureAwait(false);
        }

        #endregion Methods
    }
}
