/*
 * Implements IScanEngine for a USB scanner with no behaviour of its own: every lifecycle,
 * soft-read, symbology and flashlight method is empty, and nothing here invokes OnBarcodeReceived
 * or OnHasTorchReceived.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Scanners.Hardware
{
    public class USBScanner : IScanEngine
    {
        public Action<IBarcodeModel> OnBarcodeReceived { get; set; }
        /// <summary>
        /// Fixed to usb, with no dependence on initialization.
        /// </summary>
        public ScanEngineType ScanEngineType => ScanEngineType.usb;
        public Action<bool> OnHasTorchReceived { get; set; } = (val) => { };
        /// <summary>
        /// The defaults let callers invoke both delegates without a null check; IsConfigBarcode
        /// returns false for every string until it is replaced.
        /// </summary>
        public System.Func<string, bool> IsConfigBarcode { get; set; } = (barcode) => false;

        public void InitializeScanner(ISymbologySettings scannerSymbologySettings)
        {
        }

        public void PauseScanner()
        {
        }

        public void RestartScanner()
        {
        }

        public void ResumeScanner()
        {
        }

        public void SetSymbologies(ISymbologySettings scannerSymbologySettings)
        {
        }

        public void ShutDownScanner()
        {
        }

        public void StartSoftRead()
        {
        }

        public void StopSoftRead()
        {
        }

        public void ToggleFlashlight(bool value)
        {
        }
    }
}
