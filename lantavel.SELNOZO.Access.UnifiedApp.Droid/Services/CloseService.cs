/*
 * Asks the user to confirm closing the app and, on confirmation, ends the session, saves settings
 * and terminates the process. Both overloads build an AlertDialog for the current activity. Its
 * positive button runs SessionService.ShutdownSession and then SettingsService.SaveConfig,
 * finishes the task's activities and calls exit. The dialog is shown only once the show call
 * reaches the main thread.
 */
using Android.App;
using Android.Content;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using System.Threading.Tasks;
using Xamarin.Essentials;
using Xamarin.Forms;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Services.CloseService))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Services
{
    public class CloseService : ICloseApplication
    {

        public CloseService()
        {

        }
        public void CloseApplication(string title, string message, string confirmText, string cancelText)
        {
            var dialog = new AlertDialog.Builder(Platform.CurrentActivity);

            dialog.SetPositiveButton(confirmText, delegate (object sender, DialogClickEventArgs args)
            {
                try
                {
                    // The click handler blocks on Wait until both steps finish, so the process
                    // cannot exit before the configuration is written. Any exception, which Wait
                    // wraps in an AggregateException, is swallowed so the exit still happens.
                    Task.Run(() =>
                    {
                        SessionService.ShutdownSession();
                        Singleton<SettingsService>.Instance.SaveConfig();
                    }).Wait();
                }
                catch
                {
                }
                // FinishAffinity closes this activity and those below it in the same task before
                // the process is killed.
                Platform.CurrentActivity.FinishAffinity();
                Java.Lang.JavaSystem.Exit(0);
            });

            // The cancel handler is empty, so the dialog just closes and the app keeps running.
            dialog.SetNegativeButton(cancelText, delegate (object sender, DialogClickEventArgs args)
            {
            });

            dialog.SetMessage(message);
            dialog.SetTitle(title);

            Device.BeginInvokeOnMainThread(() =>
            {
                dialog.Show();
            });
        }

        /// <summary>
        /// Same confirm-and-exit flow, but with no cancel button.
        /// </summary>
        public void CloseApplication(string title, string message, string confirmText)
        {
            var dialog = new AlertDialog.Builder(Platform.CurrentActivity);

            dialog.SetPositiveButton(confirmText, delegate (object sender, DialogClickEventArgs args)
            {
                try
                {
                    Task.Run(() =>
                    {
                        SessionService.ShutdownSession();
                        Singleton<SettingsService>.Instance.SaveConfig();
                    }).Wait();
                }
                catch
                {
                }

                Platform.CurrentActivity.FinishAffinity();
                Java.Lang.JavaSystem.Exit(0);
            });

            dialog.SetMessage(message);
            dialog.SetTitle(title);
            Device.BeginInvokeOnMainThread(() =>
            {
                dialog.Show();
            });
        }
    }
}
