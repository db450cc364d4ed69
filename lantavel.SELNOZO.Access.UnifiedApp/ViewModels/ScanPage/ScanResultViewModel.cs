/*
 * This view model drives the scan-result overlay. It fills a Models.ScanResult from the session's
 * scan result or from an error, shows it for a configured time, plays sound and vibration, and
 * keeps a copy of the last result so it can be shown again. The constructor publishes its private
 * handlers through static delegates, so other code reaches the most recently constructed instance
 * through them. The static SessionScanResult is shared state: SetScanResult, TryLoadFeedbackImage,
 * GetSeatInfo, IsDoubleScanCheck and PlayMedia all read it, so it is expected to hold the matching
 * scan when SetData runs. The display timer, or a tap, hides the overlay and returns the scan page
 * to its main state.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Threading.Tasks;
using System.Timers;
using System.Windows.Input;
using lantavel.selnozo.access.TransObjects;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Providers;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Essentials;
using Xamarin.Forms;
using ScanResult = lantavel.selnozo.access.TransObjects.ClientSession.ScanResult;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage
{
    public class ScanResultViewModel
    {
        /// <summary>
        /// One-shot timer that hides the overlay when it elapses; it is null while the display-time
        /// setting is negative.
        /// </summary>
        private Timer _displayTimer;
        private readonly SoundProvider _soundProvider;
        /// <summary>
        /// Snapshot copied from Model by OnSetLastScannedData and restored by ShowLastScannedData;
        /// while it is null, ShowLastScanned does nothing.
        /// </summary>
        private Models.ScanResult _lastScanResult;

        private static ScanResult _sessionScanResult;
        /// <summary>
        /// Setting this passes the value to TicketEnrichmentViewModel's delegate if that delegate
        /// is assigned. A non-null value also switches the mediator to ticket barcodes, while null
        /// leaves the barcode type as it was.
        /// </summary>
        internal static ScanResult SessionScanResult
        {
            get => _sessionScanResult;
            set
            {
                _sessionScanResult = value;
                TicketEnrichmentViewModel.SetRequiredEnrichments?.Invoke(value);
                if (value != null)
                {
                    ScanResultMediator.BarcodeType = BarcodeType.Ticket;
                }
                Logger.Instance.Info($"ScanResultMediator.{nameof(SessionScanResult)}: IsNull: {value == null}");
            }
        }

        public Models.ScanResult Model { get; set; }
        /// <summary>
        /// Each read builds a new Command, and executing it hides the overlay at once, the same way
        /// the timer does.
        /// </summary>
        public ICommand ScanResultTapCommand => new Command(SetStopTimer);
        /// <summary>
        /// These delegates stay null until an instance is constructed, and each new instance
        /// overwrites them, so calls always reach the latest instance.
        /// </summary>
        internal static Action<bool> SetVisibility { get; private set; }
        internal static Action ShowLastScanned { get; private set; }
        internal static Action<ScanResult, Exception> SetData { get; private set; }
        internal static Action SetLastScannedData { get; private set; }
        internal static Func<IBarcodeModel, bool> IsDoubleScan { get; private set; }

        public ScanResultViewModel()
        {
            Model = new Models.ScanResult();
            InitTimer();
            SetData = SetScanResult;
            SetVisibility = OnSetVisibility;
            SetLastScannedData = OnSetLastScannedData;
            ShowLastScanned = ShowLastScannedData;
            IsDoubleScan = IsDoubleScanCheck;
            _soundProvider = new SoundProvider();
        }

        private void InitTimer()
        {
            Logger.Instance.Info($"ScanResultViewModel.{nameof(InitTimer)} : launched, ScanStatus: {ScanViewModel.ScanStatus}");
            // A negative display time (unlimited) creates no timer, so the result stays up until
            // tapped.
            if (SettingsService.Instance.ScanResultDisplayTime < 0) { return; }
            _displayTimer = new Timer();
            _displayTimer.AutoReset = false;
            // Converts seconds to milliseconds with a floor of 1, since a timer interval must be
            // positive. For example, 3 gives 3000 ms and 0 gives 1 ms; for a zero setting,
            // SetTimer later replaces this with the scan duration.
            _displayTimer.Interval = Math.Max(1, SettingsService.Instance.ScanResultDisplayTime * 1000);
            // Removing the handler before adding it keeps exactly one subscription.
            _displayTimer.Elapsed -= DisplayTimer_Elapsed;
            _displayTimer.Elapsed += DisplayTimer_Elapsed;
        }

        /// <summary>
        /// No SynchronizingObject is set, so this handler runs on a thread-pool thread and changes
        /// Model off the UI thread.
        /// </summary>
        private void DisplayTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            Logger.Instance.Info($"ScanResultViewModel.{nameof(DisplayTimer_Elapsed)} : launched, ScanStatus: {ScanViewModel.ScanStatus}");
            SetStopTimer();
        }

        /// <summary>
        /// Shared by the tap command and the timer: it stops the timer, hides the overlay and puts
        /// the scan page back into ScanState.Main.
        /// </summary>
        private void SetStopTimer()
        {
            Logger.Instance.Info($"ScanResultViewModel.SetTimerInterval : launched, ScanStatus: {ScanViewModel.ScanStatus}");
            _displayTimer?.Stop();
            Model.IsVisible = false;
            ScanViewModel.SetStatus(ScanState.Main);
        }

        /// <summary>
        /// The timer is stopped first, so showing the overlay restarts the full interval. Sound and
        /// vibration run without being awaited. Hiding clears every display field through
        /// DeleteData.
        /// </summary>
        private void OnSetVisibility(bool isVisible)
        {
            Logger.Instance.Info($"ScanResultViewModel.{nameof(SetVisibility)} : launched with {isVisible}, ScanStatus: {ScanViewModel.ScanStatus}");

            _displayTimer?.Stop();
            if (isVisible)
            {
                _displayTimer?.Start();
                Task.Run(async () => await PlayMedia())
                .ConfigureAwait(false);
            }
            else
            {
                DeleteData();
            }

            Model.IsVisible = isVisible;
        }

        /// <summary>
        /// Decides what the overlay shows without making it visible; showing it is left to
        /// SetVisibility. An exception leads to the warning display, while a null result or a
        /// shared-permission answer clears the model. Any other result fills the model, and its
        /// text comes from SessionScanResult rather than from the scanResult parameter.
        /// </summary>
        private void SetScanResult(ScanResult scanResult, Exception exception)
        {
            try
            {
                Logger.Instance.Info($"ScanResultViewModel.{nameof(SetScanResult)} - launched: IsError: {exception != null}, PrimaryResult: {scanResult?.PrimaryResultText}");

                if (exception != null)
                {
                    ErrorHandling();
                    return;
                }
                if (scanResult == null)
                {
                    DeleteData();
                    return;
                }
                else if (scanResult.IsSharedPermissionAnswer)
                {
                    DeleteData();
                    return;
                }

                // The timer is configured and left stopped here, so it only starts counting when
                // OnSetVisibility shows the result.
                SetTimer(scanResult.ScanDuration_ms);
                Model.CurrentScanTimeUTC = DateTime.UtcNow;
                Model.Title = scanResult.PrimaryResultText;
                Model.Barcode = scanResult.Barcode;
                Model.Text = GetSeatInfo();
                Model.CustomerData = ScanResultDetailsService.GetCustomerData(scanResult.EncNonce, scanResult.CustomerData);
                TryLoadFeedbackImage();
                if (string.IsNullOrEmpty(Model.Text) && string.IsNullOrEmpty(Model.CustomerData))
                {
                    Model.Title += Environment.NewLine;
                }
                // An OK result gets the OK colour and icon and returns early; every other result
                // falls through to the not-OK colour and icon.
                if (scanResult.ScanIsOK)
                {
                    Model.BackgroundColor = Model.Color_Ok;
                    Model.Icon = "f058";
                    return;
                }
                Model.BackgroundColor = Model.Color_Nok;
                Model.Icon = "f057";

            }
            catch (Exception exc)
            {
                Logger.Instance.Error($"{nameof(ScanResultViewModel)}.{nameof(TryLoadFeedbackImage)} - Error : {exc.Message}");
            }
        }

        /// <summary>
        /// Sets the interval from the display-time setting t. If t &gt; 0 the interval is t*1000
        /// ms, if t == 0 it is the scan's own duration, and if t &lt; 0 the timer is dropped. In
        /// every case the timer ends up stopped.
        /// </summary>
        private void SetTimer(int scanDuration)
        {
            // The timer is created on first use, and again after an unlimited setting dropped it.
            if (SettingsService.Instance.ScanResultDisplayTime >= 0 && _displayTimer == null)
            {
                InitTimer();
            }
            if (SettingsService.Instance.ScanResultDisplayTime < 0)
            {
                _displayTimer = null;
            }
            if (SettingsService.Instance.ScanResultDisplayTime > 0 && _displayTimer != null)
            {
                _displayTimer.Interval = SettingsService.Instance.ScanResultDisplayTime * 1000;
            }
            if (SettingsService.Instance.ScanResultDisplayTime == 0 && _displayTimer != null)
            {
                // With t == 0, a duration of 850 gives 850 ms, and a duration of 0 or less gives 1
                // ms.
                _displayTimer.Interval = Math.Max(1, scanDuration);
            }
            _displayTimer?.Stop();
        }

        /// <summary>
        /// Picks the feedback image in this order: an explicit source, used only when a hardware
        /// scanner is available; then the overridden image bytes; then the image bytes; then a
        /// stock OK/NOK file, again only with a hardware scanner. Otherwise no image is set. The
        /// model is reset first so that an older image does not remain.
        /// </summary>
        private void TryLoadFeedbackImage(ImageSource source = null)
        {
            try
            {
                Logger.Instance.Info($"{nameof(ScanResultViewModel)}.{nameof(TryLoadFeedbackImage)} : launched");

                Model.HasFeedbackImage = false;
                Model.FeedbackImage = null;
                if (source != null && SettingsService.Instance.IsHardwareScannerAvailable)
                {
                    Model.FeedbackImage = source;
                    Model.HasFeedbackImage = true;
                    return;
                }
                if (SessionScanResult?.OverriddenImage != null)
                {
                    if (SessionScanResult?.OverriddenImage != null)
                    {
                        // The stream lambda reads SessionScanResult whenever the image source asks
                        // for data, not when this line runs.
                        Model.FeedbackImage = ImageSource.FromStream(() => new MemoryStream(SessionScanResult.OverriddenImage));
                        Model.HasFeedbackImage = true;
                        return;
                    }
                }
                if (SessionScanResult?.Image != null)
                {
                    if (SessionScanResult?.Image != null)
                    {
                        Model.FeedbackImage = ImageSource.FromStream(() => new MemoryStream(SessionScanResult.Image));
                        Model.HasFeedbackImage = true;
                        return;
                    }
                }
                if (!SettingsService.Instance.IsHardwareScannerAvailable || SessionScanResult == null)
                {
                    return;
                }

                // Which of the two stock files is used depends only on ScanIsOK.
                Model.FeedbackImage = ImageSource.FromFile(SessionScanResult.ScanIsOK ? "Scan_OK.png" : "Scan_NOK.png");
                Model.HasFeedbackImage = true;
            }
            catch (Exception exc)
            {
                Logger.Instance.Error($"{nameof(ScanResultViewModel)}.{nameof(TryLoadFeedbackImage)} - Error: {exc.Message}");
            }
        }

        /// <summary>
        /// Returns ScanText, followed by a newline and the two-line seat data when that data is
        /// non-empty. For example, text "X" with seat data "S" gives "X", a newline, then "S";
        /// empty seat data gives just "X".
        /// </summary>
        private string GetSeatInfo()
        {
            Logger.Instance.Info($"{nameof(ScanResultViewModel)}.{nameof(GetSeatInfo)} : launched");
            var seatData = ScanResultDetailsService.GetSeatData(SessionScanResult, true, SeatDataResultFormat.TwoLines);
            if (!string.IsNullOrEmpty(seatData))
            {
                seatData = Environment.NewLine + seatData;
            }
            return SessionScanResult.ScanText + seatData;
        }

        /// <summary>
        /// Returns true only when the last barcode equals the session barcode, the session result
        /// is NOKDoubleScan, and the current time is within DoubleScanWarningTimeout_s of the last
        /// scan. In that case it also shows the double-scan warning, stores a snapshot and plays
        /// the NOK sound.
        /// </summary>
        private bool IsDoubleScanCheck(IBarcodeModel last)
        {
            Logger.Instance.Info($"ScanResultViewModel.{nameof(IsDoubleScanCheck)} : launched, ScanStatus: {ScanViewModel.ScanStatus}");

            if (last == null || SessionScanResult == null) { return false; }

            var hasTheSameCode = last.Barcode.Equals(SessionScanResult.Barcode);
            var hasDoubleScanResult = SessionScanResult.Result == TransDef.eScanResult.NOKDoubleScan;
            if (!hasTheSameCode || !hasDoubleScanResult) { return false; }

            var lastScannedAt = last.ScanTimeStampUTC;
            var warningTimeout = lastScannedAt.AddSeconds(SettingsService.Instance.Config.DoubleScanWarningTimeout_s);
            Logger.Instance.Info($"ScanResultViewModel.{nameof(IsDoubleScanCheck)} - Barcode: {ScanResultMediator.CurrentScannedTicket}, LastScanned: {ScanResultMediator.LastScannedTicket} " +
                                 $"CurrentTime: {DateTime.UtcNow}, ModelTime: {Model.CurrentScanTimeUTC}, ModelDoubleScan: {warningTimeout}");

            // With a 5 s timeout after a scan at time T, a check at T+3 s continues to the warning
            // and a check at T+7 s returns false. A check exactly at T+5 s still counts as a
            // double scan.
            if (warningTimeout < DateTime.UtcNow) { return false; }

            Model.CurrentScanTimeUTC = DateTime.UtcNow;
            Model.BackgroundColor = Model.Color_Warning;
            Model.Title = Model.DOUBLE_SCAN;
            Model.CustomerData = "";
            Model.Icon = "f06a";
            if (SettingsService.Instance.IsHardwareScannerAvailable)
            {
                Model.FeedbackImage = ImageSource.FromFile("Scan_Warning.png");
                Model.HasFeedbackImage = true;
            }
            else
            {
                Model.FeedbackImage = null;
                Model.HasFeedbackImage = false;
            }
            // The snapshot is taken before showing, so the last-scanned view later reproduces this
            // warning.
            OnSetLastScannedData();
            OnSetVisibility(true);
            Task.Run(async () => await _soundProvider.PlayNOK());
            return true;
        }

        /// <summary>
        /// Copies Model into the reused snapshot, then rewrites the snapshot's text. The new text
        /// is an optional translated "Barcode" line, then a translated "ScanAt" line with the scan
        /// time in local long-time format, then the current text. For example, barcode 123 scanned
        /// at 14:05:09 gives those two lines followed by the text.
        /// </summary>
        private void OnSetLastScannedData()
        {
            Logger.Instance.Info($"ScanResultViewModel.{nameof(SetLastScannedData)} : launched, ScanStatus: {ScanViewModel.ScanStatus}");

            if (_lastScanResult == null)
            {
                _lastScanResult = new Models.ScanResult();
            }
            _lastScanResult.Clone(Model);
            var barcode = string.IsNullOrEmpty(_lastScanResult.Barcode) ? "" :
                $"{TranslateExtension.Translate("Barcode")}: {_lastScanResult.Barcode}{Environment.NewLine}";

            _lastScanResult.Text = barcode + TranslateExtension.Translate("ScanAt") + ": " +
                Model.CurrentScanTimeUTC.ToLocalTime().ToLongTimeString()
                + Environment.NewLine + Model.Text;
        }

        /// <summary>
        /// Restores the snapshot, switches the page to ScanState.LastScan and restarts the timer
        /// for a full interval. It bypasses OnSetVisibility, so no sound or vibration plays.
        /// </summary>
        private void ShowLastScannedData()
        {
            Logger.Instance.Info($"ScanResultViewModel.{nameof(SetLastScannedData)} : launched, ScanStatus: {ScanViewModel.ScanStatus}");

            if (_lastScanResult == null) { return; }
            ScanViewModel.SetStatus?.Invoke(ScanState.LastScan);
            Model.Clone(_lastScanResult);
            Model.IsVisible = true;
            _displayTimer?.Stop();
            _displayTimer?.Start();
        }

        /// <summary>
        /// Chooses feedback from the session result and the current colour. An OK discount result
        /// plays the discount sound, any other OK result plays the OK sound, and everything else
        /// plays NOK. OK results get a double short vibration and the rest a single long one. A
        /// warning colour, set by errors and double scans, forces the NOK path even when ScanIsOK
        /// is true.
        /// </summary>
        private Task PlayMedia()
        {
            Logger.Instance.Info($"ScanResultViewModel.{nameof(PlayMedia)} : launched, ScanStatus: {ScanViewModel.ScanStatus}");

            if (SessionScanResult == null) { return Task.CompletedTask; }
            var soundTasks = new List<Task>();
            try
            {
                var isWarning = Model.BackgroundColor == Model.Color_Warning;

                if (SessionScanResult.IsDiscountFeedback && SessionScanResult.ScanIsOK && !isWarning)
                {
                    soundTasks.Add(_soundProvider.PlayDSC(SessionScanResult.Sound));
                }
                else
                {
                    soundTasks.Add(
                        SessionScanResult.ScanIsOK && !isWarning
                        ? _soundProvider.PlayOK(SessionScanResult.Sound)
                        : _soundProvider.PlayNOK());
                }

                soundTasks.Add(SessionScanResult.ScanIsOK && !isWarning ? GoodVibrationAsync() : BadVibrationAsync());

                // The combined task carries any fault from the sound or vibration tasks. The catch
                // below only covers exceptions thrown while starting them.
                return Task.WhenAll(soundTasks);
            }
            catch (Exception exc)
            {
                Logger.Instance.Error($"{nameof(ScanResultViewModel)}.{nameof(PlayMedia)}- Error: {exc.Message}");
            }
            return Task.CompletedTask;
        }

        /// <summary>
        /// Vibrates for 100 ms, waits 100 ms, then vibrates for 100 ms again. All exceptions are
        /// swallowed, so a device without vibration still gets sound.
        /// </summary>
        private async Task GoodVibrationAsync()
        {
            try
            {
                Vibration.Vibrate(100);
                await Task.Delay(100);
                Vibration.Vibrate(100);
            }
            catch (FeatureNotSupportedException)
            {
                // Feature not supported on device
            }
            catch (Exception)
            {
                // Other error has occurred.
            }
        }

        /// <summary>
        /// Runs synchronously with a single 300 ms vibration and returns an already completed task.
        /// </summary>
        private Task BadVibrationAsync()
        {
            try
            {
                Vibration.Vibrate(300);
            }
            catch (FeatureNotSupportedException)
            {
                // Feature not supported on device
            }
            catch (Exception)
            {
                // Other error has occurred.
            }
            return Task.CompletedTask;
        }

        /// <summary>
        /// Resets every display field and hides the overlay; the scan time becomes
        /// default(DateTime).
        /// </summary>
        private void DeleteData()
        {
            try
            {
                Logger.Instance.Info($"ScanResultViewModel.{nameof(DeleteData)} : launched, ScanStatus: {ScanViewModel.ScanStatus}");

                Model.BackgroundColor = Color.Transparent;
                Model.Text = "";
                Model.CustomerData = "";
                Model.FeedbackImage = null;
                Model.HasFeedbackImage = false;
                Model.Icon = "";
                Model.IsVisible = false;
                Model.Title = "";
                Model.CurrentScanTimeUTC = new DateTime();
            }
            catch (Exception exc)
            {
                Logger.Instance.Error($"ScanResultViewModel.{nameof(DeleteData)} - Error: {exc.Message}");
            }
        }

        /// <summary>
        /// Takes the error from ScanResultMediator.Error, not from the exception handed to
        /// SetScanResult, and falls back to a generic exception when none is set.
        /// EvacScannerException errors show their translated error code; all others show their
        /// message.
        /// </summary>
        private void ErrorHandling(bool showRepeatingErrors = false)
        {
            Logger.Instance.Info($"ScanResultViewModel.{nameof(ErrorHandling)} : launched, ScanStatus: {ScanViewModel.ScanStatus}");
            try
            {
                if (_displayTimer != null) _displayTimer.Stop();
                var error = ScanResultMediator.Error;
                if (error == null)
                {
                    error = new Exception("Error could not be parsed!");
                }
                var message = error is EvacScannerException exception ?
                    exception.GetErrorCode().Translate() :
                    error.Message;
                // A message equal to the text already shown is not redisplayed unless repeats are
                // requested or the error is an EVACException. Because the timer was stopped above,
                // the current display then stays as it is.
                if (message == Model.Text && !showRepeatingErrors && !(error is EVACException))
                {
                    return;
                }
                // The warning image applies only with a hardware scanner; otherwise
                // TryLoadFeedbackImage falls back to the session images.
                TryLoadFeedbackImage(ImageSource.FromFile("Scan_Warning.png"));
                Model.BackgroundColor = Model.Color_Warning;
                Model.Title = "Warning".Translate();
                Model.Text = message;
                Model.CustomerData = "";
                Model.Icon = "f071";
                OnSetVisibility(true);
            }
            catch (Exception e)
            {
                // This fallback fills the warning directly instead of calling OnSetVisibility, so
                // it plays no sound or vibration and uses an untranslated title.
                Model.BackgroundColor = Model.Color_Warning;
                Model.Title = "Warning";
                Model.Text = e.Message;
                Model.CustomerData = "";
                Model.Icon = "f071";
                Model.IsVisible = true;
                _displayTimer?.Start();
            }
        }
    }

}
