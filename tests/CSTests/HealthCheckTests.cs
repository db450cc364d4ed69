/*
 * Builds health passes in the formats the parser reads (an EU certificate, a CH light certificate
 * and a BaerCode pass) by writing their CBOR with CborWriter, signing them with keys made in the
 * test and encoding them as each format requires, then parses and checks them through
 * GreenPassHelper. Every key made here goes into one static provider under its issuer and key id,
 * and each test registers its own key ids. Check results are measured against one set of rules
 * built by Details. Two more tests run the key fetchers against HTTP servers on loopback ports,
 * serving paged key lists or a signed key bundle.
 */
using System;
using System.Collections.Generic;
using System.Formats.Cbor;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using lantavel.selnozo.access.TransObjects.HealthCheck;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// Health passes made and signed here with own keys, parsed and checked through GreenPassHelper.
    /// GreenPassHelper keeps the first key provider for good, so all tests share one provider.
    /// </summary>
    public class HealthCheckTests
    {
        /// <summary>
        /// Entries are only added or replaced, never removed, so keys from earlier tests stay
        /// registered for later ones.
        /// </summary>
        private static readonly KeyProvider Keys = new KeyProvider();
        /// <summary>
        /// UTC midnight of the same birth date that Person writes as text and BaerCodePass writes
        /// as Unix seconds, so both formats must parse to this value.
        /// </summary>
        private static readonly DateTime Dob = new DateTime(1980, 5, 17, 0, 0, 0, DateTimeKind.Utc);
        private const eGreenPassSettings AllIssuers = eGreenPassSettings.AcknowledgeAllIssuers;

        [Fact]
        public void EUTest_SignedWithOwnKey_IsValid()
        {
            // Sampled two hours ago, well inside the 72-hour PCR age that Details allows.
            GreenPassData data = ParsedEUTest("eu-valid", DateTime.UtcNow.AddHours(-2));

            Assert.Equal(eGreenPassIssuer.EUDGC, data.Issuer);
            Assert.Equal(eGreenPassTypeOfProof.PCR_Test, data.TypeOfProof);
            Assert.Equal("Muster", data.LastName);
            Assert.Equal(Dob, data.DateOfBirth);
            Assert.True(data.SignedProof);
            Assert.Equal(eGreenPassCheckResult.valid, GreenPassHelper.CheckGreenPass(data, AllIssuers, Details(), 1000).BaseResult);
        }

        [Fact]
        public void EUTest_CheckedWithAnotherKey_IsPublicKeyError()
        {
            // The pass is signed with one fresh key while the provider gets a different fresh key
            // under the same kid, so the lookup succeeds but the signature does not verify.
            string bc = EUTestPass(ECDsa.Create(ECCurve.NamedCurves.nistP256), "eu-other", DateTime.UtcNow.AddHours(-2));
            Keys.Set(eGreenPassIssuer.EUDGC, "eu-other", ECDsa.Create(ECCurve.NamedCurves.nistP256));

            GreenPassData data = GreenPassHelper.ParseGreenPass(bc, Keys);

            Assert.False(data.SignedProof);
            Assert.Equal(eGreenPassCheckResult.publicKeyError, GreenPassHelper.CheckGreenPass(data, AllIssuers, Details(), 1000).BaseResult);
        }

        [Fact]
        public void EUTest_OlderThanAllowed_IsExpired()
        {
            // 80 hours exceeds the 72-hour PCR age set in Details, so the check fails on age.
            GreenPassData data = ParsedEUTest("eu-old", DateTime.UtcNow.AddHours(-80));

            Assert.Equal(eGreenPassCheckResult.expired, GreenPassHelper.CheckGreenPass(data, AllIssuers, Details(), 1000).BaseResult);
        }

        [Fact]
        public void CHLight_SignedWithOwnKey_IsValid()
        {
            var key = ECDsa.Create(ECCurve.NamedCurves.nistP256);
            // CWT claims: 1 issuer, 4 expiry a day ahead, 6 issued an hour ago, and -250 holding
            // the light certificate; Person with 2 entries closes its own map, so only the -250
            // map and the claim map are ended afterwards.
            byte[] cwt = Cbor(w =>
            {
                w.WriteStartMap(4);
                w.WriteInt32(1); w.WriteTextString("CH");
                w.WriteInt32(4); w.WriteInt64(DateTimeOffset.UtcNow.AddDays(1).ToUnixTimeSeconds());
                w.WriteInt32(6); w.WriteInt64(DateTimeOffset.UtcNow.AddHours(-1).ToUnixTimeSeconds());
                w.WriteInt32(-250); w.WriteStartMap(1); w.WriteInt32(1); Person(w, 2); w.WriteEndMap();
                w.WriteEndMap();
            });
            // The LT1: prefix marks the light format; the key is registered under the CHLight
            // issuer, so an EUDGC entry with the same kid would not match.
            string bc = "LT1:" + Sign1(key, "ch-light", cwt);
            Keys.Set(eGreenPassIssuer.CHLight, "ch-light", key);

            GreenPassData data = GreenPassHelper.ParseGreenPass(bc, Keys);

            Assert.Equal(eGreenPassIssuer.CHLight, data.Issuer);
            Assert.Equal("Max", data.FirstName);
            Assert.True(data.SignedProof);
            Assert.Equal(eGreenPassCheckResult.valid, GreenPassHelper.CheckGreenPass(data, AllIssuers, Details(), 1000).BaseResult);
        }

        [Fact]
        public void BaerCode_PcrTest_IsValid()
        {
            // A single proof, procedure 2, dated three hours ago; being also the newest, it makes
            // the trailing flag BaerCodePass writes false.
            string bc = BaerCodePass("baer-pcr", (2, DateTime.UtcNow.AddHours(-3)));

            GreenPassData data = GreenPassHelper.ParseGreenPass(bc, Keys);

            Assert.Equal(eGreenPassIssuer.BaerCode, data.Issuer);
            Assert.Equal(eGreenPassTypeOfProof.PCR_Test, data.TypeOfProof);
            Assert.Equal("Muster", data.LastName);
            Assert.True(data.SignedProof);
            Assert.Equal(eGreenPassCheckResult.valid, GreenPassHelper.CheckGreenPass(data, AllIssuers, Details(), 1000).BaseResult);
        }

        /// <summary>
        /// A key restricted to vaccinations does not sign a test; an issuer the settings do not
        /// allow is refused.
        /// </summary>
        [Fact]
        public void EUTest_KeyRestrictedToVaccination_OrIssuerNotAllowed_IsRefused()
        {
            // The key is registered as restricted to vaccinations while the pass holds a test.
            GreenPassData data = ParsedEUTest("eu-restricted", DateTime.UtcNow.AddHours(-2), eGreenPassTypeOfProof.Vaccination);

            Assert.Equal(eGreenPassCheckResult.publicKeyError, GreenPassHelper.CheckGreenPass(data, AllIssuers, Details(), 1000).BaseResult);
            // The same data with settings that allow only CH light yields issuerNotAcknowledged
            // rather than publicKeyError, so the issuer rule is reported first.
            Assert.Equal(eGreenPassCheckResult.issuerNotAcknowledged, GreenPassHelper.CheckGreenPass(data, eGreenPassSettings.IsCHLightAllowed, Details(), 1000).BaseResult);
        }

        /// <summary>
        /// A test plus an earlier pass with a recovery and a fresh first vaccination: the recovery
        /// lifts the waiting time of the merged vaccination.
        /// </summary>
        [Fact]
        public void TestMergedWithRecoveredFirstVaccination_IsValid()
        {
            // Two proofs: procedure 7 sixty days ago and procedure 3 a day ago; the newest being 3
            // makes the trailing flag true.
            GreenPassData old = GreenPassHelper.ParseGreenPass(BaerCodePass("baer-rec", (7, DateTime.UtcNow.AddDays(-60)), (3, DateTime.UtcNow.AddDays(-1))), Keys);
            var key = ECDsa.Create(ECCurve.NamedCurves.nistP256);
            Keys.Set(eGreenPassIssuer.EUDGC, "eu-merge", key);

            // The older pass goes in as the third argument, and the merged result carries the
            // vaccination as its additional proof.
            GreenPassData data = GreenPassHelper.ParseGreenPass(EUTestPass(key, "eu-merge", DateTime.UtcNow.AddHours(-2)), Keys, old);

            Assert.Equal(eGreenPassTypeOfProof.Vaccination, data.AdditionalTypeOfProof);
            GreenPassDetails details = Details();
            // With an additional proof required, only the merge of both passes can satisfy the
            // check; the vaccination is one day old against the 14-day minimum in Details.
            details.RequireAdditionalTest = true;
            Assert.Equal(eGreenPassCheckResult.valid, GreenPassHelper.CheckGreenPass(data, AllIssuers, details, 1000).BaseResult);
        }

        /// <summary>
        /// The CH key list is paged by X-Next-Since until Up-To-Date; keys with use "l" belong to
        /// the light certificates only.
        /// </summary>
        [Fact]
        public void CHKeyList_FetchedFromLocalServer_PagesAndSplitsByUse()
        {
            var requests = new List<string>();
            // The same 32-byte value fills x and y of both EC entries; no assertion reads the
            // coordinates.
            string x = Convert.ToBase64String(new byte[32]);
            using (var server = new LocalServer(ctx =>
            {
                // Each query string is recorded so the paging parameters can be checked
                // afterwards.
                requests.Add(ctx.Request.Url.Query);
                // An empty since marks the first page, answered with two EC keys and Up-To-Date
                // false; any other request gets one RSA key and Up-To-Date true.
                bool first = ctx.Request.QueryString["since"] == "";
                // X-Next-Since is always 7, so the second request must carry since=7.
                ctx.Response.Headers.Add("X-Next-Since", "7");
                ctx.Response.Headers.Add("Up-To-Date", first ? "false" : "true");
                return System.Text.Encoding.UTF8.GetBytes(first
                    ? "{\"certs\":[{\"keyId\":\"a1\",\"use\":\"t\",\"crv\":\"P-256\",\"x\":\"" + x + "\",\"y\":\"" + x + "\"},{\"keyId\":\"l1\",\"use\":\"l\",\"crv\":\"P-256\",\"x\":\"" + x + "\",\"y\":\"" + x + "\"}]}"
                    : "{\"certs\":[{\"keyId\":\"a2\",\"use\":\"v\",\"subjectPublicKeyInfo\":\"AAAA\"}]}");
            }))
            {
                // The URL is static, so it stays set for any later fetch in the process.
                CHPubKeyFetcher.KeysUpdatesURL = server.Url + "trust/v1/keys/updates";
                // Both fetches hit the same server; only the first two recorded requests, those of
                // the EU fetch, are checked.
                var eu = CHPubKeyFetcher.FetchPublicKeys(eGreenPassIssuer.EUDGC);
                var light = CHPubKeyFetcher.FetchPublicKeys(eGreenPassIssuer.CHLight);

                Assert.Equal(new[] { "?certFormat=IOS&since=", "?certFormat=IOS&since=7" }, requests.GetRange(0, 2));
                // l1 has use "l" and is left out of the EU list; a1 and a2 come from the two pages
                // in that order.
                Assert.Equal(new[] { "a1", "a2" }, eu.Keys);
                Assert.Equal(eGreenPassTypeOfProof.Unknown_Or_Implicit, eu["a1"].TypeOfProofRestriction);
                // The curve name P-256 from the list is stored as prime256v1, the name the local
                // KeyProvider also uses.
                Assert.Equal("prime256v1", eu["a1"].ECCurve);
                Assert.Equal("AAAA", eu["a2"].RSAPublicKey);
                // The light fetch keeps only l1, with country CH.
                Assert.Equal("CH", Assert.Single(light).Value.Country);
            }
        }

        /// <summary>
        /// The BaerCode key bundle is read only after its signature checks out against the
        /// authority certificate named in the config.
        /// </summary>
        [Fact]
        public void BaerCodeKeyBundle_FetchedFromLocalServer_IsVerifiedAndRead()
        {
            // The authority key signs both its self-signed certificate, valid from a day ago to a
            // day ahead, and the bundle.
            var authority = ECDsa.Create(ECCurve.NamedCurves.nistP256);
            var request = new System.Security.Cryptography.X509Certificates.CertificateRequest("CN=Test Authority", authority, HashAlgorithmName.SHA256);
            string pem = request.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddDays(1)).ExportCertificatePem();
            // Random coordinates of 66 bytes, the size of a P-521 coordinate, and a random 32-byte
            // AES key.
            byte[] x = RandomNumberGenerator.GetBytes(66), y = RandomNumberGenerator.GetBytes(66), aes = RandomNumberGenerator.GetBytes(32);
            byte[] payload = Cbor(w =>
            {
                w.WriteStartMap(3);
                w.WriteTextString("Version"); w.WriteInt32(1);
                w.WriteTextString("Date"); w.WriteInt64(DateTimeOffset.UtcNow.ToUnixTimeSeconds());
                // One key entry in the form [2, AES key, x, y].
                w.WriteTextString("Keys"); w.WriteStartArray(1); w.WriteStartArray(4);
                w.WriteInt32(2); w.WriteByteString(aes); w.WriteByteString(x); w.WriteByteString(y);
                w.WriteEndArray(); w.WriteEndArray();
                w.WriteEndMap();
            });
            byte[] prot = Cbor(w => { w.WriteStartMap(0); w.WriteEndMap(); });
            // Signer header {1: -7}, ES256 in COSE, matching the authority's P-256 key and
            // SHA-256.
            byte[] signProt = Cbor(w => { w.WriteStartMap(1); w.WriteInt32(1); w.WriteInt32(-7); w.WriteEndMap(); });
            // Signed with an empty kid; the config names the certificate to check the signature
            // against.
            byte[] bundle = CoseSign(prot, signProt, new byte[0], payload, authority, HashAlgorithmName.SHA256);

            // Three servers: the authority certificate as PEM, the bundle bytes, and a config JSON
            // naming both URLs plus the authority's common name, which matches the certificate's
            // CN.
            using (var server = new LocalServer(ctx => System.Text.Encoding.UTF8.GetBytes(pem)))
            using (var bundleServer = new LocalServer(ctx => bundle))
            using (var config = new LocalServer(ctx => System.Text.Encoding.UTF8.GetBytes(
                "{\"bundleURL\":\"" + bundleServer.Url + "bundle\",\"keyURL\":\"" + server.Url + "key.pem\",\"authorityCN\":\"Test Authority\"}")))
            {
                BaerCodePubKeyFetcher.ConfigURL = config.Url + "config/target_host.json";
                var keys = BaerCodePubKeyFetcher.FetchPublicKeys();

                var key = Assert.Single(keys);
                // The key id is the Base64 of x's last 16 bytes, the same derivation BaerCodePass
                // uses for its kid.
                Assert.Equal(Convert.ToBase64String(x[^16..]), key.Key);
                Assert.Equal(aes, key.Value.SymKey);
                Assert.Equal(eGreenPassTypeOfProof.Unknown_Or_Implicit, key.Value.TypeOfProofRestriction);
            }
        }

        #region helpers

        /// <summary>
        /// A new instance per call, so a test that changes it, such as setting
        /// RequireAdditionalTest, leaves the others unaffected.
        /// </summary>
        private static GreenPassDetails Details()
        {
            var details = new GreenPassDetails();
            details.SetPCRTestAge(GreenPassDetails.eGreenPassUnit.Hour, 72);
            var vaccine = new GreenPassDetails.VaccineSetting();
            vaccine.VaccineIdentifier = eVaccineIdentifier.BiontechPfizer;
            vaccine.VaccineAllowed = true;
            vaccine.SetMinVaxAgeAfterFirstVaccination(GreenPassDetails.eGreenPassUnit.Day, 14);
            details.StoredVaccineList = new List<GreenPassDetails.VaccineSetting> { vaccine };
            return details;
        }

        /// <summary>
        /// An EU test pass signed with a fresh key that is registered under kid, parsed.
        /// </summary>
        private static GreenPassData ParsedEUTest(string kid, DateTime sampled, eGreenPassTypeOfProof restriction = eGreenPassTypeOfProof.Unset)
        {
            // A fresh key per call, registered before the pass is built, so parsing can find it by
            // kid.
            var key = ECDsa.Create(ECCurve.NamedCurves.nistP256);
            Keys.Set(eGreenPassIssuer.EUDGC, kid, key, restriction);
            return GreenPassHelper.ParseGreenPass(EUTestPass(key, kid, sampled), Keys);
        }

        /// <summary>
        /// EU certificate with one PCR test ("HC1:", claim -260).
        /// </summary>
        internal static string EUTestPass(ECDsa key, string kid, DateTime sampled)
        {
            // Claims: 1 issuer, 4 expiry 30 days ahead, 6 issued a day ago, -260 holding {1:
            // certificate}; Person(w, 3) leaves the certificate map open for the "t" array, and
            // the two end calls after it close the certificate map and then the -260 map.
            byte[] cwt = Cbor(w =>
            {
                w.WriteStartMap(4);
                w.WriteInt32(1); w.WriteTextString("DE");
                w.WriteInt32(4); w.WriteInt64(DateTimeOffset.UtcNow.AddDays(30).ToUnixTimeSeconds());
                w.WriteInt32(6); w.WriteInt64(DateTimeOffset.UtcNow.AddDays(-1).ToUnixTimeSeconds());
                w.WriteInt32(-260); w.WriteStartMap(1); w.WriteInt32(1);
                Person(w, 3);
                w.WriteTextString("t"); w.WriteStartArray(1); w.WriteStartMap(4);
                w.WriteTextString("tt"); w.WriteTextString("LP6464-4");
                // sampled comes from UtcNow in these tests and is printed as is with a literal Z;
                // the invariant culture keeps digits and separators fixed.
                w.WriteTextString("sc"); w.WriteTextString(sampled.ToString("yyyy-MM-ddTHH:mm:ssZ", System.Globalization.CultureInfo.InvariantCulture));
                w.WriteTextString("tr"); w.WriteTextString("260415000");
                // The kid goes into the certificate identifier, so passes built under different
                // kids differ.
                w.WriteTextString("ci"); w.WriteTextString("URN:UVCI:01:DE:" + kid);
                w.WriteEndMap(); w.WriteEndArray();
                w.WriteEndMap(); w.WriteEndMap();
                w.WriteEndMap();
            });
            return "HC1:" + Sign1(key, kid, cwt);
        }

        /// <summary>
        /// Opens the certificate map with its name and date of birth (entries more to follow).
        /// </summary>
        private static void Person(CborWriter w, int entries)
        {
            // Opens a map sized by entries and fills two of them, dob and nam; callers that pass
            // more entries write the rest and close the map themselves.
            w.WriteStartMap(entries);
            w.WriteTextString("dob"); w.WriteTextString("1980-05-17");
            w.WriteTextString("nam"); w.WriteStartMap(2);
            w.WriteTextString("fn"); w.WriteTextString("Muster");
            w.WriteTextString("gn"); w.WriteTextString("Max");
            w.WriteEndMap();
            // With exactly two entries both are already written, so the map is closed here; the
            // light certificate passes 2, while the EU test passes 3 and adds "t".
            if (entries == 2)
                w.WriteEndMap();
        }

        /// <summary>
        /// COSE_Sign1 (tag 18) with ES256, zlib-compressed and Base45-encoded.
        /// </summary>
        private static string Sign1(ECDsa key, string kid, byte[] payload)
        {
            // Protected header {1: -7, 4: kid}: ES256 and the kid as UTF-8 bytes, the same bytes
            // KeyProvider.Set encodes in Base64 as its lookup id.
            byte[] prot = Cbor(w => { w.WriteStartMap(2); w.WriteInt32(1); w.WriteInt32(-7); w.WriteInt32(4); w.WriteByteString(Kid(kid)); w.WriteEndMap(); });
            // Sig_structure for COSE_Sign1: context string, protected header bytes, empty external
            // data and payload; this array, not the message below, is what gets signed.
            byte[] toBeSigned = Cbor(w => { w.WriteStartArray(4); w.WriteTextString("Signature1"); w.WriteByteString(prot); w.WriteByteString(new byte[0]); w.WriteByteString(payload); w.WriteEndArray(); });
            byte[] cose = Cbor(w =>
            {
                w.WriteTag((CborTag)18);
                // The unprotected header is an empty map; the payload is carried as bytes,
                // followed by the signature.
                w.WriteStartArray(4); w.WriteByteString(prot); w.WriteStartMap(0); w.WriteEndMap(); w.WriteByteString(payload);
                // ECDsa.SignData returns the fixed-size r||s form by default, which is the form
                // COSE signatures use.
                w.WriteByteString(key.SignData(toBeSigned, HashAlgorithmName.SHA256)); w.WriteEndArray();
            });
            var ms = new MemoryStream();
            // The ZLib stream must be disposed before ms.ToArray, or the compressed output would
            // be incomplete; disposing also closes ms, and ToArray still works on a closed
            // MemoryStream.
            using (var z = new ZLibStream(ms, CompressionLevel.Optimal))
                z.Write(cose);
            return Base45(ms.ToArray());
        }

        /// <summary>
        /// BaerCode: version 1, COSE_Sign with P-521 signature over an AES-GCM encrypted
        /// [first name, last name, dob, -, [[procedure, date]...], -, flag]; registers its key.
        /// </summary>
        private static string BaerCodePass(string name, params (int procedure, DateTime date)[] proofs)
        {
            // A P-521 key per pass; its X is 66 bytes, and the last 16 become the key id.
            var key = ECDsa.Create(ECCurve.NamedCurves.nistP521);
            byte[] aesKey = RandomNumberGenerator.GetBytes(32), nonce = RandomNumberGenerator.GetBytes(12);
            ECParameters p = key.ExportParameters(false);
            byte[] kid = p.Q.X[^16..];
            // Registered under the Base64 of those 16 bytes together with the AES key, so parsing
            // can both verify and decrypt.
            Keys.Set(eGreenPassIssuer.BaerCode, Convert.ToBase64String(kid), new PublicKeyData { ECDSA_X = p.Q.X, ECDSA_Y = p.Q.Y, AESKey = aesKey });

            // Plain array of 7: first name, last name, dob in seconds, 0, the proofs, 0, and the
            // flag.
            byte[] plain = Cbor(w =>
            {
                w.WriteStartArray(7);
                w.WriteTextString("Max"); w.WriteTextString("Muster"); w.WriteInt64(new DateTimeOffset(Dob).ToUnixTimeSeconds()); w.WriteInt32(0);
                w.WriteStartArray(proofs.Length);
                foreach (var proof in proofs)
                {
                    w.WriteStartArray(2); w.WriteInt32(proof.procedure); w.WriteInt64(new DateTimeOffset(proof.date).ToUnixTimeSeconds()); w.WriteEndArray();
                }
                w.WriteEndArray();
                // element 6: positive for a test, valid for a vaccination/recovery (the newest proof is last)
                w.WriteInt32(0); w.WriteBoolean(proofs[^1].procedure >= 3);
                w.WriteEndArray();
            });
            // Encryption header {1: 3}, AES-256-GCM in COSE, matching the 32-byte key.
            byte[] encProt = Cbor(w => { w.WriteStartMap(1); w.WriteInt32(1); w.WriteInt32(3); w.WriteEndMap(); });
            // Enc_structure used as additional authenticated data: context, protected header
            // bytes, empty external data; decryption has to rebuild the same bytes.
            byte[] aad = Cbor(w => { w.WriteStartArray(3); w.WriteTextString("Encrypt0"); w.WriteByteString(encProt); w.WriteByteString(new byte[0]); w.WriteEndArray(); });
            // GCM output is as long as the input, with the 16-byte tag kept separately.
            byte[] cipher = new byte[plain.Length], tag = new byte[16];
            // The 16 is the tag size in bytes and must match the length of tag.
            using (var gcm = new AesGcm(aesKey, 16))
                gcm.Encrypt(nonce, plain, cipher, tag, aad);
            // COSE_Encrypt0 layout: protected header, {5: nonce} as the IV, and the ciphertext
            // with the tag appended.
            byte[] payload = Cbor(w =>
            {
                w.WriteStartArray(3); w.WriteByteString(encProt);
                w.WriteStartMap(1); w.WriteInt32(5); w.WriteByteString(nonce); w.WriteEndMap();
                w.WriteByteString([.. cipher, .. tag]); w.WriteEndArray();
            });

            byte[] prot = Cbor(w => { w.WriteStartMap(0); w.WriteEndMap(); });
            // Signer header {1: -36}, ES512 in COSE, matching P-521 and SHA-512.
            byte[] signProt = Cbor(w => { w.WriteStartMap(1); w.WriteInt32(1); w.WriteInt32(-36); w.WriteEndMap(); });
            byte[] cose = CoseSign(prot, signProt, kid, payload, key, HashAlgorithmName.SHA512);
            // Two leading bytes, 1 and 0, go before the COSE bytes, and the whole is
            // Base64-encoded.
            return Convert.ToBase64String([1, 0, .. cose]);
        }

        /// <summary>
        /// COSE_Sign (tag 98) with one signer; kid goes into the signer's unprotected header.
        /// </summary>
        private static byte[] CoseSign(byte[] prot, byte[] signProt, byte[] kid, byte[] payload, ECDsa key, HashAlgorithmName hash)
        {
            // Sig_structure for COSE_Sign: context, body protected header, signer protected
            // header, empty external data, payload.
            byte[] toBeSigned = Cbor(w => { w.WriteStartArray(5); w.WriteTextString("Signature"); w.WriteByteString(prot); w.WriteByteString(signProt); w.WriteByteString(new byte[0]); w.WriteByteString(payload); w.WriteEndArray(); });
            return Cbor(w =>
            {
                // Body: protected header, empty unprotected map, payload, and an array holding one
                // signature [signer protected header, {4: kid}, signature bytes].
                w.WriteTag((CborTag)98);
                w.WriteStartArray(4); w.WriteByteString(prot); w.WriteStartMap(0); w.WriteEndMap(); w.WriteByteString(payload);
                w.WriteStartArray(1); w.WriteStartArray(3); w.WriteByteString(signProt);
                w.WriteStartMap(1); w.WriteInt32(4); w.WriteByteString(kid); w.WriteEndMap();
                w.WriteByteString(key.SignData(toBeSigned, hash)); w.WriteEndArray(); w.WriteEndArray();
                w.WriteEndArray();
            });
        }

        /// <summary>
        /// HTTP server on a free loopback port, answering every request with respond(ctx).
        /// </summary>
        private sealed class LocalServer : IDisposable
        {
            private readonly System.Net.HttpListener _Http = new System.Net.HttpListener();
            public readonly string Url;

            public LocalServer(Func<System.Net.HttpListenerContext, byte[]> respond)
            {
                // Port 0 lets the OS pick a free loopback port; the probe stops at once so
                // HttpListener can bind the same port.
                var probe = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
                probe.Start();
                Url = $"http://127.0.0.1:{((System.Net.IPEndPoint)probe.LocalEndpoint).Port}/";
                probe.Stop();
                // An HttpListener prefix must end with a slash; every path under it reaches this
                // handler.
                _Http.Prefixes.Add(Url);
                _Http.Start();
                // Requests are served one at a time on a pool thread while the listener is
                // listening.
                System.Threading.Tasks.Task.Run(() =>
                {
                    while (_Http.IsListening)
                    {
                        var ctx = _Http.GetContext();
                        // Whatever respond returns becomes the body, with the default status 200.
                        ctx.Response.OutputStream.Write(respond(ctx));
                        ctx.Response.Close();
                    }
                });
            }

            public void Dispose() => _Http.Stop();
        }

        private static byte[] Kid(string kid) => System.Text.Encoding.UTF8.GetBytes(kid);

        private static byte[] Cbor(Action<CborWriter> write)
        {
            // Lax mode skips canonical-encoding checks; Encode needs every map and array the
            // callback opened to be closed.
            var w = new CborWriter(CborConformanceMode.Lax);
            write(w);
            return w.Encode();
        }

        private static string Base45(byte[] data)
        {
            // 45 characters; each output character is the alphabet entry at a value modulo 45.
            const string alphabet = "0123456789ABCDEFGHIJKLMNOPQRSTUVWXYZ $%*+-./:";
            var sb = new System.Text.StringBuilder();
            for (int i = 0; i < data.Length; i += 2)
            {
                // Two bytes form a value up to 65535, written as three characters, least
                // significant first; a final odd byte gives two. E.g. bytes 1, 2 give 258 = 33 +
                // 5·45, written as "X50".
                int n = i + 1 < data.Length ? data[i] * 256 + data[i + 1] : data[i];
                for (int c = 0; c < (i + 1 < data.Length ? 3 : 2); c++, n /= 45)
                    sb.Append(alphabet[n % 45]);
            }
            return sb.ToString();
        }

        private class KeyProvider : IPublicKeyProvider
        {
            private readonly Dictionary<string, PublicKeyData> _Keys = new Dictionary<string, PublicKeyData>();

            /// <summary>
            /// Stores the public point of key as a P-256 key under the Base64 of kid's UTF-8 bytes,
            /// with the given restriction.
            /// </summary>
            public void Set(eGreenPassIssuer issuer, string kid, ECDsa key, eGreenPassTypeOfProof restriction = eGreenPassTypeOfProof.Unset)
            {
                ECParameters p = key.ExportParameters(false);
                Set(issuer, Convert.ToBase64String(Kid(kid)), new PublicKeyData { ECCurve = "prime256v1", ECDSA_X = p.Q.X, ECDSA_Y = p.Q.Y, Restriction = restriction });
            }

            public void Set(eGreenPassIssuer issuer, string keyID, PublicKeyData key)
            {
                // The issuer name is part of the dictionary key, so equal ids under different
                // issuers stay apart; a second Set for the same pair replaces the first.
                lock (_Keys)
                    _Keys[issuer + "/" + keyID] = key;
            }

            public PublicKeyData GetMatchingPublicKey(eGreenPassIssuer issuer, string keyID)
            {
                // Returns null when nothing is stored under that issuer and id.
                lock (_Keys)
                    return _Keys.TryGetValue(issuer + "/" + keyID, out PublicKeyData key) ? key : null;
            }

            public List<PublicKeyData> GetAllPublicKeys(eGreenPassIssuer issuer)
            {
                // A copy taken under the lock, so callers can iterate it while other threads call
                // Set.
                lock (_Keys)
                    return new List<PublicKeyData>(_Keys.Values);
            }
        }

        #endregion
    }
}
