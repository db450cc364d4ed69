// Stand-in for Zebra EMDK for Xamarin (Symbol.XamarinEMDK): the EMDK manager opens (through its listener, on the
// main thread) on a device that has EMDK (EmdkDevice.Present), and hands out the barcode manager.
using System;
using Android.Content;
using Android.OS;
using Symbol.XamarinEMDK.Barcode;

namespace Symbol.XamarinEMDK
{
    public class EMDKResults : Java.Lang.Object
    {
        public enum STATUS_CODE { Success, Failure, UnknownFeature, FeatureNotSupported, EmdkNotOpened, NullPointer }

        internal EMDKResults(STATUS_CODE code) { StatusCode = code; }

        public STATUS_CODE StatusCode { get; }
    }

    public class EMDKManager : Java.Lang.Object
    {
        public enum FEATURE_TYPE { Barcode, Profile, Version, ScanAndPair, PersonalShopper }

        private BarcodeManager _barcodeManager;

        private EMDKManager() { }

        /// <summary>Opens EMDK: on a device with EMDK the listener's OnOpened follows on the main thread.</summary>
        public static EMDKResults GetEMDKManager(Context context, IEMDKListener listener)
        {
            if (context == null || listener == null) return new EMDKResults(EMDKResults.STATUS_CODE.NullPointer);
            if (!EmdkDevice.Present) return new EMDKResults(EMDKResults.STATUS_CODE.Failure);
            var manager = new EMDKManager();
            new Handler(Looper.MainLooper).Post(() => listener.OnOpened(manager));
            return new EMDKResults(EMDKResults.STATUS_CODE.Success);
        }

        public Java.Lang.Object GetInstance(FEATURE_TYPE featureType)
        {
            if (featureType != FEATURE_TYPE.Barcode) throw new ArgumentException("Feature not supported: " + featureType);
            return _barcodeManager ??= new BarcodeManager();
        }

        public void Release(FEATURE_TYPE featureType)
        {
            if (featureType == FEATURE_TYPE.Barcode && _barcodeManager != null)
            {
                _barcodeManager.ReleaseAll();
                _barcodeManager = null;
            }
        }

        public void Release()
        {
            Release(FEATURE_TYPE.Barcode);
        }

        public interface IEMDKListener
        {
            void OnOpened(EMDKManager emdkManager);
            void OnClosed();
        }
    }

    /// <summary>Not an EMDK type: the Zebra device around the app (is EMDK there, its scanner, the trigger).</summary>
    public static class EmdkDevice
    {
        /// <summary>Whether the device has EMDK; default: the maker (Build.Manufacturer) is Zebra.</summary>
        public static bool Present
        {
            get => s_present ?? (Build.Manufacturer ?? "").StartsWith("Zebra", StringComparison.OrdinalIgnoreCase);
            set => s_present = value;
        }
        private static bool? s_present;

        /// <summary>The device's built-in imager.</summary>
        public static ScannerInfo DefaultScanner { get; } = new ScannerInfo("2D Barcode Imager", true);

        /// <summary>A barcode read by the scanner (trigger pulled over it): delivered when a read is pending and its decoder is on. Returns whether it was read.</summary>
        public static bool Scan(string data, LabelType labelType = LabelType.Qrcode) => Scanner.Active?.Decode(data, labelType) ?? false;
    }
}
