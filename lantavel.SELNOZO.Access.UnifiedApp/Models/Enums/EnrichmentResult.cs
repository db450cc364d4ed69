namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// Outcome of one ticket enrichment. A clean confirmation is NoErrors (Ok, Reset), a clean
    /// instant validation is OkClose (InstantValidateOk); these names share their values.
    /// </summary>
    public enum EnrichmentResult
    {
        NoErrors = 0,
        Ok = NoErrors,
        Reset = NoErrors,
        CanOverride = 1,
        DisableContinue = 2,
        OkClose = 3,
        InstantValidateOk = OkClose,
        InstantValidate = 4
    }
}
