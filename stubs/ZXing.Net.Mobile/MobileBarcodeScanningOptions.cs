// Stand-in for ZXing.Net.Mobile's MobileBarcodeScanningOptions and CameraResolution.
using System.Collections.Generic;
using ZXing;

namespace ZXing.Mobile
{
    public delegate CameraResolution CameraResolutionSelectorDelegate(List<CameraResolution> availableResolutions);

    public class CameraResolution
    {
        public int Width { get; set; }
        public int Height { get; set; }

        public override string ToString() => Width + "x" + Height;
    }

    public class MobileBarcodeScanningOptions
    {
        public MobileBarcodeScanningOptions()
        {
            PossibleFormats = new List<BarcodeFormat>();
            DelayBetweenAnalyzingFrames = 150;
            InitialDelayBeforeAnalyzingFrames = 300;
            DelayBetweenContinuousScans = 1000;
        }

        /// <summary>A fresh set of default options (as in ZXing.Net.Mobile, each call makes a new one).</summary>
        public static MobileBarcodeScanningOptions Default => new MobileBarcodeScanningOptions();

        public CameraResolutionSelectorDelegate CameraResolutionSelector { get; set; }
        public List<BarcodeFormat> PossibleFormats { get; set; }
        public bool? TryHarder { get; set; }
        public bool? TryInverted { get; set; }
        public bool? PureBarcode { get; set; }
        public bool? AutoRotate { get; set; }
        public bool? UseCode39ExtendedMode { get; set; }
        public string CharacterSet { get; set; }
        public bool? UseFrontCameraIfAvailable { get; set; }
        public bool DisableAutofocus { get; set; }
        public int DelayBetweenAnalyzingFrames { get; set; }
        public int InitialDelayBeforeAnalyzingFrames { get; set; }
        public int DelayBetweenContinuousScans { get; set; }

        /// <summary>A ZXing.Net reader set up from these options.</summary>
        public BarcodeReaderGeneric BuildBarcodeReader()
        {
            var reader = new BarcodeReaderGeneric();
            if (TryHarder.HasValue) reader.Options.TryHarder = TryHarder.Value;
            if (TryInverted.HasValue) reader.TryInverted = TryInverted.Value;
            if (PureBarcode.HasValue) reader.Options.PureBarcode = PureBarcode.Value;
            if (AutoRotate.HasValue) reader.AutoRotate = AutoRotate.Value;
            if (UseCode39ExtendedMode.HasValue) reader.Options.UseCode39ExtendedMode = UseCode39ExtendedMode.Value;
            if (!string.IsNullOrEmpty(CharacterSet)) reader.Options.CharacterSet = CharacterSet;
            if (PossibleFormats != null && PossibleFormats.Count > 0) reader.Options.PossibleFormats = new List<BarcodeFormat>(PossibleFormats);
            return reader;
        }
    }
}
