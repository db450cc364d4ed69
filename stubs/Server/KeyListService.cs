// Stand-in for the public key list hosts the HealthCheck key fetchers read (the Swiss/EU
// "keys/updates" list and the BaerCode config, signed COSE bundle and signer certificate).
// The keys come from the data file's greenPassKeys; the BaerCode bundle is signed with an EC
// key and self-signed certificate made at start (CN = keyLists.authorityCN).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Formats.Cbor;
using System.Text;
using System.Text.Json;

namespace AccessServerStub
{
    public sealed class KeyListService
    {
        public const string CHKeysPath = "/trust/v1/keys/updates";
        public const string BaerCodeConfigPath = "/config/target_host.json";
        public const string BaerCodeBundlePath = "/config/bundle.cose";
        public const string BaerCodeKeyPath = "/config/signer.pem";

        // eGreenPassIssuer / eGreenPassTypeOfProof values.
        private const int IssuerBaerCode = 4, IssuerEUDGC = 8, IssuerCHLight = 16;
        private const int ProofUnknownOrImplicit = 1, ProofVaccination = 5, ProofRecovery = 6;

        private readonly ServerData _data;
        private readonly ECDsa _signer;
        private readonly string _certPem;

        public KeyListService(ServerData data)
        {
            _data = data;
            _signer = ECDsa.Create(ECCurve.NamedCurves.nistP256);
            var req = new CertificateRequest("CN=" + data.KeyLists.AuthorityCN, _signer, HashAlgorithmName.SHA256);
            using (var cert = req.CreateSelfSigned(DateTimeOffset.UtcNow.AddDays(-1), DateTimeOffset.UtcNow.AddYears(1)))
            {
                _certPem = cert.ExportCertificatePem();
            }
        }

        /// <summary>Answers a key list request; False if the path is none of the key list paths.</summary>
        public bool TryServe(HttpListenerContext ctx, string baseUrl)
        {
            string path = ctx.Request.Url.AbsolutePath;
            if (path.Equals(CHKeysPath, StringComparison.OrdinalIgnoreCase))
            {
                ServeCHKeys(ctx);
            }
            else if (path.Equals(BaerCodeConfigPath, StringComparison.OrdinalIgnoreCase))
            {
                // Written without spaces: the fetcher finds the fields by a plain text search.
                string json = "{\"bundleURL\":\"" + baseUrl + BaerCodeBundlePath + "\",\"keyURL\":\"" + baseUrl + BaerCodeKeyPath
                              + "\",\"authorityCN\":\"" + _data.KeyLists.AuthorityCN + "\"}";
                Reply(ctx, "application/json", Encoding.UTF8.GetBytes(json), null);
            }
            else if (path.Equals(BaerCodeBundlePath, StringComparison.OrdinalIgnoreCase))
            {
                Reply(ctx, "application/cbor", BaerCodeBundle(), null);
            }
            else if (path.Equals(BaerCodeKeyPath, StringComparison.OrdinalIgnoreCase))
            {
                Reply(ctx, "application/x-pem-file", Encoding.ASCII.GetBytes(_certPem), null);
            }
            else
            {
                return false;
            }
            return true;
        }

        /// <summary>Pages by key id: "since" is the last id the caller has, X-Next-Since the last id sent.</summary>
        private void ServeCHKeys(HttpListenerContext ctx)
        {
            long.TryParse(ctx.Request.QueryString["since"], out long since);
            var all = _data.GreenPassKeys.Where(k => k.Issuer == IssuerEUDGC || k.Issuer == IssuerCHLight).OrderBy(k => k.Id).ToList();
            var open = all.Where(k => k.Id > since).ToList();
            var page = open.Take(Math.Max(1, _data.KeyPageSize)).ToList();
            var certs = page.Select(k => new Dictionary<string, string>
            {
                ["keyId"] = k.KeyId,
                ["use"] = k.Issuer == IssuerCHLight ? "l" : k.TypeOfProof == ProofVaccination ? "v" : k.TypeOfProof == ProofRecovery ? "r" : k.TypeOfProof == ProofUnknownOrImplicit ? "t" : "sig",
                ["alg"] = string.IsNullOrEmpty(k.RsaPublicKey) ? "ES256" : "RS256",
                ["subjectPublicKeyInfo"] = string.IsNullOrEmpty(k.RsaPublicKey) ? null : k.RsaPublicKey,
                ["crv"] = string.IsNullOrEmpty(k.EcdsaX) ? null : "P-256",
                ["x"] = string.IsNullOrEmpty(k.EcdsaX) ? null : k.EcdsaX,
                ["y"] = string.IsNullOrEmpty(k.EcdsaY) ? null : k.EcdsaY
            }).ToList();
            var headers = new Dictionary<string, string>
            {
                ["Up-To-Date"] = page.Count == open.Count ? "true" : "false",
                ["X-Next-Since"] = (page.Count > 0 ? page.Last().Id : since).ToString()
            };
            Reply(ctx, "application/json", JsonSerializer.SerializeToUtf8Bytes(new { certs }), headers);
        }

