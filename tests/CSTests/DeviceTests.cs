using Xunit;
using static CSTests.AppDevice;

namespace CSTests
{
    /// <summary>Scans while the server is away: checked from the local store, uploaded once it is back.</summary>
    public class OfflineScanTests : IClassFixture<Terminal2Device>
    {
        private readonly Terminal2Device _d;

        public OfflineScanTests(Terminal2Device d) => _d = d;

        [Fact]
        public void OfflineScan_CheckedFromLocalStore_UploadedWhenServerIsBack()
        {
            int port = _d.Server.Port;
            _d.Server.Stop();
            string offline;
            try
            {
                offline = _d.Scan("scan 3000000007\nwait 200");
            }
            finally
            {
                _d.Server.Start(port);
            }
            Assert.Contains("Disconnected", After(offline, "tap Scan tickets"));
            string local = After(offline, "scan 3000000007");
            Assert.Contains("Access to Hall", local);
            Assert.Contains("Door C, Row 2, Seat 5", local);

            // back online, the app uploads the offline scan: the server knows the ticket is inside already
            string online = _d.Scan("wait 2000\nscan 3000000007");
            Assert.Contains("Connected", After(online, "tap Scan tickets"));
            Assert.Contains("already in target area", After(online, "scan 3000000007"));
        }
    }

    /// <summary>A phone that reads barcodes with its camera (<c>--camera</c>).</summary>
    public class CameraTests : IClassFixture<CameraDevice>
    {
        private readonly CameraDevice _d;

        public CameraTests(CameraDevice d) => _d = d;

        [Fact]
        public void CameraReader_BarcodeReachesTheTicketCheck()
        {
            string output = _d.Scan("scan 3000000002");
            string result = After(output, "scan 3000000002");
            Assert.Contains("Access to Hall", result);
            Assert.Contains("Omar Haas", result);
        }
    }

    /// <summary>Terminal 3: its config switches the NFC reader on and sets a settings PIN (4711).</summary>
    public class Terminal3Tests : IClassFixture<Terminal3Device>
    {
        private readonly Terminal3Device _d;

        public Terminal3Tests(Terminal3Device d) => _d = d;

        [Fact]
        public void NfcTag_ItsIdIsChecked()
        {
            string output = _d.Scan("nfc 04A2246B123456\nwait 200");
            string result = After(output, "nfc 04A2246B123456");
            Assert.Contains("Access to Hall", result);
            Assert.Contains("Paul Stein", result);
        }

        [Fact]
        public void Settings_BehindThePin_WrongPinRefused_ConfigurationSubpage()
        {
            string output = _d.Scan("tap ICON_SETTINGS\ntap Edit configuration\ntype 1 1111\ntap Ok\ntap Ok\ntype 1 4711\ntap Ok\nwait 300");
            Assert.Contains("== SettingsView \"Settings\" ==", After(output, "tap ICON_SETTINGS"));
            Assert.Contains("entry 1 \"Enter PIN\"", After(output, "tap Edit configuration"));
            string wrong = After(output, "tap Ok");
            Assert.Contains("Wrong PIN", wrong);
            Assert.DoesNotContain("ImagerLoginConfigView", wrong);
            string subpage = After(output, "tap Ok", 3);
            Assert.Contains("== ImagerLoginConfigView \"Settings\" ==", subpage);
            Assert.Contains("entry 4 \"Terminal\": 3", subpage);
        }
    }
}
