namespace lantavel.SELNOZO.Access.UnifiedApp.Droid
{
    /// <summary>
    /// Values shared by the Android services.
    /// </summary>
    public static class Constants
    {
        /// <summary>
        /// Log tag of the app, the same one the other classes write their log lines under.
        /// </summary>
        public const string APP_TAG = "UnifiedApp";
    }
}
