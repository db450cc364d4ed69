// Stand-in for ZXing.Net.Mobile's Android ZXingSurfaceView: a camera preview whose frames come from the host
// (DeviceCamera); each frame is decoded with ZXing.Net using the scanning options while analysis is on.
using System;
using System.Collections.Generic;
using System.Linq;
using Android.Content;
using Android.Runtime;
using ZXing.Rendering;

namespace ZXing.Mobile
{
    public class ZXingSurfaceView : Android.Views.View
    {
        private Action<Result> _callback;
        private BarcodeReaderGeneric _reader;
        private MobileBarcodeScanningOptions _options;
        private DateTime _lastResult = DateTime.MinValue;

        public ZXingSurfaceView(Context context, MobileBarcodeScanningOptions options) : base(context)
        {
            ScanningOptions = options ?? MobileBarcodeScanningOptions.Default;
        }

        public MobileBarcodeScanningOptions ScanningOptions
        {
            get => _options;
            set { _options = value ?? MobileBarcodeScanningOptions.Default; _reader = _options.BuildBarcodeReader(); }
        }

        public bool IsScanning { get; private set; }
        public bool IsAnalyzing { get; private set; }
        public CameraResolution Resolution { get; private set; }

        /// <summary>The camera has a flash when the device says so.</summary>
        public bool HasTorch => Context?.PackageManager.HasSystemFeature("android.hardware.camera.flash") ?? false;

        /// <summary>Opens the camera (asking for the camera permission first when needed) and analyses its frames.</summary>
        public void StartScanning(Action<Result> scanResultCallback, MobileBarcodeScanningOptions options = null)
        {
            _callback = scanResultCallback;
            if (options != null) ScanningOptions = options;
            if (Context.CheckSelfPermission(Android.Manifest.Permission.Camera) != Android.Content.PM.Permission.Granted)
            {
                ZXing.Net.Mobile.Android.PermissionsHandler.RequestCameraPermission(granted => { if (granted && _callback == scanResultCallback) OpenCamera(); });
                return;
            }
            OpenCamera();
        }

        private void OpenCamera()
        {
            var available = DeviceCamera.Resolutions.Select(r => new CameraResolution { Width = r.Width, Height = r.Height }).ToList();
            Resolution = ScanningOptions.CameraResolutionSelector?.Invoke(available) ?? available.LastOrDefault();
            IsScanning = true;
            IsAnalyzing = true;
            DeviceCamera.Attach(this);
        }

        public void StopScanning()
        {
            IsScanning = false;
            IsAnalyzing = false;
            _callback = null;
            DeviceCamera.Detach(this);
        }

        public void PauseAnalysis() => IsAnalyzing = false;

        public void ResumeAnalysis() { if (IsScanning) IsAnalyzing = true; }

        // The host's frames need no focusing.
        /// <summary>Switches the camera's flash, where the device has one.</summary>
        public void Torch(bool on) { if (HasTorch) global::Android.Runtime.AndroidHost.TorchSwitched?.Invoke(on); }

        public void AutoFocus() { }

        public void AutoFocus(int x, int y) { }

        /// <summary>Decodes one preview frame (luminance bytes) and reports a result to the callback.</summary>
        internal Result AnalyzeFrame(LuminanceSource frame)
        {
            if (!IsAnalyzing || _callback == null) return null;
            if ((DateTime.UtcNow - _lastResult).TotalMilliseconds < ScanningOptions.DelayBetweenContinuousScans) return null;
            var result = _reader.Decode(frame);
            if (result == null) return null;
            _lastResult = DateTime.UtcNow;
            _callback(result);
            return result;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) StopScanning();
            base.Dispose(disposing);
        }
    }

    /// <summary>Not a ZXing.Net.Mobile type: the device's back camera, which the host points at a barcode.</summary>
    public static class DeviceCamera
    {
        private static readonly List<ZXingSurfaceView> s_views = new List<ZXingSurfaceView>();

        /// <summary>Preview sizes the camera offers.</summary>
        public static List<(int Width, int Height)> Resolutions { get; } = new List<(int, int)> { (640, 480), (1280, 720), (1920, 1080) };


        internal static void Attach(ZXingSurfaceView view) { lock (s_views) if (!s_views.Contains(view)) s_views.Add(view); }

        internal static void Detach(ZXingSurfaceView view) { lock (s_views) s_views.Remove(view); }

        /// <summary>Shows the camera a frame (8-bit grey pixels, row by row); returns what a scanning view decoded, or null.</summary>
        public static Result ShowFrame(byte[] luminance, int width, int height)
        {
            ZXingSurfaceView[] views;
            lock (s_views) views = s_views.ToArray();
            var source = new RGBLuminanceSource(luminance, width, height, RGBLuminanceSource.BitmapFormat.Gray8);
            foreach (var v in views)
            {
                var r = v.AnalyzeFrame(source);
                if (r != null) return r;
            }
            return null;
        }

        /// <summary>Prints <paramref name="text"/> as a barcode with ZXing.Net and shows it to the camera.</summary>
        public static Result ShowBarcode(string text, BarcodeFormat format = BarcodeFormat.QR_CODE)
        {
            bool oneD = (format & BarcodeFormat.All_1D) != 0;
            var writer = new BarcodeWriterPixelData
            {
                Format = format,
                Options = new Common.EncodingOptions { Width = oneD ? 400 : 300, Height = oneD ? 120 : 300, Margin = 10 },
            };
            PixelData pixels = writer.Write(text);
            var grey = new byte[pixels.Width * pixels.Height];
            for (int i = 0; i < grey.Length; i++) grey[i] = pixels.Pixels[i * 4];
            return ShowFrame(grey, pixels.Width, pixels.Height);
        }
    }
}
