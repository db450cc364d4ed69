namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// Kind of a read barcode. The order matters: values below 2 that are not Ticket are dropped,
    /// values above Ticket are kept as the last non-ticket barcode.
    /// </summary>
    public enum BarcodeType
    {
        NotSet = 0,
        Ticket = 1,
        TwoFactorKey = 2,
        BasicConfig = 3,
        WiFiConfig = 4,
        GreenPass = 5,
        Personalization = 6,
        AdditionalTest = 7,
        TicketHolder = 8,
        DiscountConfirmation = 9
    }
}
