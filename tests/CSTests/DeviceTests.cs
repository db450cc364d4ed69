/*
 * Drives the scanner app on emulated devices by feeding each one a script of scans, taps, typed
 * entries and waits, then checking the text of the screens it prints after a given step. Each
 * class gets one device fixture shared by its tests. The shared collection name keeps the classes
 * from running in parallel, so a device and its stub server serve one test at a time. The tests
 * cover offline checks with a later upload, a camera reader, NFC tags, manual counting,
 * PIN-guarded settings that survive a restart, and an update offered by the server at login.
 */
using System.IO;
using AccessServerStub;
using Xunit;
using static CSTests.AppDevice;

namespace CSTests
{
    /// <summary>Scans while the server is away: checked from the local store (info mode too), uploaded once it is back.</summary>
    [Collection(AppDevice.OneAtATime)]
    public class OfflineScanTests : IClassFixture<Terminal2Device>
    {
        /// <summary>
        /// IClassFixture hands every test of the class the same device, so state a test leaves
        /// behind (settings, counts, scans the server has recorded) carries into the next one.
        /// </summary>
        private readonly Terminal2Device _d;

        public OfflineScanTests(Terminal2Device d) => _d = d;

        [Fact]
        public void OfflineScan_CheckedFromLocalStore_InfoModeToo_UploadedWhenServerIsBack()
        {
            // The port is kept so the restart in finally brings the server back at the address
            // this device was set up with.
            int port = _d.Server.Port;
            // With the server stopped before the script runs, the scans below have no server to
            // answer them.
            _d.Server.Stop();
            string offline;
            try
            {
                offline = _d.Scan("scan 3000000007\ntap Info mode\nscan 3000000008\nback\ntap Info mode\nwait 200");
            }
            finally
            {
                // In finally, so the server is running again for later tests on this device even
                // when the script throws.
                _d.Server.Start(port);
            }
            // The scan page must show the app as disconnected; otherwise the access result below
            // would not prove a check made from the local store.
            Assert.Contains("Disconnected", After(offline, "tap Scan tickets"));
            string local = After(offline, "scan 3000000007");
            Assert.Contains("Access to Hall", local);
            Assert.Contains("Door C, Row 2, Seat 5", local);
            // a ticket that is in no area yet
            string info = After(offline, "scan 3000000008");
            // The header names the scanned ticket, which shows the second scan landed in info mode
            // instead of being checked for entry.
            Assert.Contains("== InfoModeResultsView \"3000000008\" ==", info);
            Assert.Contains("The next scan would result in\n  Access\n", info);

            // back online, the app uploads the offline scan: the server knows the ticket is inside already
            string online = _d.Scan("scan 3000000007");
            Assert.Contains("  Connected\n", After(online, "tap Scan tickets"));
            Assert.Contains("already in target area", After(online, "scan 3000000007"));
        }
    }

    /// <summary>A phone that reads barcodes with its camera (<c>--camera</c>).</summary>
    [Collection(AppDevice.OneAtATime)]
    public class CameraTests : IClassFixture<CameraDevice>
    {
        private readonly CameraDevice _d;

        public CameraTests(CameraDevice d) => _d = d;

        [Fact]
        public void CameraReader_BarcodeReachesTheTicketCheck()
        {
            // With the camera option, the scan command goes through the camera reader; the access
            // result and holder name show that the same ticket check ran.
            string output = _d.Scan("scan 3000000002");
            string result = After(output, "scan 3000000002");
            Assert.Contains("Access to Hall", result);
            Assert.Contains("Omar Haas", result);
        }

        [Fact]
        public void Torch_TappedOnAndOff()
        {
            // Two taps on the torch icon: the echoed commands and the torch state between them
            // must alternate on, then off, in exactly this order.
            string output = _d.Scan("tap IMAGE_TORCH\ntap IMAGE_TORCH");
            Assert.Contains("(torch: on)\n> tap IMAGE_TORCH\n(torch: off)\n> tap IMAGE_TORCH", output);
        }
    }

    /// <summary>Terminal 3: its config switches the NFC reader and manual counting on and sets a settings PIN (4711).</summary>
    [Collection(AppDevice.OneAtATime)]
    public class Terminal3Tests : IClassFixture<Terminal3Device>
    {
        private readonly Terminal3Device _d;

        public Terminal3Tests(Terminal3Device d) => _d = d;

        [Fact]
        public void NfcTag_ItsIdIsChecked()
        {
            // The tag id goes through the same ticket check as a barcode and must grant access to
            // the same area.
            string output = _d.Scan("nfc 04A2246B123456\nwait 200");
            string result = After(output, "nfc 04A2246B123456");
            Assert.Contains("Access to Hall", result);
            Assert.Contains("Paul Stein", result);
        }

        [Fact]
        public void ManualCounting_PlusAndMinusChangeTheCount()
        {
            // Two increments and one decrement; the count before the first plus is taken as the
            // baseline, because the shared fixture may already hold a changed count from earlier
            // tests.
            string output = _d.Scan("tap +\ntap Counted\ntap +\ntap Counted\ntap -\nwait 300");
            // Only the screens before the first echoed plus command feed the baseline.
            int start = InArea(output.Substring(0, output.IndexOf("> tap +\n")));
            Assert.Equal(start + 1, InArea(After(output, "tap +")));
            // The 2 selects the screens after the second plus, so the expected counts run start+1,
            // start+2, then start+1 after the minus.
            Assert.Equal(start + 2, InArea(After(output, "tap +", 2)));
            Assert.Equal(start + 1, InArea(After(output, "tap -")));
        }

