using System;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// A barcode reading engine: a camera view or a device reader. Read barcodes arrive through
    /// OnBarcodeReceived.
    /// </summary>
    public interface IScanEngine
    {
        Action<IBarcodeModel> OnBarcodeReceived { get; set; }
        Action<bool> OnHasTorchReceived { get; set; }
        Func<string, bool> IsConfigBarcode { get; set; }
        ScanEngineType ScanEngineType { get; }

        void InitializeScanner(ISymbologySettings scannerSymbologySettings);
        void SetSymbologies(ISymbologySettings scannerSymbologySettings);
        void PauseScanner();
        void ResumeScanner();
        void ShutDownScanner();
        void RestartScanner();
        void StartSoftRead();
        void StopSoftRead();
        void ToggleFlashlight(bool value);
    }
}
