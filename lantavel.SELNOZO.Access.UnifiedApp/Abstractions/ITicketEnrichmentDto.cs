using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// What every ticket enrichment panel shows: result text, icon and colour, and which parts are
    /// visible.
    /// </summary>
    public interface ITicketEnrichmentDto
    {
        string Result { get; }
        string ResultIcon { get; }
        Color ResultBgColor { get; }
        bool HasErrors { get; }
        bool IsConfirmationVisible { get; }
        bool IsEnrichmentMissingVisible { get; }
        bool IsEnrichmentVisible { get; }
        bool IsResultIconVisible { get; }
        bool IsResultVisible { get; }
        bool IsTicketMissingVisible { get; }
        bool IsWarningVisible { get; }
    }
}
