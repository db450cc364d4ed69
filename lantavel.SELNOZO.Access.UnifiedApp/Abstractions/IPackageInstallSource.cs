namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Tells which package installed the app.
    /// </summary>
    public interface IPackageInstallSource
    {
        string GetInstallSource();
    }
}
