namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// How a movable control is dragged.
    /// </summary>
    public enum DragMode
    {
        Touch = 0
    }
}
