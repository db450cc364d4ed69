using System;
using System.Linq;
using Xamarin.Forms.Platform.Android;
using ZXing.Mobile;
using Android.Content;
using Exception = System.Exception;
using Math = System.Math;
using Xamarin.Essentials;
using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Droid.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Controls;
using ZXing;
using Android.Views;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

[assembly: Xamarin.Forms.ExportRenderer(typeof(lantavel.SELNOZO.Access.UnifiedApp.Controls.ZXingScannerView), typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Renderers.ZXingScanViewRenderer))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Renderers
{
    /// <summary>
    /// Custom Implementation of the zxing.net-mobile nuget
    /// </summary>
    public class ZXingScanViewRenderer : ViewRenderer<ZXingScannerView, ZXingSurfaceView>
    {
        protected ZXingScannerView formsView;
        public ScannerStatus ScannerStatus { get; private set; }

        private readonly Context _context;
        private MobileBarcodeScanningOptions _options;
        private ZXingSurfaceView _surface;
        private ISymbologySettings _symbologySettings;

        /// <summary>
        /// Constructor for android
        /// </summary>
        /// <param name="context">Context passed from view</param>
        public ZXingScanViewRenderer(Context context) : base(context)
        {
            _context = context;
            _options = MobileBarcodeScanningOptions.Default;
            _options.CameraResolutionSelector = SelectLowestResolutionMatchingDisplayAspectRatio;
        }

        /// <summary>
        /// Starts the scanner
        /// </summary>
        private void InitializeScanner(ISymbologySettings settings)
        {
            try
            {
                // Only a renderer that is already running or starting is skipped, so a failed or
                // stopped one can be initialised again through here.
                if (ScannerStatus.HasFlag(ScannerStatus.Running)
                    || ScannerStatus.HasFlag(ScannerStatus.Starting))
                    return;

                ScannerStatus = ScannerStatus.Starting;

                // Symbologies are applied before the surface is built because the surface takes
                // the options instance that SetSymbologies replaces.
                SetSymbologies(settings);

                _surface = new ZXingSurfaceView(Android.App.Application.Context, _options);

                SetNativeControl(_surface);

                _surface.StartScanning(BarcodeReceived, _options);

                var hasFlash = _surface.HasTorch;
                formsView?.HasTorchReceived(hasFlash);

                AutoFocus();

                // StartedProcessing is written last, so an exception in any step above leaves the
                // status at UnableToStart instead.
                ScannerStatus = ScannerStatus.StartedProcessing;
            }
            catch (Exception ex)
            {
                // The exception is swallowed; callers can only learn of the failure by reading
                // ScannerStatus.
                ScannerStatus = ScannerStatus.UnableToStart;
            }
        }



        #region SCANNER_ACTIONS

        /// <summary>
        /// Handles the detected Barcode
        /// </summary>
        /// <param name="obj">Result delivered by the engine</param>
        private void BarcodeReceived(Result obj)
        {
            if (obj == null || formsView == null)
                return;

            try
            {
                // A config barcode skips the length check entirely, so it gets through even when
                // its length is outside the configured range.
                if (!IsConfigBarcode(obj.Text)
                    && !IsInLengthRange(obj.BarcodeFormat, obj.Text.Length))
                    return;

                IBarcodeModel barcode = new BarcodeModel(
                    ScanEngineType.NativeAndroid,
                    obj.Text,
                    obj.BarcodeFormat.ToString(),
                    DateTime.UtcNow);

                // The timestamp is taken in UTC when the result arrives here, not when the frame
                // was captured.
                formsView.BarcodeReceived(barcode);
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Stops analysing the result from the
        /// camera until "Resume()" is called.
        /// Camera preview will still be displayed
        /// </summary>
        private void PauseScanner()
        {
            try
            {
                if (ScannerStatus.HasFlag(ScannerStatus.Running))
                {
                    // EngineAction marks the transition, so a flag check made while the engine
                    // call is in progress sees neither Running nor Paused.
                    ScannerStatus = ScannerStatus.EngineAction;

                    _surface?.PauseAnalysis();

                    // Running stays set next to Paused, so shutdown is still possible while
                    // paused.
                    ScannerStatus = ScannerStatus.Running | ScannerStatus.Paused;
                }
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.UnableToStart;
            }
        }

        private void ResumeScanner()
        {
            try
            {
                // Without Paused set, resume falls back to a restart, which only acts when the
                // status is exactly StoppedProcessing.
                if (ScannerStatus.HasFlag(ScannerStatus.Paused))
                {
                    ScannerStatus = ScannerStatus.EngineAction;

                    _surface?.ResumeAnalysis();

                    ScannerStatus = ScannerStatus.StartedProcessing;
                }
                else
                    RestartScanner();
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.UnableToStart;
            }
        }

        /// <summary>
        /// Shutsdown the scanner
        /// </summary>
        private void ShutdownScanner()
        {
            try
            {
                if (ScannerStatus.HasFlag(ScannerStatus.Running))
                {
                    ScannerStatus = ScannerStatus.EngineAction;

                    _surface?.StopScanning();

                    ScannerStatus = ScannerStatus.StoppedProcessing;
                }
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.UnableToStart;
            }
        }

        private void RestartScanner()
        {
            try
            {
                // Equality, not a flag test, so a combined status such as Running | Paused never
                // restarts here.
                if (ScannerStatus == ScannerStatus.StoppedProcessing)
                {
                    ScannerStatus = ScannerStatus.EngineAction;

                    // No null check on the surface; an exception here is caught and reported as
                    // UnableToStart.
                    _surface.StartScanning(BarcodeReceived, _options);

                    ScannerStatus = ScannerStatus.StartedProcessing;
                }
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.UnableToStart;
            }
        }

        /// <summary>
        /// Toggles the torch
        /// </summary>
        private void ToggleTorch(bool value)
        {
            try
            {
                _surface?.Torch(value);
            }
            catch (Exception ex)
            {

            }
        }

        #endregion

        #region SYMBOLOGY

        /// <summary>
        /// Sets the symbologies used by the engine
        /// </summary>
        /// <param name="settings">Settings send by event</param>
        private void SetSymbologies(ISymbologySettings settings)
        {
            try
            {
                var allowedSymbologies = GetAllowedSymbologies(settings);

                // The settings are stored even if building the options fails below, so the length
                // checks may follow newer settings than the engine's format list.
                _symbologySettings = settings;

                // A fresh options object replaces the one from the constructor, so the resolution
                // selector must be set again here.
                _options = new MobileBarcodeScanningOptions
                {
                    PossibleFormats = allowedSymbologies.ToList(),
                    CameraResolutionSelector = SelectLowestResolutionMatchingDisplayAspectRatio
                };

                // A running surface is given the new options directly, so changes apply without
                // rebuilding the view.
                if (_surface != null)
                {
                    _surface.ScanningOptions = _options;
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Get all activated / allowed 
        /// symbologies for initialisation
        /// </summary>
        /// <param name="settings">Settings send by event</param>
        /// <returns>List of enabled / allowed symbologies</returns>
        private List<BarcodeFormat> GetAllowedSymbologies(ISymbologySettings settings)
        {
            try
            {
                //get all formats first
                var formats = GetAllSymbologies();

                //if the setting is not, all are allowed
                if (settings == null)
                    return formats;

                //if not disable others, then activate all
                if (!settings.DisableOthers)
                    return formats;

                //if he wants to disable others prepare list
                List<BarcodeFormat> allowedSymbologies = new List<BarcodeFormat>();

                // A symbology listed twice adds its format twice; duplicates are left in the list.
                foreach (SymbologyInfo item in settings.Symbologies)
                {
                    if (!item.Enabled)
                        continue;

                    if (item.Symbology == eSymbology.Itf)
                    {
                        allowedSymbologies.Add(BarcodeFormat.ITF);
                    }

                    if (item.Symbology == eSymbology.Code128)
                    {
                        allowedSymbologies.Add(BarcodeFormat.CODE_128);
                    }

                    if (item.Symbology == eSymbology.DataMatrix)
                    {
                        allowedSymbologies.Add(BarcodeFormat.DATA_MATRIX);
                    }

                    if (item.Symbology == eSymbology.Code39)
                    {
                        allowedSymbologies.Add(BarcodeFormat.CODE_39);
                    }

                    if (item.Symbology == eSymbology.Ean8)
                    {
                        allowedSymbologies.Add(BarcodeFormat.EAN_8);
                    }

                    if (item.Symbology == eSymbology.Ean13)
                    {
                        allowedSymbologies.Add(BarcodeFormat.EAN_13);
                    }

                    // Ean128 enables both EAN_8 and EAN_13, so it widens the list rather than
                    // adding a format of its own.
                    if (item.Symbology == eSymbology.Ean128)
                    {
                        allowedSymbologies.Add(BarcodeFormat.EAN_8);
                        allowedSymbologies.Add(BarcodeFormat.EAN_13);
                    }

                    if (item.Symbology == eSymbology.Aztec)
                        allowedSymbologies.Add(BarcodeFormat.AZTEC);

                    if (item.Symbology == eSymbology.Pdf417)
                        allowedSymbologies.Add(BarcodeFormat.PDF_417);

                    if (item.Symbology == eSymbology.Code93)
                        allowedSymbologies.Add(BarcodeFormat.CODE_93);
                }

                //add qr code anyway
                allowedSymbologies.Add(BarcodeFormat.QR_CODE);

                return allowedSymbologies;
            }
            catch (Exception ex)
            {
                // On any failure every format is allowed, matching the null-settings case.
                return GetAllSymbologies();
            }
        }

        /// <summary>
        /// Create a list of all known symbologies
        /// </summary>
        private static List<BarcodeFormat> GetAllSymbologies()
        {
            List<BarcodeFormat> allowedSymbologies = new List<BarcodeFormat>();

            allowedSymbologies.Add(BarcodeFormat.AZTEC);
            allowedSymbologies.Add(BarcodeFormat.CODABAR);
            allowedSymbologies.Add(BarcodeFormat.CODE_39);
            allowedSymbologies.Add(BarcodeFormat.CODE_93);
            allowedSymbologies.Add(BarcodeFormat.CODE_128);
            allowedSymbologies.Add(BarcodeFormat.DATA_MATRIX);
            allowedSymbologies.Add(BarcodeFormat.EAN_8);
            allowedSymbologies.Add(BarcodeFormat.EAN_13);
            allowedSymbologies.Add(BarcodeFormat.ITF);
            allowedSymbologies.Add(BarcodeFormat.MAXICODE);
            allowedSymbologies.Add(BarcodeFormat.PDF_417);
            allowedSymbologies.Add(BarcodeFormat.QR_CODE);
            allowedSymbologies.Add(BarcodeFormat.RSS_14);
            allowedSymbologies.Add(BarcodeFormat.RSS_EXPANDED);
            allowedSymbologies.Add(BarcodeFormat.UPC_A);
            allowedSymbologies.Add(BarcodeFormat.UPC_E);
            // All_1D is a grouping value in the library's enum and is listed alongside the single
            // formats.
            allowedSymbologies.Add(BarcodeFormat.All_1D);
            allowedSymbologies.Add(BarcodeFormat.UPC_EAN_EXTENSION);
            allowedSymbologies.Add(BarcodeFormat.MSI);
            allowedSymbologies.Add(BarcodeFormat.PLESSEY);
            allowedSymbologies.Add(BarcodeFormat.IMB);

            return allowedSymbologies;
        }

        /// <summary>
        /// Checks if the barcode length lies within the
        /// configured range of its symbology.
        /// Symbologies without a configured range are accepted
        /// </summary>
        /// <param name="scannerSymbology">Symbology reported by the engine</param>
        /// <param name="barcodeLength">Length of the barcode</param>
        /// <returns>True - length in range / Otherwise false</returns>
        private bool IsInLengthRange(BarcodeFormat scannerSymbology, int barcodeLength)
        {
            // An empty text is always rejected, even for QR.
            if (barcodeLength == 0)
                return false;

            // With no symbology list, every non-empty code passes.
            if (_symbologySettings?.Symbologies == null || !_symbologySettings.Symbologies.Any())
                return true;

            // The Unknown entry has a maximum of 0, so formats not handled below pass the length
            // check.
            ISymbologyInfo symbology = new SymbologyInfo(eSymbology.Unknown, 0, 0, false);

            if (scannerSymbology == BarcodeFormat.ITF)
            {
                symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Itf);
            }

            if (scannerSymbology == BarcodeFormat.CODE_128)
            {
                symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Code128);
            }

            if (scannerSymbology == BarcodeFormat.DATA_MATRIX)
            {
                symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.DataMatrix);
            }

            if (scannerSymbology == BarcodeFormat.CODE_39)
            {
                symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Code39);
            }

            if (scannerSymbology == BarcodeFormat.EAN_8)
            {
                // A dedicated Ean8 entry takes precedence; otherwise the Ean128 range applies, and
                // it applies whether or not that entry is enabled.
                if(_symbologySettings.Symbologies.Any(x => x.Symbology == eSymbology.Ean8))
                {
                    symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Ean8);
                }
                else
                {
                    symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Ean128);
                }   
            }

            if (scannerSymbology == BarcodeFormat.EAN_13)
            {
                if (_symbologySettings.Symbologies.Any(x => x.Symbology == eSymbology.Ean13))
                {
                    symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Ean13);
                }
                else
                {
                    symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Ean128);
                }
            }

            if (scannerSymbology == BarcodeFormat.AZTEC)
            {
                symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Aztec);
            }

            // QR is returned early and never length-checked, whatever its entry would say.
            if (scannerSymbology == BarcodeFormat.QR_CODE)
                return true;

            if (scannerSymbology == BarcodeFormat.PDF_417)
            {
                symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Pdf417);
            }

            if (scannerSymbology == BarcodeFormat.CODE_93)
            {
                symbology = _symbologySettings.Symbologies.FirstOrDefault(x => x.Symbology == eSymbology.Code93);
            }

            // A format with no matching entry falls back to the no-limit entry instead of being
            // rejected.
            if (symbology == null)
            {
                symbology = new SymbologyInfo(eSymbology.Unknown, 0, 0, false);
            }

            return CheckLength(barcodeLength, symbology.MaxLength, symbology.MinLength);
        }

        /// <summary>
        /// Check length but ignore invalid max values
        /// </summary>
        /// <param name="barcodeLength">Length of the barcode</param>
        /// <param name="maximum">Maximum allowed length</param>
        /// <param name="minimum">Minimum allowed length</param>
        /// <returns>True - length in range or range invalid / Otherwise false</returns>
        private bool CheckLength(int barcodeLength, int maximum, int minimum)
        {
            // A maximum of 0 means no limit, e.g. min 5, max 0 accepts a 2-character code.
            if (maximum == 0)
            {
                return true;
            }

            // Reversed limits count as invalid and accept everything, e.g. min 10, max 4.
            if (minimum > maximum)
            {
                return true;
            }

            // Both limits are inclusive: min 8, max 13 accepts lengths 8 through 13.
            if (barcodeLength <= maximum && barcodeLength >= minimum)
            {
                return true;
            }

            return false;
        }

        #endregion

        #region HELPER

        /// <summary>
        /// Manually triggers the camera to focus
        /// </summary>
        /// <param name="x">X coordinate of focus center</param>
        /// <param name="y">Y coordinate of focus centre</param>
        private void AutoFocus(int x = -1, int y = -1)
        {
            try
            {
                // Focus is only requested when the status equals Processing or Starting exactly;
                // any other value makes this a no-op.
                if (ScannerStatus == ScannerStatus.Processing || ScannerStatus == ScannerStatus.Starting)
                {
                    // Both coordinates must be negative to use the plain autofocus; a single
                    // negative value is still passed on as a point.
                    if (x < 0 && y < 0)
                    {
                        _surface?.AutoFocus();
                        return;
                    }

                    _surface?.AutoFocus(x, y);
                }
            }
            catch (Exception ex)
            {

            }
        }

        /// <summary>
        /// Checks if recognzied barcode is 
        /// triggering a mode change
        /// </summary>
        /// <param name="val">Text of the barcode</param>
        /// <returns>True - config barcode / Otherwise false</returns>
        private bool IsConfigBarcode(string val)
        {
            try
            {
                if (formsView == null)
                    return false;

                // Any failure in the forms check counts as not a config barcode.
                return formsView.IsConfigBarcode(val);
            }
            catch (Exception ex)
            {

            }

            return false;
        }

        #endregion

        #region OVERRIDES

        /// <summary>
        /// Triggers a manual focus when 
        /// user has touched the preview
        /// </summary>
        /// <param name="e">Touch event</param>
        /// <returns>Whether the event was handled</returns>
        public override bool OnTouchEvent(MotionEvent e)
        {
            try
            {
                // The base handler runs first so its result can be returned for everything except
                // Down.
                var baseTouch = base.OnTouchEvent(e);

                MotionEventActions action = e.Action;

                switch (action)
                {
                    case MotionEventActions.Down:
                        // Returning true on Down claims the gesture so that the matching Up is
                        // delivered here.
                        return true;
                    case MotionEventActions.Up:

                        float X = e.GetX();
                        float Y = e.GetY();

                        // Coordinates are truncated to whole pixels in view space.
                        AutoFocus((int)X, (int)Y);

                        break;
                    default:
                        break;
                }

                return baseTouch;
            }
            catch (Exception ex)
            {

            }

            return false;
        }


        /// <summary>
        /// Xamarin function that triggered when forms element is replaced
        /// We use it to manage subscriptions to the event actions that 
        /// execute the specifc functions in the scanner
        /// </summary>
        /// <param name="e">Xmaraim EventArgs</param>
        protected override void OnElementChanged(ElementChangedEventArgs<ZXingScannerView> e)
        {
            try
            {
                base.OnElementChanged(e);

                // Element is taken after the base call has updated it, so this is the new element
                // or null.
                formsView = Element;

                if (e.NewElement != null)
                {
                    e.NewElement.ToggleFlashlightRequest += ToggleTorch;
                    e.NewElement.SetSymbologiesRequest += SetSymbologies;


                    e.NewElement.PauseScannerRequest += PauseScanner;
                    e.NewElement.ResumeScannerRequest += ResumeScanner;
                    e.NewElement.ShutDownScannerRequest += ShutdownScanner;
                    e.NewElement.RestartScannerRequest += RestartScanner;

                    // Handlers are attached before initialisation so that requests raised during
                    // start-up reach this renderer.
                    InitializeScanner(e.NewElement.SymbologySettings);
                }

                // Old handlers are detached after the new ones are attached; because the same
                // delegates are removed from a different element, nothing is lost.
                if (e.OldElement != null)
                {
                    e.OldElement.ToggleFlashlightRequest -= ToggleTorch;
                    e.OldElement.SetSymbologiesRequest -= SetSymbologies;


                    e.OldElement.PauseScannerRequest -= PauseScanner;
                    e.OldElement.ResumeScannerRequest -= ResumeScanner;
                    e.OldElement.ShutDownScannerRequest -= ShutdownScanner;
                    e.OldElement.RestartScannerRequest -= RestartScanner;
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Destructor function on android view
        /// </summary>
        /// <param name="disposing">Whether managed resources are disposed</param>
        protected override void Dispose(bool disposing)
        {
            // The surface is stopped and the element events are detached before the base dispose.
            if (disposing)
            {
                ShutdownScanner();

                if (Element != null)
                {
                    Element.ToggleFlashlightRequest -= ToggleTorch;
                    Element.SetSymbologiesRequest -= SetSymbologies;
                    Element.PauseScannerRequest -= PauseScanner;
                    Element.ResumeScannerRequest -= ResumeScanner;
                    Element.ShutDownScannerRequest -= ShutdownScanner;
                    Element.RestartScannerRequest -= RestartScanner;
                }
            }

            base.Dispose(disposing);
        }
        #endregion

        /// <summary>
        /// Function to select the lowest camera resolution that matches
        /// the aspect ration of the cameras vs display orientation
        /// </summary>
        /// <param name="availableResolutions">Resolutions offered by the camera</param>
        /// <returns>Selected resolution or null</returns>
        private CameraResolution SelectLowestResolutionMatchingDisplayAspectRatio(List<CameraResolution> availableResolutions)
        {
            CameraResolution result = null;

            // a tolerance likely not needed
            double aspectTolerance = 0.1;

            // On Android, the display orientation needs to be considered.
            double targetRatio = Math.Max(DeviceDisplay.MainDisplayInfo.Height, DeviceDisplay.MainDisplayInfo.Width)
                / Math.Min(DeviceDisplay.MainDisplayInfo.Height, DeviceDisplay.MainDisplayInfo.Width);

            // We are looking for the lowest resolution that matches the display aspect
            // ratio, as the scan area is quite small and we do not need a super-high
            // resolution to decode the contents. The Z-Xing library itself will rescale
            // the image internally before it tries the decode, if it is to big.
            // (Decoding a big image takes quite some time)
            // Goal is to find a low res image that will decode. Start with low resolution
            // and increase it if decoding fails...
            double targetResolution = Math.Max(DeviceDisplay.MainDisplayInfo.Height, DeviceDisplay.MainDisplayInfo.Width);

            double minDiff = double.MaxValue;

            foreach (var r in availableResolutions)
            {
                //(Android) Camera preview is in landscape mode.
                // Width and Height are reversed compared to portait!
                double ratio = (double)r.Width / r.Height;

                // matching resolution:
                if (Math.Abs(ratio - targetRatio) > aspectTolerance)
                    continue;

                // The closest height to the display height wins, and strict less-than keeps the
                // first of equally close candidates.
                if (Math.Abs(r.Height - targetResolution) < minDiff)
                {
                    minDiff = Math.Abs(r.Height - targetResolution);
                    result = r;
                }
            }

            // Null comes back when no resolution is within the tolerance, including for an empty
            // list.
            return result;
        }
    }
}