        /// <summary>How many are in the area, as the scan page's header shows it last: "(p%, in/total)".</summary>
        private static int InArea(string screens)
        {
            // Group 1 is the count inside; for a header "(40%, 12/30)" the last match yields 12,
            // and the percentage and total are ignored.
            var shown = System.Text.RegularExpressions.Regex.Matches(screens, @"\(\d+%, (\d+)/\d+\)");
            // Without any header the count cannot be read, so the test fails here instead of
            // throwing on the index below.
            Assert.NotEmpty(shown);
            return int.Parse(shown[shown.Count - 1].Groups[1].Value);
        }

        [Fact]
        public void Settings_BehindThePin_WrongPinRefused_ConfigurationSubpage_SettingKeptAfterRestart()
        {
            // Three Ok taps: after the wrong PIN, once more after the refusal, and after the right
            // PIN; each assertion below picks its screens by which Ok it follows.
            string output = _d.Scan("tap ICON_SETTINGS\ntap Energy saving\ntap Edit configuration\ntype 1 1111\ntap Ok\ntap Ok\ntype 1 4711\ntap Ok\nwait 300");
            Assert.Contains("switch \"Energy saving\": off", After(output, "tap ICON_SETTINGS"));
            Assert.Contains("switch \"Energy saving\": on", After(output, "tap Energy saving"));
            Assert.Contains("entry 1 \"Enter PIN\"", After(output, "tap Edit configuration"));
            string wrong = After(output, "tap Ok");
            Assert.Contains("Wrong PIN", wrong);
            // A refused PIN must not open the configuration page.
            Assert.DoesNotContain("ImagerLoginConfigView", wrong);
            string subpage = After(output, "tap Ok", 3);
            Assert.Contains("== ImagerLoginConfigView \"Settings\" ==", subpage);
            Assert.Contains("entry 4 \"Terminal\": 3", subpage);

            // A second run of the device: the switch starting on shows the setting survived the
            // restart, and toggling it back off leaves it as the first run found it.
            output = _d.Scan("tap ICON_SETTINGS\ntap Energy saving\nwait 200");
            Assert.Contains("switch \"Energy saving\": on", After(output, "tap ICON_SETTINGS"));
            Assert.Contains("switch \"Energy saving\": off", After(output, "tap Energy saving"));
        }
    }

    /// <summary>The server offers an update (a package beside its data file) at login.</summary>
    [Collection(AppDevice.OneAtATime)]
    public class UpdateTests : IClassFixture<AppDevice>
    {
        private readonly AppDevice _d;

        public UpdateTests(AppDevice d)
        {
            // xUnit builds the class once per test, so the package file and the server's update
            // offer are set up again before each test.
            _d = d;
            Directory.CreateDirectory(Path.Combine(_d.Dir, "update"));
            // The package lies in an update folder under the device directory, and the offer's
            // File path is relative to that directory.
            File.WriteAllBytes(Path.Combine(_d.Dir, "update", "1.1_2.apk"), new byte[] { 0x50, 0x4B, 3, 4, 1, 2, 3 });
            _d.Server.State.Data.ClientUpdate = new ClientUpdateData { Version = 2000000, File = "update/1.1_2.apk" };
        }

        [Fact]
        public void UpdateOffered_Install_DownloadHandedToTheInstaller()
        {
            // --fresh starts from a clean app; the last script line names the install intent that
            // the assertions below expect the app to start.
            string output = _d.Run(FirstStart + _d.LoginForm() + "tap Install\n@until act=android.intent.action.INSTALL_PACKAGE", "--fresh");
            Assert.Contains("A new version of the app is available. Install it now?", After(output, "tap Yes"));
            string install = output.Substring(output.IndexOf("> tap Install\n")); // the download runs on while the user waits
            Assert.Contains("(the app starts another app: Intent { act=android.intent.action.INSTALL_PACKAGE", install);
            Assert.Contains("1.1_2.apk typ=application/vnd.android.package-archive", install);
            Assert.Contains("== DownloadUpdateView ==", install);
            // The download view must reach 100 percent, showing the whole package was transferred.
            Assert.Contains("progress: 100 %", install);
        }

        [Fact]
        public void UpdateDeclined_ScanPageShowsTheUpdateReminder_Closed()
        {
            // the reminder comes with the server's next answer: closing it waits for it, as a user would
            string output = _d.Run(FirstStart + _d.LoginForm(terminal: 2) + "tap Cancel\ntap Scan tickets\ntap ICON_CLOSE\nwait 200", "--fresh", "reminder");
            string scanPage = After(output, "tap Scan tickets");
            Assert.Contains("== ScanView ==", scanPage);
            Assert.Contains("Update available\n  Please restart the app.", scanPage);
            // Only the screens after the close are checked: the reminder text must not come back.
            Assert.DoesNotContain("Update available", After(output, "tap ICON_CLOSE"));
        }
    }
}
