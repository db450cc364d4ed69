using Plugin.Permissions.Abstractions;

namespace lantavel.SELNOZO.Access.UnifiedApp.Abstractions
{
    /// <summary>
    /// One device permission the app needs.
    /// </summary>
    public interface IDevicePermission
    {
        PermissionStatus CheckPermissionStatus();
        Permission GetPermission();
        PermissionStatus RequestPermission();
    }
}
