using System.Collections.Generic;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Symbologies an engine reads; with DisableOthers set, symbologies not listed are turned off.
    /// </summary>
    public interface ISymbologySettings
    {
        IEnumerable<ISymbologyInfo> Symbologies { get; set; }
        bool DisableOthers { get; set; }
    }
}
