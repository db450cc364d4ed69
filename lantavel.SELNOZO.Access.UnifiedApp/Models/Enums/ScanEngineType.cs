using System;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// The engine or source a barcode came from. Each engine has its own bit; HardwareScanner and
    /// SoftwareScanner are masks of the device readers and of the camera engines, so
    /// HardwareScanner.HasFlag(type) tells a device reader. Several names of one engine share
    /// its value.
    /// </summary>
    [Flags]
    public enum ScanEngineType
    {
        NotSet = 0,
        Default = NotSet,

        // camera engines
        ZXing = 0x0001,
        Scandit = 0x0002,
        Droid = 0x0004,
        NativeAndroid = 0x0008,
        SoftwareScanner = ZXing | Scandit | Droid | NativeAndroid,

        // device readers
        ZebraScanner = 0x0010,
        ZebraScannerSoft = 0x0020,
        chainway = 0x0040,
        soft = 0x0080,
        USBScanner = 0x0100,
        USB = USBScanner,
        usb = USBScanner,
        HardwareScanner = ZebraScanner | ZebraScannerSoft | chainway | soft | USBScanner,

        // other sources
        NFC = 0x0200,
        ManualEntry = 0x0400,
        ManualCounting = 0x0800,
        Invalid = 0x1000
    }
}
