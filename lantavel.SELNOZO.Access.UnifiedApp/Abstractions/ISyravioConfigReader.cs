using lantavel.SELNOZO.Access.UnifiedApp.Models;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Reads the configuration an older app left on the device, for migration.
    /// </summary>
    public interface ISyravioConfigReader
    {
        SyravioConfigData GetData();
        bool HasOldConfig();
    }
}
