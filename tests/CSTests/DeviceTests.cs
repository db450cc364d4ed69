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
}
