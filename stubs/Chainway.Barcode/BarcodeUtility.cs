// Stand-in for Chainway's BarcodeUtility (Com.Barcode): drives the device's scan service. With output mode 2 a read
// barcode is sent as a broadcast (the set action; extras: the set data name, SCAN_STATE, CODE_TYPE).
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
        private string _dataName = "data";
        private bool _failureBroadcast;

        private BarcodeUtility() { }

        public static BarcodeUtility Instance { get; } = new BarcodeUtility();

        public bool IsScanning { get; private set; }
        public bool ReleaseScan { get; private set; }
        public bool ContinuousScan { get; private set; }
        public bool PlayFailureSound { get; private set; } = true;
        public bool PlaySuccessSound { get; private set; } = true;
        public bool Enter { get; private set; } = true;

        /// <summary>0: keyboard (types into the focused field), 1: clipboard, 2: broadcast.</summary>
        public void SetOutputMode(Context context, int mode) { _context = context; _outputMode = mode; }

        public void SetScanResultBroadcast(Context context, string broadcastAction, string extraName)
        {
            _context = context;
            _action = broadcastAction;
            _dataName = extraName;
        }

        public bool Open(Context context, ModuleType type) { _context = context; _open.Add(type); return true; }

        public bool Close(Context context, ModuleType type) { IsScanning = false; return _open.Remove(type); }

        public void SetReleaseScan(Context context, bool enable) => ReleaseScan = enable;
        public void SetScanFailureBroadcast(Context context, bool enable) => _failureBroadcast = enable;
        public void EnableContinuousScan(Context context, bool enable) => ContinuousScan = enable;
        public void EnablePlayFailureSound(Context context, bool enable) => PlayFailureSound = enable;
        public void EnablePlaySuccessSound(Context context, bool enable) => PlaySuccessSound = enable;
        public void EnableEnter(Context context, bool enable) => Enter = enable;

        public void StartScan(Context context, ModuleType type)
        {
            if (!_open.Contains(type)) throw new InvalidOperationException("Barcode module not open: " + type);
            IsScanning = true;
        }

        public void StopScan(Context context, ModuleType type)
        {
            bool was = IsScanning;
            IsScanning = false;
            if (was && _failureBroadcast && _outputMode == 2) Broadcast(null, "cancel", null);
        }

        /// <summary>A barcode read by the scan head (trigger or a started soft scan), sent as the service would. Not an SDK member; returns whether it was sent.</summary>
        public bool Scan(string data, string codeType = "QR")
        {
            if (_context == null || !_open.Contains(ModuleType.Barcode2d) && !_open.Contains(ModuleType.Barcode1d)) return false;
            if (_outputMode != 2) return false;
            Broadcast(data, "ok", codeType);
            if (!ContinuousScan) IsScanning = false;
            return true;
        }

        private void Broadcast(string data, string state, string codeType)
        {
            var intent = new Intent(_action);
            if (data != null) intent.PutExtra(_dataName, data);
            intent.PutExtra("SCAN_STATE", state);
            if (codeType != null) intent.PutExtra("CODE_TYPE", codeType);
            _context.SendBroadcast(intent);
        }
    }
}
