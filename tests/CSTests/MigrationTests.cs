using System.Collections.Generic;
using System.IO;
using System.Text.Json;
using lantavel.selnozo.access.TransObjects;
using Xunit;
using static CSTests.AppDevice;

namespace CSTests
{
    /// <summary>An update over an old installation: the app takes over the old app's configuration from its preferences.</summary>
    [Collection(AppDevice.OneAtATime)]
    public class MigrationTests : IClassFixture<AppDevice>
    {
        private const long OldClientKey = 987654321;
        private readonly AppDevice _d;

        public MigrationTests(AppDevice d) => _d = d;

        [Fact]
        public void OldInstallationsConfig_Migrated_ClientKeyKept()
        {
            // the old app's preferences on the device; the server knows the device by its client key on terminal 1
            string app = Path.Combine(_d.DeviceDirOf("old"), "data", "SELNOZO.Access.mobileclient");
            Directory.CreateDirectory(Path.Combine(app, "shared_prefs"));
            string config = JsonSerializer.Serialize(new Dictionary<string, string>
            {
                ["Url"] = _d.Url, ["Username"] = "gate", ["Password"] = Util.eP("secret"), ["Terminal"] = "1",
            });
            File.WriteAllText(Path.Combine(app, "shared_prefs", "SELNOZO.Access.mobileclient.xamarinessentials.json"), JsonSerializer.Serialize(
                new Dictionary<string, string> { ["CURRENT_CONFIGURATION"] = config, ["CLIENT_KEY"] = OldClientKey.ToString(), ["ONBOARDING_ALREADY_SHOWN"] = "true" }));
            lock (_d.Server.State.Lock) _d.Server.State.Sessions[1] = OldClientKey;

            string output = _d.Run("tap Grant permissions\ntap Allow\n" + SyncDone, "", "old");
            string start = After(output, "tap Allow");
            Assert.DoesNotContain("TutorialView", start);
            Assert.DoesNotContain("in use on another device", start);
            Assert.Contains("2 events synchronized", start);
        }
    }
}
