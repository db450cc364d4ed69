/*
 * Immutable record of one decoded barcode: the constructor copies the engine, text, symbology name
 * and timestamp into get-only properties that nothing can change afterwards.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;

namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Models
{
    public class BarcodeModel : IBarcodeModel
    {
        public string Barcode { get; }
        public string Symbology { get; }
        public ScanEngineType Sender { get; }
        /// <summary>
        /// Holds the timestamp exactly as passed in; nothing here converts it to UTC.
        /// </summary>
        public DateTime ScanTimeStampUTC { get; }

        public BarcodeModel(ScanEngineType engineType,
                            string barcode,
                            string symbology,
                            DateTime scanTimestamp)
        {
            Barcode = barcode;
            Symbology = symbology;
            Sender = engineType;
            ScanTimeStampUTC = scanTimestamp;
        }
    }
}
