// Not an Android type: stands in for the device's Settings app on the app's "App info" screen, which the intent
// android.settings.APPLICATION_DETAILS_SETTINGS (data package:<the app>) opens: the app's runtime permissions by
// group with their state. The user allows one by tapping it; back returns to the app, whose activity is then
// restarted, started and resumed.
using System;
using System.Collections.Generic;
using System.Linq;
using Android.App;

namespace Android.Runtime
{
    public sealed class AppInfoActivity : Activity
    {
        /// <summary>The intent action that opens this screen.</summary>
        public const string ActionApplicationDetailsSettings = "android.settings.APPLICATION_DETAILS_SETTINGS";

        /// <summary>The runtime permissions the app declares, by group: (name shown, its permissions), sorted by name.</summary>
        public IReadOnlyList<(string Name, string[] Permissions)> PermissionGroups =>
            (AndroidHost.DeclaredPermissions ?? new HashSet<string>())
                .Where(p => AndroidHost.DangerousPermissions.Contains(p))
                .GroupBy(AndroidHost.PermissionGroup)
                .Select(g => (GroupName(g.Key), g.ToArray()))
                .OrderBy(g => g.Item1, StringComparer.Ordinal)
                .ToList();

        /// <summary>Whether every permission of the group is granted.</summary>
        public static bool IsAllowed(string[] permissions) => permissions.All(p => AndroidHost.CheckPermission(p) == Content.PM.Permission.Granted);

        /// <summary>The user taps a permission group and allows it; false when the app has no such group.</summary>
        public bool Allow(string name)
        {
            var group = PermissionGroups.FirstOrDefault(g => string.Equals(g.Name, name, StringComparison.OrdinalIgnoreCase));
            if (group.Permissions == null) return false;
            foreach (var p in group.Permissions) AndroidHost.SetPermission(p, true);
            return true;
        }

        private static string GroupName(string group)
        {
            switch (group)
            {
                case "android.permission.CAMERA": return "Camera";
                case "storage": return "Storage";
                case "location": return "Location";
                default: return group.Substring(group.LastIndexOf('.') + 1);
            }
        }
    }
}
