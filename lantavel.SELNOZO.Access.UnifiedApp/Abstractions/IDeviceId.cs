namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// The device's own identifier.
    /// </summary>
    public interface IDeviceId
    {
        string Get();
    }
}
