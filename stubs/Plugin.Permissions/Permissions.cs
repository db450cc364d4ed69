// Stand-in for Plugin.Permissions (v6): a permission's state is the Android stand-in's granted set; a request goes
// through the current activity's RequestPermissions and completes when the activity forwards
// OnRequestPermissionsResult to PermissionsImplementation.Current, as on a device.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.Runtime;
using Plugin.Permissions.Abstractions;
using AndroidPermission = Android.Content.PM.Permission;

namespace Plugin.Permissions.Abstractions
{
    public enum Permission
    {
        Unknown, Calendar, Camera, Contacts, Location, Microphone, Phone, Photos, Reminders, Sensors, Sms, Storage, Speech,
        LocationAlways, LocationWhenInUse, MediaLibrary,
    }

    public enum PermissionStatus { Denied, Disabled, Granted, Restricted, Unknown }

    public interface IPermissions
    {
        Task<PermissionStatus> CheckPermissionStatusAsync<T>() where T : BasePermission, new();
        Task<PermissionStatus> RequestPermissionAsync<T>() where T : BasePermission, new();
        bool OpenAppSettings();
    }
}

namespace Plugin.Permissions
{
    public abstract class BasePermission
    {
        protected BasePermission(Permission permission) { Permission = permission; }

        public Permission Permission { get; }

        /// <summary>The Android manifest permissions behind this permission group.</summary>
        internal abstract string[] AndroidPermissions { get; }
    }

    public class CameraPermission : BasePermission
    {
        public CameraPermission() : base(Permission.Camera) { }
        internal override string[] AndroidPermissions => new[] { Android.Manifest.Permission.Camera };
    }

    public class StoragePermission : BasePermission
    {
        public StoragePermission() : base(Permission.Storage) { }
        internal override string[] AndroidPermissions => new[] { Android.Manifest.Permission.ReadExternalStorage, Android.Manifest.Permission.WriteExternalStorage };
    }

    public static class CrossPermissions
    {
        public static bool IsSupported => true;

        public static IPermissions Current => PermissionsImplementation.Current;
    }

    public class PermissionsImplementation : IPermissions
    {
        private const int FirstRequestCode = 25;
        private readonly object _lock = new object();
        private readonly Dictionary<int, TaskCompletionSource<PermissionStatus>> _pending = new Dictionary<int, TaskCompletionSource<PermissionStatus>>();
        private int _nextRequestCode = FirstRequestCode;

        public static PermissionsImplementation Current { get; } = new PermissionsImplementation();

        public Task<PermissionStatus> CheckPermissionStatusAsync<T>() where T : BasePermission, new() =>
            Task.FromResult(Status(new T().AndroidPermissions));

        public Task<PermissionStatus> RequestPermissionAsync<T>() where T : BasePermission, new()
        {
            var permissions = new T().AndroidPermissions;
            if (Status(permissions) == PermissionStatus.Granted) return Task.FromResult(PermissionStatus.Granted);

            var activity = AndroidHost.CurrentActivity;
            if (activity == null) return Task.FromResult(PermissionStatus.Unknown);

            var tcs = new TaskCompletionSource<PermissionStatus>(TaskCreationOptions.RunContinuationsAsynchronously);
            int requestCode;
            lock (_lock)
            {
                // Each waiting request gets its own code, counting up from 25, so several requests
                // can be pending at once. Plugin.Permissions sends every request with the one code
                // 25.
                requestCode = _nextRequestCode++;
                _pending[requestCode] = tcs;
            }
            activity.RequestPermissions(permissions, requestCode);
            return tcs.Task;
        }

        /// <summary>Opens the app's page in the system settings (an intent for the host).</summary>
        public bool OpenAppSettings()
        {
            var intent = new Intent("android.settings.APPLICATION_DETAILS_SETTINGS", Android.Net.Uri.Parse("package:" + Application.Context.PackageName));
            intent.AddFlags(ActivityFlags.NewTask);
            Application.Context.StartActivity(intent);
            return true;
        }

        public void OnRequestPermissionsResult(int requestCode, string[] permissions, [GeneratedEnum] AndroidPermission[] grantResults)
        {
            TaskCompletionSource<PermissionStatus> tcs;
            lock (_lock)
            {
                if (!_pending.TryGetValue(requestCode, out tcs)) return;
                _pending.Remove(requestCode);
            }
            tcs.TrySetResult(grantResults.Length > 0 && grantResults.All(g => g == AndroidPermission.Granted) ? PermissionStatus.Granted : PermissionStatus.Denied);
        }

        /// <summary>
        /// Only the granted state is read. Plugin.Permissions also looks the permissions up in the
        /// manifest and answers Unknown when none of them is declared there, which this stub never
        /// does.
        /// </summary>
        private static PermissionStatus Status(string[] permissions) =>
            permissions.All(p => Application.Context.CheckSelfPermission(p) == AndroidPermission.Granted) ? PermissionStatus.Granted : PermissionStatus.Denied;
    }
}
