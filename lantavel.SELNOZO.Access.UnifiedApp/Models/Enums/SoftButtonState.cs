namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// Look of the soft scan button.
    /// </summary>
    public enum SoftButtonState
    {
        Default = 0,
        Pressed,
        Move
    }
}
