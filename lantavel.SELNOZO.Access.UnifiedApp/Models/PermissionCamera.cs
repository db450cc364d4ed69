/*
 * Presents the camera permission of Plugin.Permissions through IDevicePermission. It checks and
 * requests synchronously by blocking on the plugin's asynchronous calls with .Result.
 */
using Plugin.Permissions;
using Plugin.Permissions.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PermissionCamera : IDevicePermission
    {
        public PermissionStatus CheckPermissionStatus()
        {
            // .Result blocks the calling thread until the task finishes, and a failure surfaces
            // wrapped in an AggregateException.
            return CrossPermissions.Current.CheckPermissionStatusAsync<CameraPermission>().Result;
        }

        public Permission GetPermission()
        {
            return Permission.Camera;
        }

        public PermissionStatus RequestPermission()
        {
            return CrossPermissions.Current.RequestPermissionAsync<CameraPermission>().Result;
        }
    }
}
