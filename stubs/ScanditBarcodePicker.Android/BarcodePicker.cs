// Stand-in for Scandit's Barcode Picker for Xamarin.Android: license key, scan settings (symbologies on/off), the
// picker with its overlay view and Scan event. The camera is the host's (ScanditCamera.Show).
using System;
using System.Collections.Generic;
using System.Linq;
using ScanditBarcodePicker.Android.Recognition;

namespace ScanditBarcodePicker.Android
{
    public static class ScanditLicense
    {
        public static string AppKey { get; set; }

        /// <summary>Not a Scandit member. The stand-in has no licence to check keys against, so it takes no key as
        /// licensed: an unlicensed picker shows the camera and recognises nothing.</summary>
        internal static bool IsLicensed => false;
    }

    public class ScanSettings : Java.Lang.Object
    {
        private readonly HashSet<int> _enabled = new HashSet<int>();

        private ScanSettings() { }

        public static ScanSettings Create() => new ScanSettings();

        public void SetSymbologyEnabled(int symbology, bool enabled)
        {
            if (enabled) _enabled.Add(symbology); else _enabled.Remove(symbology);
        }

        public bool IsSymbologyEnabled(int symbology) => _enabled.Contains(symbology);

        internal ScanSettings Copy()
        {
            var copy = new ScanSettings();
            copy._enabled.UnionWith(_enabled);
            return copy;
        }
    }

    public interface IScanSession
    {
        /// <summary>
        /// Scandit's scan session also gives all recognised codes and the newly localised ones, and
        /// it can pause or stop scanning or reject a code from the callback. Here only the newly
        /// recognised codes exist.
        /// </summary>
        IList<Barcode> NewlyRecognizedCodes { get; }
    }

    internal sealed class ScanSession : IScanSession
    {
        public IList<Barcode> NewlyRecognizedCodes { get; set; } = new List<Barcode>();
    }

    public class ScanEventArgs : EventArgs
    {
        public ScanEventArgs(IScanSession p0) { P0 = p0; }
        public IScanSession P0 { get; }
    }

    public class ScanOverlay : Java.Lang.Object
    {
        internal ScanOverlay(global::Android.Content.Context context) { RootView = new global::Android.Views.View(context); }

        public global::Android.Views.View RootView { get; }
        // The overlay's look (beep, vibration, torch button, GUI style, camera switch) shows nothing here.
        public void SetBeepEnabled(bool enabled) { }
        public void SetVibrateEnabled(bool enabled) { }
        public void SetTorchEnabled(bool enabled) { }
        public void SetGuiStyle(int guiStyle) { }
        public void SetCameraSwitchVisibility(int visibility) { }
    }

    public class BarcodePicker : Java.Lang.Object
    {
        private ScanSettings _settings;

        public BarcodePicker(global::Android.Content.Context context, ScanSettings settings)
        {
            Context = context;
            _settings = settings.Copy();
            OverlayView = new ScanOverlay(context);
        }

        public global::Android.Content.Context Context { get; }
        public ScanOverlay OverlayView { get; }
        public bool IsScanning { get; private set; }
        public bool IsPaused { get; private set; }

        public event EventHandler<ScanEventArgs> Scan;

        public void StartScanning()
        {
            IsScanning = true; IsPaused = false; ScanditCamera.Attach(this);
            if (!ScanditLicense.IsLicensed) global::Android.Util.Log.Warn("ScanditSDK", "The license key is not valid for this app: no codes are recognized.");
        }
        public void PauseScanning() { if (IsScanning) IsPaused = true; }
        public void ResumeScanning() { if (IsScanning) IsPaused = false; }
        public void StopScanning() { IsScanning = false; IsPaused = false; ScanditCamera.Detach(this); }
        /// <summary>Switches the camera's flash, where the device has one.</summary>
        public void SwitchTorchOn(bool on) { if (Context?.PackageManager.HasSystemFeature("android.hardware.camera.flash") ?? false) global::Android.Runtime.AndroidHost.TorchSwitched?.Invoke(on); }
        public void ApplyScanSettings(ScanSettings settings) => _settings = settings.Copy();

        /// <summary>Recognises a code in view when scanning runs, the app is licensed and its symbology is on.</summary>
        internal bool Recognize(string data, int symbology)
        {
            if (!IsScanning || IsPaused || !ScanditLicense.IsLicensed || !_settings.IsSymbologyEnabled(symbology)) return false;
            var code = new Barcode(data, symbology);
            // The Scan event runs synchronously on the thread that called ScanditCamera.Show, with
            // a session holding just this one code. Scandit raises it on its own recognition
            // thread instead.
            Scan?.Invoke(this, new ScanEventArgs(new ScanSession { NewlyRecognizedCodes = new List<Barcode> { code } }));
            return true;
        }
    }

