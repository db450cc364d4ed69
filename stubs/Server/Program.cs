// Stand-in for the access server: console start.
//   dotnet run --project stubs/Server -- --port 8080 --data stubs/Server/data.json [--state FILE]
// Environment instead of arguments: ACCESS_SERVER_PORT, ACCESS_SERVER_DATA, ACCESS_SERVER_STATE.
// The client's server URL is then http://127.0.0.1:PORT/service.asmx.
using System;
using System.IO;
using System.Threading;

namespace AccessServerStub
{
    public static class Program
    {
        public static int Main(string[] args)
        {
            string port = Environment.GetEnvironmentVariable("ACCESS_SERVER_PORT") ?? "8080";
            string data = Environment.GetEnvironmentVariable("ACCESS_SERVER_DATA") ?? Path.Combine(AppContext.BaseDirectory, "data.json");
            string state = Environment.GetEnvironmentVariable("ACCESS_SERVER_STATE");
            for (int i = 0; i + 1 < args.Length; i += 2)
            {
                switch (args[i])
                {
                    case "--port": port = args[i + 1]; break;
                    case "--data": data = args[i + 1]; break;
                    case "--state": state = args[i + 1]; break;
                    default:
                        Console.Error.WriteLine("Usage: --port PORT --data DATAFILE [--state STATEFILE]");
                        return 2;
                }
            }
            using (var server = new AccessServer(data, state))
            {
                server.Start(int.Parse(port));
                Console.WriteLine("Access server stand-in listening on " + server.ServiceUrl + " (data " + Path.GetFullPath(data) + ")");
                var stop = new ManualResetEventSlim();
                Console.CancelKeyPress += (s, e) => { e.Cancel = true; stop.Set(); };
                AppDomain.CurrentDomain.ProcessExit += (s, e) => stop.Set();
                stop.Wait();
            }
            return 0;
        }
    }
}
