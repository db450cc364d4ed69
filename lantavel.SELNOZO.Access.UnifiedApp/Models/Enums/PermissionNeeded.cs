namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// Whether a permission still has to be granted, and whether only the app settings can grant
    /// it (it was denied before).
    /// </summary>
    public enum PermissionNeeded
    {
        No = 0,
        Yes,
        YesButGoToSettings
    }
}