    /// <summary>Not a Scandit type: the device's camera, which the host points at a code.</summary>
    public static class ScanditCamera
    {
        private static readonly List<BarcodePicker> s_pickers = new List<BarcodePicker>();

        internal static void Attach(BarcodePicker p) { lock (s_pickers) if (!s_pickers.Contains(p)) s_pickers.Add(p); }
        internal static void Detach(BarcodePicker p) { lock (s_pickers) s_pickers.Remove(p); }


        /// <summary>Shows a code (its data and Barcode.Symbology* kind) to the camera; returns whether a picker recognised it.</summary>
        public static bool Show(string data, int symbology = Barcode.SymbologyQr)
        {
            BarcodePicker[] pickers;
            lock (s_pickers) pickers = s_pickers.ToArray();
            return pickers.Any(p => p.Recognize(data, symbology));
        }
    }
}

namespace ScanditBarcodePicker.Android.Recognition
{
    public class Barcode : Java.Lang.Object
    {
        public const int SymbologyUnknown = 0;
        public const int SymbologyEan13 = 1;
        public const int SymbologyEan8 = 2;
        public const int SymbologyUpca = 3;
        public const int SymbologyUpce = 4;
        public const int SymbologyCode128 = 5;
        public const int SymbologyCode39 = 6;
        public const int SymbologyCode93 = 7;
        public const int SymbologyInterleaved2Of5 = 8;
        public const int SymbologyQr = 9;
        public const int SymbologyDataMatrix = 10;
        public const int SymbologyPdf417 = 11;
        public const int SymbologyMsiPlessey = 12;
        public const int SymbologyGs1Databar = 13;
        public const int SymbologyGs1DatabarExpanded = 14;
        public const int SymbologyCodabar = 15;
        public const int SymbologyAztec = 16;
        public const int SymbologyTwoDigitAddOn = 17;
        public const int SymbologyFiveDigitAddOn = 18;
        public const int SymbologyMaxicode = 19;
        public const int SymbologyCode11 = 20;
        public const int SymbologyGs1DatabarLimited = 21;
        public const int SymbologyCode25 = 22;
        public const int SymbologyMicroPdf417 = 23;
        public const int SymbologyRm4scc = 24;
        public const int SymbologyKix = 25;
        public const int SymbologyDotcode = 26;
        public const int SymbologyMicroQr = 27;
        public const int SymbologyCode32 = 28;
        public const int SymbologyLapa4sc = 29;

        private static readonly Dictionary<int, string> s_names = new Dictionary<int, string>
        {
            [SymbologyUnknown] = "unknown", [SymbologyEan13] = "ean13", [SymbologyEan8] = "ean8", [SymbologyUpca] = "upca", [SymbologyUpce] = "upce",
            [SymbologyCode128] = "code128", [SymbologyCode39] = "code39", [SymbologyCode93] = "code93", [SymbologyInterleaved2Of5] = "itf",
            [SymbologyQr] = "qr", [SymbologyDataMatrix] = "data-matrix", [SymbologyPdf417] = "pdf417", [SymbologyMsiPlessey] = "msi-plessey",
            [SymbologyGs1Databar] = "databar", [SymbologyGs1DatabarExpanded] = "databar-expanded", [SymbologyCodabar] = "codabar",
            [SymbologyAztec] = "aztec", [SymbologyTwoDigitAddOn] = "two-digit-add-on", [SymbologyFiveDigitAddOn] = "five-digit-add-on",
            [SymbologyMaxicode] = "maxicode", [SymbologyCode11] = "code11", [SymbologyGs1DatabarLimited] = "databar-limited",
            [SymbologyCode25] = "code25", [SymbologyMicroPdf417] = "micropdf417", [SymbologyRm4scc] = "rm4scc", [SymbologyKix] = "kix",
            [SymbologyDotcode] = "dotcode", [SymbologyMicroQr] = "microqr", [SymbologyCode32] = "code32", [SymbologyLapa4sc] = "lapa4sc",
        };

        internal Barcode(string data, int symbology) { Data = data; Symbology = symbology; }

        public string Data { get; }
        public int Symbology { get; }
        public string SymbologyName => s_names.TryGetValue(Symbology, out var n) ? n : "unknown";
    }
}
