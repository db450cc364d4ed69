/*
 * Starts the app with --fresh on a device name of its own per run and checks the first-start pages
 * and the two ways to log in. The config barcode is built with the ConfigBarcode type and passed
 * as unsigned JSON in a scan command, while the manual form fills each field by its label. Runs
 * that reuse a device name without --fresh test what the app keeps between starts.
 */
using System;
using lantavel.selnozo.access.TransObjects;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using WifiAuth = lantavel.selnozo.access.TransObjects.ConfigBarcode.eWIFIAuthType;
using CodeVersion = lantavel.selnozo.access.TransObjects.ConfigBarcode.eVersion;
using Xunit;
using static CSTests.AppDevice;

namespace CSTests
{
    /// <summary>
    /// A fresh install's start and the two ways to log in (config barcode, manual form), each on a device of its own
    /// against one server stand-in.
    /// </summary>
    [Collection(AppDevice.OneAtATime)]
    public class StartAndLoginTests : IClassFixture<AppDevice>
    {
        private readonly AppDevice _d;

        public StartAndLoginTests(AppDevice d) => _d = d;

        [Fact]
        public void FirstStart_PermissionsTutorialLoginPage_SecondStartGoesPastThem()
        {
            string first = _d.Run(FirstStart + "wait 200", "--fresh", "first");
            Assert.Contains("== PermissionsView ==", first);
            Assert.Contains("-- dialog: Allow UnifiedApp to access photos, media, and files on your device?", After(first, "tap Grant permissions"));
            Assert.Contains("Press the scan button of the device to scan a ticket.", After(first, "tap Allow"));
            Assert.Contains("entry 1 \"Server address\"", After(first, "tap Start"));

            // Same device name, no --fresh: the permissions and tutorial pages must not return,
            // and the app goes straight to the login form.
            string second = _d.Run("wait 200", "", "first");
            Assert.DoesNotContain("PermissionsView", second);
            Assert.DoesNotContain("TutorialView", second);
            Assert.Contains("entry 1 \"Server address\"", second);
        }

        /// <summary>
        /// Builds a code for user gate on terminal 1 against the test server's address. When an end
        /// of validity is given, UTCDateToJavaTimestamp converts it before serialization; when it
        /// is null, BarcodeValidUntil stays as the constructor set it.
        /// </summary>
        private string ConfigBarcode(DateTime? barcodeValidUntil = null)
        {
            var code = new ConfigBarcode("gate", "secret", 1, _d.Url);
            if (barcodeValidUntil.HasValue) code.BarcodeValidUntil = lantavel.selnozo.access.TransObjects.ConfigBarcode.UTCDateToJavaTimestamp(barcodeValidUntil.Value);
            return code.GetUnsignedJson(true);
        }

        [Fact]
        public void LoginByConfigBarcode_SyncsEvents_ExpiredCodeShowsErrorPage()
        {
            string output = _d.Run(FirstStart + "scan " + ConfigBarcode() + "\ntap Yes\n" + SyncDone, "--fresh", "barcode");
            Assert.Contains("-- dialog: Save the login data?", output);
            Assert.Contains("2 events synchronized", After(output, "tap Yes"));

            // A validity end one hour in the past makes the code expired, so the error page must
            // appear without the save dialog.
            output = _d.Run(FirstStart + "scan " + ConfigBarcode(DateTime.UtcNow.AddHours(-1)) + "\nwait 300", "--fresh", "expired");
            Assert.Contains("== ErrorView ==", output);
            Assert.Contains("The configuration code has expired", output);
            Assert.DoesNotContain("Save the login data?", output);
        }

        [Fact]
        public void LoginByConfigBarcodeWithWifi_JoinsTheNetwork_LogsOnOnce()
        {
            // A version C2 code that also carries Wi-Fi data: network GateNet, an empty password
            // and auth type nopass, with the run started on --wifi GateNet.
            var code = new lantavel.selnozo.access.TransObjects.ConfigBarcode(CodeVersion.C2, "gate", "secret", 2, _d.Url, CryptoService.Sha25,
                "GateNet", "", WifiAuth.nopass, false);
            string output = _d.Run(FirstStart + "scan " + code.GetUnsignedJson(true) + "\ntap Yes\n" + SyncDone, "--fresh --wifi GateNet", "wifi");
            Assert.Contains("(network: connected to Wifi GateNet)", output);
            // Exactly one save dialog shows that joining the network led to a single logon.
            Assert.Single(System.Text.RegularExpressions.Regex.Matches(output, "Save the login data\\?"));
            Assert.Contains("2 events synchronized", After(output, "tap Yes"));

            // A plain Wi-Fi code scanned again on the same page tries the logon again.
            output = _d.Run(FirstStart + "scan WIFI:S:GateNet;T:nopass;P:;;\ntap OK\nscan WIFI:S:GateNet;T:nopass;P:;;\ntap OK", "--fresh --wifi GateNet", "wifi2");
            Assert.Contains("Please enter the user name", After(output, "scan WIFI:S:GateNet;T:nopass;P:;;", 2));
        }

        [Fact]
        public void LoginByManualForm_EmptyFieldRefused_WrongPasswordShowsErrorPage()
        {
            // The password is missing on the first Login, so the app asks for it and shows no save
            // dialog. After OK a wrong password is typed, the second Login reaches the save
            // dialog, and Yes starts the logon the server refuses.
            string output = _d.Run(FirstStart + $"type \"Server address\" {_d.Url}\ntype Username gate\ntype Terminal 1\ntap Login\nwait 300\n"
                + "tap OK\n" + "type password wrong\ntap Login\ntap Yes\nwait 300", "--fresh", "manual");
            Assert.Contains("Please enter the password", After(output, "tap Login"));
            Assert.DoesNotContain("Save the login data?", After(output, "tap Login"));
            Assert.Contains("-- dialog: Save the login data?", After(output, "tap Login", 2));
            string error = After(output, "tap Yes");
            Assert.Contains("== ErrorView ==", error);
            Assert.Contains("Username or password incorrect", error);
        }
    }
}
