/*
 * Keeps the scan page header in step with settings, the shared session and the sync service,
 * writing every result into a ScanViewHeaderModel. The constructor calls OnAppearing, which reads
 * flags from SettingsService and registers this instance's handlers on the SyncFrontendService
 * singleton and on the static Action properties. It then restores the stored area change, applies
 * the current connection state and redraws the header mode. Other view models reach the header
 * only through those static actions, so they drive whichever instance ran OnAppearing last. Most
 * paths end in UpdateAreas, which copies progress and area names and then rebuilds the statistics
 * text.
 */
using lantavel.selnozo.access.TransObjects;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Views.ErrorPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingPage;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;
using Exception = System.Exception;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage
{
    public class HeaderViewModel
    {
        /// <summary>
        /// Starts at none and is moved to idling by the first percentage report;
        /// SyncPercentageChanged is the only method here that reads or writes it.
        /// </summary>
        private eSyncState _syncStatus = eSyncState.none;
        /// <summary>
        /// Read through the property on each access, so a session replaced in SessionService is
        /// picked up without building a new view model.
        /// </summary>
        private ClientSession _session => Singleton<SessionService>.Instance.Session;
        /// <summary>
        /// True while a relogon or a terminal-in-use or password-change dialog is being handled; it
        /// keeps OnDisappearing from removing the sync handlers and stops SyncErrorOccured from
        /// opening a second dialog.
        /// </summary>
        private bool _relogonTriggered = false;
         

        public ScanViewHeaderModel Model { get; private set; }

        /// <summary>
        /// These static slots stay null until SetActions runs, and then point at the methods of the
        /// last instance that ran OnAppearing.
        /// </summary>
        internal static Action<bool> SetInfoMode { get; set; }
        internal static Action<bool> SetCheckIn { get; set; }

        internal static Action AreasChanged { get; set; }
        internal static Action<Models.AreaChange> SetSelectedArea { get; set; }
        internal static Action Relogon { get; set; }
        internal static Action<string> SetScanIcon { get; set; }
        internal static Action SetDecryptionPresent { get; set; }
        /// <summary>
        /// Each getter builds a new Command whose body forwards to a static action on another view
        /// model and does nothing while that action is unset.
        /// </summary>
        public ICommand SettingsTapCommand => new Command(
           () =>
           {
               ScanViewModel.ShowSettings?.Invoke();
           });

        public ICommand AreaChangeTapCommand => new Command(
           () =>
           {
               AreaChangesViewModel.ShowForm?.Invoke();
           });

        public ICommand HIDModeTapCommand => new Command(
           () =>
           {
               ScanViewModel.SetHidMode?.Invoke();
           });

        public ICommand ConnectionInfoTapCommand => new Command(
           () =>
           {
               ConnectionInfoViewModel.ShowForm?.Invoke();
           });
        /// <summary>
        /// Tapping the expanded sync view hides it by clearing the model flag.
        /// </summary>
        public ICommand HeaderSyncViewTapCommand => new Command(
            () =>
            {
                Model.IsSyncHeaderFullVisible = false;
            });
        /// <summary>
        /// The model must exist before OnAppearing runs, since every step in it writes into Model.
        /// </summary>
        public HeaderViewModel()
        {
            Model = new ScanViewHeaderModel();
            // OnAppearing is async void, so the constructor returns before the awaited steps
            // finish, and any exception they throw is only logged.
            OnAppearing();
        }

        /// <summary>
        /// Order matters: settings flags are read first so that RefreshHeaderMode uses current
        /// values, and the handlers are registered before the connection state is applied.
        /// _relogonTriggered is cleared so a fresh appearance starts outside any relogon.
        /// </summary>
        internal async void OnAppearing()
        {
            try
            {
                RefreshHeaderFlags();
                _relogonTriggered = false;

                SetSyncDelegates();
                SetActions();

                await LoadLastAreaChange();
                await ConnectionStateChanged(_session.ConnectionState);
                await RefreshHeaderMode();
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"HeaderViewModel.OnAppearing: Error - {ex.Message}");
            }
        }

        internal void OnDisappearing()
        {
            // During a relogon the handlers are kept, so sync callbacks keep reaching this header.
            if (_relogonTriggered) return;
            DisposeSyncDelegates();
        }

        private void SetSyncDelegates()
        {
            Singleton<Logger>.Instance.Info($" HeaderViewModel.SetSyncDelegates : launched");

            // Plain assignment replaces whatever handlers were set before, so the service calls
            // back into one header at a time.
            Singleton<SyncFrontendService>.Instance.OnSyncedEventListChanged = SyncedEventListChanged;
            Singleton<SyncFrontendService>.Instance.OnSyncPercentageChanged = SyncPercentageChanged;
            Singleton<SyncFrontendService>.Instance.OnSyncErrorOccured = SyncErrorOccured;
            Singleton<SyncFrontendService>.Instance.OnConnectionStateChanged = ConnectionStateChangedAsync;
            Singleton<SyncFrontendService>.Instance.OnSyncStateChanged = SyncStateChanged;
        }

        private void DisposeSyncDelegates()
        {
            Singleton<Logger>.Instance.Info($"HeaderViewModel.DisposeSyncDelegates : launched");

            // The slots are cleared whichever instance last filled them.
            Singleton<SyncFrontendService>.Instance.OnSyncedEventListChanged = null;
            Singleton<SyncFrontendService>.Instance.OnSyncPercentageChanged = null;
            Singleton<SyncFrontendService>.Instance.OnSyncErrorOccured = null;
            Singleton<SyncFrontendService>.Instance.OnConnectionStateChanged = null;
            Singleton<SyncFrontendService>.Instance.OnSyncStateChanged = null;
        }

        private void SetActions()
        {
            AreasChanged = UpdateAreasAsync;
            Relogon = RelogonTrigger;
            SetInfoMode = SetInfoModeInternal;
            SetCheckIn = SetCheckInMode;
            SetScanIcon = SetScanIconInternal;
            SetDecryptionPresent = SetDecryptionPresentInternal;
        }

        /// <summary>
        /// Model.Statistics is written only when statistics are visible, and totals take precedence
        /// over percentage-only. Example: Percentage 40, TicketsInArea 120 and TotalTickets 300
        /// give "(40%, 120/300)"; with only percentages enabled the text is "(40%)". With neither
        /// setting on, the previous text stays. Errors are logged, and every path returns an
        /// already completed task.
        /// </summary>
        private Task UpdateStatistics()
        {
            try
            {
                Singleton<Logger>.Instance.Info("HeaderViewModel.UpdateStatistics : launched");

                if (Model.IsStatisticVisible)
                {
                    var entries = _session.GetEntries();

                    var useShowTotals = SettingsService.IsTotalsStatVisible;
                    if (useShowTotals)
                    {
                        Model.Statistics = string.Format("({0}%, {1}/{2})",
                            entries.Percentage,
                            entries.TicketsInArea,
                            entries.TotalTickets);
                        return Task.CompletedTask;
                    }
                    var useShowPercentages = SettingsService.IsPercentageStatVisible;
                    if (useShowPercentages)
                    {
                        Model.Statistics = string.Format("({0}%)",
                           entries.Percentage);
                        return Task.CompletedTask;
                    }
                }
            }
            catch (Exception e)
            {
                Singleton<Logger>.Instance.Error($"HeaderViewModel.UpdateStatistics - Error: {e.Message})");
            }
            return Task.CompletedTask;
        }

        private Task UpdateAreas()
        {
            Singleton<Logger>.Instance.Info($"HeaderViewModel.UpdateAreas : launched");
            // CurSyncPercentage is on a 0 to 100 scale and Progress on 0 to 1; for example 75
            // becomes 0.75.
            Model.Progress = _session.CurSyncPercentage / 100f;
            Model.SourceArea = _session.CurSourceAreaName;
            Model.TargetArea = _session.CurTargetAreaName;

            // The torch view is told about the area change before the statistics are rebuilt.
            TorchViewModel.AreaChanged?.Invoke();

            return UpdateStatistics();
        }
        /// <summary>
        /// Adapts UpdateAreas to the parameterless AreasChanged action; being async void, any
        /// exception from it never reaches the caller.
        /// </summary>
        private async void UpdateAreasAsync()
        {
            await UpdateAreas().ConfigureAwait(false);
        }

        /// <summary>
        /// The flag stays true across the awaited refresh, so an OnDisappearing that arrives
        /// meanwhile keeps the sync handlers. Settings and translations are re-read before the
        /// header is redrawn.
        /// </summary>
        private async void RelogonTrigger()
        {
            _relogonTriggered = true;
            RefreshHeaderFlags();
            Model.RefreshTranslations();
            await RefreshHeaderMode();
            _relogonTriggered = false;
        }
        private async void SetInfoModeInternal(bool val)
        {
            Model.IsInfoActive = val;
            // Only-check-in holds only while check-in is on and info is off; turning info on with
            // check-in active sets it to false.
            Model.IsOnlyCheckInActive = Model.IsCheckInActive && !val;
            await RefreshHeaderMode();
        }

        private async void SetCheckInMode(bool val)
        {
            Model.IsCheckInActive = val;
            // Same rule seen from the check-in side: enabling check-in sets only-check-in when
            // info mode is off.
            Model.IsOnlyCheckInActive = val && !Model.IsInfoActive;
            await RefreshHeaderMode();
        }

        private void SetScanIconInternal(string val)
        {
            Model.HeaderScanIcon = val;
        }
        private void SetDecryptionPresentInternal()
        {
            Model.DecryptionKeyPresent = true;
        }
        /// <summary>
        /// The two flags pick the texts: info without check-in uses the info check-out texts, info
        /// with check-in the info mode texts, and check-out alone the check-out texts. Check-in
        /// without info clears title, description and icon. Every branch ends in UpdateAreas.
        /// </summary>
        private Task RefreshHeaderMode()
        {
            if (Model.IsInfoActive && !Model.IsCheckInActive)
            {
                Model.HeaderDescription = Model.InfoCheckOutActiveDesc;
                Model.HeaderTitle = Model.InfoCheckOutActiveText;
                Model.HeaderIcon = "f733";
                return UpdateAreas();
            }
            else if (Model.IsInfoActive)
            {
                Model.HeaderDescription = Model.InfoModeActiveDesc;
                Model.HeaderTitle = Model.InfoModeActiveText;
                Model.HeaderIcon = "f733";
                return UpdateAreas();
            }
            else if (!Model.IsCheckInActive)
            {
                Model.HeaderDescription = Model.CheckOutActiveDesc;
                Model.HeaderTitle = Model.CheckOutActiveText;
                Model.HeaderIcon = "f2f5";
                return UpdateAreas();
            }
            else
            {
                Model.HeaderDescription = string.Empty;
                Model.HeaderTitle = string.Empty;
                Model.HeaderIcon = string.Empty;
                return UpdateAreas();
            }
        }

        private void RefreshHeaderFlags()
        {
            Model.IsInfoActive = SettingsService.IsInfoModeActive;
            Model.IsHIDAllowed = !SettingsService.IsHIDSwitchDisabled;
            // The scan icon is taken from whether HID mode is the default setting.
            Model.HeaderScanIcon = SettingsService.IsHIDModeDefault ? "f464" : "f11c";
            // IsStatisticVisible is assigned only when it differs, so an unchanged value is not
            // set again.
            if (Model.IsStatisticVisible != SettingsService.IsStatisticVisible)
            {
                Model.IsStatisticVisible = SettingsService.IsStatisticVisible;
            }
        }

        /// <summary>
        /// The stored area change is applied only if its ID is still among the session's area
        /// changes; otherwise CurrentAreaChangeID is left as it was. Any exception here is dropped
        /// without logging.
        /// </summary>
        private Task LoadLastAreaChange()
        {
            try
            {
                var areaChanges = Singleton<SessionService>.Instance.Session.AreaChangeDict.Values.ToList();
                var ids = areaChanges.Select(x => x.AreachangeID).ToList();
                var curVal = SettingsService.CurrentAreaChange;
                if (!ids.Contains(curVal)) return Task.CompletedTask;
                Singleton<SessionService>.Instance.Session.CurrentAreaChangeID = curVal;
            }
            catch
            {
                // ignored
            }
            return Task.CompletedTask;
        }

        /// <summary>
        /// shouldSyncIconRun is true for any state outside errors, paused, No_Connection and
        /// disabled. When it differs from IsSyncRunning, the running look is applied and the method
        /// returns, so the state-specific blocks below run only when the running state is
        /// unchanged.
        /// </summary>
        public void SyncStateChanged(eSyncState syncState)
        {
            Singleton<Logger>.Instance.Info($"HeaderViewModel.SyncStateChanged : launched, status: {syncState}");

            var isSyncError = syncState == eSyncState.errors
                              || syncState == eSyncState.paused;

            var isSyncing = syncState == eSyncState.errors
                || syncState == eSyncState.No_Connection
                || syncState == eSyncState.disabled;

            var shouldSyncIconRun = !isSyncError && !isSyncing;

            if (Model.IsSyncRunning != shouldSyncIconRun)
            {
                Model.IsSyncStaticImageVisible = false;
                Model.HeaderSyncImage = ImageSource.FromFile("ic_sync_green");
                Model.HeaderSyncIcon = "\uf2f1";
                Model.SyncStatusOK = true;
                Model.ConnectionStatus = "Connected".Translate("ConnectionApp");
                Model.IsSyncRunning = shouldSyncIconRun;
                // The progress bar shows only while Progress is strictly between 0 and 1.
                Model.IsProgressVisible = Model.Progress > 0.0d && Model.Progress < 1.0d;

                // no await, like in xamarin, is intended
                Task.Run(async () => { await UpdateStatistics().ConfigureAwait(false); });

                return;
            }

            // Errors and paused stop the sync animation before the state-specific looks are
            // applied.
            if (isSyncError)
            {
                Model.IsSyncStaticImageVisible = false;
                Model.IsSyncRunning = false;
            }

            // The errors state with an existing connection is shown as an error look. The none
            // state, like the disabled state, clears the status text and the
            // icon.
            if (syncState == eSyncState.errors && _session.ConnectionIsExisting)
            {
                Model.IsSyncStaticImageVisible = true;
                Model.ConnectionStatus = "Error".Translate("ConnectionApp");
                Model.HeaderSyncStaticImage = ImageSource.FromFile("ic_sync_error");
                Model.SyncStatusOK = false;
                Model.HeaderSyncIcon = "\uf071";
            }
            if (syncState == eSyncState.No_Connection)
            {
                Model.IsSyncStaticImageVisible = true;
                Model.ConnectionStatus = "Disconnected".Translate("ConnectionApp");
                Model.HeaderSyncStaticImage = ImageSource.FromFile("ic_sync_offline_green");
                Model.SyncStatusOK = true;
                Model.HeaderSyncIcon = "\uf2f1";
            }
            if (syncState == eSyncState.disabled || syncState == eSyncState.none)
            {
                Model.IsSyncStaticImageVisible = true;
                Model.ConnectionStatus = string.Empty;
                Model.HeaderSyncStaticImage = ImageSource.FromFile(string.Empty);
                Model.SyncStatusOK = true;
                Model.HeaderSyncIcon = string.Empty;
            }
        }

        /// <summary>
        /// The error look is always applied; only an EVACException gets further handling.
        /// Terminal-in-use and password-change codes shut the session down and show a message, and
        /// they leave _relogonTriggered true so later errors open no further dialog. Other codes
        /// clear the flag and pass the exception to ScanResultMediator.
        /// </summary>
        public void SyncErrorOccured(Exception ex)
        {
            Singleton<Logger>.Instance.Error($"HeaderViewModel.SyncErrorOccured : launched, error: {ex.Message}");
            Model.HeaderSyncStaticImage = ImageSource.FromFile("ic_sync_error");
            Model.HeaderSyncIcon = "\uf071";
            Model.SyncStatusOK = false;
            Model.ConnectionStatus = "Error".Translate("ConnectionApp");

            if (ex is EVACException)
            {
                // A relogon is already in progress, so this error is not shown again.
                if (_relogonTriggered) { return; }
                _relogonTriggered = true;
                var title = "Info".Translate();
                var message = ((EVACException)ex).errorCode.Translate();
                var supportMessage = "PasswordChangeNeeded".Translate();
                var errorCode = (int)((EVACException)ex).errorCode;
                if (errorCode == (int)EVACException.eErrorCode.Terminal_In_Use_Please_Relogon)
                {
                    Singleton<SessionService>.Instance.Session.Shutdown(null, null);
                    // Confirming the message replaces the main page with a new LoadingView.
                    MessageBoxService.DisplayMessageResult(() =>
                            Application.Current.MainPage = new LoadingView(true)
                        , title, message, null); //user should not press CANCEL anyway
                }
                else if (errorCode == (int)EVACException.eErrorCode.Please_change_password)
                {
                    Singleton<SessionService>.Instance.Session.Shutdown(null, null);
                    // Confirming the message loads an ErrorView built from this exception.
                    MessageBoxService.DisplayMessageResult(() => new ErrorView(ex).LoadPage()
                        , title, supportMessage, null); //user should not press CANCEL anyway
                }
                else
                {
                    _relogonTriggered = false;
                    ScanResultMediator.HandleErrors(ex);
                }
            }
        }

        public void SyncedEventListChanged(List<EventData> eventList)
        {
            // Only the count is logged; the list changes nothing in the header.
            Singleton<Logger>.Instance.Info($"HeaderViewModel.SyncedEventListChanged : launched, EventList Count: {eventList.Count}");
        }

        /// <summary>
        /// Equal reports are skipped after the first: two reports of 40 both give 0.4, so the
        /// second returns before touching the model. A report of 50 sets Progress to 0.5, shows the
        /// bar and sets the downloading text ending in "50 %"; a report of 100 hides the bar.
        /// </summary>
        public async void SyncPercentageChanged(int percentage)
        {
            Singleton<Logger>.Instance.Info($"HeaderViewModel.SyncPercentageChanged : launched, percentage: {percentage}");

            // The first percentage report moves the stored status from none to idling. Later calls
            // leave it alone.
            if (_syncStatus == eSyncState.none)
                _syncStatus = eSyncState.idling;

            var newPercentage = percentage / 100f;
            if (Model.Progress == newPercentage)
                return;

            Model.Progress = newPercentage;
            Model.IsProgressVisible = percentage < 100 && percentage > 0;
            Model.SyncDownloadingStatus = $"{"SynchronizingEvents".Translate()}... {percentage} %";

            await UpdateStatistics().ConfigureAwait(false);
        }


        /// <summary>
        /// Public async void wrapper that matches the service's connection callback and awaits the
        /// Task version.
        /// </summary>
        public async void ConnectionStateChangedAsync(eConnectionFlags connectionState)
        {
            await ConnectionStateChanged(connectionState);
        }
        private Task ConnectionStateChanged(eConnectionFlags connectionState)
        {
            Singleton<Logger>.Instance.Info($"HeaderViewModel.ConnectionStateChanged : launched, connection status: {connectionState}");

            try
            {
                // Each flag is tested with a bitwise AND against the combined connection state.
                var isLocal = (connectionState & eConnectionFlags.primaryNodeAvailable) > 0;
                var isLocalConnected = isLocal & (connectionState & eConnectionFlags.primaryConnectionChecked) > 0;
                var isExternal = (connectionState & eConnectionFlags.secondaryNodeAvailable) > 0;
                var isExternalConnected = isExternal & (connectionState & eConnectionFlags.secondaryConnectionChecked) > 0;

                // Any local or external flag counts as connected, even without the
                // primaryConnectionChecked or secondaryConnectionChecked bit. The disconnected look appears only when neither flag is set.
                if (isLocalConnected || isExternalConnected || isLocal || isExternal)
                {
                    Model.ConnectionStatus = "Connected".Translate("ConnectionApp");
                    Model.IsSyncStaticImageVisible = false;
                    Model.SyncStatusOK = true;
                    Model.HeaderSyncIcon = "\uf2f1";

                    return Task.CompletedTask;
                }

                // The disconnected look stops the sync animation and shows the offline image, but
                // it keeps SyncStatusOK true.
                Model.IsSyncStaticImageVisible = true;
                Model.IsSyncRunning = false;
                Model.ConnectionStatus = "Disconnected".Translate("ConnectionApp");
                Model.SyncStatusOK = true;
                Model.HeaderSyncIcon = "\uf2f1";
                Model.HeaderSyncStaticImage = ImageSource.FromFile("ic_sync_offline_green");
            }
            catch (Exception e)
            {
                // Exceptions are passed to ScanResultMediator instead of being logged here, and
                // the method still returns a completed task.
                ScanResultMediator.HandleErrors(e);
            }
            return Task.CompletedTask;
        }
    }
}
