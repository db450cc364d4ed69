// Stand-in for ZXing.Net.Mobile's Android PermissionsHandler and ZXing.Net.Mobile.Forms.Android.Platform.Init.
using System;
using System.Collections.Generic;
using System.Linq;
using global::Android.Content.PM;
using global::Android.Runtime;

namespace ZXing.Net.Mobile.Android
{
    public static class PermissionsHandler
    {
        public const int PermissionRequestCode = 101;
        private static readonly List<Action<bool>> s_waiting = new List<Action<bool>>();

        /// <summary>Asks the current activity for the camera permission; <paramref name="onResult"/> runs with the answer.</summary>
        internal static void RequestCameraPermission(Action<bool> onResult)
        {
            var activity = AndroidHost.CurrentActivity;
            if (activity == null) { onResult(false); return; }
            lock (s_waiting) s_waiting.Add(onResult);
            activity.RequestPermissions(new[] { global::Android.Manifest.Permission.Camera }, PermissionRequestCode);
        }

        public static void OnRequestPermissionsResult(int requestCode, string[] permissions, [GeneratedEnum] Permission[] grantResults)
        {
            if (requestCode != PermissionRequestCode) return;
            bool granted = grantResults.Length > 0 && grantResults.All(g => g == Permission.Granted);
            Action<bool>[] waiting;
            lock (s_waiting) { waiting = s_waiting.ToArray(); s_waiting.Clear(); }
            foreach (var w in waiting) w(granted);
        }
    }
}

namespace ZXing.Net.Mobile.Forms.Android
{
    public static class Platform
    {
        /// <summary>On a device this keeps the Forms renderer assembly in the build; nothing else to set up.</summary>
        public static void Init() { Initialized = true; }

        public static bool Initialized { get; private set; }
    }
}
