namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Base location of the html pages shipped with the app.
    /// </summary>
    public interface IBaseUrl
    {
        string Get();
    }
}
