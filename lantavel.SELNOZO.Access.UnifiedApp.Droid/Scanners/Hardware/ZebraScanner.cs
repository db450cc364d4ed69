/*
 * Drives a Zebra hardware barcode scanner through the Xamarin EMDK and exposes it through the
 * app's scan engine interface. InitializeScanner asks EMDK for a manager, and EMDK answers through
 * OnOpened, which gets the barcode feature, binds the default device in CreateScanner and then
 * applies the stored symbology settings. Decoded labels arrive in BarcodeReceived and are handed
 * to OnBarcodeReceived as barcode models. ScannerStatusChanged starts a new read each time the
 * device reports Idle, so the hardware trigger keeps working between scans. Pause and resume drop
 * and reacquire only the barcode feature, while shutdown releases the whole manager; ScannerStatus
 * and a shared lock coordinate these SDK callbacks with the soft-trigger and configuration calls.
 */
using Android.App;
using Android.Util;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Droid.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using Symbol.XamarinEMDK;
using Symbol.XamarinEMDK.Barcode;
using System;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Scanners.Hardware
{
    /// <summary>
    /// Derives from Java.Lang.Object so that this instance can be handed to the Java EMDK as its
    /// listener and receive OnOpened and OnClosed.
    /// </summary>
    public class ZebraScanner : Java.Lang.Object, EMDKManager.IEMDKListener, IScanEngine
    {
        private const string LOG_CATEGORY = "UnifiedApp";

        /// <summary>
        /// Static, so it is shared by every instance. It serialises the trigger-type change and
        /// Read in StartSoftRead, the idle re-read in ScannerStatusChanged and SetConfig in the
        /// wait worker, so a configuration is not applied while another path is starting a read.
        /// </summary>
        private static readonly object _configLock = new object(); // Lock object

        /// <summary>
        /// Result of the manager request, kept so a retry after an error reuses it instead of
        /// asking EMDK again; ShutDownScanner sets it to null so the next InitializeScanner sends a
        /// fresh request.
        /// </summary>
        private EMDKResults _results;
        private EMDKManager emdkManager;
        private BarcodeManager barcodeManager;
        private Scanner _scanner;
        /// <summary>
        /// Last status the device reported; it stays null until the first status event, and the
        /// configuration worker waits for it to be set and not Scanning.
        /// </summary>
        private StatusData _curScannerStatus;
        /// <summary>
        /// Set when a soft read starts and cleared after each data event or by StopSoftRead; it
        /// decides which engine type the received barcodes are tagged with.
        /// </summary>
        private bool _isSoft;
        /// <summary>
        /// Settings to apply once the device is open; OnOpened passes them to SetSymbologies, so
        /// settings stored before EMDK answers are not lost.
        /// </summary>
        private ISymbologySettings _scannerSymbologySettings;

        /// <summary>
        /// Has no default, and BarcodeReceived invokes it with a null check, so scans are dropped
        /// while no handler is assigned.
        /// </summary>
        public Action<IBarcodeModel> OnBarcodeReceived { get; set; }
        public Action<bool> OnHasTorchReceived { get; set; } = val => { };
        public Func<string, bool> IsConfigBarcode { get; set; } = barcode => false;

        /// <summary>
        /// Assigned only in the constructor; if initialisation leaves the status at Error, it keeps
        /// its default value.
        /// </summary>
        public ScanEngineType ScanEngineType { get; }
        public ScannerStatus ScannerStatus { get; private set; }

        public ZebraScanner()
        {
            // Starts the EMDK request without settings; symbologies are supplied later through
            // InitializeScanner or SetSymbologies. Any exception thrown here escapes the
            // constructor.
            InitializeScanner(null);
            if (ScannerStatus != ScannerStatus.Error) ScanEngineType = ScanEngineType.ZebraScanner;
        }

        #region IScanEngine
        public void InitializeScanner(ISymbologySettings scannerSymbologySettings)
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(InitializeScanner)} : launched");

            try
            {
                // Repeated calls while a request is in flight or already done only hand on their
                // settings, so only one EMDK manager request is made.
                if (ScannerStatus.HasFlag(ScannerStatus.Initializing) ||
                    ScannerStatus.HasFlag(ScannerStatus.Initialized))
                {
                    SetSymbologies(scannerSymbologySettings);
                    return;
                }

                // Set before the request so that a call arriving while EMDK has not yet answered
                // takes the early-return branch above.
                ScannerStatus = ScannerStatus.Initializing;

                if (_results == null)
                {
                    // Passes this object as listener; the manager itself arrives later through
                    // OnOpened, not from this call.
                    _results = EMDKManager.GetEMDKManager(Application.Context, this);
                }

                // On failure this throws, and the catch below also marks the status as Error and
                // rethrows the same exception to the caller.
                if (_results.StatusCode != EMDKResults.STATUS_CODE.Success)
                {
                    ScannerStatus = ScannerStatus.Error;
                    Log.Error(LOG_CATEGORY, $"EMDKManager initialization failed with status code {_results.StatusCode}");
                    throw new EvacScannerException(ScanEngineType.ZebraScanner, ScannerErrorCode.ScannerNotInitialized, _results.StatusCode.ToString());
                }

                // With no settings, the previous settings are kept; OnOpened applies them.
                if (scannerSymbologySettings == null)
                {
                    return;
                }

                _scannerSymbologySettings = scannerSymbologySettings;

                Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(InitializeScanner)} : finished");
            }
            catch (Exception ex)
            {
                // Drops the device reference on any failure, so the next CreateScanner fetches the
                // device again from the barcode manager.
                if (_scanner != null) _scanner = null;

                ScannerStatus = ScannerStatus.Error;
                Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(InitializeScanner)} : failed  - {ex.Message}");
                throw;
            }
        }

        /// <summary>
        /// Each ScanData item becomes one model, and every item in a batch gets the same engine
        /// type. For example, a soft read returning two labels yields two ZebraScannerSoft models;
        /// afterwards _isSoft is cleared, so the next trigger scan is tagged ZebraScanner. The
        /// status is set to Ready even when the result was not Success.
        /// </summary>
        private void BarcodeReceived(object sender, Scanner.DataEventArgs e)
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(BarcodeReceived)} : launched");

            ScanDataCollection scanDataCollection = e.P0;
            if (scanDataCollection != null && scanDataCollection.Result == ScannerResults.Success)
            {
                var scanData = scanDataCollection.GetScanData();
                foreach (ScanDataCollection.ScanData data in scanData)
                {
                    ScanEngineType scanEngineType = ScanEngineType.ZebraScanner;
                    if (_isSoft)
                    {
                        scanEngineType = ScanEngineType.ZebraScannerSoft;
                    }

                    IBarcodeModel barcodeModel = new BarcodeModel(scanEngineType, data.Data, data.LabelType.ToString(), DateTime.UtcNow);
                    OnBarcodeReceived?.Invoke(barcodeModel);
                }
            }
            _isSoft = false;
            ScannerStatus = ScannerStatus.Ready;

            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(BarcodeReceived)} : finished");
        }

        /// <summary>
        /// Runs only when the status has the Initialized flag. The device is disabled and released
        /// and the barcode feature is given back, but emdkManager is kept so ResumeScanner can get
        /// a new barcode manager without a new EMDK request.
        /// </summary>
        public void PauseScanner()
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(PauseScanner)}: launched");

            try
            {
                //Pause the scanning
                if (ScannerStatus.HasFlag(ScannerStatus.Initialized))
                {
                    ScannerStatus = ScannerStatus.Pausing;
                    DeInitScanner();

                    //Clean up the objects created 
                    if (barcodeManager != null)
                    {
                        barcodeManager.Connection -= OnBarcodeManagerConnection;

                        barcodeManager = null;
                    }

                    if (emdkManager != null)
                    {
                        emdkManager.Release(EMDKManager.FEATURE_TYPE.Barcode);
                    }

                    ScannerStatus = ScannerStatus.Paused;
                }
            }
            catch (Exception ex)
            {
                // Any failure still ends in Paused, after a best-effort release of the barcode
                // feature whose own errors are only logged.
                Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(PauseScanner)}: failed - {ex.Message}");
                if (barcodeManager != null)
                {
                    barcodeManager.Connection -= OnBarcodeManagerConnection;
                    barcodeManager = null;
                    try
                    {
                        emdkManager?.Release(EMDKManager.FEATURE_TYPE.Barcode);
                    }
                    catch (Exception releaseEx)
                    {
                        Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(PauseScanner)}: {releaseEx.Message}");
                    }
                }
                ScannerStatus = ScannerStatus.Paused;
            }
        }

        /// <summary>
        /// Only a paused engine with a live manager is resumed here; in every other case
        /// RestartScanner is called, which acts only when the status is NotInitialized.
        /// </summary>
        public void ResumeScanner()
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(ResumeScanner)}: launched");

            if (emdkManager != null && ScannerStatus.HasFlag(ScannerStatus.Paused))
            {
                ScannerStatus = ScannerStatus.Resuming;
                try
                {
                    barcodeManager = (BarcodeManager)emdkManager.GetInstance(EMDKManager.FEATURE_TYPE.Barcode);

                    if (barcodeManager != null)
                    {
                        barcodeManager.Connection += OnBarcodeManagerConnection;
                    }
                    // Fetches the default device again and enables it with the hardware trigger;
                    // an EvacScannerException from it is caught below and wrapped in a new one.
                    CreateScanner();

                }
                catch (Exception ex)
                {
                    ScannerStatus = ScannerStatus.Error;
                    Log.Error(LOG_CATEGORY, $"BarcodeManager object creation failed: {ex.Message}", ex);
                    throw new EvacScannerException(ScanEngineType.ZebraScanner, ScannerErrorCode.BarcodeManagerNotInitialized, ex);

                }
            }
            else
            {
                RestartScanner();
            }
        }

        /// <summary>
        /// Acts only while initialised or initialising. OnClosed is called directly to release the
        /// manager, and _results is cleared so a later InitializeScanner starts from scratch.
        /// </summary>
        public void ShutDownScanner()
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.ShutDown: launched");

            if (ScannerStatus.HasFlag(ScannerStatus.Initialized) || ScannerStatus.HasFlag(ScannerStatus.Initializing))
            {
                ScannerStatus = ScannerStatus.ShuttingDown;
                DeInitScanner();
                OnClosed();
                _results = null;
                ScannerStatus = ScannerStatus.NotInitialized;
            }
        }

        /// <summary>
        /// Reinitialises without settings, so the settings stored earlier are reapplied by
        /// OnOpened.
        /// </summary>
        public void RestartScanner()
        {
            if (ScannerStatus == ScannerStatus.NotInitialized)
            {
                InitializeScanner(null);
            }
        }

        /// <summary>
        /// Switches the device to a single soft-trigger read; it is ignored unless the engine is
        /// initialised and a device is bound.
        /// </summary>
        public void StartSoftRead()
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(StartSoftRead)}: launched");

            try
            {
                if (ScannerStatus.HasFlag(ScannerStatus.Initialized) && _scanner != null)
                {
                    ScannerStatus = ScannerStatus.Scanning;
                    // The braced block below is not part of this if; it runs whether or not a read
                    // was cancelled. Under the lock, a read is started only if none is pending by
                    // then.
                    if (_scanner.IsReadPending) _scanner.CancelRead();
                    {
                        lock (_configLock)
                        {
                            if (!_scanner.IsReadPending)
                            {
                                _scanner.TriggerType = Scanner.TriggerTypes.SoftOnce;
                                _isSoft = true;
                                _scanner.Read();
                            }
                        }
                    }
                }
            }
            catch (ScannerException e)
            {
                Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(StartSoftRead)}: {e.Message}");
                // A scanner error rebinds the device through CreateScanner; exceptions from that
                // call are not caught here.
                CreateScanner();
            }
        }

        /// <summary>
        /// Cancels a pending soft read and returns the device to the hardware trigger so that
        /// physical trigger presses scan again.
        /// </summary>
        public void StopSoftRead()
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(StopSoftRead)}: launched");

            try
            {
                if (ScannerStatus.HasFlag(ScannerStatus.Initialized))
                {
                    if (_scanner != null)
                    {
                        if (_scanner.IsReadPending)
                        {
                            _scanner.CancelRead();
                        }
                        _scanner.TriggerType = Scanner.TriggerTypes.Hard;
                        _isSoft = false;
                    }
                    ScannerStatus = ScannerStatus.Ready;
                }
            }
            catch (ScannerException e)
            {
                Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(StopSoftRead)}: {e.Message}");
                CreateScanner();
            }
        }

        /// <summary>
        /// Being async void, callers such as InitializeScanner and OnOpened return before the
        /// configuration is applied and cannot observe its completion. It polls up to 5 times at
        /// 200 ms, about one second, for an enabled device; if none appears, the settings are only
        /// stored and OnOpened applies them later.
        /// </summary>
        public async void SetSymbologies(ISymbologySettings settings)
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(SetSymbologies)}: launched");

            if(settings != null)
            {
                _scannerSymbologySettings = settings;
                int counter = 0;
                while ((_scanner == null || !_scanner.IsEnabled) && counter < 5)
                {
                    await Task.Delay(200);
                    counter++;
                    Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.WaitForScannerEnabledAndIdle : Scanner still not Idle... Cycle: {counter}/5");
                }
                if (_scanner != null && _scanner.IsEnabled)
                {
                    try
                    {
                        var config = _scanner.GetConfig();
                        // Decoded bytes are read as Latin-1, and the device's own beep and
                        // vibration on decode are switched off.
                        config.ReaderParams.ReaderSpecific.ImagerSpecific.CharacterSetSelection = ScannerConfig.CharacterSet.Iso88591; // Set to Latin-1
                        config.ScanParams.DecodeAudioFeedbackMode = ScannerConfig.DecodeAudioFeedbackMode.Disable;
                        config.ScanParams.DecodeAudioFeedbackUri = "";
                        config.ScanParams.DecodeHapticFeedback = false;

                        // With DisableOthers all decoders are switched off first, so only the listed
                        // ones stay on. Without it, decoders not in the list keep their state.
                        if (settings.DisableOthers) SetAllSymbologies(config, false);
                        // Each listed symbology is applied in order, so a later entry for the same
                        // decoder overrides an earlier one.
                        foreach (SymbologyInfo symbology in settings.Symbologies)
                        {
                            SetSymbologyDecoder(symbology, config);
                        }
                        // Hands the finished configuration to the worker, which has no timeout and
                        // waits until the device is idle.
                        await WaitForScannerEnabledAndIdleToApplyConfig(config);
                    }
                    catch (ScannerException e)
                    {
                        Log.Error(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(SetSymbologies)} : Error - {e.StackTrace}");
                    }
                }
            }
        }
        #endregion IScanEngine

        #region IEMDKListener
        /// <summary>
        /// Called by EMDK once the manager requested in InitializeScanner is ready. It binds the
        /// barcode feature and its connection events, creates the device, and then applies the
        /// stored settings. A missing barcode manager or any other failure sets Error and throws
        /// out of this callback; the exception thrown inside the try is caught and wrapped in
        /// another EvacScannerException.
        /// </summary>
        public void OnOpened(EMDKManager emdkManagerInstance)
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(OnOpened)} : launched");
            emdkManager = emdkManagerInstance;

            try
            {
                barcodeManager = (BarcodeManager)emdkManager.GetInstance(EMDKManager.FEATURE_TYPE.Barcode);

                if (barcodeManager != null)
                {
                    barcodeManager.Connection += OnBarcodeManagerConnection;
                    Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(OnOpened)} : BarcodeManager initialization succeeded");
                }
                else
                {
                    Log.Error(LOG_CATEGORY, $"|{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(OnOpened)} : BarcodeManager object creation failed");
                    throw new EvacScannerException(ScanEngineType.ZebraScanner, ScannerErrorCode.BarcodeManagerNotInitialized);
                }
            }
            catch (Exception e)
            {
                Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(OnOpened)} : failed - {e.Message}");
                ScannerStatus = ScannerStatus.Error;
                throw new EvacScannerException(ScanEngineType.ZebraScanner, ScannerErrorCode.BarcodeManagerNotInitialized, e);
            }

            CreateScanner();
            SetSymbologies(_scannerSymbologySettings);
        }

        /// <summary>
        /// Used both as the EMDK close callback and from ShutDownScanner. Release without a feature
        /// type gives up the whole manager, and errors here are only logged.
        /// </summary>
        public void OnClosed()
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(OnClosed)}: launched");

            try
            {
                if (emdkManager != null)
                {
                    if (barcodeManager != null)
                    {
                        barcodeManager.Connection -= OnBarcodeManagerConnection;
                        barcodeManager = null;
                    }

                    emdkManager.Release();
                    emdkManager = null;
                }
            }
            catch (Exception e)
            {
                Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(OnClosed)}: {e.Message}");
            }
        }

        /// <summary>
        /// Picks the ScannerInfo flagged as default; the loop does not stop at the first match, so
        /// if several are flagged the last one wins. An already bound device is reused rather than
        /// fetched again. It needs barcodeManager to be set and throws when no device can be bound.
        /// </summary>
        private void CreateScanner()
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(CreateScanner)} : launched");

            IList<ScannerInfo> scannerList = barcodeManager.SupportedDevicesInfo;
            ScannerInfo scanner = null;
            foreach (ScannerInfo info in scannerList)
            {
                if (info.IsDefaultScanner)
                {
                    scanner = info;
                }
            }

            if(_scanner == null && scanner != null)
            {
                _scanner = barcodeManager.GetDevice(scanner);
            }


            if (_scanner != null)
            {
                // Remove event handlers and add again reflects current condition better
                _scanner.Data -= BarcodeReceived;
                _scanner.Status -= ScannerStatusChanged;

                _scanner.Data += BarcodeReceived;
                _scanner.Status += ScannerStatusChanged;

                try
                {
                    if (!_scanner.IsEnabled)
                    {
                        _scanner.Enable();
                    }

                    // Every rebuild starts on the hardware trigger, so a soft read in progress is
                    // not carried over.
                    _scanner.TriggerType = Scanner.TriggerTypes.Hard;
                    Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(CreateScanner)} : finished");
                    ScannerStatus = ScannerStatus.Ready;
                }
                catch (ScannerException e)
                {
                    Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(CreateScanner)} : failed - {e.Message}");
                    ScannerStatus = ScannerStatus.Error;
                }
            }
            else
            {
                Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.InitScanner : Failed to initialize the scanner device.");
                ScannerStatus = ScannerStatus.Error;
                throw new EvacScannerException(ScanEngineType.ZebraScanner, ScannerErrorCode.ScannerCreatedButFailedtoInit);
            }
        }

        /// <summary>
        /// Cancels, disables, unsubscribes and releases the device. The finally block nulls the
        /// reference even when a step throws, so CreateScanner always fetches a fresh device
        /// afterwards.
        /// </summary>
        private void DeInitScanner()
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(DeInitScanner)} : launched");

            if (_scanner != null)
            {
                try
                {
                    _scanner.CancelRead();
                    _scanner.Disable();
                    Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(DeInitScanner)} : Scanner Disabled");

                    _scanner.Data -= BarcodeReceived;
                    _scanner.Status -= ScannerStatusChanged;

                    _scanner.Release();   // to release decode resource
                    Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(DeInitScanner)} : Scanner Released");
                }
                catch (ScannerException e)
                {
                    ScannerStatus = ScannerStatus.Error;
                    Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.DeinitScanner : Failed - {e.Message}");
                    throw new EvacScannerException(ScanEngineType.ZebraScanner, ScannerErrorCode.BarcodeFailedToDeInit, e);
                }
                finally
                {
                    _scanner = null; 
                }
            }
        }
        #endregion IEMDKListener

        /// <summary>
        /// Decoders are set in two groups: a failure in the first group is wrapped and rethrown,
        /// while a failure in the second is ignored. Assignments stop at the line that throws, so
        /// the decoders after it in that group keep their previous state.
        /// </summary>
        private void SetAllSymbologies(ScannerConfig config, bool enabled)
        {
            try
            {
                config.DecoderParams.I2of5.Enabled = enabled;
                config.DecoderParams.Code128.Enabled = enabled;
                config.DecoderParams.DataMatrix.Enabled = enabled;
                config.DecoderParams.Code39.Enabled = enabled;
                config.DecoderParams.Ean13.Enabled = enabled;
                config.DecoderParams.Ean8.Enabled = enabled;
                config.DecoderParams.D2of5.Enabled = enabled;
                config.DecoderParams.Aztec.Enabled = enabled;
                config.DecoderParams.QrCode.Enabled = enabled;
                config.DecoderParams.Pdf417.Enabled = enabled;
                config.DecoderParams.Code93.Enabled = enabled;
            }
            catch (Exception e)
            {
                Log.Error(LOG_CATEGORY, $"{nameof(ZebraScanner)}.{nameof(SetAllSymbologies)}: Error - {e.Message}");

                throw new EvacScannerException(ScanEngineType.ZebraScanner, ScannerErrorCode.FailedToSetDecoderParams, e);
            }
            try
            {
                config.DecoderParams.AustralianPostal.Enabled = enabled;
                config.DecoderParams.CanadianPostal.Enabled = enabled;
                config.DecoderParams.Chinese2of5.Enabled = enabled;
                config.DecoderParams.CodaBar.Enabled = enabled;
                config.DecoderParams.Code11.Enabled = enabled;
                config.DecoderParams.CompositeAB.Enabled = enabled;
                config.DecoderParams.CompositeC.Enabled = enabled;
                config.DecoderParams.DutchPostal.Enabled = enabled;
                config.DecoderParams.Gs1Databar.Enabled = enabled;
                config.DecoderParams.Gs1DatabarExp.Enabled = enabled;
                config.DecoderParams.Gs1DatabarLim.Enabled = enabled;
                config.DecoderParams.Gs1Datamatrix.Enabled = enabled;
                config.DecoderParams.Gs1QrCode.Enabled = enabled;
                config.DecoderParams.HanXin.Enabled = enabled;
                config.DecoderParams.JapanesePostal.Enabled = enabled;
                config.DecoderParams.Korean3of5.Enabled = enabled;
                config.DecoderParams.MailMark.Enabled = enabled;
                config.DecoderParams.Matrix2of5.Enabled = enabled;
                config.DecoderParams.MaxiCode.Enabled = enabled;
                config.DecoderParams.MicroPDF.Enabled = enabled;
                config.DecoderParams.MicroQR.Enabled = enabled;
                config.DecoderParams.Msi.Enabled = enabled;
                config.DecoderParams.OcrA.Enabled = enabled;
                config.DecoderParams.OcrB.Enabled = enabled;
                config.DecoderParams.Signature.Enabled = enabled;
                config.DecoderParams.Tlc39.Enabled = enabled;
                config.DecoderParams.TriOptic39.Enabled = enabled;
                config.DecoderParams.UkPostal.Enabled = enabled;
                config.DecoderParams.Upca.Enabled = enabled;
                config.DecoderParams.Upce0.Enabled = enabled;
                config.DecoderParams.Upce1.Enabled = enabled;
                config.DecoderParams.Us4State.Enabled = enabled;
                config.DecoderParams.Us4StateFics.Enabled = enabled;
                config.DecoderParams.UsPlanet.Enabled = enabled;
                config.DecoderParams.UsPostNet.Enabled = enabled;
            }
            catch
            {
                //Not all devices support all symbologies, so an exception here can be ignored.
            }
        }

        /// <summary>
        /// Length limits are written only when a decoder is enabled: MinLength goes to Length1 and
        /// MaxLength to Length2. For example, Code128 enabled with 4 and 20 gives Length1 = 4 and
        /// Length2 = 20, while disabling leaves the old limits in place. Ean switches both EAN-13
        /// and EAN-8, and MicroPDF417 or any unlisted value changes nothing.
        /// </summary>
        private void SetSymbologyDecoder(SymbologyInfo s, ScannerConfig config)
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(SetSymbologyDecoder)} : launched with Setting {s.Symbology} (enabled: {s.Enabled}) to {s.MinLength} - {s.MaxLength}");
            switch (s.Symbology)
            {
                case eSymbology.Code128:
                    config.DecoderParams.Code128.Enabled = s.Enabled;
                    if (s.Enabled)
                    {
                        config.DecoderParams.Code128.Length1 = s.MinLength;
                        config.DecoderParams.Code128.Length2 = s.MaxLength;
                    }
                    break;
                case eSymbology.Code39:
                    config.DecoderParams.Code39.Enabled = s.Enabled;
                    if (s.Enabled)
                    {
                        config.DecoderParams.Code39.Length1 = s.MinLength;
                        config.DecoderParams.Code39.Length2 = s.MaxLength;
                    }
                    break;
                case eSymbology.Code93:
                    config.DecoderParams.Code93.Enabled = s.Enabled;
                    if (s.Enabled)
                    {
                        config.DecoderParams.Code93.Length1 = s.MinLength;
                        config.DecoderParams.Code93.Length2 = s.MaxLength;
                    }
                    break;
                case eSymbology.D25:
                    config.DecoderParams.D2of5.Enabled = s.Enabled;
                    if (s.Enabled)
                    {
                        config.DecoderParams.D2of5.Length1 = s.MinLength;
                        config.DecoderParams.D2of5.Length2 = s.MaxLength;
                    }
                    break;

                case eSymbology.DataMatrix:
                    config.DecoderParams.DataMatrix.Enabled = s.Enabled;
                    break;
                case eSymbology.Ean13:
                    config.DecoderParams.Ean13.Enabled = s.Enabled;
                    break;
                case eSymbology.Ean8:
                    config.DecoderParams.Ean8.Enabled = s.Enabled;
                    break;
                case eSymbology.Ean:
                    config.DecoderParams.Ean13.Enabled = s.Enabled;
                    config.DecoderParams.Ean8.Enabled = s.Enabled;

                    break;
                case eSymbology.I25:
                    config.DecoderParams.I2of5.Enabled = s.Enabled;
                    if (s.Enabled)
                    {
                        config.DecoderParams.I2of5.Length1 = s.MinLength;
                        config.DecoderParams.I2of5.Length2 = s.MaxLength;
                    }
                    break;
                case eSymbology.PDF417:
                    config.DecoderParams.Pdf417.Enabled = s.Enabled;
                    break;

                case eSymbology.MicroPDF417:
                    break;
                // MicroQR sets the QR decoder to s.Enabled.
                case eSymbology.MicroQR:
                    config.DecoderParams.QrCode.Enabled = s.Enabled;
                    break;
                default:
                    break;
            }
        }

        #region Workers
        /// <summary>
        /// Waits until the device is enabled, has reported at least one status and is not scanning. There is no
        /// timeout, so this task waits for as long as those conditions are unmet.
        /// </summary>
        private async Task WaitForScannerEnabledAndIdleToApplyConfig(ScannerConfig config)
        {
            // Polls every 100 ms until a device is bound and enabled, has reported a status, and
            // that status is not Scanning.
            while (this._scanner == null || !this._scanner.IsEnabled || this._curScannerStatus == null || this._curScannerStatus.State == StatusData.ScannerStates.Scanning)
            {
                await Task.Delay(100);
                Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.WaitForScannerEnabledAndIdle : Scanner still not Idle...");
            }

            lock (_configLock)
            {
                // Copied under the lock because DeInitScanner can null the field between the wait
                // above and this point; in that case the configuration is dropped.
                var scanner = _scanner;
                if (scanner == null)
                {
                    return;
                }
                // A pending read is cancelled before SetConfig and a new read is started after it,
                // so the trigger keeps working with the new decoders.
                scanner.CancelRead();
                scanner.SetConfig(config);
                scanner.Read();
            }

            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.WaitForScannerEnabledAndIdle : Scanner Idle...");

        }
        #endregion Workers

        #region Events

        /// <summary>
        /// Rebuilds the device when the bound scanner, matched case-insensitively by friendly name,
        /// reports Connected, or when no device is bound and the default scanner reports Connected.
        /// </summary>
        private void OnBarcodeManagerConnection(object sender, BarcodeManager.ScannerConnectionEventArgs e)
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(OnBarcodeManagerConnection)}: launched");

            try
            {
                ScannerInfo aScannerInfo = e.P0;
                BarcodeManager.ConnectionState ScannerState = e.P1;

                string ScannerStatusValue = ScannerState.ToString();

                string ScannerFriendlyName = aScannerInfo.FriendlyName;

                Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(OnBarcodeManagerConnection)}: {ScannerFriendlyName}:{ScannerStatusValue}");

                // Connected rebuilds the device by deinitialising it and then creating it again.
                if ((_scanner == null && aScannerInfo.IsDefaultScanner) || (_scanner != null && string.Equals(_scanner.ScannerInfo.FriendlyName, ScannerFriendlyName, StringComparison.OrdinalIgnoreCase)))
                {
                    if (ScannerState == BarcodeManager.ConnectionState.Connected)
                    {
                        DeInitScanner();
                        CreateScanner();
                    }
                }

                // This check does not test which scanner reported it, so a disconnect of any
                // scanner deinitialises the bound device. Exceptions set Error and are rethrown
                // out of the SDK callback.
                if (ScannerState == BarcodeManager.ConnectionState.Disconnected)
                {
                    DeInitScanner();
                }
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.Error;
                Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(OnBarcodeManagerConnection)}: {ex.Message}");
                throw new EvacScannerException(ScanEngineType.ZebraScanner, ScannerErrorCode.BarcodeManagerNotInitialized, ex);
            }
        }

        private void ScannerStatusChanged(object sender, Scanner.StatusEventArgs e)
        {
            Log.Info(LOG_CATEGORY, $"{"info".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(ScannerStatus)} : launched with state {e?.P0?.State.ToString()}");
            try
            {
                // Stored before the switch so the configuration worker sees every state change,
                // including those not handled below.
                _curScannerStatus = e.P0;
                StatusData.ScannerStates state = e.P0.State;

                switch (state)
                {
                    // Idle starts a new read, under the lock and only if none is pending. With no
                    // device bound this throws, and the catch below sets Error.
                    case StatusData.ScannerStates.Idle:
                        lock (_configLock)
                        {
                            if (!_scanner.IsReadPending)
                            {
                                _scanner.Read();
                            }
                        }
                        break;
                    case StatusData.ScannerStates.Error:
                        ScannerStatus = ScannerStatus.Error;
                        break;
                }
            }
            catch (Exception ex)
            {
                Log.Error(LOG_CATEGORY, $"{"error".ToUpper()} |{DateTime.Now:o}| {nameof(ZebraScanner)}.{nameof(ScannerStatus)} : {ex}");
                ScannerStatus = ScannerStatus.Error;
            }
        }

        #region IScanEngine
        /// <summary>
        /// Does nothing for this engine.
        /// </summary>
        public void ToggleFlashlight(bool value)
        {
        }
        #endregion IScanEngine

        /// <summary>
        /// Returns false on every call.
        /// </summary>
        public bool HasTorch()
        {
            return false;
        }
        #endregion Events
    }
}
