using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Threading;
using AccessServerStub;
using Xunit;

namespace CSTests
{
    /// <summary>
    /// A device folder and the server stand-in (stubs/Server) on a free loopback port with a copy of a data file of the
    /// tests (data/app.json). <see cref="Run"/> starts the app as README's start does: the start program (stubs/AndroidStart) as
    /// a process of its own, the session script on its standard input, what the user sees read from its output.
    /// </summary>
    public class AppDevice : IDisposable
    {
        /// <summary>The collection of the app job test classes: they run one after another, one app process at a time.</summary>
        public const string OneAtATime = "app jobs";

        public readonly string Dir = Path.Combine(Path.GetTempPath(), "appjobs-" + Guid.NewGuid().ToString("N"));
        public AccessServer Server { get; }
        public string DeviceDir => Path.Combine(Dir, "device");
        public string DeviceDirOf(string device) => Path.Combine(Dir, device);
        public string Url => Server.ServiceUrl;

        public AppDevice()
        {
            Directory.CreateDirectory(Dir);
            string data = Path.Combine(Dir, "data.json");
            File.Copy(Path.Combine(AppContext.BaseDirectory, "data", "app.json"), data);
            Server = new AccessServer(data);
            Server.Start(AccessServer.FreePort());
        }

        /// <summary>The manual login form filled in and sent (the start ends on the sync page).</summary>
        public string LoginForm(string user = "gate", string password = "secret", int terminal = 1) =>
            $"type \"Server address\" {Url}\ntype Username {user}\ntype password {password}\ntype Terminal {terminal}\ntap Login\ntap Yes\n";

        /// <summary>A fresh install on this device's folder: permissions, tutorial, manual login; then the sync page.</summary>
        public string Install(string options = "", string device = "device", int terminal = 1) =>
            Run((options.Contains("--camera") ? CameraFirstStart + "tap Manual configuration\n" : FirstStart) + LoginForm(terminal: terminal) + SyncDone,
                "--fresh " + options, device);

        /// <summary>A fresh install's first screens answered: permissions granted, the tutorial closed.</summary>
        public const string FirstStart = "tap Grant permissions\ntap Allow\ntap Start\n";

        /// <summary>Waits for the sync page's end (its event list button shows then) and opens the event list.</summary>
        public const string SyncDone = "tap Show event list\n";

        /// <summary>The same on a phone that reads with its camera: camera and storage allowed, the tutorial skipped.</summary>
        public const string CameraFirstStart = "tap Grant permissions\ntap Allow\ntap Allow\ntap Skip\n";

        /// <summary>How long a test's user waits for what it needs to see, in seconds: a busy machine may be slow to show it.</summary>
        public const int Patience = 600;

        /// <summary>Starts the app on this device with <paramref name="script"/> as what the user does; returns the screens.
        /// A line "@until TEXT" sends nothing further until the screens show TEXT.</summary>
        /// <remarks>What an action names, and TEXT, are waited for up to <see cref="Patience"/> s: only a broken job takes that long.</remarks>
        public string Run(string script, string options = "", string device = "device")
        {
            var psi = new ProcessStartInfo("dotnet")
            {
                RedirectStandardInput = true,
                RedirectStandardOutput = true,
                RedirectStandardError = true,
                UseShellExecute = false,
            };
            psi.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "AndroidStart.dll"));
            psi.ArgumentList.Add("--data");
            psi.ArgumentList.Add(DeviceDirOf(device));
            psi.ArgumentList.Add("--patience");
            psi.ArgumentList.Add(Patience.ToString());
            foreach (var o in options.Split(' ', StringSplitOptions.RemoveEmptyEntries)) psi.ArgumentList.Add(o);
            using var p = Process.Start(psi);
            var output = new StringBuilder();
            p.OutputDataReceived += (_, e) => { if (e.Data != null) lock (output) { output.Append(e.Data).Append('\n'); Monitor.PulseAll(output); } };
            p.BeginOutputReadLine();
            var errors = p.StandardError.ReadToEndAsync();
            foreach (var line in (script.Replace("\r", "") + "\nquit").Split('\n'))
            {
                if (!line.StartsWith("@until ")) { p.StandardInput.WriteLine(line); p.StandardInput.Flush(); continue; }
                var giveUpAt = DateTime.UtcNow.AddSeconds(Patience);
                lock (output)
                    while (!output.ToString().Contains(line.Substring(7)) && !p.HasExited && DateTime.UtcNow < giveUpAt) Monitor.Wait(output, 100);
            }
            p.StandardInput.Close();
            p.WaitForExit(); // the script ends with quit; each action waits for what it names (stubs/AndroidStart)
            errors.Wait();
            string screens = output + errors.Result;
            var dbg = Environment.GetEnvironmentVariable("APPJOBS_DEBUG"); // a folder to keep each session's script and screens in
            if (dbg != null) File.WriteAllText(Path.Combine(dbg, DateTime.Now.ToString("HHmmss.fff") + "-" + device + ".txt"), script + "\n=====\n" + screens);
            return screens;
        }

        /// <summary>What the screen shows after the <paramref name="n"/>th time the user did <paramref name="action"/>:
        /// the output from its echo to the next action's.</summary>
        public static string After(string output, string action, int n = 1)
        {
            int at = -1;
            for (int i = 0; i < n; i++)
            {
                at = output.IndexOf("> " + action + "\n", at + 1, StringComparison.Ordinal);
                Assert.True(at >= 0, $"not done {n}x: {action}\n{output}");
            }
            at += action.Length + 3;
            int next = output.IndexOf("\n> ", at - 1, StringComparison.Ordinal);
            return next < 0 ? output.Substring(at) : output.Substring(at, next + 1 - at);
        }

        public void Dispose()
        {
            Server.Stop();
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }
    }

    /// <summary>A device with the app installed and logged in to the server stand-in once, for a test class to share.</summary>
    public class LoggedInDevice : AppDevice
    {
        public LoggedInDevice() : this("", 1) { }

        protected LoggedInDevice(string options, int terminal)
        {
            Options = options;
            string output = Install(options, terminal: terminal);
            Assert.Contains("events synchronized", output);
        }

        public string Options { get; }

        /// <summary>Starts the app again (past the sync page, on to the scan page) and does <paramref name="script"/> there.</summary>
        public string Scan(string script) => Run("tap Scan tickets\n" + script, Options);
    }

    /// <summary>A device logged in once on terminal 2, which has no double-scan trap (a ticket may be read again at once).</summary>
    public class Terminal2Device : LoggedInDevice
    {
        public Terminal2Device() : base("", 2) { }
    }

    /// <summary>A device logged in once on terminal 3, whose config switches the NFC reader and manual counting on and sets
    /// a settings PIN.</summary>
    public class Terminal3Device : LoggedInDevice
    {
        public Terminal3Device() : base("", 3) { }
    }

    /// <summary>A phone without hardware scanner (<c>--camera</c>), logged in once.</summary>
    public class CameraDevice : LoggedInDevice
    {
        public CameraDevice() : base("--camera", 1) { }
    }
}
