using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// Reads and sets the screen orientation.
    /// </summary>
    public interface IOrientationService
    {
        DeviceOrientation GetOrientation();
        void SetOrientation(DeviceOrientation orientation);
    }
}
