using System;
using System.IO;
using System.Linq;
using System.Threading;
using Android.Runtime;
using AndroidStart;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoginConfigPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.PermissionsPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.TutorialPage;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// The app's start on a device (stubs/AndroidStart): a fresh install goes from the launcher through loading and
    /// the permissions page to the login/config page. The start makes this thread the app's main thread, so the test
    /// stays synchronous and pumps the main loop itself.
    /// </summary>
    public class AndroidStartTests
    {
        [Fact]
        public void FreshInstall_LauncherToLoginConfigPage()
        {
            var context = SynchronizationContext.Current;
            var xdg = Environment.GetEnvironmentVariable("XDG_DATA_HOME");
            var storage = Path.Combine(Path.GetTempPath(), "androidstart-" + Guid.NewGuid().ToString("N"));
            try
            {
                var device = new AndroidDevice(storage, hardwareScanner: true);
                device.Install();
                device.Launch();

                Assert.True(RunUntil(device, () => device.VisiblePage is PermissionsView), device.ScreenText);
                Do(device, "tap Grant permissions");
                Assert.True(RunUntil(device, () => AndroidHost.Dialogs.Any()), device.ScreenText);
                Do(device, "tap Allow");
                Assert.True(RunUntil(device, () => device.VisiblePage is TutorialView || device.VisiblePage is ImagerLoginConfigView), device.ScreenText);
                if (device.VisiblePage is TutorialView) Do(device, "tap Start");

                Assert.True(RunUntil(device, () => device.VisiblePage is ImagerLoginConfigView), device.ScreenText);
                Assert.Contains("\"Server address\"", device.ScreenText);
            }
            finally
            {
                Environment.SetEnvironmentVariable("XDG_DATA_HOME", xdg);
                SynchronizationContext.SetSynchronizationContext(context);
                try { Directory.Delete(storage, true); } catch (IOException) { }
            }
        }

        private static bool RunUntil(AndroidDevice device, Func<bool> condition, int timeoutMs = 10000)
        {
            var end = DateTime.UtcNow.AddMilliseconds(timeoutMs);
            while (!condition())
            {
                if (DateTime.UtcNow > end) return false;
                device.Run(50);
            }
            return true;
        }

        /// <summary>A user action, repeated (as a user would) until what it names is on screen.</summary>
        private static void Do(AndroidDevice device, string action)
        {
            string failed = null;
            Assert.True(RunUntil(device, () => (failed = device.Execute(action)) == null), failed + "\n" + device.ScreenText);
        }
    }
}
