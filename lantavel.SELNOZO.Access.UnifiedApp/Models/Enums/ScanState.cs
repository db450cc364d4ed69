namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// State of the scan screen. The order matters: states between Main and Result wait for an
    /// answer and block settings, states between Main and Undefined block the dialogs.
    /// </summary>
    public enum ScanState
    {
        Main = 0,
        DiscountConfirmationOnly,
        MultiPermissionStandard,
        MultiPermissionWithConfirmation,
        AreaChanges,
        ConnectionInfo,
        AdditionalTicketData,
        UpdateReminder,
        Result,
        LastScan,
        Error,
        Undefined
    }
}
