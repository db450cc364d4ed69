namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Keeps an encrypted copy of the configuration outside the app, for a later installation.
    /// </summary>
    public interface IExternalConfigManager
    {
        void SaveMigratedConfig(byte[] content);
        byte[] ReadMigratedConfig();
    }
}
