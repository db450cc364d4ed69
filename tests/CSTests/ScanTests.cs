/*
 * Drives the scan page through scripted commands such as tap, scan, back, type, drag and swipe,
 * then checks the screen text each command leaves behind. ScanTests works on one device that is
 * logged in once. ScanModeTests uses a device of its own, because the app keeps the check-out,
 * area change and info modes. Both classes are in the one-at-a-time collection, so xUnit never
 * runs them in parallel with the other device tests. Most assertions select the output that
 * follows a given command, using the command's text and, where the command repeats, its occurrence
 * number.
 */
using Xunit;
using static CSTests.AppDevice;

namespace CSTests
{
    /// <summary>The sync page and the scan page's checks on a device logged in once (a Zebra device: its scanner reads).</summary>
    [Collection(AppDevice.OneAtATime)]
    public class ScanTests : IClassFixture<LoggedInDevice>
    {
        /// <summary>
        /// xUnit builds the fixture once for the class and hands the same instance to each test
        /// instance, so every fact of this class works on the same logged-in device.
        /// </summary>
        private readonly LoggedInDevice _d;

        public ScanTests(LoggedInDevice d) => _d = d;

        [Fact]
        public void Sync_EventsSynchronized_EventList_OnToScanPage()
        {
            // The event list is opened and closed before moving to the scan page, so the event
            // names are looked for only after its tap and the ScanView header only after the tap
            // on Scan tickets.
            string output = _d.Run("tap Show event list\nwait 200\ntap Close\ntap Scan tickets\nwait 200");
            Assert.Contains("2 events synchronized", output);
            string list = After(output, "tap Show event list");
            Assert.Contains("Spring Gala", list);
            Assert.Contains("Autumn Fair", list);
            Assert.Contains("== ScanView ==", After(output, "tap Scan tickets"));
        }

        [Fact]
        public void OnlineScan_OkWithTicketDetails_DoubleScan_UnknownBarcode()
        {
            // Barcode 3000000001 is scanned twice. The first scan must grant access with seat and
            // holder, the second must be reported as scanned twice and still name the holder, and
            // 3999999999 covers a code the server does not know.
            string output = _d.Scan("scan 3000000001\nscan 3000000002\nscan 3000000001\nscan 3999999999");
            string ok = After(output, "scan 3000000001");
            Assert.Contains("Access to Hall", ok);
            Assert.Contains("Door B, Row 4, Seat 11", ok);
            Assert.Contains("Lena Vogel", ok);
            string twice = After(output, "scan 3000000001", 2);
            Assert.Contains("Scanned twice", twice);
            Assert.Contains("Lena Vogel", twice);
            Assert.Contains("Unknown barcode", After(output, "scan 3999999999"));
        }

        [Fact]
        public void SharedMedium_ChosenTicketsCommitted_CancelCommitsNothing()
        {
            // Scanning 3000000005 opens the choice of its two tickets, both checked. 3000000002,
            // scanned while that choice is open, must not be checked, and Cancel must grant no
            // access. The choice for 3000000003 then shows Jan Roth unchecked after his tap, so
            // Confirm commits one person. The last scan of 3000000005 opens the cancelled choice
            // again.
            string output = _d.Scan("scan 3000000005\nscan 3000000002\ntap Cancel\nscan 3000000003\ntap Jan Roth || PL 4 (Child)\ntap Confirm\nscan 3000000005");
            string choice = After(output, "scan 3000000005");
            Assert.Contains("Select tickets", choice);
            Assert.Contains("[x] Eva Kurz", choice);
            Assert.Contains("[x] Tom Kurz", choice);
            // no other ticket is checked while the choice is open
            Assert.DoesNotContain("Omar Haas", After(output, "scan 3000000002"));
            Assert.DoesNotContain("Access to", After(output, "tap Cancel"));
            Assert.Contains("[ ] Jan Roth", After(output, "tap Jan Roth || PL 4 (Child)"));
            string committed = After(output, "tap Confirm");
            Assert.Contains("Access to Hall", committed);
            Assert.Contains("1 person(s) committed", committed);
            // the cancelled medium's tickets are still to be had, both of them
            string again = After(output, "scan 3000000005", 2);
            Assert.Contains("[x] Eva Kurz", again);
            Assert.Contains("[x] Tom Kurz", again);
        }

        [Fact]
        public void ConnectionInfo_ExplainsTheStatusIcons()
        {
            // Tapping the status text Connected opens the explanation of the status icons.
            string output = _d.Scan("tap Connected\nwait 200");
            Assert.Contains("The cloud icon shows the connection to the server", After(output, "tap Connected"));
        }

        [Fact]
        public void BackKey_AsksToQuit_NoStays_YesQuits()
        {
            // Each answer follows its own back press: after No the exit marker must not appear,
            // and after the final Yes it must.
            string output = _d.Scan("back\ntap No\nback\ntap Yes");
            Assert.Contains("Do you really want to quit?", After(output, "back"));
            Assert.DoesNotContain("(the app exited)", After(output, "tap No"));
            Assert.Contains("(the app exited)", After(output, "tap Yes"));
        }
    }

    /// <summary>The scan page's modes (check-out, area change, info mode), which the app keeps: a device of their own, on a
    /// terminal without double-scan trap.</summary>
    [Collection(AppDevice.OneAtATime)]
    public class ScanModeTests : IClassFixture<Terminal2Device>
    {
        private readonly Terminal2Device _d;

        public ScanModeTests(Terminal2Device d) => _d = d;

