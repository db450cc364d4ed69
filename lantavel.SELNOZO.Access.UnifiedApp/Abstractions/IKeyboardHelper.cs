namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Keyboard state of the device.
    /// </summary>
    public interface IKeyboardHelper
    {
        bool IsHardwareKeyboardAttached();
    }
}
