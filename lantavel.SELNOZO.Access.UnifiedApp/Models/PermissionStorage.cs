/*
 * Presents the storage permission of Plugin.Permissions through IDevicePermission. It checks and
 * requests synchronously by blocking on the plugin's asynchronous calls with .Result.
 */
using Plugin.Permissions;
using Plugin.Permissions.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PermissionStorage : IDevicePermission
    {
        public PermissionStatus CheckPermissionStatus()
        {
            return CrossPermissions.Current.CheckPermissionStatusAsync<StoragePermission>().Result;
        }

        public Permission GetPermission()
        {
            return Permission.Storage;
        }

        public PermissionStatus RequestPermission()
        {
            // .Result blocks the calling thread until the prompt completes, and a failure surfaces
            // wrapped in an AggregateException.
            return CrossPermissions.Current.RequestPermissionAsync<StoragePermission>().Result;
        }
    }
}
