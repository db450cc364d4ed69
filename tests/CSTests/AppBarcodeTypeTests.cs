using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// The scan screen tells the kind of a read barcode through ScanResultMediator.SetBarcodeType.
    /// Only barcodes under 50 characters or caught before the green pass check are used, so the
    /// shared green pass parser is never created here.
    /// </summary>
    public class AppBarcodeTypeTests
    {
        [Theory]
        [InlineData("4011200296908", BarcodeType.Ticket)]
        [InlineData("{\"BT\":\"C1\",\"URL\":\"http://127.0.0.1/service.asmx\",\"T\":12,\"U\":\"gate\"}", BarcodeType.BasicConfig)]
        [InlineData("WIFI:S:Gate 3;T:WPA;P:secret;;", BarcodeType.WiFiConfig)]
        [InlineData("{\"vid\":\"4711\",\"fn\":\"Anna\",\"ln\":\"Muster\"}", BarcodeType.Personalization)]
        [InlineData("e2fk0001-13-AAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAA==", BarcodeType.TwoFactorKey)]
        [InlineData("", BarcodeType.NotSet)]
        public void SetBarcodeType_TellsTheKindOfBarcode(string barcode, BarcodeType expected)
        {
            ScanResultMediator.SetBarcodeType(barcode);

            Assert.Equal(expected, ScanResultMediator.BarcodeType);
        }

    }
}
