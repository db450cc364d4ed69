/*
 * Connects the Xamarin.Forms ScanditScannerView to a Scandit BarcodePicker on Android and passes
 * its recognised barcodes back to the view. The constructor sets the license key and builds a
 * shared ScanSettings with every symbology enabled. OnElementChanged subscribes to the view's
 * request events and builds and starts the picker through InitializeScanner. Each scan is checked
 * against the per-symbology length limits in the last applied symbology settings and then
 * forwarded to the view as a BarcodeModel. The ScannerStatus flags are the shared state that
 * decides which start, pause, resume and shutdown requests act. Dispose detaches the scan handler,
 * stops the picker and unsubscribes from the view.
 */
[assembly: Xamarin.Forms.ExportRenderer(typeof(lantavel.SELNOZO.Access.UnifiedApp.Controls.ScanditScannerView), typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Renderers.ScanditBarcodePickerViewRenderer))]

namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Renderers
{
    using System;
    using System.Linq;
    using Android.App;
    using Android.Content;
    using Android.Content.PM;
    using Android.Hardware;
    using Android.Hardware.Camera2;
    using Android.Runtime;
    using Android.Util;
    using Android.Views;
    using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
    using lantavel.SELNOZO.Access.UnifiedApp.Controls;
    using lantavel.SELNOZO.Access.UnifiedApp.Controls.Base;
    using lantavel.SELNOZO.Access.UnifiedApp.Droid.Models;
    using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
    using Xamarin.Forms.Platform.Android;
    using ScanditBarcodePicker.Android;
    using ScanditBarcodePicker.Android.Recognition;

    /// <summary>
    /// This renderer provides the Barcode Picker with all
    /// the callbacks for when it's successful, as well as when it's canceled.
    /// </summary>
    internal class ScanditBarcodePickerViewRenderer : ViewRenderer<ScanditScannerView, View>
    {
        /// <summary>
        /// Native picker; it is null before the first initialisation and after a shutdown, so a
        /// later start builds a new one.
        /// </summary>
        private BarcodePicker barcodePicker;
        private ScanSettings _scanSettings;
        /// <summary>
        /// The Forms element this renderer serves; scan results, the torch result and
        /// config-barcode checks go to it.
        /// </summary>
        private ScanditScannerView _formsView;
        private Context _context;
        /// <summary>
        /// Last non-null symbology settings given to OnSetSymbologies; IsInLengthRange reads its
        /// per-symbology length limits.
        /// </summary>
        private ISymbologySettings _symbologySettings;

        /// <summary>
        /// Gets the scanner status.
        /// </summary>
        /// <value>The scanner status.</value>
        public ScannerStatus ScannerStatus { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="T:lantavel.SELNOZO.Access.UnifiedApp.Droid.Renderers.ScanditBarcodePickerViewRenderer"/> class.
        /// </summary>
        /// <param name="context">context of view</param>
        public ScanditBarcodePickerViewRenderer(Context context)
            : base(context)
        {
            // Kept so that InitializeScanner can build the picker later, outside the constructor.
            _context = context;

            try
            {
                // The license key is set before any settings or picker are created. If any step in
                // this block throws, the exception is swallowed and _scanSettings may stay null.
                ScanditBarcodePicker.Android.ScanditLicense.AppKey = SoftwareScanViewBase.GetScanditAppKey();
                // One settings object is shared by all symbology changes and is handed to each new
                // picker, so toggles made before a picker exists still take effect.
                _scanSettings = ScanditBarcodePicker.Android.ScanSettings.Create();

                // enable all symbologies as default
                ToggleAllSymbologies();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Initializes the scanner with the specified symbology settings.
        /// </summary>
        /// <param name="settings">symbology settings</param>
        private void InitializeScanner(ISymbologySettings settings)
        {
            try
            {
                // Guards against a second picker being built while one is running, paused or still
                // starting; the Working flag is present in each of those states.
                if (ScannerStatus.HasFlag(ScannerStatus.Working) || ScannerStatus.HasFlag(ScannerStatus.Initializing))
                {
                    return;
                }

                // Set before any work, so that a re-entrant call made during setup returns at the
                // guard above.
                ScannerStatus = ScannerStatus.Initializing;
                // Runs before the picker exists, so it only updates _scanSettings; the new picker
                // then takes those settings through its constructor. A null argument, as passed on
                // restart, keeps the settings already in place.
                this.OnSetSymbologies(settings);
                barcodePicker = new BarcodePicker(_context, _scanSettings);
                // The overlay's root view becomes the native control that Forms puts on screen.
                SetNativeControl(barcodePicker.OverlayView.RootView);
                // Subscribed after the picker is built; Dispose detaches this handler again.
                barcodePicker.Scan += this.BarcodePicker_DidScan;
                ApplyOverlaySettings();
                barcodePicker.StartScanning();
                // Tells the view whether the device reports a camera flash, so it can offer a
                // torch toggle.
                _formsView.HasTorchReceived(HasTorch());
                // Running|Working is the state that pause requests look for.
                ScannerStatus = ScannerStatus.Running | ScannerStatus.Working;
            }
            catch (Exception ex)
            {
                // Failed does not equal Prepared, so after this a start or resume request does not
                // retry initialisation.
                ScannerStatus = ScannerStatus.Failed;
            }
        }

        /// <summary>
        /// Barcodes the picker did scan.
        /// </summary>
        /// <param name="sender">Sender.</param>
        /// <param name="e">BarcodeEventArgs.</param>
        private void BarcodePicker_DidScan(object sender, ScanEventArgs e)
        {
            try
            {
                // Takes only the last of the codes newly recognised in this frame; its data and
                // symbology name are read separately from the same item.
                var newData = e.P0.NewlyRecognizedCodes.LastOrDefault()?.Data;
                var symbology = e.P0.NewlyRecognizedCodes.LastOrDefault()?.SymbologyName;
                // The length check uses the character count of the decoded data.
                var isInLengthRange = IsInLengthRange(symbology, newData.Length);

                // QR codes pass even when the length check fails; IsInLengthRange itself rejects
                // an empty name or zero length before it reaches its own QR case.
                var isQR = symbology.Equals("qr", StringComparison.OrdinalIgnoreCase);
                if (!isInLengthRange && !isQR)
                {
                    // Scanner has a wrong length -> don't scan
                    return;
                }

                // The timestamp is taken in UTC when the callback runs, not when the frame was
                // captured.
                var model = new BarcodeModel(ScanEngineType.Droid, newData, symbology, DateTime.UtcNow);
                _formsView?.BarcodeReceived(model);
            }
            catch (Exception ex)
            {
                // don't implement
            }
        }

        /// <summary>
        /// Handles the pause scanning requested event.
        /// </summary>
        private void OnPauseScanningRequested()
        {
            try
            {
                // Pause acts only while the Running flag is set; a paused, failed or shut down
                // scanner is left as it is.
                if (ScannerStatus.HasFlag(ScannerStatus.Running))
                {
                    barcodePicker?.PauseScanning();
                    // Working stays set, so the init guard still blocks a new picker while paused.
                    ScannerStatus = ScannerStatus.Paused | ScannerStatus.Working;
                }
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.Failed;
            }
        }

        /// <summary>
        /// Handles the resume scanning requested event.
        /// </summary>
        private void OnResumeScanningRequested()
        {
            try
            {
                // Only a paused scanner is resumed here. In any other state the request goes to
                // OnStartScanningRequested, which acts only when the status is exactly Prepared.
                if (ScannerStatus.HasFlag(ScannerStatus.Paused))
                {
                    // The transient Resuming state covers the ResumeScanning call; if that call
                    // throws, the catch sets Failed.
                    ScannerStatus = ScannerStatus.Resuming | ScannerStatus.Working;
                    barcodePicker?.ResumeScanning();
                    ScannerStatus = ScannerStatus.Running | ScannerStatus.Working;
                }
                else
                {
                    // not initialized
                    this.OnStartScanningRequested();
                }
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.Failed;
            }
        }

        /// <summary>
        /// Handles the shutdown scanning requested event.
        /// </summary>
        private void OnShutdownScanningRequested()
        {
            try
            {
                // Only a scanner with the Working flag, running or paused, is stopped; otherwise
                // the request does nothing.
                if (ScannerStatus.HasFlag(ScannerStatus.Working))
                {
                    ScannerStatus = ScannerStatus.Resuming | ScannerStatus.Working;
                    barcodePicker.StopScanning();
                    // Dropping the picker lets the next start create a fresh one; torch calls
                    // through the null-conditional operator become no-ops.
                    barcodePicker = null;
                    // Prepared is the only state from which OnStartScanningRequested
                    // re-initialises.
                    ScannerStatus = ScannerStatus.Prepared;
                }
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.Failed;
            }
        }

        /// <summary>
        /// Handles the start scanning requested event.
        /// </summary>
        private void OnStartScanningRequested()
        {
            // Exact equality, not HasFlag: combined states such as Running|Working or
            // Paused|Working never match, so a running scanner is not rebuilt.
            if (ScannerStatus == ScannerStatus.Prepared)
            {
                // (re)initialize scanner
                this.InitializeScanner(null);
            }
        }

        /// <summary>
        /// Handles the toggle flashlight requested event.
        /// </summary>
        /// <param name="value">torchValue</param>
        private void OnToggleFlashlightRequested(bool value)
        {
            // Does nothing when no picker exists, for example after a shutdown.
            barcodePicker?.SwitchTorchOn(value);
        }

        /// <summary>
        /// Handles the set symbologies requested event.
        /// </summary>
        /// <param name="symbologySettings">Symbology settings</param>
        private void OnSetSymbologies(ISymbologySettings symbologySettings)
        {
            // A null argument leaves both _scanSettings and _symbologySettings unchanged, but a
            // live picker still gets the current settings applied below.
            if (symbologySettings != null)
            {
                // With DisableOthers set, every symbology is switched off first, except QR, which
                // ToggleAllSymbologies always enables. Only the listed ones are then switched back
                // on. Without it, all stay enabled and the list only changes the ones it names.
                this.ToggleAllSymbologies(!symbologySettings.DisableOthers);
                this.SetSymbologySettings(symbologySettings);
                _symbologySettings = symbologySettings;
            }

            // While a picker is running, the changed settings object has to be reapplied to it;
            // during InitializeScanner the picker is still null here.
            if (barcodePicker != null)
            {
                barcodePicker.ApplyScanSettings(_scanSettings);
            }
        }

        /// <summary>
        /// Sets the properties for the symbologies.
        /// </summary>
        /// <param name="symbologySettings">symbology settings</param>
        private void SetSymbologySettings(ISymbologySettings symbologySettings)
        {
            // Each listed entry sets the enabled flag of one or more Scandit symbologies; entries
            // whose enum value has no case below are ignored.
            foreach (ISymbologyInfo symbologyInfo in symbologySettings.Symbologies)
            {
                switch (symbologyInfo.Symbology)
                {
                    case eSymbology.Aztec:
                        SetSymbologyProperties(Barcode.SymbologyAztec, symbologyInfo);
                        break;
                    case eSymbology.Ean8:
                        SetSymbologyProperties(Barcode.SymbologyEan8, symbologyInfo);
                        break;
                    case eSymbology.Ean13:
                        SetSymbologyProperties(Barcode.SymbologyEan13, symbologyInfo);
                        break;
                    // Ean128 writes its enabled flag to both the Ean8 and the Ean13 symbology. If
                    // Ean8 or Ean13 also appears in the list, the later entry wins.
                    case eSymbology.Ean128:
                        SetSymbologyProperties(Barcode.SymbologyEan8, symbologyInfo);
                        SetSymbologyProperties(Barcode.SymbologyEan13, symbologyInfo);
                        break;
                    case eSymbology.UpcA:
                        SetSymbologyProperties(Barcode.SymbologyUpca, symbologyInfo);
                        break;
                    // UpcE and UpcE1 both control the single UPC-E symbology.
                    case eSymbology.UpcE:
                    case eSymbology.UpcE1:
                        SetSymbologyProperties(Barcode.SymbologyUpce, symbologyInfo);
                        break;
                    case eSymbology.Code11:
                        SetSymbologyProperties(Barcode.SymbologyCode11, symbologyInfo);
                        break;
                    case eSymbology.Code32:
                        SetSymbologyProperties(Barcode.SymbologyCode32, symbologyInfo);
                        break;
                    case eSymbology.Code39:
                        SetSymbologyProperties(Barcode.SymbologyCode39, symbologyInfo);
                        break;
                    case eSymbology.Code93:
                        SetSymbologyProperties(Barcode.SymbologyCode93, symbologyInfo);
                        break;
                    case eSymbology.Code128:
                        SetSymbologyProperties(Barcode.SymbologyCode128, symbologyInfo);
                        break;
                    // Itf and every InterleavedTwoOfFive checksum variant control the one
                    // Interleaved 2 of 5 symbology.
                    case eSymbology.Itf:
                    case eSymbology.InterleavedTwoOfFiveMod10:
                    case eSymbology.InterleavedTwoOfFiveMod43:
                    case eSymbology.InterleavedTwoOfFiveMod102:
                    case eSymbology.InterleavedTwoOfFiveMod103:
                        SetSymbologyProperties(Barcode.SymbologyInterleaved2Of5, symbologyInfo);
                        break;
                    case eSymbology.MsiPlessey:
                        SetSymbologyProperties(Barcode.SymbologyMsiPlessey, symbologyInfo);
                        break;
                    case eSymbology.GS1Databar:
                        SetSymbologyProperties(Barcode.SymbologyGs1Databar, symbologyInfo);
                        break;
                    case eSymbology.GS1DatabarExpanded:
                        SetSymbologyProperties(Barcode.SymbologyGs1DatabarExpanded, symbologyInfo);
                        break;
                    case eSymbology.GS1DatabarLimited:
                        SetSymbologyProperties(Barcode.SymbologyGs1DatabarLimited, symbologyInfo);
                        break;
                    case eSymbology.Codabar:
                        SetSymbologyProperties(Barcode.SymbologyCodabar, symbologyInfo);
                        break;
                    case eSymbology.DataMatrix:
                        SetSymbologyProperties(Barcode.SymbologyDataMatrix, symbologyInfo);
                        break;
                    // Pdf417 also switches MicroPDF417 to the same flag.
                    case eSymbology.Pdf417:
                        SetSymbologyProperties(Barcode.SymbologyPdf417, symbologyInfo);
                        SetSymbologyProperties(Barcode.SymbologyMicroPdf417, symbologyInfo);
                        break;
                    case eSymbology.MaxiCode:
                        SetSymbologyProperties(Barcode.SymbologyMaxicode, symbologyInfo);
                        break;
                }
            }
        }

        /// <summary>
        /// Toggles all symbologies enabled/disabled.
        /// </summary>
        /// <param name="enabled">Value for enabled.</param>
        private void ToggleAllSymbologies(bool enabled = true)
        {
            // Sets the base state before list-specific settings are applied, and also serves as
            // the constructor's default of all enabled.
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyEan13, enabled); ;
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyUpca, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyEan8, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyUpce, enabled);
            // The add-on, Code25, RM4SCC, KIX, DotCode, MicroQR and LAPA4SC symbologies have no
            // case in SetSymbologySettings, so only this method changes them.
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyTwoDigitAddOn, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyFiveDigitAddOn, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyCode11, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyCode25, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyCode32, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyCode39, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyCode93, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyCode128, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyInterleaved2Of5, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyMsiPlessey, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyGs1Databar, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyGs1DatabarExpanded, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyGs1DatabarLimited, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyCodabar, enabled);
            // QR is enabled whatever the enabled argument is, so even DisableOthers keeps QR
            // scanning on.
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyQr, true);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyDataMatrix, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyPdf417, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyMicroPdf417, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyAztec, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyMaxicode, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyRm4scc, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyKix, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyDotcode, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyMicroQr, enabled);
            _scanSettings.SetSymbologyEnabled(Barcode.SymbologyLapa4sc, enabled);
        }

        /// <summary>
        /// Sets the symbology properties.
        /// </summary>
        /// <param name="symbology">symbology => SymbologyQr</param>
        /// <param name="settings">Symbology Settings</param>
        private void SetSymbologyProperties(int symbology, ISymbologyInfo settings)
        {
            try
            {
                // Skips quietly when the constructor failed to create settings or the list holds a
                // null entry.
                if (settings == null || _scanSettings == null)
                {
                    return;
                }

                // Only the enabled flag is applied to the scanner; the entry's length limits are
                // checked in software by IsInLengthRange.
                _scanSettings.SetSymbologyEnabled(symbology, settings.Enabled);
            }
            catch (Exception e)
            {
                // Logs with an upper-case ERROR tag, the local time in round-trip format and the
                // exception message, then leaves the remaining symbologies to be processed.
                Log.Error("UnifiedApp", $"{"error".ToUpper()} |{DateTime.Now:o}| ScanditBarcodePickerViewRenderer.SetSymbologyProperties - failed: {e.Message}");
                return;
            }
        }

        /// <summary>
        /// check the barcode value length valid?
        /// </summary>
        /// <param name="scannerSymbology">scanner symbology</param>
        /// <param name="barcodeLength">barcode value length</param>
        /// <returns>true -> length is in range</returns>
        private bool IsInLengthRange(string scannerSymbology, int barcodeLength)
        {
            // A missing symbology name or empty data is always out of range.
            if (string.IsNullOrEmpty(scannerSymbology) || barcodeLength == 0)
            {
                return false;
            }

            // An empty symbology list means no limits were configured, so every length passes.
            if (!_symbologySettings.Symbologies.Any())
            {
                return true;
            }

            // Zero-length placeholder: names not matched below keep it, and CheckLength treats a
            // maximum of 0 as no limit. For example, a "codabar" scan passes whatever its length.
            ISymbologyInfo enabledScanner = new SymbologyInfo(eSymbology.Unknown, 0, 0, false);
            // Names are compared in lower case against the picker's symbology names; each branch
            // looks up the first matching entry in the settings list.
            if (scannerSymbology.ToLower() == "itf")
            {
                enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Itf);
            }

            if (scannerSymbology.ToLower() == "code128")
            {
                enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Code128);
            }

            if (scannerSymbology.ToLower() == "data-matrix")
            {
                enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.DataMatrix);
            }

            if (scannerSymbology.ToLower() == "code39")
            {
                enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Code39);
            }

            // An EAN-8 scan uses the Ean8 entry if the list has one and otherwise falls back to
            // the Ean128 entry; EAN-13 below works the same way.
            if (scannerSymbology.ToLower() == "ean8")
            {
                if (_symbologySettings.Symbologies.Any(x => x.Symbology == eSymbology.Ean8))
                {
                    enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Ean8);
                }
                else
                {
                    // ean 128 ?
                    enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Ean128);
                }
            }

            if (scannerSymbology.ToLower() == "ean13")
            {
                if (_symbologySettings.Symbologies.Any(x => x.Symbology == eSymbology.Ean13))
                {
                    enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Ean13);
                }
                else
                {
                    // ean 128 ?
                    enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Ean128);
                }
            }

            if (scannerSymbology.ToLower() == "aztec")
            {
                enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Aztec);
            }

            // QR has no length limit here, whatever the settings list holds.
            if (scannerSymbology.ToLower() == "qr")
            {
                return true;
            }

            if (scannerSymbology.ToLower() == "pdf417")
            {
                enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Pdf417);
            }

            if (scannerSymbology.ToLower() == "code93")
            {
                enabledScanner = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Code93);
            }

            // FirstOrDefault returns null when the list has no entry for the scanned symbology;
            // the placeholder then makes the check pass.
            if (enabledScanner == null)
            {
                // no scanner is not enabled
                enabledScanner = new SymbologyInfo(eSymbology.Unknown, 0, 0, false);
            }

            // CheckLength takes the maximum before the minimum.
            return CheckLength(barcodeLength, enabledScanner.MaxLength, enabledScanner.MinLength);
        }

        /// <summary>
        /// Returns true when the length lies within both bounds inclusively, or when no usable
        /// range is set.
        /// </summary>
        private bool CheckLength(int barcodeLength, int maximum, int minimum)
        {
            // A maximum of 0, or a minimum above the maximum, counts as no limit. For example, min
            // 5 and max 3 accepts any length.
            if (maximum == 0 || minimum > maximum)
            {
                // 0 = no value 
                return true;
            }

            // Inclusive bounds: with min 8 and max 12, lengths 8 and 12 pass and 13 fails.
            if (barcodeLength <= maximum && barcodeLength >= minimum)
            {
                return true;
            }

            return false;
        }

        /// <summary>
        /// Applies the overlay settings, like orientation, beep and vivbrate.
        /// </summary>
        private void ApplyOverlaySettings()
        {
            try
            {
                // The cast throws if the renderer's context is not an Activity; the catch then
                // also skips the overlay settings below.
                var activity = (Activity)this.Context;
                IOrientationService orientationService = new OrientationService();
                var orientation = orientationService.GetOrientation();
                // In landscape the activity follows the sensor; otherwise it is locked to
                // portrait, or stays reverse portrait when that is the current one.
                activity.RequestedOrientation = orientation == DeviceOrientation.Horizontal ? ScreenOrientation.Sensor
                    : orientation == DeviceOrientation.ReversePortrait ? ScreenOrientation.ReversePortrait : ScreenOrientation.Portrait;
                // Needs the picker already built, so InitializeScanner calls this only after
                // construction.
                var overlay = barcodePicker.OverlayView;
                overlay.SetGuiStyle(2);
                overlay.SetBeepEnabled(false);
                overlay.SetVibrateEnabled(false);
                // Turns off the overlay's own torch option; the torch is still switched through
                // OnToggleFlashlightRequested.
                overlay.SetTorchEnabled(false);
                overlay.SetCameraSwitchVisibility(0);
            }
            catch (Exception ex)
            {
                // don't implement
            }
        }

        /// <summary>
        /// Check if the devices has a flashlight
        /// </summary>
        /// <returns></returns>
        private bool HasTorch()
        {
            // Reports whether the system feature for a camera flash is declared; it does not check
            // whether the torch can be turned on now.
            return this.Context.PackageManager.HasSystemFeature("android.hardware.camera.flash");
        }

        /// <summary>
        /// Asks the Forms view whether a value is a config barcode; it returns false when there is
        /// no view or the view's check throws.
        /// </summary>
        private bool IsConfigBarcode(string val)
        {
            try
            {
                if (_formsView == null)
                {
                    return false;
                }

                return _formsView.IsConfigBarcode(val);
            }
            catch (Exception ex)
            {
            }

            return false;
        }

        /// <summary>
        /// Raises the event when the control is created or changed
        /// </summary>
        /// <param name="e">ElementChangedEventArgs</param>
        protected override void OnElementChanged(ElementChangedEventArgs<ScanditScannerView> e)
        {
            try
            {
                base.OnElementChanged(e);

                // The new element is stored before InitializeScanner runs, because
                // InitializeScanner reports the torch result to _formsView.
                if (e.NewElement != null)
                {
                    _formsView = e.NewElement;
                    // All six request events are routed to the matching handlers; the old
                    // element's subscriptions are removed below so that a replaced element no
                    // longer drives this renderer.
                    e.NewElement.RestartScannerRequest += this.OnStartScanningRequested;
                    e.NewElement.PauseScannerRequest += this.OnPauseScanningRequested;
                    e.NewElement.ResumeScannerRequest += this.OnResumeScanningRequested;
                    e.NewElement.ShutDownScannerRequest += this.OnShutdownScanningRequested;
                    e.NewElement.ToggleFlashlightRequest += this.OnToggleFlashlightRequested;
                    e.NewElement.SetSymbologiesRequest += this.OnSetSymbologies;
                    // The element's own symbology settings are applied on the first
                    // initialisation; later restarts pass null and keep them.
                    this.InitializeScanner(e.NewElement.SymbologySettings);
                }

                // Unsubscribing the old element stops requests from a view that is no longer
                // shown.
                if (e.OldElement != null)
                {
                    e.OldElement.RestartScannerRequest -= this.OnStartScanningRequested;
                    e.OldElement.PauseScannerRequest -= this.OnPauseScanningRequested;
                    e.OldElement.ResumeScannerRequest -= this.OnResumeScanningRequested;
                    e.OldElement.ShutDownScannerRequest -= this.OnShutdownScanningRequested;
                    e.OldElement.ToggleFlashlightRequest -= this.OnToggleFlashlightRequested;
                    e.OldElement.SetSymbologiesRequest -= this.OnSetSymbologies;
                }
            }
            catch (Exception ex)
            {
                // don't implement
            }
        }

        /// <summary>
        /// stop scanner and close camera
        /// </summary>
        /// <param name="disposing">true=disposed => don't receive other events</param>
        protected override void Dispose(bool disposing)
        {
            // The scan handler is detached first, whether or not the renderer is disposing, so no
            // barcode reaches the view during teardown.
            if (barcodePicker != null)
            {
                barcodePicker.Scan -= this.BarcodePicker_DidScan;
            }

            // The picker is stopped and the element events are detached before the base dispose.
            if (disposing && _formsView != null)
            {
                // Stops the picker and sets Prepared when the scanner was working; the request
                // events are then removed from the stored element.
                OnShutdownScanningRequested();
                _formsView.RestartScannerRequest -= this.OnStartScanningRequested;
                _formsView.PauseScannerRequest -= this.OnPauseScanningRequested;
                _formsView.ResumeScannerRequest -= this.OnResumeScanningRequested;
                _formsView.ShutDownScannerRequest -= this.OnShutdownScanningRequested;
                _formsView.ToggleFlashlightRequest -= this.OnToggleFlashlightRequested;
                _formsView.SetSymbologiesRequest -= this.OnSetSymbologies;
            }

            base.Dispose(disposing);
        }
    }
}
