using System;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// One read barcode with the engine that read it and the UTC time of the read.
    /// </summary>
    public interface IBarcodeModel
    {
        string Barcode { get; }
        string Symbology { get; }
        ScanEngineType Sender { get; }
        DateTime ScanTimeStampUTC { get; }
    }
}
