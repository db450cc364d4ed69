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
            DelayBetweenContinuousScans = 1000;
        }

        /// <summary>A fresh set of default options (as in ZXing.Net.Mobile, each call makes a new one).</summary>
        public static MobileBarcodeScanningOptions Default => new MobileBarcodeScanningOptions();

        public CameraResolutionSelectorDelegate CameraResolutionSelector { get; set; }
        public List<BarcodeFormat> PossibleFormats { get; set; }
        public int DelayBetweenContinuousScans { get; set; }

        /// <summary>A ZXing.Net reader set up from these options.</summary>
        public BarcodeReaderGeneric BuildBarcodeReader()
        {
            var reader = new BarcodeReaderGeneric();
            if (PossibleFormats != null && PossibleFormats.Count > 0) reader.Options.PossibleFormats = new List<BarcodeFormat>(PossibleFormats);
            return reader;
        }
    }
}
