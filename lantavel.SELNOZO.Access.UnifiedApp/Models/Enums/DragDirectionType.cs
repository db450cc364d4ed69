namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// Directions a movable control may be dragged in; All and Both are the same.
    /// </summary>
    public enum DragDirectionType
    {
        All = 0,
        Both = All,
        Horizontal = 1,
        Vertical = 2
    }
}