        /// <summary>COSE_Sign (tag 98) over {"Version","Date","Keys":[[type, aesKey, x, y], …]}, one ES256 signer.</summary>
        private byte[] BaerCodeBundle()
        {
            var p = new CborWriter();
            p.WriteStartMap(3);
            p.WriteTextString("Version");
            p.WriteUInt32(1);
            p.WriteTextString("Date");
            p.WriteUInt32((uint)DateTimeOffset.UtcNow.ToUnixTimeSeconds());
            p.WriteTextString("Keys");
            var keys = _data.GreenPassKeys.Where(k => k.Issuer == IssuerBaerCode).OrderBy(k => k.Id).ToList();
            p.WriteStartArray(keys.Count);
            foreach (var k in keys)
            {
                p.WriteStartArray(4);
                p.WriteInt32(k.TypeOfProof == ProofVaccination ? 1 : k.TypeOfProof == ProofUnknownOrImplicit ? 2 : 0);
                p.WriteByteString(FromB64(k.SymKey));
                p.WriteByteString(FromB64(k.EcdsaX));
                p.WriteByteString(FromB64(k.EcdsaY));
                p.WriteEndArray();
            }
            p.WriteEndArray();
            p.WriteEndMap();
            byte[] payload = p.Encode();

            byte[] bodyProtected = AlgHeader();
            byte[] signerProtected = AlgHeader();
            var sig = new CborWriter();
            sig.WriteStartArray(5);
            sig.WriteTextString("Signature");
            sig.WriteByteString(bodyProtected);
            sig.WriteByteString(signerProtected);
            sig.WriteByteString(Array.Empty<byte>());
            sig.WriteByteString(payload);
            sig.WriteEndArray();
            byte[] signature = _signer.SignData(sig.Encode(), HashAlgorithmName.SHA256, DSASignatureFormat.IeeeP1363FixedFieldConcatenation);

            var w = new CborWriter();
            w.WriteTag((CborTag)98);
            w.WriteStartArray(4);
            w.WriteByteString(bodyProtected);
            w.WriteStartMap(0);
            w.WriteEndMap();
            w.WriteByteString(payload);
            w.WriteStartArray(1);
            w.WriteStartArray(3);
            w.WriteByteString(signerProtected);
            w.WriteStartMap(0);
            w.WriteEndMap();
            w.WriteByteString(signature);
            w.WriteEndArray();
            w.WriteEndArray();
            w.WriteEndArray();
            return w.Encode();
        }

        /// <summary>Protected header {1: -7} (alg ES256).</summary>
        private static byte[] AlgHeader()
        {
            var h = new CborWriter();
            h.WriteStartMap(1);
            h.WriteInt32(1);
            h.WriteInt32(-7);
            h.WriteEndMap();
            return h.Encode();
        }

        private static byte[] FromB64(string s) => string.IsNullOrEmpty(s) ? Array.Empty<byte>() : Convert.FromBase64String(s);

        private static void Reply(HttpListenerContext ctx, string contentType, byte[] body, Dictionary<string, string> headers)
        {
            if (headers != null)
            {
                foreach (var h in headers) ctx.Response.AddHeader(h.Key, h.Value);
            }
            ctx.Response.StatusCode = 200;
            ctx.Response.ContentType = contentType;
            ctx.Response.ContentLength64 = body.Length;
            ctx.Response.OutputStream.Write(body, 0, body.Length);
            ctx.Response.OutputStream.Close();
        }
    }
}