        [Fact]
        public void CheckOut_TicketLeavesTheArea_AreaChange_ScansIntoTheNewArea()
        {
            // 3000000007 enters, is scanned again in check-out mode to exit, and Check-in ends the
            // mode. For 3000000001, Lena Vogel is tapped and the area change dialog picks Balcony,
            // so the next scan of that ticket enters Balcony; Foyer is then picked the same way.
            // The last two dialog rounds cancel, once without a pick and once after picking
            // Balcony, and each is followed by a round that only confirms, which shows the pair
            // kept.
            string output = _d.Scan("scan 3000000007\ntap Check-out\nscan 3000000007\ntap Check-in\n"
                + "scan 3000000001\ntap Lena Vogel\ntap ICON_CHANGE\ntap Balcony\ntap Confirm\nscan 3000000001\n"
                + "tap Lena Vogel\ntap ICON_CHANGE\ntap Foyer\ntap Confirm\n"
                + "tap ICON_CHANGE\ntap Cancel\ntap ICON_CHANGE\ntap Confirm\ntap ICON_CHANGE\ntap Balcony\ntap Cancel\ntap ICON_CHANGE\ntap Confirm\nwait 200");
            Assert.Contains("Access to Hall", After(output, "scan 3000000007"));
            Assert.Contains("Check-out active", After(output, "tap Check-out"));
            Assert.Contains("Exit from Hall", After(output, "scan 3000000007", 2));
            Assert.DoesNotContain("Check-out active", After(output, "tap Check-in"));

            Assert.Contains("Access to Hall", After(output, "scan 3000000001"));
            // The first ICON_CHANGE tap opens the dialog listing the areas to choose from.
            string dialog = After(output, "tap ICON_CHANGE");
            Assert.Contains("Select area change", dialog);
            Assert.Contains("Balcony", dialog);
            Assert.Contains("Hall\n  Balcony\n", After(output, "tap Confirm"));
            Assert.Contains("Access to Balcony", After(output, "scan 3000000001", 2));
            Assert.Contains("Foyer\n  Hall\n", After(output, "tap Confirm", 2));
            // cancelling keeps the area change confirmed last, whether or not another was picked
            Assert.Contains("Foyer\n  Hall\n", After(output, "tap Confirm", 3));
            Assert.Contains("Foyer\n  Hall\n", After(output, "tap Confirm", 4));
        }

        [Fact]
        public void HidEntry_EmptyEntryRefused_TypedBarcodeChecked()
        {
            // The entry is opened, and the first Enter follows "type 1" with no text, so it tests
            // an empty entry. The second types 3000000002 into entry 1, and the second tap on
            // ICON_HID_SCAN must close the entry.
            string output = _d.Scan("tap ICON_HID_SCAN\ntype 1\nenter\nwait 300\ntype 1 3000000002\nenter\ntap ICON_HID_SCAN\nwait 200");
            Assert.Contains("entry 1 ", After(output, "tap ICON_HID_SCAN"));
            // An empty entry must produce neither an access result nor an unknown-barcode message.
            string empty = After(output, "enter");
            Assert.DoesNotContain("Access", empty);
            Assert.DoesNotContain("Unknown barcode", empty);
            string typed = After(output, "enter", 2);
            Assert.Contains("Access to Hall", typed);
            Assert.Contains("Omar Haas", typed);
            Assert.DoesNotContain("entry 1 ", After(output, "tap ICON_HID_SCAN", 2));
        }

        [Fact]
        public void SoftScanButton_ShownFromSettings_Moved_Pressed()
        {
            // Move scan button shows the soft scan button at 0,0 in moving mode, and the drag by
            // 100,-200 must place it there. The press itself is checked in the device's logcat
            // file, not in the screen output.
            string output = _d.Scan("tap ICON_SETTINGS\ntap Move scan button\ndrag SOFT_SCAN_BUTTON 100 -200\ntap SOFT_SCAN_BUTTON\nwait 300");
            Assert.Contains("[SOFT_SCAN_BUTTON] at 0,0 (moving on)", After(output, "tap Move scan button"));
            Assert.Contains("[SOFT_SCAN_BUTTON] at 100,-200", After(output, "drag SOFT_SCAN_BUTTON 100 -200"));
            Assert.Contains("ZebraScanner.StartSoftRead", System.IO.File.ReadAllText(System.IO.Path.Combine(_d.DeviceDir, "logcat.txt")));
        }

        [Fact]
        public void InfoMode_ShowsTheTicketsInfo_NotCheckedIn()
        {
            // Info mode is switched on, 3000000008 opens its info page and back returns to
            // ScanView. 3000000005 shows one ticket per page, swipe left reaches the second, and
            // the second tap on Info mode switches the mode off.
            string output = _d.Scan("tap Info mode\nscan 3000000008\nback\nscan 3000000005\nswipe left\nback\ntap Info mode\nwait 200");
            Assert.Contains("Info mode active", After(output, "tap Info mode"));
            string info = After(output, "scan 3000000008");
            Assert.Contains("== InfoModeResultsView \"3000000008\" ==", info);
            Assert.Contains("The next scan would result in\n  Access\n", info);
            Assert.Contains("Spring Gala", info);
            Assert.Contains("Rosa Lind", info);
            Assert.Contains("Door A, Row 9, Seat 3", info);
            // The info scan shows what the next scan would yield while no scan is recorded, so the
            // ticket was not checked in.
            Assert.Contains("No scans yet", info);
            Assert.Contains("== ScanView ==", After(output, "back"));
            // a shared medium's tickets, a page each
            Assert.Contains("Eva Kurz", After(output, "scan 3000000005"));
            Assert.DoesNotContain("Tom Kurz", After(output, "scan 3000000005"));
            Assert.Contains("Tom Kurz", After(output, "swipe left"));
            Assert.DoesNotContain("Info mode active", After(output, "tap Info mode", 2));
        }
    }
}
