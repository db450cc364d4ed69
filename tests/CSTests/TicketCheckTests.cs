/*
 * Scans tickets from the test data whose access needs one more step and checks the prompt, the
 * checked value and the access text after Accept. Green passes come from
 * HealthCheckTests.EUTestPass, signed with the ECDSA key imported from PassKey under key id
 * apptest1. The test time given to each pass decides whether it is valid.
 */
using System;
using System.Security.Cryptography;
using Xunit;
using static CSTests.AppDevice;

namespace CSTests
{
    /// <summary>The further checks a ticket of the test data asks for when scanned: discount confirmation, green pass,
    /// personalization.</summary>
    [Collection(AppDevice.OneAtATime)]
    public class TicketCheckTests : IClassFixture<LoggedInDevice>
    {
        /// <summary>The private half of the green pass key in data/app.json (keyId "apptest1").</summary>
        private const string PassKey = "MIGHAgEAMBMGByqGSM49AgEGCCqGSM49AwEHBG0wawIBAQQgI3tzCHbIYyysMPkyXbhSi3C4nbatzWZqbaN++T4nfMGhRANCAARYEw3ApnVwvOQ3C4sKMl2a3olLw2gyE8dpc9sLm1yOaWX91eWbqNB+ovMo+AFPq1rUWSLO2nYPS+kaJNZut9HK";

        private readonly LoggedInDevice _d;

        public TicketCheckTests(LoggedInDevice d) => _d = d;

        [Fact]
        public void TicketChecks_DiscountConfirmed_GreenPassChecked_PersonalizationChecked()
        {
            // The PKCS#8 bytes are loaded into a new ECDsa instance, and the count of bytes read
            // is discarded.
            var key = ECDsa.Create();
            key.ImportPkcs8PrivateKey(Convert.FromBase64String(PassKey), out _);
            // A test taken three hours before now must be shown as VALID.
            string pass = HealthCheckTests.EUTestPass(key, "apptest1", DateTime.UtcNow.AddHours(-3));
            // Field bc names 3000000012, the ticket scanned just before this code, and fields n
            // and sn come back as the shown first and last name.
            string personalization = "{\"vid\":\"V-17\",\"n\":\"Jo\",\"sn\":\"Weber\",\"bc\":\"3000000012\"}";
            // Each of the three tickets ends with its own Accept, so the access results are read
            // after the first, second and third tap on Accept.
            string output = _d.Scan($"scan 3000000010\ntap Accept\nscan 3000000011\nscan {pass}\ntap Accept\n"
                + $"scan 3000000012\nscan {personalization}\ntap Accept\nwait 200");

            string discount = After(output, "scan 3000000010");
            Assert.Contains("Please confirm Ticket type:  Reduced, ID check", discount);
            Assert.DoesNotContain("Access to Hall", discount);
            Assert.Contains("Access to Hall\n  Reduced, ID check", After(output, "tap Accept"));

            Assert.Contains("Please scan the proof of health", After(output, "scan 3000000011"));
            string checkedPass = After(output, "scan " + pass);
            Assert.Contains("Name: Max Muster", checkedPass);
            Assert.Contains("VALID", checkedPass);
            Assert.Contains("Access to Hall\n  Adult, green pass", After(output, "tap Accept", 2));

            Assert.Contains("Please scan the personalization code", After(output, "scan 3000000012"));
            Assert.Contains("Jo\n  Weber", After(output, "scan " + personalization));
            Assert.Contains("Access to Hall\n  Adult, personalized", After(output, "tap Accept", 3));
        }

        [Fact]
        public void GreenPass_TestTooOld_ShownAsFailureWithoutAccept()
        {
            var key = ECDsa.Create();
            key.ImportPkcs8PrivateKey(Convert.FromBase64String(PassKey), out _);
            // A test taken eighty hours ago must fail the criteria and offer no Accept button, so
            // the script leaves the result with Cancel.
            string pass = HealthCheckTests.EUTestPass(key, "apptest1", DateTime.UtcNow.AddHours(-80));
            string output = _d.Scan($"scan 3000000013\nscan {pass}\ntap Cancel");
            string checkedPass = After(output, "scan " + pass);
            Assert.Contains("DOES NOT MATCH CRITERIA", checkedPass);
            Assert.DoesNotContain("[Accept]", checkedPass);
        }
    }
}
