/*
 * Runs the ticket enrichment form during a scan. Each scanned barcode goes to five enrichment
 * objects, and their states and results are combined into flags that choose the buttons and decide
 * whether the scan is committed or cancelled through the session. The static delegates with
 * private setters are bound in the constructor, so they always call the instance constructed last.
 * OnSetData runs on a background task in this order: parse, counting-mode check, timer start,
 * result flags, buttons. A one-second timer counts down and, on expiry, commits or cancels
 * depending on the auto-commit flag. OnDropData resets the form, timer and enrichments after
 * failures or invalid input.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using ScanResult = lantavel.selnozo.access.TransObjects.ClientSession.ScanResult;
using lantavel.selnozo.access.TransObjects.HealthCheck;
using static lantavel.selnozo.access.TransObjects.TransDef;
using Xamarin.Forms;
using System.Timers;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage
{
    public class TicketEnrichmentViewModel
    {
        /// <summary>
        /// Static entry points let other view models drive the form without holding the instance;
        /// each new instance rebinds them to itself.
        /// </summary>
        internal static Action<ScanResult> SetRequiredEnrichments { get; private set; }
        internal static Action<bool> SetVisibility { get; private set; }
        internal static Action<ScanResult, String, BarcodeType> SetData { get; private set; }
        internal static Action DropData { get; private set; }
        /// <summary>
        /// Unlike the other delegates, Relogon has a non-private setter, so code outside this class
        /// can replace it.
        /// </summary>
        internal static Action Relogon { get; set; }

        /// <summary>
        /// Shared by all instances. OnSetRequiredEnrichments fills it and OnDropData clears it;
        /// SetResultFlags lets _autoCommit start true only when it is non-empty.
        /// </summary>
        internal static IList<BarcodeType> RequredEnrichments { get; set; } = new List<BarcodeType>();
        public TicketEnrichmentModel Model { get; set; }

        private Timer _timer;
        /// <summary>
        /// These two flags record which labels SetButtons chose, so RelogonTrigger can re-translate
        /// the same buttons.
        /// </summary>
        private Boolean _isCloseButton;
        private Boolean _isOverrideButton;
        private Boolean _isCountingModeOk;
        /// <summary>
        /// Recomputed by SetResultFlags on each barcode; the timer and the commit logic read the
        /// latest values.
        /// </summary>
        private Boolean _noErrorsResult = true;
        private Boolean _canOverrideResult = true;
        private Boolean _autoCommit = true;
        private Boolean _instantValidate;

        /// <summary>
        /// Entries keep the order set in CreateEnrichmentList, so every ForEach visits them in that
        /// order. Lookups use First and throw if a key is missing.
        /// </summary>
        private List<KeyValuePair<BarcodeType, ITicketEnrichment>> _enrichmentList;
        public ICommand CancelDiscountConfirmationCommand
        {
            get
            {
                // Each read of the property builds a new Command.
                return new Command(() =>
                {
                    // Manual cancel: the scan is cancelled with reason Manually and the result
                    // becomes NOKNotEnteredCanceled, not NOKNotEnteredClientTimeout.
                    CommitScan(true, true, false);
                });
            }
        }
        public ICommand ConfirmDiscountConfirmationCommand
        {
            get
            {
                return new Command(() =>
               {
                   // Accept path: each enrichment's AcceptScan runs, the turnstile scan is
                   // committed, and the session result is overwritten with OK.
                   CommitScan(false, false, false);
               });
            }
        }

        public TicketEnrichmentViewModel()
        {
            Logger.Instance.Info("TicketEnrichmentViewModel - ctor : launched");

            SetRequiredEnrichments = OnSetRequiredEnrichments;
            Relogon = RelogonTrigger;
            SetVisibility = SetFormIsVisible;
            SetData = OnSetData;
            DropData = OnDropData;

            // Model must exist before CreateEnrichmentList reads its enrichment objects and before
            // SetTimer writes TimerSecondsRemaining.
            Model = new TicketEnrichmentModel();
            CreateEnrichmentList();

            SetTimer();

            Logger.Instance.Info("TicketEnrichmentViewModel - ctor : finished");
        }

        /// <summary>
        /// SetImage and AcceptScan look up the GreenPass and Personalization entries by key, so
        /// removing either entry makes them throw.
        /// </summary>
        private void CreateEnrichmentList()
        {
            _enrichmentList = new List<KeyValuePair<BarcodeType, ITicketEnrichment>>();

            _enrichmentList.Add(new KeyValuePair<BarcodeType, ITicketEnrichment>(BarcodeType.Personalization, Model.PersonalizationEnrichment));
            _enrichmentList.Add(new KeyValuePair<BarcodeType, ITicketEnrichment>(BarcodeType.AdditionalTest, Model.GreenPassPlusEnrichment));
            _enrichmentList.Add(new KeyValuePair<BarcodeType, ITicketEnrichment>(BarcodeType.GreenPass, Model.GreenPassEnrichment));
            _enrichmentList.Add(new KeyValuePair<BarcodeType, ITicketEnrichment>(BarcodeType.TicketHolder, Model.TicketHolderEnrichment));
            _enrichmentList.Add(new KeyValuePair<BarcodeType, ITicketEnrichment>(BarcodeType.DiscountConfirmation, Model.DiscountEnrichment));
        }

        /// <summary>
        /// Rebuilds the list from scratch. A null scan leaves it empty. Example:
        /// DiscountConfirmationNeeded and PersonalizationNeeded true gives [DiscountConfirmation,
        /// Personalization].
        /// </summary>
        private void OnSetRequiredEnrichments(ScanResult scanResult)
        {
            RequredEnrichments.Clear();

            if(scanResult == null)
            {
                return;
            }

            if (scanResult.DiscountConfirmationNeeded)
            {
                RequredEnrichments.Add(BarcodeType.DiscountConfirmation);
            }
            if (scanResult.GreenPassNeeded)
            {
                RequredEnrichments.Add(BarcodeType.GreenPass);
            }
            if (scanResult.PersonalizationNeeded)
            {
                RequredEnrichments.Add(BarcodeType.Personalization);
            }
        }

        private void SetFormIsVisible(Boolean isVisible = true)
        {
            Logger.Instance.Info($"TicketEnrichmentViewModel.SetFormIsVisible: {isVisible}");

            if (Model == null)
            {
                return;
            }

            // Assigns only on change, so repeated calls with the same value don't write the
            // property again.
            if (Model.IsFormVisible != isVisible)
            {
                Model.IsFormVisible = isVisible;
            }
        }

        /// <summary>
        /// async void, so callers cannot await completion; failures inside the task are handled by
        /// its own catch, which drops the data and reports the error.
        /// </summary>
        private async void OnSetData(ScanResult scanResult, String barcode, BarcodeType barcodeType)
        {
            await Task.Factory.StartNew(() =>
            {
                try
                {
                    Logger.Instance.Info("TicketEnrichmentViewModel.SetData - launched");
                    SetFormIsVisible(true);
                    Model.IsLoading = true;

                    // On false, BarcodeParsed has already called OnDropData, so the form is hidden
                    // and the timer stopped.
                    if (!BarcodeParsed(scanResult, barcode, barcodeType))
                    {
                        return;
                    }

                    // In counting mode the barcode goes back to ScanViewModel. The timer isn't
                    // started and IsLoading stays true.
                    if (IsCountingMode())
                    {
                        ScanViewModel.SendCountingBarcode?.Invoke(false, false);
                        return;
                    }

                    // The countdown starts before the Result-state check, so it runs even when the
                    // flags and buttons below are skipped.
                    SetTimerSeconds();

                    // Returning here leaves the flags from the previous barcode and keeps
                    // IsLoading true.
                    if (ScanViewModel.ScanStatus == ScanState.Result)
                    {
                        return;
                    }

                    SetResultFlags();
                    SetButtons();

                    Model.IsLoading = false;
                    Logger.Instance.Info("TicketEnrichmentViewModel.SetData - finished");
                }
                catch (Exception ex)
                {
                    Logger.Instance.Error($"TicketEnrichmentViewModel.SetData - Error: " + ex.Message);
                    OnDropData();
                    ScanResultMediator.HandleErrors(ex);
                }
            });
        }

        /// <summary>
        /// Every enrichment parses every barcode and each decides for itself whether it applies.
        /// Returns true if at least one ends in a state other than Invalid. On none, or on an
        /// exception, the data is dropped; the exception goes to HandleErrors and false is returned
        /// instead of rethrowing.
        /// </summary>
        private bool BarcodeParsed(ScanResult scanResult, String barcode, BarcodeType barcodeType)
        {
            try
            {
                _enrichmentList.ForEach(x => x.Value.ParseBarcode(scanResult, barcode, barcodeType));

                var isSet = false;
                // ForEach with || reads every state, but the result equals Any over the same
                // condition.
                _enrichmentList.ForEach(x => { isSet = isSet || x.Value.EnrichmentState != TicketEnrichmentState.Invalid; });

                    if (!isSet)
                {
                    OnDropData();
                }

                return isSet;
            }
            catch (Exception ex)
            {
                Logger.Instance.Error($"TicketEnrichmentViewModel.ParseEnrichmentBarcode : {ex.Message}");
                OnDropData();
                ScanResultMediator.HandleErrors(ex);
            }

            return false;
        }

        /// <summary>
        /// Chooses buttons in priority order: no errors gives Accept/Cancel; overridable gives
        /// Override/Cancel; OkClose (instant validate) gives only Close; anything else gives only
        /// Cancel. SetResultFlags must run first, because this reads its flags.
        /// </summary>
        private void SetButtons()
        {
            try
            {
                Logger.Instance.Info("TicketEnrichmentViewModel.SetButtons");
                _isCloseButton = false;

                if (_noErrorsResult)
                {
                    Logger.Instance.Info("TicketEnrichmentViewModel.SetButtons - no errors");
                    Model.IsAcceptButtonVisible = true;
                    Model.IsCancelButtonVisible = true;
                    Model.AcceptButtonLabel = Model.AcceptLabel;
                    Model.CancelButtonLabel = Model.CancelLabel;
                    _isOverrideButton = false;

                    return;
                }

                if (_canOverrideResult)
                {
                    Logger.Instance.Info("TicketEnrichmentViewModel.SetButtons - can override");
                    Model.IsAcceptButtonVisible = true;
                    Model.IsCancelButtonVisible = true;
                    Model.AcceptButtonLabel = Model.OverrideLabel;
                    Model.CancelButtonLabel = Model.CancelLabel;
                    _isOverrideButton = true;

                    return;
                }

                // Past this point the scan cannot be accepted from the form, only cancelled or
                // closed.
                Model.IsAcceptButtonVisible = false;

                if (_instantValidate)
                {
                    Logger.Instance.Info("TicketEnrichmentViewModel.SetButtons - instant check GreenPass without counting mode");

                    _isCloseButton = true;
                    Model.IsCancelButtonVisible = true;
                    Model.CancelButtonLabel = Model.CloseLabel;

                    return;
                }

                // This branch resets _isCloseButton to false so a later RelogonTrigger labels the
                // button Cancel.
                _isCloseButton = false;
                Model.IsCancelButtonVisible = true;
                Model.CancelButtonLabel = Model.CancelLabel;
            }
            catch (Exception ex)
            {
                Logger.Instance.Error($"TicketEnrichmentViewModel.SetButtons : {ex.Message}");
                OnDropData();
                ScanResultMediator.HandleErrors(ex);
            }
        }

        /// <summary>
        /// True when any enrichment is in the CountingBarcode state. Errors are wrapped and
        /// rethrown to OnSetData's catch.
        /// </summary>
        private bool IsCountingMode()
        {
            try
            {
                var isCounting = false;
                _enrichmentList.ForEach(x => { isCounting = isCounting || x.Value.EnrichmentState == TicketEnrichmentState.CountingBarcode; });

                    if (isCounting)
                {
                    return true;
                }
            }
            catch(Exception ex)
            {
                Logger.Instance.Error($"TicketEnrichmentViewModel.ParseCountingMode - Error: {ex.Message}");
                throw new Exception("ParseCountingMode: " + ex.Message, ex);
            }

            return false;
        }

        /// <summary>
        /// Combines the state and result of every non-Invalid enrichment. Example: two valid
        /// enrichments with NoErrors and CanOverride give _noErrorsResult false and
        /// _canOverrideResult true, so SetButtons shows Override. If all are Invalid, the defaults
        /// stay: no errors, overridable, and no instant validate.
        /// </summary>
        private void SetResultFlags()
        {
            Logger.Instance.Info("TicketEnrichmentViewModel.SetResultFlags");
            _noErrorsResult = true;
            _canOverrideResult = true;
            _instantValidate = false;
            // Auto-commit needs a non-empty required list, and every valid enrichment must be in
            // AutoCommitList with no errors.
            _autoCommit = RequredEnrichments.Any();

            foreach (var item in _enrichmentList)
            {
                Logger.Instance.Info($"SetResultFlags -  {item.Key} - EnrichmentState: {item.Value.EnrichmentState}, " +
                    $"EnrichmentResult: {item.Value.EnrichmentResult}");

                if(item.Value.EnrichmentState == TicketEnrichmentState.Invalid)
                {
                    continue;
                }

                _canOverrideResult = _canOverrideResult && (
                    item.Value.EnrichmentResult == EnrichmentResult.CanOverride || item.Value.EnrichmentResult == EnrichmentResult.NoErrors);
                _instantValidate = _instantValidate || item.Value.EnrichmentResult == EnrichmentResult.OkClose;
                _noErrorsResult = _noErrorsResult && item.Value.EnrichmentResult == EnrichmentResult.NoErrors;
                // _noErrorsResult was updated just above, so this line already counts the current
                // item's result.
                _autoCommit = _autoCommit && SettingsService.AutoCommitList.Contains(item.Key) && _noErrorsResult;

                Logger.Instance.Info($"SetResultFlags - {item.Key} - NoErrors: {_noErrorsResult}, " +
                    $"CanOverride: {_canOverrideResult}, InstanValidate: {_instantValidate}, " +
                    $"AutoCommit: {_autoCommit}");
            }

            SetImage();
        }

        /// <summary>
        /// Only one form shows the green pass image. Personalization takes it when its confirmation
        /// is visible; otherwise GreenPass keeps it if its own confirmation is visible. If neither
        /// is visible, SetImage is not called.
        /// </summary>
        private void SetImage()
        {
            var greenPass = _enrichmentList.First(x => x.Key == BarcodeType.GreenPass).Value;
            var image = greenPass.GetImage();

            if(image == null)
            {
                greenPass.SetImage(null);
                return;
            }

            var personalization = _enrichmentList.First(x => x.Key == BarcodeType.Personalization).Value;

            if(personalization.EnrichmentState == TicketEnrichmentState.ConfirmationVisible)
            {
                greenPass.SetImage(null);
                personalization.SetImage(image);
            }
            else if(greenPass.EnrichmentState == TicketEnrichmentState.ConfirmationVisible)
            {
                personalization.SetImage(null);
                greenPass.SetImage(image);
            }
        }

        /// <summary>
        /// The timer is created disabled and repeats every second. Removing the handler before
        /// adding it keeps a single subscription. Example: a 10 s ScanCommitTimeout_s starts the
        /// countdown at 9.
        /// </summary>
        private void SetTimer()
        {
            _timer = new Timer();
            _timer.Interval = 1000;
            _timer.Enabled = false;
            _timer.AutoReset = true;
            _timer.Elapsed -= Timer_Elapsed;
            _timer.Elapsed += Timer_Elapsed;

            Model.TimerSecondsRemaining = SettingsService.ScanCommitTimeout_s - 1;
        }

        /// <summary>
        /// Creates the timer lazily if needed and starts it only when it is not already running.
        /// </summary>
        private void StartTimer()
        {
            if (_timer == null)
            {
                SetTimer();
            }
            if (!_timer.Enabled)
            {
                _timer.Start();
            }
        }

        /// <summary>
        /// Stopping also hides the form and restores the default countdown, so every commit or drop
        /// closes the form.
        /// </summary>
        private void StopTimer()
        {
            if (_timer != null)
            {
                _timer.Stop();
            }

            Model.IsFormVisible = false;
            Model.TimerSecondsRemaining = SettingsService.ScanCommitTimeout_s - 1;
        }

        /// <summary>
        /// Raised every second by System.Timers.Timer on a thread-pool thread. Example: starting at
        /// 9, eight ticks bring it to 1, and the ninth tick sets 0 and commits or cancels.
        /// </summary>
        private void Timer_Elapsed(object sender, ElapsedEventArgs e)
        {
            try
            {
                Logger.Instance.Info($"TicketEnrichmentViewModel.Timer_Elapsed - TimerSecondsRemaining: {Model.TimerSecondsRemaining}");

                if (Model.TimerSecondsRemaining > 1)
                {
                    Model.TimerSecondsRemaining -= 1;
                    if (_timer != null)
                    {
                        _timer.Start();
                    }

                    return;
                }

                Model.TimerSecondsRemaining = 0;

                // On expiry the scan is accepted only when auto-commit applies. Otherwise it is
                // cancelled as Timeout, and the result becomes NOKNotEnteredClientTimeout.
                if (_autoCommit && _noErrorsResult)
                {
                    CommitScan();
                }
                else
                {
                    CommitScan(true);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("TicketEnrichmentViewModel.Timer_Elapsed - Error: " + ex.Message);
                OnDropData();
                ScanResultMediator.HandleErrors(ex);
            }
        }

        /// <summary>
        /// For ticket barcodes with a positive server timeout, the countdown is taken from the
        /// server value instead of the setting. Example: 15000 ms gives (15000 - 1000) / 1000 = 14.
        /// StartTimer runs first, but the first tick comes a second later and reads the new value.
        /// </summary>
        private void SetTimerSeconds()
        {
            StartTimer();
            
            if (ScanResultMediator.BarcodeType != BarcodeType.Ticket)
            {
                return;
            }

            if (ScanResultViewModel.SessionScanResult == null)
            {
                return;
            }

            if(ScanResultViewModel.SessionScanResult.ServerTimeout_ms <= 0)
            {
                return;
            }

            Model.TimerSecondsRemaining = (ScanResultViewModel.SessionScanResult.ServerTimeout_ms - 1000) / 1000;
        }

        /// <summary>
        /// After relogon the default countdown is reloaded only when the timer is idle, so a
        /// running scan keeps its remaining seconds.
        /// </summary>
        private void UpdateServerTimeoutSetting()
        {
            if(_timer == null)
            {
                SetTimer();
            }

            if (!_timer.Enabled)
            {
                Model.TimerSecondsRemaining = SettingsService.ScanCommitTimeout_s - 1;
            }
        }

        /// <summary>
        /// Central exit for both buttons and timer expiry. The timer is stopped first, which hides
        /// the form. Without a session result the scan is dropped and the status returns to Main
        /// without ShowResult. Any exception drops the data, deletes the scan result and reports
        /// the error.
        /// </summary>
        private void CommitScan(Boolean cancel = false, Boolean manually = false, Boolean fromCountingMode = false)
        {
            try
            {
                Logger.Instance.Info($"TicketEnrichmentViewModel.CommitScan - launched. IsCancel: {cancel}, IsManually: {manually}, IsFromCounting: {fromCountingMode}, " +
                    $"AutoCommit: {_autoCommit}, CanOverride: {_canOverrideResult}, InstantValidate: {_instantValidate}, IsCountingModeOk: {_isCountingModeOk}, " +
                    $"NoErrorsResult: {_noErrorsResult}");

                StopTimer();

                if (ScanResultViewModel.SessionScanResult == null)
                {
                    Logger.Instance.Info("TicketEnrichmentViewModel.CommitScan - Ticket does not exist. Aborting...");
                    OnDropData();
                    ScanViewModel.SetStatus?.Invoke(ScanState.Main);
                    return;
                }

                if (cancel)
                {
                    CancelScan(manually);
                }
                else
                {
                    // When fromCountingMode is true, the per-enrichment accept and the OK
                    // overwrite are skipped; only the turnstile commit runs.
                    if (!fromCountingMode)
                    {
                        _enrichmentList.ForEach(x => x.Value.AcceptScan());
                    }

                    AcceptScan();

                    if(!fromCountingMode)
                    {
                        ScanResultViewModel.SessionScanResult.OverwriteScanResult(eScanResult.OK);
                    }
                }

                ScanResultMediator.ShowResult();
            }
            catch (Exception ex)
            {
                Logger.Instance.Error($"TicketEnrichmentViewModel.CommitScan : {ex.Message}");
                OnDropData();
                ScanResultMediator.DeleteScanResult(true);
                ScanResultMediator.HandleErrors(ex);
            }
        }

        /// <summary>
        /// Reads the personalization and green pass statuses and the personalization's original
        /// string. The green pass data is sent only when the session result says GreenPassNeeded.
        /// Errors are logged and passed on to CommitScan.
        /// </summary>
        private void AcceptScan()
        {
            try
            {
                Logger.Instance.Info("TicketEnrichmentViewModel.AcceptScan");
                var personalizationEnrichment = _enrichmentList.First(x => x.Key == BarcodeType.Personalization).Value;
                var greenPassEnrichment = _enrichmentList.First(x => x.Key == BarcodeType.GreenPass).Value;

                ePersonalizationStatus ePersoStatus = (ePersonalizationStatus)personalizationEnrichment.GetStatus();
                eGreenPassStatus eGreenPassStatus = (eGreenPassStatus)greenPassEnrichment.GetStatus();
                GreenPassData greenPassData = greenPassEnrichment.GetData() as GreenPassData;

                string originalString = personalizationEnrichment.OriginalString;

                if (ScanResultViewModel.SessionScanResult.GreenPassNeeded)
                {
                    SessionService.Instance.Session.CommitTurnstileScan(ScanResultViewModel.SessionScanResult, originalString, ePersoStatus, eGreenPassStatus, greenPassData);
                }
                else
                {
                    SessionService.Instance.Session.CommitTurnstileScan(ScanResultViewModel.SessionScanResult, originalString, ePersoStatus);
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.Error($"TicketEnrichmentViewModel.AcceptScan : Error - {ex.Message}");
                throw ex;
            }
        }

        /// <summary>
        /// manually selects both the cancel reason (Manually or Timeout) and the overwritten result
        /// (NOKNotEnteredCanceled or NOKNotEnteredClientTimeout).
        /// </summary>
        private void CancelScan(Boolean manually)
        {
            try
            {
                Logger.Instance.Info($"TicketEnrichment.CancelScan : manually {manually}");
                SessionService.Instance.Session.CancelTurnstileScan(ScanResultViewModel.SessionScanResult, manually ? eCancelScanReason.Manually : eCancelScanReason.Timeout);
                ScanResultViewModel.SessionScanResult.OverwriteScanResult(manually ? eScanResult.NOKNotEnteredCanceled : eScanResult.NOKNotEnteredClientTimeout);
            }
            catch (Exception ex)
            {
                Logger.Instance.Error($"TicketEnrichmentViewModel.CancelScan : {ex.Message}");
                // Rethrown so that CommitScan's handler drops the data and deletes the scan result.
                throw;
            }
        }

        /// <summary>
        /// Clears the form, the shared required list, the timer and each enrichment, then the
        /// button flags. Errors are reported here and not rethrown.
        /// </summary>
        private void OnDropData()
        {
            try
            {
                Model.IsFormVisible = false;
                Model.IsLoading = false;
                Model.AcceptButtonLabel = "";
                Model.CancelButtonLabel = "";
                Model.IsAcceptButtonVisible = false;
                Model.IsCancelButtonVisible = false;

                RequredEnrichments.Clear();
                StopTimer();

                // Resetting each enrichment means the next barcode is parsed without the earlier
                // states.
                _enrichmentList.ForEach(x => x.Value.Reset());

                _isCloseButton = false;
                _isOverrideButton = false;
                _isCountingModeOk = false;
            }
            catch (Exception ex)
            {
                Logger.Instance.Error($"TicketEnrichmentViewModel.OnDropData : {ex.Message}");
                ScanResultMediator.HandleErrors(ex);
            }
        }

        /// <summary>
        /// Reloads translations and reapplies the labels using the stored button flags, so an
        /// Override or Close button keeps its role in the new language.
        /// </summary>
        public void RelogonTrigger()
        {
            try
            {
                Logger.Instance.Info("TicketEnrichmentViewModel.RelogonTrigger");
                Model.RefreshTranslations();
                _enrichmentList.ForEach(x => x.Value.RefreshTranslations());

                Model.AcceptButtonLabel = _isOverrideButton ? Model.OverrideLabel : Model.AcceptLabel;
                Model.CancelButtonLabel = _isCloseButton ? Model.CloseLabel : Model.CancelLabel;

                UpdateServerTimeoutSetting();
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("TicketEnrichmentViewModel.RelogonTrigger : " + ex.Message);
                OnDropData();
                ScanResultMediator.HandleErrors(ex);
            }
        }
    }
}
