namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Asks the user and, on confirmation, closes the app.
    /// </summary>
    public interface ICloseApplication
    {
        void CloseApplication(string title, string message, string confirmText, string cancelText);
    }
}
