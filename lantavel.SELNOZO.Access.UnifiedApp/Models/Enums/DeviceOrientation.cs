namespace lantavel.SELNOZO.Access.UnifiedApp.Models.Enums
{
    /// <summary>
    /// Screen orientation. Normal is the upright portrait, Horizontal the landscape.
    /// </summary>
    public enum DeviceOrientation
    {
        Unknown = 0,
        Portrait = 1,
        Normal = Portrait,
        Landscape = 2,
        Horizontal = Landscape,
        ReversePortrait = 3,
        ReverseLandscape = 4
    }
}
