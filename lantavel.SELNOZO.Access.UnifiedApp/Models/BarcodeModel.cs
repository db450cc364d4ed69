/*
 * Holds one scan result as an immutable value: the source engine, the barcode text, the symbology
 * and the UTC time. All values are set only through the constructor, and the parameterless
 * constructor leaves them at their defaults.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class BarcodeModel : IBarcodeModel
    {
        public string Barcode { get; }
        public string Symbology { get; }
        public ScanEngineType Sender { get; }
        public DateTime ScanTimeStampUTC { get; }

        public BarcodeModel()
        {
        }
        public BarcodeModel(ScanEngineType sender, string barcode, string symbology, DateTime timestampUTC)
        {

            Sender = sender;
            Barcode = barcode;
            Symbology = symbology;
            ScanTimeStampUTC = timestampUTC;
        }

        /// <summary>
        /// Produces a multi-line text with CRLF line breaks and tab indents for logging. The scan
        /// timestamp is not included.
        /// </summary>
        public override string ToString() =>
            "BarcodeModel:\r\n" +
            "{\r\n" +
                $"\tSender:'{Sender}',\r\n" +
                $"\tBarcode:'{Barcode}',\r\n" +
                $"\tSymbology:'{Symbology}',\r\n" +
            $"\r\n}}";
    }
}
