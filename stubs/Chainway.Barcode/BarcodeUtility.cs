// Stand-in for Chainway's BarcodeUtility (Com.Barcode): drives the device's scan service. Its scan head reads nothing
// here; with output mode 2 a stopped scan is sent as a broadcast (the set action; extra SCAN_STATE "cancel").
using System;
using System.Collections.Generic;
using Android.Content;

namespace Com.Barcode
{
    public class BarcodeUtility : Java.Lang.Object
    {
        public enum ModuleType { Barcode1d, Barcode2d }

        private readonly HashSet<ModuleType> _open = new HashSet<ModuleType>();
        private Context _context;
        private int _outputMode;
        private string _action = "com.scanner.broadcast";
        private bool _failureBroadcast;

        private BarcodeUtility() { }

        public static BarcodeUtility Instance { get; } = new BarcodeUtility();

        public bool IsScanning { get; private set; }

        /// <summary>0: keyboard (types into the focused field), 1: clipboard, 2: broadcast.</summary>
        public void SetOutputMode(Context context, int mode) { _context = context; _outputMode = mode; }

        public void SetScanResultBroadcast(Context context, string broadcastAction, string extraName)
        {
            _context = context;
            _action = broadcastAction;
        }

        public bool Open(Context context, ModuleType type) { _context = context; _open.Add(type); return true; }

        public bool Close(Context context, ModuleType type) { IsScanning = false; return _open.Remove(type); }

        public void SetScanFailureBroadcast(Context context, bool enable) => _failureBroadcast = enable;

        // Release-to-stop, continuous scan, the beeps and the enter key after the data change nothing the app sees here.
        public void SetReleaseScan(Context context, bool enable) { }
        public void EnableContinuousScan(Context context, bool enable) { }
        public void EnablePlayFailureSound(Context context, bool enable) { }
        public void EnablePlaySuccessSound(Context context, bool enable) { }
        public void EnableEnter(Context context, bool enable) { }

        public void StartScan(Context context, ModuleType type)
        {
            if (!_open.Contains(type)) throw new InvalidOperationException("Barcode module not open: " + type);
            IsScanning = true;
        }

        public void StopScan(Context context, ModuleType type)
        {
            bool was = IsScanning;
            IsScanning = false;
            if (was && _failureBroadcast && _outputMode == 2) _context.SendBroadcast(new Intent(_action).PutExtra("SCAN_STATE", "cancel"));
        }
    }
}
