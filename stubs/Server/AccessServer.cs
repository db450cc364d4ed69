// Stand-in for the access server (not in the repository): an HTTP listener on this machine's
// loopback that speaks the client's wire protocol (…/service.asmx/doTransaction122 with the
// Base64 "serTrans=" form body and …/service.asmx/BinaryTransaction with the raw body), serves
// the client update package and the public key lists the HealthCheck key fetchers read.
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using lantavel.selnozo.access.TransObjects;

namespace AccessServerStub
{
    /// <summary>
    /// Serves the client's protocol over HTTP on the loopback address. Start binds the listener to
    /// the given port (FreePort asks the OS for an unused one) and runs an accept loop that hands
    /// each request to Serve on the thread pool until Stop aborts the listener. Serve dispatches by
    /// HTTP method and path suffix. Both POST forms decode their body, pass it through Process
    /// (decompress, TransactionHandler, compress) and wrap the reply, either as Base64 in an XML
    /// string or after an int32 status code. A GET returns the update package or a key list,
    /// anything else gets 404, and an exception gets 500.
    /// </summary>
    public sealed class AccessServer : IDisposable
    {
        private const string B64Method = "/doTransaction122";
        private const string BinaryMethod = "/BinaryTransaction";

        private readonly string _baseDir;
        private readonly TransactionHandler _handler;
        private readonly KeyListService _keyLists;
        private HttpListener _listener;

        public ServerState State { get; }
        public int Port { get; private set; }

        /// <param name="dataFile">The JSON data file.</param>
        /// <param name="stateFile">Where taken scans are appended; default: next to the data file.</param>
        public AccessServer(string dataFile, string stateFile = null)
        {
            dataFile = Path.GetFullPath(dataFile);
            _baseDir = Path.GetDirectoryName(dataFile);
            if (string.IsNullOrEmpty(stateFile))
            {
                stateFile = Path.Combine(_baseDir, Path.GetFileNameWithoutExtension(dataFile) + ".scans.jsonl");
            }
            State = new ServerState(ServerData.Load(dataFile), stateFile);
            _handler = new TransactionHandler(State, f => File.Exists(PackagePath(f)));
            _keyLists = new KeyListService(State.Data);
        }

        /// <summary>The address to give the client as server URL.</summary>
        public string ServiceUrl => "http://127.0.0.1:" + Port + "/service.asmx";

        public static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            int port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        public void Start(int port)
        {
            Port = port;
            _listener = new HttpListener();
            _listener.Prefixes.Add("http://127.0.0.1:" + port + "/");
            _listener.Start();
            var listener = _listener;
            Task.Run(() => AcceptLoop(listener));
        }

        public void Stop()
        {
            var l = _listener;
            _listener = null;
            if (l != null)
            {
                try { l.Abort(); } catch (Exception) { }
            }
        }

        public void Dispose() => Stop();

        private async Task AcceptLoop(HttpListener listener)
        {
            while (listener.IsListening)
            {
                HttpListenerContext ctx;
                try
                {
                    ctx = await listener.GetContextAsync().ConfigureAwait(false);
                }
                catch (Exception)
                {
                    return;
                }
                _ = Task.Run(() => Serve(ctx));
            }
        }

        private void Serve(HttpListenerContext ctx)
        {
            try
            {
                string path = ctx.Request.Url.AbsolutePath;
                if (ctx.Request.HttpMethod == "POST" && path.EndsWith(B64Method, StringComparison.OrdinalIgnoreCase))
                {
                    ServeB64(ctx);
                }
                else if (ctx.Request.HttpMethod == "POST" && path.EndsWith(BinaryMethod, StringComparison.OrdinalIgnoreCase))
                {
                    ServeBinary(ctx);
                }
                else if (ctx.Request.HttpMethod == "GET" && IsPackagePath(path))
                {
                    Send(ctx, 200, "application/octet-stream", File.ReadAllBytes(PackagePath(State.Data.ClientUpdate.File)));
                }
                else if (ctx.Request.HttpMethod == "GET" && _keyLists.TryServe(ctx, "http://127.0.0.1:" + Port))
                {
                }
                else
                {
                    Send(ctx, 404, "text/plain", Encoding.UTF8.GetBytes("Not found"));
                }
            }
            catch (Exception ex)
            {
                try { Send(ctx, 500, "text/plain", Encoding.UTF8.GetBytes(ex.Message)); } catch (Exception) { }
            }
        }

