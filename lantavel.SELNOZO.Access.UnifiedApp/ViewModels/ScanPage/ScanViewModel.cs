/*
 * Runs the scan page: it receives every barcode from camera, hardware scanner or counting button,
 * classifies it and routes it to a non-ticket handler, info mode or a session ticket check. It
 * also drives page flags such as scanning, camera, HID and soft button through a small state
 * machine. The static ScanStatus holds the current state, and the shared static actions let other
 * view models call back into whichever instance is visible. SetActions wires those actions in
 * OnAppearing, and OnDisappearing clears them again. Scanning is switched off while a barcode is
 * processed and switched back on afterwards unless the new state blocks it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Providers;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.InfoModeResultPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views;
using lantavel.SELNOZO.Access.UnifiedApp.Views.InfoModeResultPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage;
using Xamarin.Forms;
using lantavel.selnozo.access.TransObjects;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage
{
    /// <summary>
    /// Only one page instance should be visible at a time, because the static actions and
    /// ScanStatus are shared by all instances.
    /// </summary>
    public class ScanViewModel
    {
        /// <summary>
        /// Created once per view model and used for the beep and DSC sounds.
        /// </summary>
        private readonly SoundProvider _soundProvider;
        /// <summary>
        /// Last barcode from a real scan engine, used by the double-scan trap. Counting barcodes
        /// never replace it.
        /// </summary>
        private IBarcodeModel _lastScanned;
        /// <summary>
        /// Last ticket whose session check returned ScanIsOK. ScanResultViewModel.IsDoubleScan
        /// compares against it.
        /// </summary>
        private IBarcodeModel _lastScannedTicket;

        #region Properties
        /// <summary>
        /// Both properties look up the singleton again on every access, so they follow any session
        /// that replaces the current one.
        /// </summary>
        private ClientSession _session => Singleton<SessionService>.Instance.Session;
        private SettingsService _settings => Singleton<SettingsService>.Instance;

        /// <summary>
        /// These static actions stay null until SetActions runs, so callers elsewhere have to
        /// invoke them with a null check.
        /// </summary>
        internal static Action Relogon { get; private set; }
        internal static Action<ScanState> SetStatus { get; private set; }
        internal static Action ShowSettings { get; private set; }
        internal static Action SetHidMode { get; private set; }
        /// <summary>
        /// Static, so the current state is visible to every caller and survives page re-creation.
        /// SetScanStatus is its only writer.
        /// </summary>
        internal static ScanState ScanStatus { get; private set; }
        internal static Action ShowFlicker { get; private set; }
        internal static Action<bool, bool> SendCountingBarcode { get; private set; }

        /// <summary>
        /// Builds a new Command on each get. Every command forwards to OnBarcodeReceived.
        /// </summary>
        public ICommand BarcodeReceivedCommand
        {
            get { return new Command<IBarcodeModel>(OnBarcodeReceived); }
        }
        public bool RelogonTriggered { get; set; }
        public PageScanModel Model { get; private set; }
        #endregion


        public ScanViewModel()
        {
            Singleton<Services.Logger>.Instance.Info("ScanViewModel - ctor : launched");
            Model = new PageScanModel();
            _soundProvider = new SoundProvider();
        }

        #region lifecycle
        /// <summary>
        /// The work runs on a worker task and is not awaited, so the page can show before the flags
        /// are set. Errors are only logged.
        /// </summary>
        internal void OnAppearing()
        {
            Task.Factory.StartNew(() =>
            {
                try
                {
                    Model.UpdatePageFlags();

                    Model.IsScanningAllowed = true;
                    // Setting the state to Main clears any previous scan result. This step also
                    // resets the camera, HID and soft button flags through SetFlags.
                    SetScanStatus(ScanState.Main);
                    Model.IsPageVisible = true;
                    // The static actions are wired last, so outside callers only reach this
                    // instance once its flags are in place.
                    SetActions();
                }
                catch (Exception e)
                {
                    Singleton<Services.Logger>.Instance.Error("ScanViewModel.OnAppearing: Error! " + e.Message);
                }
            }).ConfigureAwait(false);
        }
        /// <summary>
        /// The actions are cleared first, so other view models cannot call into the page while it
        /// goes away. Scanning is then turned off after the state is reset to Main.
        /// </summary>
        internal void OnDisappearing()
        {
            try
            {
                DisposeActions();
                SetScanStatus(ScanState.Main);
                Model.IsScanningAllowed = false;
                Model.IsPageVisible = false;
            }
            catch (Exception e)
            {
                Singleton<Services.Logger>.Instance.Error("ScanViewModel.OnDisappearing: Error! " + e.Message);
            }
        }
        /// <summary>
        /// Only stores the flag on the model. Any reaction to it lives in the model or the view.
        /// </summary>
        internal void OnAppResumed(bool resumed)
        {
            Model.IsAppResumed = resumed;
        }
        #endregion

        #region Actions
        /// <summary>
        /// Reached through the static Relogon action. It refreshes this page first and then tells
        /// each dependent view model to refresh in turn. Any exception is logged and stops the
        /// remaining calls.
        /// </summary>
        private void RelogonTrigger()
        {
            try
            {
                Singleton<Services.Logger>.Instance.Info("ScanViewModel.RelogonTrigger");

                Model.UpdatePageFlags();
                Controls.Scanner.RefreshCameraView?.Invoke();

                AreaChangesViewModel.Relogon?.Invoke();
                BottomMenuViewModel.Relogon?.Invoke();
                ConnectionInfoViewModel.Relogon?.Invoke();
                HeaderViewModel.Relogon?.Invoke();
                TicketEnrichmentViewModel.Relogon?.Invoke();

                // The manual counting button follows the counting-mode setting after a relogon,
                // whatever the current scan state is.
                TorchViewModel.SetManualCountingVisible.Invoke(SettingsService.IsCountingModeEnabled);
            }
            catch (Exception e)
            {
                Singleton<Services.Logger>.Instance.Error("ScanViewModel.RelogonTrigger: Error! " + e.Message);
            }
        }
        /// <summary>
        /// Every action assigned here is cleared by DisposeActions, so the two lists must be kept
        /// in step.
        /// </summary>
        private void SetActions()
        {
            Singleton<Services.Logger>.Instance.Info(" ScanViewModel.SetActions : launched");

            Relogon = RelogonTrigger;
            SetStatus = SetScanStatus;
            ShowSettings = OnSettingsTapped;
            SetHidMode = OnHIDSwitchTapped;
            ShowFlicker = OnShowFlicker;
            SendCountingBarcode = OnCountingBarcodeSent;
        }

        /// <summary>
        /// Maps each state to one fixed set of page flags. The states that turn scanning off here
        /// are exactly the ones listed in IsScanningBlockedState.
        /// </summary>
        private void SetScanStatus(ScanState s)
        {
            Singleton<Services.Logger>.Instance.Info($"ScanViewModel.SetScanStatus - launched. ScanState: {s}");
            ScanStatus = s;
            switch (s)
            {
                #region CaseMain
                // Main is the idle state. It is the only state that shows manual counting and
                // clears the stored scan result.
                case ScanState.Main:
                    {
                        SetFlags(isScanningAllowed: true,
                            isCameraHidden: false,
                            isHIDAllowed: true,
                            isSoftScanButtonDimmed: false,
                            isSoftScanButtonVisible: true,
                            isManualCountingVisible: true);
                        ScanResultMediator.DeleteScanResult(true);
                        break;
                    }
                #endregion

                #region CaseDiscountOnly
                // Hides the camera and soft button, so the operator can only act on the discount
                // confirmation. HID input stays allowed.
                case ScanState.DiscountConfirmationOnly:
                    {
                        SetFlags(isScanningAllowed: false,
                            isCameraHidden: true,
                            isHIDAllowed: true,
                            isSoftScanButtonDimmed: false,
                            isSoftScanButtonVisible: false,
                            isManualCountingVisible: false);
                        break;
                    }

                #endregion

                #region CaseMultiPermission
                // Overlay states: the camera stays visible but scanning and the soft button are
                // off until the overlay sets a new state.
                case ScanState.MultiPermissionStandard:
                case ScanState.MultiPermissionWithConfirmation:
                case ScanState.AreaChanges:
                case ScanState.ConnectionInfo:
                    {
                        SetFlags(isScanningAllowed: false,
                             isCameraHidden: false,
                             isHIDAllowed: true,
                             isSoftScanButtonDimmed: false,
                             isSoftScanButtonVisible: false,
                             isManualCountingVisible: false);
                        break;
                    }
                #endregion

                #region CaseOther
                // Result-like states keep scanning on, so the next scan can start at once. The
                // soft button stays visible but dimmed.
                case ScanState.AdditionalTicketData:
                case ScanState.UpdateReminder:
                case ScanState.Result:
                case ScanState.LastScan:
                case ScanState.Error:
                    {
                        SetFlags(isScanningAllowed: true,
                             isCameraHidden: false,
                             isHIDAllowed: true,
                             isSoftScanButtonDimmed: true,
                             isSoftScanButtonVisible: true,
                             isManualCountingVisible: false);
                        break;
                    }
                    #endregion
            }
        }
        /// <summary>
        /// Fire-and-forget: the flicker runs on a worker task so the caller is not held for
        /// FlickerDuration_ms.
        /// </summary>
        private void OnShowFlicker()
        {
            Singleton<Services.Logger>.Instance.Info("ScanViewModel.ShowFlicker - launched");

            Task.Run(async () => { await ShowFlickerAsync().ConfigureAwait(false); });
        }
        /// <summary>
        /// Clears the static actions, including SendCountingBarcode, so none of them points at this
        /// instance after the page disappears.
        /// </summary>
        private void DisposeActions()
        {
            Singleton<Services.Logger>.Instance.Info("ScanViewModel.DisposeActions : launched");
            SetStatus = null;
            SendCountingBarcode = null;
            ShowSettings = null;
            SetHidMode = null;
            Relogon = null;
            ShowFlicker = null;
        }
        /// <summary>
        /// Ignored when the HID switch is disabled by settings or while a discount confirmation is
        /// pending.
        /// </summary>
        private void OnHIDSwitchTapped()
        {
            if (SettingsService.IsHIDSwitchDisabled)
                return;

            if (ScanStatus == ScanState.DiscountConfirmationOnly)
                return;

            // The soft button takes the old HID value. Turning HID on hides the button, and
            // turning HID off shows it.
            var tmpState = Model.IsHIDModeActive;
            Model.IsHIDModeActive = !tmpState;
            Model.IsSoftScanButtonVisible = tmpState;
        }
        /// <summary>
        /// The check depends on the numeric order of ScanState: any state strictly between Main and
        /// Result returns early and does not open settings.
        /// </summary>
        private async void OnSettingsTapped()
        {
            if (ScanStatus > ScanState.Main && ScanStatus < ScanState.Result)
                return;

            Singleton<Services.Logger>.Instance.Info("ScanViewModel.OnSettingsTapped : launched ");

            // Compares the top page's type with SettingsView, so repeated taps do not push a
            // second settings page.
            var settingsView = new SettingsView();
            var navStack = Application.Current.MainPage.Navigation.NavigationStack;
            var lastPage = navStack[navStack.Count - 1];
            if (lastPage.GetType() != settingsView.GetType())
            {
                // Reset before the push, so OnSettingsPopped only enables the movable button if
                // the settings page set this flag again.
                _settings.IsSoftButtonMovable = false;
                await Application.Current.MainPage.Navigation.PushAsync(settingsView, false);
                (Application.Current.MainPage as NavigationPage).Popped += OnSettingsPopped;
            }
        }
        /// <summary>
        /// Subscribed right after the settings push and unsubscribed here, so it runs once, on the
        /// first pop after settings opened.
        /// </summary>
        private void OnSettingsPopped(object sender, NavigationEventArgs e)
        {
            Singleton<Services.Logger>.Instance.Info("ScanViewModel.OnSettingsPopped : launched ");

            // The soft button is shown only when settings allow it and HID mode is off.
            Model.IsSoftScanButtonVisible = _settings.ShouldShowSoftButton && !Model.IsHIDModeActive;

            // A movable soft button and HID mode rule each other out, so choosing the movable
            // button switches HID off.
            if (_settings.IsSoftButtonMovable)
            {
                Model.IsHIDModeActive = false;
                Model.IsSoftScanButtonMovable = true;
            }

            (Application.Current.MainPage as NavigationPage).Popped -= OnSettingsPopped;

            //restore scanningFlag (old logic) if scanning was blocked beforehand
            if (!Model.IsScanningAllowed)
            {
                Model.IsScanningAllowed = true;
            }
        }

        /// <summary>
        /// Returns true when the barcode was consumed by info mode. It returns false in states that
        /// lie between Main and UpdateReminder by enum order, for an empty barcode, or when info
        /// mode is off. Exceptions are rethrown to BarcodeReceived, whose catch passes them to
        /// ScanResultMediator.
        /// </summary>
        private bool HandleTicketInInfoMode(string barcode)
        {
            Singleton<Services.Logger>.Instance.Info("ScanViewModel.HandleTicketInInfoMode : " + barcode);

            //Check for status
            if (ScanStatus > ScanState.Main && ScanStatus < ScanState.UpdateReminder)
            {
                return false;
            }

            //Check if infomode is enabled
            if (string.IsNullOrEmpty(barcode) || !SettingsService.IsInfoModeActive)
            {
                return false;
            }

            try
            {
                // The results page is only pushed when it is not already on top. SetData still
                // runs either way, so a repeat scan refreshes the open page.
                var page = new InfoModeResultsView();
                var localTicketInfo = Singleton<SessionService>.Instance.Session.GetTicketInfoAndNonce(barcode);

                // Push the info mode results page onto the navigation stack
                if (Application.Current.MainPage.Navigation.NavigationStack[Application.Current.MainPage.Navigation.NavigationStack.Count - 1].GetType() != page.GetType())
                    page.PushPage();

                // Send TicketInfoID to the ViewModel
                InfoModeResultViewModel.SetData?.Invoke(barcode, localTicketInfo);

                return true;
            }
            catch (Exception e)
            {
                Singleton<Services.Logger>.Instance.Error("ScanViewModel.HandleTicketInInfoMode : " + e.Message);
                throw;
            }
        }
        #endregion

        #region BarcodeReceived
        /// <summary>
        /// Command target. It fills in no area data, so HandleTicket uses the plain CheckID call.
        /// </summary>
        private void OnBarcodeReceived(IBarcodeModel bc)
        {
            BarcodeReceived(bc);
        }
        /// <summary>
        /// Reached through SendCountingBarcode. It builds a synthetic counting barcode for the
        /// current area change and feeds it into the normal scan path with explicit area IDs.
        /// </summary>
        private void OnCountingBarcodeSent(bool uncheckedAreaChange, bool isManual)
        {

            var areas = new List<ClientSession.AreaChange>(Singleton<SessionService>.Instance.Session.AreaChangeDict.Values);
            var isDefaultAreaID = Singleton<SessionService>.Instance.Session.CurrentAreaChangeID;
            // First throws if no area change in the session matches CurrentAreaChangeID.
            var defaultArea = areas.First(x => isDefaultAreaID == x.AreachangeID);
            // An unchecked area change reverses the direction. With SourceAreaID 1 and
            // TargetAreaID 2, unchecked gives source 2 and target 1, and checked gives source 1
            // and target 2.
            var sourceId = uncheckedAreaChange ? defaultArea.TargetAreaID : defaultArea.SourceAreaID;
            var targetId = uncheckedAreaChange ? defaultArea.SourceAreaID : defaultArea.TargetAreaID;

            // The sender is ManualCounting or Invalid, so BarcodeReceived never stores this
            // barcode as _lastScanned.
            var barcode = new BarcodeModel
            (
                 isManual ? ScanEngineType.ManualCounting : ScanEngineType.Invalid,
                 SettingsService.CountingBarcode,
                 "",
                 DateTime.UtcNow
            );

            // The state is set before the barcode is dispatched, so the discount-mode check in
            // BarcodeReceived already sees AdditionalTicketData.
            SetStatus(ScanState.AdditionalTicketData);

            // Passing all three IDs makes HandleTicket use the area-aware CheckID overload.
            BarcodeReceived(barcode, isDefaultAreaID, sourceId, targetId);
        }
        /// <summary>
        /// Single entry for every scan, from camera, hardware scanner or counting. Order matters:
        /// the double-scan trap runs before anything else, so a repeat is dropped without touching
        /// _lastScanned or the scanning flag. The finally block re-enables scanning unless the
        /// current state blocks it, even after an early return or an exception.
        /// </summary>
        public async void BarcodeReceived(IBarcodeModel bc, int areaID = -1, int sourceID = -1, int targetID = -1)
        {
            try
            {
                //check for double positives
                if (DoubleScanTrapHandled(bc))
                {
                    return;
                }

                Singleton<Services.Logger>.Instance.Info($"ScanViewModel.BarcodeReceived : IsScanAllowed: {Model.IsScanningAllowed}");

                // Only barcodes from real scan engines feed the double-scan trap.
                if (bc.Sender != ScanEngineType.ManualCounting && bc.Sender != ScanEngineType.Invalid)
                {
                    _lastScanned = bc;
                }

                // Blocks further scans while this one is processed. The finally block decides
                // whether scanning comes back on.
                Model.IsScanningAllowed = false;
                // Must run before NonTicketHandled, which reads the classified type back from
                // ScanResultMediator.
                ScanResultMediator.SetBarcodeType(bc.Barcode);

                Singleton<Services.Logger>.Instance.Info($"ScanViewModel.BarcodeReceived : launched by '{bc.Sender}', with barcode '{bc.Barcode}',  Current ScanState: '{ScanStatus}'");

                #region non-ticket cases

                // A true result means the barcode was consumed as something other than a ticket,
                // and the ticket path is skipped.
                if (NonTicketHandled(bc))
                {
                    return;
                }

                #endregion

                #region Ticket
                // While enrichment or a discount confirmation is pending and a session result
                // exists, a ticket scan is dropped and scanning is re-enabled.
                var isDiscountConfirmationMode = ScanStatus == ScanState.DiscountConfirmationOnly ||
                                                 ScanStatus == ScanState.AdditionalTicketData;
                var isDiscountFeedback = ScanResultViewModel.SessionScanResult != null;

                if (isDiscountConfirmationMode && isDiscountFeedback)
                {
                    Model.IsScanningAllowed = true;
                    return;
                }

                //early exit if this is inside the scope of infoMode
                if (HandleTicketInInfoMode(bc.Barcode))
                {
                    return;
                }

                // Awaited so the finally block here only runs after the ticket handling has
                // finished.
                await HandleTicket(bc, areaID, sourceID, targetID);

                #endregion
            }
            catch (Exception e)
            {
                // Only the stack trace is logged. The exception itself goes to ScanResultMediator
                // for display.
                Singleton<Services.Logger>.Instance.Error($"ScanViewModel.BarcodeReceived - Error: {e.StackTrace}");
                ScanResultMediator.HandleErrors(e);
            }
            finally
            {
                if (!IsScanningBlockedState(ScanStatus))
                {
                    Model.IsScanningAllowed = true;
                }
            }
        }
        /// <summary>
        /// Returns true when the same barcode arrives again within DoubleScanTrapTime_s of
        /// _lastScanned. Manual counting barcodes and a first scan always pass.
        /// </summary>
        private bool DoubleScanTrapHandled(IBarcodeModel bc)
        {
            if (_lastScanned == null)
            {
                return false;
            }

            if (bc.Sender == ScanEngineType.ManualCounting)
            {
                return false;
            }

            // Equals throws if the incoming barcode string is null.
            if (!bc.Barcode.Equals(_lastScanned.Barcode))
            {
                return false;
            }

            // Example: with a 2 second trap and the last scan at 10:00:00, a repeat at 10:00:01.5
            // is inside the window (10:00:02 ≥ now) and dropped. A repeat at 10:00:03 passes. The
            // boundary itself counts as a repeat.
            var doubleScanTrapTimestamp = _lastScanned.ScanTimeStampUTC.AddSeconds(Singleton<SettingsService>.Instance.Config.DoubleScanTrapTime_s);
            Singleton<Services.Logger>.Instance.Info($"IsDoubleTrap: {doubleScanTrapTimestamp >= DateTime.UtcNow}, CheckTime: {doubleScanTrapTimestamp}, Now: {DateTime.UtcNow}");
            if (doubleScanTrapTimestamp >= DateTime.UtcNow)
            {
                return true;
            }

            return false;
        }
        /// <summary>
        /// Returns true when the barcode was consumed as a non-ticket and false when it should go
        /// on as a ticket. Tickets return at once, and two-factor keys are handled in any state.
        /// </summary>
        private bool NonTicketHandled(IBarcodeModel bc)
        {
            //safe it locally to avoid changes inbetween - as this is Singleton
            var barcodeType = ScanResultMediator.BarcodeType;

            Singleton<Services.Logger>.Instance.Info($"ScanViewModel.NonTicketHandled : launched, with barcode '{bc}', BarcodeType: '{barcodeType}', Current ScanState: '{ScanStatus}'");

            //early exit the ultimate case - as this is the "normal" usecase
            if (barcodeType == BarcodeType.Ticket)
            {
                return false;
            }

            //check for twoFactor key
            if (barcodeType == BarcodeType.TwoFactorKey)
            {
                HeaderViewModel.SetDecryptionPresent?.Invoke();
                Task.Run(async () => { await _soundProvider.PlayBeep(); }).ConfigureAwait(false);
                Model.IsScanningAllowed = true;
                return true;
            }

            // These conditions drop the barcode and allow the next scan. Config barcodes, any
            // barcode in info mode, types whose value is below 2, and scans during discount or
            // multi-permission states all land here.
            var hasConfigInside = barcodeType == BarcodeType.BasicConfig || barcodeType == BarcodeType.WiFiConfig;
            var isInfoMode = SettingsService.IsInfoModeActive;
            var isNonTicket = (int)barcodeType < 2;
            var disAllowedScanStateCase = ScanStatus == ScanState.DiscountConfirmationOnly || ScanStatus == ScanState.MultiPermissionStandard
                || ScanStatus == ScanState.MultiPermissionWithConfirmation;


            // LastScannedNonTicket is kept only when the same barcode repeats. Any other dropped
            // barcode clears it.
            if (hasConfigInside || isInfoMode || isNonTicket || disAllowedScanStateCase)
            {
                //catch the case: playing greenpass & perso sound - while triggering flicker by dsc
                if (ScanResultMediator.LastScannedNonTicket?.Barcode != bc?.Barcode)
                {
                    ScanResultMediator.LastScannedNonTicket = null;
                }
                Model.IsScanningAllowed = true;
                return true;
            }

            // Stored before the type check, so even barcode types that fall through to ticket
            // handling are recorded here.
            ScanResultMediator.LastScannedNonTicket = bc;

            // Personalization and green pass barcodes enrich the current session result. The scan
            // result is hidden, and the enrichment view gets the existing SessionScanResult with
            // this barcode.
            if (barcodeType == BarcodeType.Personalization || barcodeType == BarcodeType.GreenPass)
            {
                Singleton<Services.Logger>.Instance.Info($"ScanViewModel.NonTicketHandled: Type: {barcodeType}, Scan Status: {ScanStatus}");

                SetScanStatus(ScanState.AdditionalTicketData);
                ScanResultViewModel.SetVisibility?.Invoke(false);

                TicketEnrichmentViewModel.SetData?.Invoke(ScanResultViewModel.SessionScanResult, bc.Barcode, barcodeType);
                Task.Run(async () => { await _soundProvider.PlayBeep(); }).ConfigureAwait(false);

                Model.IsScanningAllowed = true;
                return true;
            }
            // Any remaining type is treated as a ticket by the caller.
            return false;
        }
        /// <summary>
        /// Runs the session check and picks one outcome: ignore a double scan, show the
        /// multi-ticket form, ask for enrichment, or show the result. Its own catch handles errors,
        /// so they never reach BarcodeReceived's catch.
        /// </summary>
        private async Task HandleTicket(IBarcodeModel bc, int areaID, int sourceID, int targetID)
        {
            try
            {
                ScanResultViewModel.SetVisibility?.Invoke(false);

                // Any one ID left at -1 falls back to the plain check. All three must be given for
                // the area-aware overload.
                if (areaID == -1 || sourceID == -1 || targetID == -1)
                {
                    ScanResultViewModel.SessionScanResult = _session.CheckID(bc.Barcode);
                }
                else
                {
                    ScanResultViewModel.SessionScanResult = _session.CheckID(bc.Barcode, sourceID, targetID, areaID);
                }

                var scanIsOk = ScanResultViewModel.SessionScanResult.ScanIsOK;
                var multiTicketCase = ScanResultViewModel.SessionScanResult.IsSharedPermissionAnswer;
                var anyAdditionalData = TicketEnrichmentViewModel.RequredEnrichments.Any();
                // Null when IsDoubleScan is not wired, and then the scan is treated as new.
                var isSameAsLastScan = ScanResultViewModel.IsDoubleScan?.Invoke(_lastScannedTicket);
                Singleton<Services.Logger>.Instance.Info($"ScanViewModel.HandleTicket : scanResult OK {scanIsOk}, " +
                                                $"SharedPermission {multiTicketCase}, AnyAdditionalData: {anyAdditionalData}");

                // A ticket that ScanResultViewModel reports as a repeat finishes silently and
                // shows no new result.
                if (isSameAsLastScan.HasValue && isSameAsLastScan.Value)
                {
                    Model.IsScanningAllowed = true;
                    ScanResultMediator.FinishScan();
                    return;
                }

                // Only successful tickets become the comparison point for the next double-scan
                // check.
                if (scanIsOk)
                {
                    _lastScannedTicket = bc;
                }

                // The multi-permission state blocks scanning, so the finally block leaves scanning
                // off until the form sets a new state.
                if (multiTicketCase)
                {
                    await _soundProvider.PlayBeep().ConfigureAwait(false);
                    MultiTicketViewModel.ShowForm?.Invoke(ScanResultViewModel.SessionScanResult.SharedMediumElements);
                    SetScanStatus(ScanState.MultiPermissionStandard);
                    ScanResultMediator.LastScannedTicket = bc;
                    return;
                }

                if (anyAdditionalData)
                {
                    Singleton<Services.Logger>.Instance.Info("ScannerViewModel.HandleTicket : GreenPass or Perso needed");
                    await _soundProvider.PlayDSC().ConfigureAwait(false);
                    ScanResultMediator.LastScannedTicket = bc;
                    // DiscountConfirmationOnly is used when that is the only required enrichment.
                    // Any other mix uses AdditionalTicketData.
                    SetStatus(TicketEnrichmentViewModel.RequredEnrichments.IsOnly(BarcodeType.DiscountConfirmation)
                        ? ScanState.DiscountConfirmationOnly
                        : ScanState.AdditionalTicketData);
                    TicketEnrichmentViewModel.SetData?.Invoke(ScanResultViewModel.SessionScanResult, bc.Barcode, BarcodeType.Ticket);
                    ScanResultMediator.FinishScan();
                    if (ScanStatus == ScanState.AdditionalTicketData)
                    {
                        // Scanning comes back on only for AdditionalTicketData, so further
                        // barcodes can supply the enrichment. DiscountConfirmationOnly keeps it
                        // blocked.
                        Model.IsScanningAllowed = true;
                    }
                    return;
                }
                Singleton<Services.Logger>.Instance.Info($"ScanViewModel.HandleTicket : IsScanOk: {scanIsOk}");
                // This is the plain outcome: no double scan, no shared permission and no pending
                // enrichment.
                ScanResultMediator.ShowResult();
                ScanResultMediator.LastScannedTicket = bc;
            }
            catch (Exception e)
            {
                // FinishScan runs before HandleErrors so the scan is closed even when the check
                // throws.
                Singleton<Services.Logger>.Instance.Error($"ScanViewModel.HandleTicket - Error: {e.StackTrace}");
                ScanResultMediator.FinishScan();
                ScanResultMediator.HandleErrors(e);
            }
            finally
            {
                if (!IsScanningBlockedState(ScanStatus))
                {
                    Model.IsScanningAllowed = true;
                }
            }
        }

        /// <summary>
        /// Must list the same states that SetScanStatus opens with isScanningAllowed false.
        /// Otherwise the finally blocks would re-enable scanning inside an overlay.
        /// </summary>
        private static bool IsScanningBlockedState(ScanState s)
        {
            return s == ScanState.DiscountConfirmationOnly || s == ScanState.MultiPermissionStandard
                || s == ScanState.MultiPermissionWithConfirmation || s == ScanState.AreaChanges
                || s == ScanState.ConnectionInfo;
        }


        #endregion

        /// <summary>
        /// Shows a colored overlay for FlickerDuration_ms and then resets it. Errors are only
        /// logged.
        /// </summary>
        private async Task ShowFlickerAsync()
        {
            try
            {
                // Returns without a flicker when it is disabled in settings or no scan result
                // exists yet.
                if (!_settings.FlickerResponse || ScanResultViewModel.SessionScanResult == null)
                    return;

                // A successful discount feedback uses the default flicker color, another success
                // uses the success color, and a failed scan uses the error color.
                var _flickerSuccessColor = ScanResultViewModel.SessionScanResult.IsDiscountFeedback
                    ? StylesHelper.GetFlickerDefaultColor()
                    : StylesHelper.GetFlickerSuccessColor();
                var feedbackColor =
                    ScanResultViewModel.SessionScanResult.ScanIsOK
                    ? _flickerSuccessColor
                    : StylesHelper.GetFlickerErrorColor();
                // A non-zero SpecialRGB overrides the computed feedback color.
                var rgb = ScanResultViewModel.SessionScanResult.SpecialRGB;
                if (rgb == 0)
                {
                    Model.VisualFeedbackColor = feedbackColor;
                }
                else
                {
                    // On a little-endian device, byte 0 is the lowest byte. For example,
                    // 0x80FF0000 gives bytes 00,00,FF,80, so red 255, green 0, blue 0 and alpha
                    // 128.
                    var rgbColorvalues = BitConverter.GetBytes(rgb);
                    Model.VisualFeedbackColor =
                        Color.FromRgba(rgbColorvalues[2], rgbColorvalues[1], rgbColorvalues[0], rgbColorvalues[3]);
                }
                Model.IsVisualFeedbackVisible = true;
                // The color reset runs after the delay, so a second flicker started meanwhile can
                // be cut short by the first one's reset.
                await Task.Delay(_settings.FlickerDuration_ms);
                Model.IsVisualFeedbackVisible = false;
                Model.VisualFeedbackColor = Color.Default;

            }
            catch (Exception e)
            {
                Singleton<Services.Logger>.Instance.Error("ScanViewModel.ShowFlickerAsync- Error: " + e.Message);
                //ignore
            }
        }

        /// <summary>
        /// Writes a model property only when its value changes. The HID flag is left alone while
        /// the HID switch is disabled by settings.
        /// </summary>
        private void SetFlags(bool isScanningAllowed = false, bool isCameraHidden = false, bool isHIDAllowed = true, bool isSoftScanButtonDimmed = false, 
            bool isSoftScanButtonVisible = false, bool isManualCountingVisible = false)
        {
            if (Model.IsScanningAllowed != isScanningAllowed)
            {
                Model.IsScanningAllowed = isScanningAllowed;
            }
            if (Model.IsCameraHidden != isCameraHidden)
            {
                Model.SetIsCameraHidden(isCameraHidden);
            }
            if (!SettingsService.IsHIDSwitchDisabled && Model.IsHIDAllowed != isHIDAllowed)
            {
                Model.IsHIDAllowed = isHIDAllowed;
            }

            // Always forwarded, even when unchanged, because the counting button lives in
            // TorchViewModel and not in the model.
            TorchViewModel.SetManualCountingVisible?.Invoke(isManualCountingVisible);

            if (Model.IsSoftScanButtonDimmed != isSoftScanButtonDimmed)
            {
                Model.IsSoftScanButtonDimmed = isSoftScanButtonDimmed;
            }
            if (Model.IsSoftScanButtonVisible != isSoftScanButtonVisible)
            {
                Model.IsSoftScanButtonVisible = isSoftScanButtonVisible;
            }
        }
    }
}
