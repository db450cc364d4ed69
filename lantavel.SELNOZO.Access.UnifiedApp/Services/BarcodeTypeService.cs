using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.selnozo.access.TransObjects;
using lantavel.selnozo.access.TransObjects.HealthCheck;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    /// <summary>
    /// Tells the kind of a read barcode from its text. Anything not recognised as another kind is
    /// a ticket; an empty read is NotSet.
    /// </summary>
    internal static class BarcodeTypeService
    {
        internal static BarcodeType GetTypeFromString(string barcode)
        {
            if (string.IsNullOrEmpty(barcode))
            {
                return BarcodeType.NotSet;
            }

            if (TwoFactorKey.Couldbe2FKey(barcode))
            {
                // The key is handed to the session, which keeps it for decrypting customer data.
                SessionService.CurrentSession?.ExtractDecryptionFlags(barcode);
                return BarcodeType.TwoFactorKey;
            }

            if (ConfigBarcodeHandler.CheckWifiCode(barcode))
            {
                return BarcodeType.WiFiConfig;
            }

            if (ConfigBarcodeHandler.CheckConfigBarcode(barcode))
            {
                return BarcodeType.BasicConfig;
            }

            if (PersonalizationHelper.IsPersonalizationBarcode(barcode))
            {
                return BarcodeType.Personalization;
            }

            if (GreenPassHelper.IsGreenPassBarcode(barcode, SessionService.CurrentSession))
            {
                return BarcodeType.GreenPass;
            }

            return BarcodeType.Ticket;
        }
    }
}
