using Xunit;
using static CSTests.AppDevice;

namespace CSTests
{
    /// <summary>The sync page and the scan page's checks on a device logged in once (a Zebra device: its scanner reads).</summary>
    public class ScanTests : IClassFixture<LoggedInDevice>
    {
        private readonly LoggedInDevice _d;

        public ScanTests(LoggedInDevice d) => _d = d;

        [Fact]
        public void Sync_EventsSynchronized_EventList_OnToScanPage()
        {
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
        public void SharedMedium_ConfirmCommits_CancelCommitsNothing()
        {
            string output = _d.Scan("scan 3000000005\ntap Cancel\nscan 3000000003\ntap Confirm\nscan 3000000005");
            string choice = After(output, "scan 3000000005");
            Assert.Contains("Select tickets", choice);
            Assert.Contains("Eva Kurz", choice);
            Assert.Contains("Tom Kurz", choice);
            Assert.DoesNotContain("Access to", After(output, "tap Cancel"));
            Assert.Contains("Access to Hall", After(output, "tap Confirm"));
            Assert.Contains("Eva Kurz", After(output, "scan 3000000005", 2));
        }

        [Fact]
        public void BackKey_AsksToQuit_NoStays_YesQuits()
        {
            string output = _d.Scan("back\ntap No\nback\ntap Yes");
            Assert.Contains("Do you really want to quit?", After(output, "back"));
            Assert.DoesNotContain("(the app exited)", After(output, "tap No"));
            Assert.Contains("(the app exited)", After(output, "tap Yes"));
        }
    }

    /// <summary>The scan page's modes (check-out, area change, info mode), which the app keeps: a device of their own, on a
    /// terminal without double-scan trap.</summary>
    public class ScanModeTests : IClassFixture<Terminal2Device>
    {
        private readonly Terminal2Device _d;

        public ScanModeTests(Terminal2Device d) => _d = d;

        [Fact]
        public void CheckOut_TicketLeavesTheArea()
        {
            string output = _d.Scan("scan 3000000007\ntap Check-out\nscan 3000000007\ntap Check-in\nwait 200");
            Assert.Contains("Access to Hall", After(output, "scan 3000000007"));
            Assert.Contains("Check-out active", After(output, "tap Check-out"));
            Assert.Contains("Exit from Hall", After(output, "scan 3000000007", 2));
            Assert.DoesNotContain("Check-out active", After(output, "tap Check-in"));
        }

        [Fact]
        public void InfoMode_ShowsTheTicketsInfoPages()
        {
            string output = _d.Scan("tap Info mode\nscan 3000000002\nwait 500\nback\ntap Info mode\nwait 200");
            Assert.Contains("Info mode active", After(output, "tap Info mode"));
            string info = After(output, "scan 3000000002");
            Assert.Contains("Omar Haas", info);
            Assert.DoesNotContain("Info mode active", After(output, "tap Info mode", 2));
        }
    }
}
