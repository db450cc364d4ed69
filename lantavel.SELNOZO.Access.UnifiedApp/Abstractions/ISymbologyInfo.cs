using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Settings of one symbology: its length limits and whether it is enabled.
    /// </summary>
    public interface ISymbologyInfo
    {
        eSymbology Symbology { get; }
        int MinLength { get; }
        int MaxLength { get; }
        bool Enabled { get; }
    }
}
