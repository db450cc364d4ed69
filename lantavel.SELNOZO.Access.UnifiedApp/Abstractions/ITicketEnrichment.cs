using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.selnozo.access.TransObjects;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// A check that adds to a ticket scan (green pass, personalization, ticket holder, discount):
    /// it reads its barcode, tells its state and result, and accepts or resets the scan.
    /// </summary>
    public interface ITicketEnrichment
    {
        string OriginalString { get; }
        BarcodeType EnrichmentType { get; }
        TicketEnrichmentState EnrichmentState { get; }
        EnrichmentResult EnrichmentResult { get; }

        void ParseBarcode(ClientSession.ScanResult scanResult, string barcode, BarcodeType barcodeType);
        object GetData();
        ImageSource GetImage();
        void SetImage(ImageSource image);
        int GetStatus();
        bool IsType(BarcodeType barcodeType);
        void AcceptScan();
        void Reset();
        void RefreshTranslations();
    }
}
