namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// State of one ticket enrichment (green pass, personalization, ticket holder, discount).
    /// </summary>
    public enum TicketEnrichmentState
    {
        NotSet = 0,
        Invalid,
        CountingBarcode,
        ConfirmationVisible,
        EnrichmentMissing,
        EnrichmentWrong,
        TicketMissing
    }
}
