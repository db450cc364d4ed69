using System;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// NFC tag reader of the device; read tags arrive through MessageReceived, failures through
    /// ErrorReceived.
    /// </summary>
    public interface INfcService
    {
        Action<INfcTagInfo> MessageReceived { get; set; }
        Action<EvacScannerException> ErrorReceived { get; set; }
        void StartListening();
        void StopListening();
    }
}
