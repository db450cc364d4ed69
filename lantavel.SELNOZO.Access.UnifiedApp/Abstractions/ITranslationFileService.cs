using System.Collections.Generic;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Reads the translation file shipped with the app, line by line.
    /// </summary>
    public interface ITranslationFileService
    {
        List<string> LoadTranslationFile(string filename);
    }
}
