/*
 * Drives a 2D barcode module through the BarcodeUtility singleton and delivers each read as an
 * IBarcodeModel callback. The constructor calls InitializeScanner. That method registers a private
 * BroadcastReceiver for the "com.scanner.broadcast" action, configures the module to broadcast
 * results under the "data" extra, and starts scanning. BarcodeDataReceiver parses each broadcast
 * and raises its BarcodeReceived event, which BarcodeReceived forwards to OnBarcodeReceived.
 * Pausing, resuming, soft reads and shutdown all check the shared ScannerStatus flags before
 * touching the module, and RestartScanner reinitializes only after a completed shutdown.
 */
using Com.Barcode;
using Android.App;
using Android.Content;
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Droid.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using System.Threading.Tasks;

namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Scanners.Hardware
{
    public class ChainwayScanner : Java.Lang.Object, IScanEngine
    {
        public Action<IBarcodeModel> OnBarcodeReceived { get; set; }
        /// <summary>
        /// Set to chainway only in the constructor, and only when initialization did not leave the
        /// status chainway_unavailable; otherwise it keeps the enum's default.
        /// </summary>
        public ScanEngineType ScanEngineType { get; private set; }
        /// <summary>
        /// Flags value. It holds either chainway_ready combined with one activity flag, or a single
        /// value: chainway_restarting, chainway_shutdown or chainway_unavailable.
        /// </summary>
        public ScannerStatus ScannerStatus { get; private set; }
        public Action<bool> OnHasTorchReceived { get; set; } = (val) => { };
        public System.Func<string, bool> IsConfigBarcode { get; set; } = (barcode) => false;
        BarcodeUtility _barcodeUtility;
        /// <summary>
        /// Null after a shutdown or a failed initialization, and recreated by each initialization
        /// that gets past the guard.
        /// </summary>
        BarcodeDataReceiver _broadcastReceiver;


        public ChainwayScanner()
        {
            InitializeScanner(null);

            if (ScannerStatus != ScannerStatus.chainway_unavailable)
            {
                ScanEngineType = ScanEngineType.chainway;
            }
        }

        public void InitializeScanner(ISymbologySettings scannerSymbologySettings)
        {
            try
            {
                // Returns early when already initialized or mid-initialization, so a second call
                // neither registers a second receiver nor reopens the module. After construction
                // the status is ready|is_scanning, so a direct call returns here.
                if ((ScannerStatus.HasFlag(ScannerStatus.chainway_ready)) || (ScannerStatus.HasFlag(ScannerStatus.chainway_restarting)))
                {
                    return;
                }

                // Set before any work so that a reentrant call is stopped by the guard above.
                ScannerStatus = ScannerStatus.chainway_restarting;

                _broadcastReceiver = new BarcodeDataReceiver();
                // On a receiver that was just created there is nothing to remove, so this leaves
                // exactly one subscription.
                _broadcastReceiver.BarcodeReceived -= BarcodeReceived;
                _broadcastReceiver.BarcodeReceived += BarcodeReceived;

                _barcodeUtility = BarcodeUtility.Instance;

                var context = Android.App.Application.Context;

                if (_barcodeUtility != null)
                {
                    IntentFilter intentFilter = new IntentFilter();
                    // This action string must match the one passed to SetScanResultBroadcast, and
                    // "data" there must match the extra that OnReceive reads.
                    intentFilter.AddAction("com.scanner.broadcast");
                    context.RegisterReceiver(_broadcastReceiver, intentFilter);

                    _barcodeUtility.SetOutputMode(context, 2);
                    _barcodeUtility.SetScanResultBroadcast(context, "com.scanner.broadcast", "data");
                    _barcodeUtility.Open(context, BarcodeUtility.ModuleType.Barcode2d);
                    _barcodeUtility.SetReleaseScan(context, true);
                    _barcodeUtility.SetScanFailureBroadcast(context, true);
                    _barcodeUtility.EnableContinuousScan(context, false);
                    _barcodeUtility.EnablePlayFailureSound(context, false);
                    _barcodeUtility.EnablePlaySuccessSound(context, false);
                    _barcodeUtility.EnableEnter(context, false);
                }

                _barcodeUtility.StartScan(context, BarcodeUtility.ModuleType.Barcode2d);

                ScannerStatus = ScannerStatus.chainway_ready | ScannerStatus.chainway_is_scanning;
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.chainway_unavailable;
                _broadcastReceiver = null;
                throw ex;
            }
        }

        public void BarcodeReceived(object sender, IBarcodeModel barcodeModel)
        {
            // Every delivered read resets the status to ready|is_scanning, which also ends a
            // soft_read state.
            ScannerStatus = ScannerStatus.chainway_ready | ScannerStatus.chainway_is_scanning;
            OnBarcodeReceived?.Invoke(barcodeModel);
        }

        public void PauseScanner()
        {
            try
            {
                if (ScannerStatus.HasFlag(ScannerStatus.chainway_ready))
                {
                    ScannerStatus = ScannerStatus.chainway_ready | ScannerStatus.chainway_suspending;

                    //Stopping scanner and closing it for good measure.
                    _barcodeUtility.StopScan(Application.Context, BarcodeUtility.ModuleType.Barcode2d);
                    // Blocks the calling thread for 500 ms between StopScan and Close. Because the
                    // module is closed afterwards, ResumeScanner has to Open it again.
                    Java.Lang.Thread.Sleep(500);
                    _barcodeUtility.Close(Application.Context, BarcodeUtility.ModuleType.Barcode2d);

                    ScannerStatus = ScannerStatus.chainway_ready | ScannerStatus.chainway_suspended;
                }
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.chainway_unavailable;
            }
        }

        public void ResumeScanner()
        {
            try
            {
                if (ScannerStatus.HasFlag(ScannerStatus.chainway_suspended))
                {
                    // Reuses chainway_suspending as the transitional state while the module is
                    // reopened.
                    ScannerStatus = ScannerStatus.chainway_ready | ScannerStatus.chainway_suspending;

                    //Starting the scanner.
                    _barcodeUtility.Open(Application.Context, BarcodeUtility.ModuleType.Barcode2d);

                    ScannerStatus = ScannerStatus.chainway_ready | ScannerStatus.chainway_is_scanning;
                }
                else
                {
                    // Any status without the suspended flag goes to RestartScanner, which acts
                    // only after a shutdown; from ready|is_scanning this does nothing.
                    RestartScanner();
                }
            }
            catch (Exception ex)
            {
                ScannerStatus = ScannerStatus.chainway_unavailable;
            }
        }

        /// <summary>
        /// Returns to the caller before the shutdown finishes, so the 500 ms sleep runs on a
        /// thread-pool thread; ShutdownScannerTask catches its own exceptions.
        /// </summary>
        public async void ShutDownScanner()
        {
            await Task.Run(ShutdownScannerTask)
                      .ConfigureAwait(false);
        }

        public void RestartScanner()
        {
            // Uses exact equality rather than HasFlag, so only a completed shutdown triggers
            // reinitialization; chainway_unavailable does not.
            if (ScannerStatus == ScannerStatus.chainway_shutdown)
            {
                // Shutdown unregistered the receiver, so initialization creates and registers a
                // new one.
                InitializeScanner(null);
            }
        }

        public void StartSoftRead()
        {
            try
            {
                if (ScannerStatus.HasFlag(ScannerStatus.chainway_ready))
                {
                    ScannerStatus = ScannerStatus.chainway_ready | ScannerStatus.chainway_soft_read;

                    //Stopping scanner to start soft read. Changes scanner state to soft read to properly parse the data.
                    _barcodeUtility.StopScan(Application.Context, BarcodeUtility.ModuleType.Barcode2d);
                    // Set between StopScan and StartScan so that the next broadcast is tagged as a
                    // soft read; the receiver clears the flag after one delivered barcode.
                    _broadcastReceiver.SoftScan = true;
                    _barcodeUtility.StartScan(Application.Context, BarcodeUtility.ModuleType.Barcode2d);
                }
            }
            catch (Exception ex)
            {
            }
        }

        public void StopSoftRead()
        {
            try
            {
                if (ScannerStatus.HasFlag(ScannerStatus.chainway_ready))
                {
                    //Stopping soft read and starting the scanner where we left off.
                    _broadcastReceiver.SoftScan = false;
                    _barcodeUtility.StopScan(Application.Context, BarcodeUtility.ModuleType.Barcode2d);
                    ScannerStatus = ScannerStatus.chainway_ready | ScannerStatus.chainway_is_scanning;
                }
            }
            catch (Exception ex)
            {
            }
        }

        /// <summary>
        /// Symbology settings are not applied here or in InitializeScanner, which also ignores its
        /// parameter.
        /// </summary>
        public void SetSymbologies(ISymbologySettings settings)
        {
        }

        public void ToggleFlashlight(bool value)
        {
            // Kein Aufruf für den Chainway Scanner möglich
        }

        public bool HasTorch()
        {
            // Always false, and OnHasTorchReceived is never invoked by this class.
            return false;
        }

        private void ShutdownScannerTask()
        {
            try
            {
                // Does nothing unless the scanner is ready, so a second shutdown is a no-op.
                if (ScannerStatus.HasFlag(ScannerStatus.chainway_ready))
                {
                    ScannerStatus = ScannerStatus.chainway_ready | ScannerStatus.chainway_suspending;

                    //Stopping scanner and shutting it down for good measure.
                    _barcodeUtility.StopScan(Application.Context, BarcodeUtility.ModuleType.Barcode2d);
                    Java.Lang.Thread.Sleep(500);
                    _barcodeUtility.Close(Application.Context, BarcodeUtility.ModuleType.Barcode2d);

                    if (_broadcastReceiver != null)
                    {
                        Application.Context.UnregisterReceiver(_broadcastReceiver);
                        _broadcastReceiver = null;
                    }

                    // This is the exact value RestartScanner checks before reinitializing.
                    ScannerStatus = ScannerStatus.chainway_shutdown;

                }
            }
            catch
            {
                ScannerStatus = ScannerStatus.chainway_unavailable;
            }
        }

        /// <summary>
        /// Turns scan-result broadcasts into IBarcodeModel instances, tagged by the SoftScan flag
        /// that the outer class sets.
        /// </summary>
        class BarcodeDataReceiver : BroadcastReceiver
        {
            public event EventHandler<IBarcodeModel> BarcodeReceived;
            internal bool SoftScan;

            public override void OnReceive(Context context, Intent intent)
            {
                string receivedDataContainer = intent.GetStringExtra("data");
                string barcodeState = intent.GetStringExtra("SCAN_STATE");
                string barcodeType = intent.GetStringExtra("CODE_TYPE");

                try
                {
                    // Ignores broadcasts with no SCAN_STATE extra, a "cancel" state, or null or
                    // empty data; SoftScan stays set in these cases.
                    if (barcodeState == null || barcodeState.Equals("cancel") || string.IsNullOrEmpty(receivedDataContainer))
                    {
                        return;
                    }

                    // Strips at most one leading '[' and one trailing ']' independently, so
                    // "[12345]" becomes "12345" and "12345]" becomes "12345".
                    if (receivedDataContainer[0] == '[')
                    {
                        receivedDataContainer = receivedDataContainer.Remove(0, 1);
                    }

                    if (receivedDataContainer[receivedDataContainer.Length - 1] == ']')
                    {
                        receivedDataContainer = receivedDataContainer.Remove(receivedDataContainer.Length - 1, 1);
                    }

                    var engine = SoftScan ? ScanEngineType.soft : ScanEngineType.chainway;
                    IBarcodeModel barcode = new Droid.Models.BarcodeModel(engine, receivedDataContainer, barcodeType, DateTime.UtcNow);

                    // The sender argument is the ScanEngineType.chainway value rather than this
                    // receiver, whatever the engine tag on the model.
                    BarcodeReceived?.Invoke(ScanEngineType.chainway, barcode);

                    // Reset only after a barcode has been delivered, so a soft read covers a
                    // single scan.
                    SoftScan = false;
                }
                catch (Exception ex)
                {
                }
            }
        }
    }
}
