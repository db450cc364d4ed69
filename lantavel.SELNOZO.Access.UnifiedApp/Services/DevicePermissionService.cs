using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using Plugin.Permissions.Abstractions;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    /// <summary>
    /// The device permissions the app needs: the camera (only without a hardware scanner) and the
    /// storage. A permission the app asked for once and that is still not granted can only be
    /// granted in the app settings.
    /// </summary>
    public static class DevicePermissionService
    {
        private static readonly HashSet<Permission> _requested = new HashSet<Permission>();

        /// <summary>
        /// Set by the permissions page while it waits for the user to come back from the app
        /// settings; the platform calls it when the app starts again.
        /// </summary>
        public static Action ReturnedFromSettings { get; set; }

        private static IEnumerable<IDevicePermission> GetNeededPermissions()
        {
            var permissions = new List<IDevicePermission>();
            if (!Singleton<SettingsService>.Instance.IsHardwareScannerAvailable)
            {
                permissions.Add(new PermissionCamera());
            }
            permissions.Add(new PermissionStorage());
            return permissions;
        }

        internal static IEnumerable<Tuple<IDevicePermission, PermissionStatus>> GetAllPermissionStates()
        {
            return GetNeededPermissions()
                .Select(x => Tuple.Create(x, x.CheckPermissionStatus()))
                .ToList();
        }

        /// <summary>
        /// True while a needed permission is not granted.
        /// </summary>
        internal static bool NeedsToLoadPermissionPage(bool onStartup)
        {
            bool needed = GetAllPermissionStates().Any(x => x.Item2 != PermissionStatus.Granted);
            Singleton<Logger>.Instance.Info($"DevicePermissionService.NeedsToLoadPermissionPage - on startup: {onStartup}, needed: {needed}");
            return needed;
        }

        /// <summary>
        /// No when all is granted; Yes when a missing permission can still be asked for (always on
        /// the first entry); YesButGoToSettings when every missing one was asked for already.
        /// </summary>
        internal static Task<PermissionNeeded> PermissionNeedsToBeGrantedAsync(bool firstEntry)
        {
            return Task.Run(() =>
            {
                var missing = GetAllPermissionStates()
                    .Where(x => x.Item2 != PermissionStatus.Granted)
                    .Select(x => x.Item1.GetPermission())
                    .ToList();

                if (!missing.Any())
                {
                    return PermissionNeeded.No;
                }

                lock (_requested)
                {
                    if (firstEntry || missing.Any(x => !_requested.Contains(x)))
                    {
                        return PermissionNeeded.Yes;
                    }
                }
                return PermissionNeeded.YesButGoToSettings;
            });
        }

        /// <summary>
        /// Asks the user for each needed permission that is not granted.
        /// </summary>
        internal static void RequestMissingPermissions()
        {
            foreach (var state in GetAllPermissionStates().Where(x => x.Item2 != PermissionStatus.Granted))
            {
                lock (_requested)
                {
                    _requested.Add(state.Item1.GetPermission());
                }
                PermissionStatus status = state.Item1.RequestPermission();
                Singleton<Logger>.Instance.Info($"DevicePermissionService.RequestMissingPermissions - {state.Item1.GetPermission()}: {status}");
            }
        }
    }
}
