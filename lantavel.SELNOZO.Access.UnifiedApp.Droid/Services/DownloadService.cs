using Android.App;
using Android.Content;
using Android.Net;
using AndroidX.Core.Content;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Constants;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using Xamarin.Essentials;
using OS = Android.OS;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Services.DownloadService))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Services
{
    public class DownloadService : IDownloadService
    {
        public readonly int BufferSize = 4096;
        IProgress<DownloadProgress> _progessReporter;

        public async Task DownloadAndInstall(string downloadUrl)
        {
            try
            {
                string filename = downloadUrl.Split("/").Last();
                // Version is based on name currently not the header
                string readableVersionNumber = filename.Split('.')[1].Split('_').Last();
                int versionToInstall = int.Parse(readableVersionNumber);
                _ = int.TryParse(AppInfo.BuildString, out int currentVersion);

                if (versionToInstall < currentVersion)
                {
                    Intent intent = Application.Context.PackageManager.GetLaunchIntentForPackage(ConfigConstants.ANDROIDDOWNGRADER);
                    if (intent == null)
                    {
                        throw new Exception("Cannot find Downgrader App (SELNOZO.Access.mobileclient.downgrader). Please make sure it is installed!");
                    }
                    intent.SetFlags(ActivityFlags.NewTask | ActivityFlags.SingleTop);
                    intent.PutExtra(ConfigConstants.DOWNGRADERPARAM, downloadUrl);
                    Application.Context.StartActivity(intent);
                    return;
                }

                var isAtLeastN = OS.Build.VERSION.SdkInt >= OS.BuildVersionCodes.N;
                // the downloadlocation below is a private directory to this app, to store your file in
                // so your app has access to it, but not other apps (or the user)
                // And we also need a path to the apk how its saved on the device
                var file = new Java.IO.File(Application.Context.GetExternalFilesDir(null).AbsolutePath + "/" + filename);

                Console.WriteLine(string.Format("downloading to {0}", file));

                if (File.Exists(file.Path))
                {
                    // delete the old copy of the apk so we can fetch it again
                    File.Delete(file.Path);
                }

                using (WebClient wc = new WebClient())
                {
                    var download = await wc.DownloadDataTaskAsync(downloadUrl);
                    Console.WriteLine("download complete, trying to install");
                    File.WriteAllBytes(file.Path, download);

                    if (File.Exists(file.Path))
                    {
                        if (isAtLeastN)
                        {
                            // if we are using android api 24+ then we need to fetch a FileUri using a the support libraries FileProvider
                            // and we also need to add a specific intent flag to let the installer read our file.
                            Android.Net.Uri apkUri = FileProvider.GetUriForFile(Application.Context, "SELNOZO.Access.mobileclient.file.provider", file);
                            var installIntent = new Intent(Intent.ActionInstallPackage, apkUri);
                            installIntent.SetDataAndType(apkUri, "application/vnd.android.package-archive");
                            installIntent.SetFlags(ActivityFlags.NewTask);
                            installIntent.AddFlags(ActivityFlags.GrantReadUriPermission);
                            Application.Context.StartActivity(installIntent);
                        }
                        else
                        {
                            // if we are using android below 24, then we can use the Uri.fromFile, and skip all the FileProvider stuff
                            Android.Net.Uri apkUri = Android.Net.Uri.FromFile(file);
                            var installIntent = new Intent(Intent.ActionView);
                            installIntent.SetDataAndType(apkUri, "application/vnd.android.package-archive");
                            installIntent.SetFlags(ActivityFlags.NewTask);
                            Application.Context.StartActivity(installIntent);
                        }
                    }
                    else
                    {
                        throw new Exception("couldn't find file " + file.AbsolutePath);
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                throw;
            }
        }

        public async Task DownloadAndIntallAsync(string downloadUrl, IProgress<DownloadProgress> progessReporter, CancellationToken token)
        {
            try
            {
                if (token.IsCancellationRequested)
                {
                    token.ThrowIfCancellationRequested();
                }

                _progessReporter = progessReporter;
                string filename = downloadUrl.Split("/").Last();
                // Version is based on name currently not the header
                string readableVersionNumber = filename.Split('.')[1].Split('_').Last();
                int versionToInstall = int.Parse(readableVersionNumber);
                _ = int.TryParse(AppInfo.BuildString, out int currentVersion);

                if (versionToInstall < currentVersion)
                {
                    // Call the Downgrade App
                    Downgrade(downloadUrl, versionToInstall);
                    return;
                }
                await UpgradeAsync(downloadUrl, filename, token);
            }
            catch (OperationCanceledException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                Android.Util.Log.Error(Constants.APP_TAG, ex.ToString());
                throw;
            }
        }

        private async Task UpgradeAsync(string downloadUrl, string filename, CancellationToken token)
        {
            try
            {
                if (token.IsCancellationRequested)
                {
                    token.ThrowIfCancellationRequested();
                }
                // the downloadlocation below is a private directory to this app, to store your file in
                // so your app has access to it, but not other apps (or the user)
                // And we also need a path to the apk how its saved on the device
                var file = new Java.IO.File(Application.Context.GetExternalFilesDir(null).AbsolutePath + "/" + filename);
                Android.Util.Log.Info(Constants.APP_TAG, $"downloading to {file}");

                if (File.Exists(file.Path))
                {
                    File.Delete(file.Path);
                }

                using (WebClient wc = new WebClient())
                {
                    wc.DownloadProgressChanged += (sender, e) => DownloadProgressChanged(sender, e, token);
                    var download = await wc.DownloadDataTaskAsync(downloadUrl);
                    token.ThrowIfCancellationRequested();
                    Android.Util.Log.Info(Constants.APP_TAG, "download complete, trying to install");
                    File.WriteAllBytes(file.Path, download);

                    if (!File.Exists(file.Path))
                    {
                        throw new Exception("couldn't find file " + file.AbsolutePath);
                    }

                    var fileUri = GetUri(file);
                    var intent = GetIntent(fileUri);
                    Application.Context.StartActivity(intent);
                }
            }
            catch (OperationCanceledException ex)
            {
                throw ex;
            }
        }


        private void DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e, CancellationToken token)
        {
            try
            {
                var progressReport = new DownloadProgress(e.ProgressPercentage, e.BytesReceived, e.TotalBytesToReceive);
                _progessReporter?.Report(progressReport);
                if (token.IsCancellationRequested)
                {
                    token.ThrowIfCancellationRequested();
                }
            }
            catch (OperationCanceledException)
            {
                (sender as WebClient)?.CancelAsync();
                return;
            }
        }

        private void Downgrade(string downloadUrl, int versionToInstall)
        {
            try
            {
                var intent = Application.Context.PackageManager.GetLaunchIntentForPackage(ConfigConstants.ANDROIDDOWNGRADER);

                if (intent == null)
                {
                    intent = Application.Context.PackageManager.GetLaunchIntentForPackage(ConfigConstants.ANDROIDDOWNGRADER1);
                }
                if (intent == null)
                {
                    throw new Exception("Cannot find Downgrader App (SELNOZO.Access.mobileclient.downgrader). Please make sure it is installed!");
                }

                intent.SetFlags(ActivityFlags.NewTask | ActivityFlags.SingleTop);
                intent.PutExtra(ConfigConstants.DOWNGRADERPARAM, downloadUrl);
                Application.Context.StartActivity(intent);
            }
            catch (Exception exc)
            {
                Android.Util.Log.Error(Constants.APP_TAG, $"{nameof(DownloadService)}.{nameof(Downgrade)} - Error: {exc.Message}");
                throw;
            }
        }

        private Android.Net.Uri GetUri(Java.IO.File file)
        {
            var isAtLeastN = OS.Build.VERSION.SdkInt >= OS.BuildVersionCodes.N;
            var context = Application.Context;
            var authority = "SELNOZO.Access.mobileclient.file.provider";
            if (!isAtLeastN)
            {
                return Android.Net.Uri.FromFile(file);
            }
            return FileProvider.GetUriForFile(context, authority, file);
        }

        private Intent GetIntent(Android.Net.Uri fileUri)
        {
            var isAtLeastN = OS.Build.VERSION.SdkInt >= OS.BuildVersionCodes.N;
            // if we are using android api 24+ then we need to fetch a FileUri using a the support libraries FileProvider
            // and we also need to add a specific intent flag to let the installer read our file.
            var intent = isAtLeastN ? new Intent(Intent.ActionInstallPackage, fileUri) : new Intent(Intent.ActionView);

            intent.SetDataAndType(fileUri, "application/vnd.android.package-archive");
            intent.SetFlags(ActivityFlags.NewTask);
            if (isAtLeastN)
            {
                intent.AddFlags(ActivityFlags.GrantReadUriPermission);
            }

            return intent;
        }
    }
}
