/*
 * Reports which package installed this app, choosing the PackageManager API by Android version. It
 * returns null when the lookup fails or no installer is recorded.
 */
using Android.App;
using Android.Content.PM;
using Android.OS;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using System;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Services.PackageInstallSourceService))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Services
{
    public class PackageInstallSourceService : IPackageInstallSource
    {
        public string GetInstallSource()
        {
            try
            {
                var packageName = Application.Context.PackageName;
                // Below API 30 (R), the older GetInstallerPackageName call is used. From R on, the
                // installer comes from InstallSourceInfo.
                if (Build.VERSION.SdkInt < BuildVersionCodes.R)
                {
                    return Application.Context.PackageManager.GetInstallerPackageName(packageName);
                }
                InstallSourceInfo installSourceInfo = Application.Context.PackageManager.GetInstallSourceInfo(packageName);
                return installSourceInfo.InstallingPackageName;
            }
            catch (Exception exc)
            {
                Android.Util.Log.Error(Constants.APP_TAG, exc.Message);
            }
            // This is reached only after a logged exception, because both successful paths return
            // earlier.
            return null;
        }
    }
}