        /// <summary>Form body serTrans=Base64 (with '-' for '+'); reply as the web service's XML string.</summary>
        private void ServeB64(HttpListenerContext ctx)
        {
            string body;
            using (var r = new StreamReader(ctx.Request.InputStream, Encoding.ASCII))
            {
                body = r.ReadToEnd();
            }
            byte[] reply;
            try
            {
                int eq = body.IndexOf("serTrans=", StringComparison.Ordinal);
                string b64 = eq < 0 ? body : body.Substring(eq + "serTrans=".Length);
                int amp = b64.IndexOf('&');
                if (amp >= 0) b64 = b64.Substring(0, amp);
                if (b64.Contains('%')) b64 = Uri.UnescapeDataString(b64);
                b64 = b64.Trim().Replace('-', '+').Replace(' ', '+');
                reply = Process(Convert.FromBase64String(b64));
            }
            catch (Exception ex)
            {
                string err = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<string xmlns=\"http://service.example/\">[FATAL_ERROR]Message: "
                             + ex.Message.Replace("\r", " ").Replace("\n", " ") + "</string>\r\n";
                Send(ctx, 200, "text/xml; charset=utf-8", Encoding.UTF8.GetBytes(err));
                return;
            }
            string text = Convert.ToBase64String(reply);
            if (text.Length == 65536)
            {
                // The client cannot read a reply of exactly one 64 Ki-char block; trailing zero
                // bytes are ignored by its decompressor.
                Array.Resize(ref reply, reply.Length + 3);
                text = Convert.ToBase64String(reply);
            }
            string xml = "<?xml version=\"1.0\" encoding=\"utf-8\"?>\r\n<string xmlns=\"http://service.example/\">\r\n" + text + "\r\n";
            Send(ctx, 200, "text/xml; charset=utf-8", Encoding.ASCII.GetBytes(xml));
        }

        /// <summary>Raw body; reply is int32 0 + the compressed transaction, or int32 1 + error text.</summary>
        private void ServeBinary(HttpListenerContext ctx)
        {
            byte[] body;
            using (var ms = new MemoryStream())
            {
                ctx.Request.InputStream.CopyTo(ms);
                body = ms.ToArray();
            }
            byte[] payload;
            int code = 0;
            try
            {
                payload = Process(body);
            }
            catch (Exception ex)
            {
                code = 1;
                payload = Encoding.UTF8.GetBytes(ex.Message);
            }
            var outBuf = new byte[payload.Length + 4];
            BitConverter.GetBytes(code).CopyTo(outBuf, 0);
            payload.CopyTo(outBuf, 4);
            Send(ctx, 200, "application/octet-stream", outBuf);
        }

        /// <summary>Compressed request in, compressed reply out.</summary>
        private byte[] Process(byte[] compressed)
        {
            var req = new Transaction();
            req.deSerializeFromDecompressedBuffer(SerDes.DeCompressBuffer(compressed));
            return _handler.Handle(req).serializeAndCompress();
        }

        private static void Send(HttpListenerContext ctx, int status, string contentType, byte[] body)
        {
            ctx.Response.StatusCode = status;
            ctx.Response.ContentType = contentType;
            ctx.Response.ContentLength64 = body.Length;
            ctx.Response.OutputStream.Write(body, 0, body.Length);
            ctx.Response.OutputStream.Close();
        }

        private string PackagePath(string relative) => Path.Combine(_baseDir, relative.Replace('/', Path.DirectorySeparatorChar));

        /// <summary>The client resolves the update link against the server URL without "service.asmx".</summary>
        private bool IsPackagePath(string urlPath)
        {
            string f = State.Data.ClientUpdate?.File;
            if (string.IsNullOrEmpty(f)) return false;
            return urlPath.TrimStart('/').EndsWith(f.Replace('\\', '/').TrimStart('/'), StringComparison.OrdinalIgnoreCase)
                   && File.Exists(PackagePath(f));
        }
    }
}
