// Stands in for an Android device with the app installed and a user in front of it: starts the app from the
// launcher, runs the main thread's loop, prints each screen and dialog as text when it changes, and reads the
// user's actions from standard input, one a line.
using System;
using System.Collections.Concurrent;
using System.IO;
using System.Threading;
using Android.Runtime;

namespace AndroidStart
{
    public static class Program
    {
        private const string Usage =
@"usage: AndroidStart [--data DIR] [--fresh] [--camera] [--wifi NETWORKS] [--log FILE] [--patience SECONDS]
  --data DIR   the device's storage (default: $ANDROID_STUB_DATA or ~/.android-stub)
  --fresh      wipe the device's storage first (a fresh install)
  --camera     a phone without hardware scanner: barcodes are read by the camera view (default: Zebra with scanner)
  --wifi SSID[=PASSPHRASE][,SSID…]  Wi-Fi networks in range (without passphrase: an open network)
  --log FILE   write the device log there (default: DIR/logcat.txt)
  --patience SECONDS  how long the user waits for what an action names (default: 15)
input, one a line:
  scan <data>           the device's reader (or camera) reads a barcode
  nfc <hex id>          an NFC tag is held to the device
  tap <text>            tap the button/label (or dialog button/item) with this text; a switch or picker by its name
                        (a switch toggles, a picker lists its items); an image/icon shown as [AUTOMATION_ID] by that id
  drag <element> <dx> <dy>  press the element (text or AutomationId) and move it by dx, dy pixels
  swipe left|right      swipe the page's carousel to its next (left) or previous (right) page
  type <entry> <text>   type into the entry or search field given by its number, placeholder or label (quote names with spaces)
  enter                 the keyboard's enter (search) key on the entry typed into last
  back                  the back key
  wait <ms>             let the app run
  quit";

        private static string s_running;

        public static int Main(string[] args)
        {
            string data = null, log = null, wifi = null;
            bool fresh = false, camera = false;
            int patience = 15000;
            for (int i = 0; i < args.Length; i++)
            {
                switch (args[i])
                {
                    case "--data" when i + 1 < args.Length: data = args[++i]; break;
                    case "--log" when i + 1 < args.Length: log = args[++i]; break;
                    case "--wifi" when i + 1 < args.Length: wifi = args[++i]; break;
                    case "--patience" when i + 1 < args.Length && int.TryParse(args[i + 1], out int s): patience = s * 1000; i++; break;
                    case "--fresh": fresh = true; break;
                    case "--camera": camera = true; break;
                    default: Console.Error.WriteLine(Usage); return 2;
                }
            }
            data = Path.GetFullPath(data ?? AndroidHost.DeviceDirectory);
            if (fresh && Directory.Exists(data)) Directory.Delete(data, true);
            Directory.CreateDirectory(data);
            var logWriter = new StreamWriter(log ?? Path.Combine(data, "logcat.txt"), true) { AutoFlush = true };
            AndroidHost.LogWriter = TextWriter.Synchronized(logWriter);
            AndroidHost.ExitHandler = code =>
            {
                if (s_running != null) Console.WriteLine("> " + s_running);
                Console.WriteLine("(the app exited)");
                // On a device the app's exit leaves the device running, but here the whole process
                // ends with the app's exit code, after the command being run when the app exited
                // is echoed.
                System.Environment.Exit(code);
            };
            AndroidHost.ToastShown += t => Console.WriteLine("(toast: " + t.Text + ")");
            AndroidHost.ExternalIntentHandler = intent => Console.WriteLine("(the app starts another app: " + intent + ")");
            AndroidHost.TorchSwitched = on => Console.WriteLine(on ? "(torch: on)" : "(torch: off)");
            AndroidHost.Connectivity.ActiveNetworkChanged += n => Console.WriteLine(n == null ? "(network: disconnected)" : "(network: connected to " + n + ")");

            var device = new AndroidDevice(data, hardwareScanner: !camera);
            foreach (var network in (wifi ?? "").Split(',', StringSplitOptions.RemoveEmptyEntries))
            {
                int eq = network.IndexOf('=');
                // Unlike a device, which learns the networks in range from its radio, the networks
                // here come only from the --wifi argument; a network without '=' gets a null
                // passphrase and counts as open.
                AndroidHost.Wifi.NetworksInRange[eq < 0 ? network : network.Substring(0, eq)] = eq < 0 ? null : network.Substring(eq + 1);
            }
            device.Install();
            device.Launch();

            var input = new BlockingCollection<string>();
            new Thread(() =>
            {
                string line;
                while ((line = Console.In.ReadLine()) != null) input.Add(line);
                input.Add("quit");
            }) { IsBackground = true }.Start();

            // The main thread's loop. A command runs once the screen has been still for a moment; one that names
            // something not (yet) on screen is retried for a while, as a user waits for it to appear; nothing is done
            // while a loading screen shows, unless a dialog is open over it.
            string shownPage = null, shownDialogs = "", pending = null;
            long stillSince = Environment.TickCount64, waitUntil = 0, giveUpAt = 0;
            while (true)
            {
                device.Run(50);
                string page = device.PageText, dialogs = device.DialogText;
                if (page != shownPage || dialogs != shownDialogs)
                {
                    if (page != shownPage) Console.Write(page.Length == 0 ? "(no screen)\n" : page);
                    if (dialogs != shownDialogs && dialogs.Length > 0) Console.Write(dialogs);
                    shownPage = page;
                    shownDialogs = dialogs;
                    stillSince = Environment.TickCount64;
                }
                long now = Environment.TickCount64;
                if (now < waitUntil || now - stillSince < 400 || (page.StartsWith("== Loading") && dialogs.Length == 0)) continue;
                if (pending == null)
                {
                    if (!input.TryTake(out pending)) continue;
                    pending = pending.Trim();
                    if (pending.Length == 0 || pending.StartsWith("#")) { pending = null; continue; }
                    giveUpAt = now + patience;
                }
                if (pending == "quit" || pending.StartsWith("wait")) Console.WriteLine("> " + pending);
                if (pending == "quit") return 0;
                if (pending.StartsWith("wait"))
                {
                    waitUntil = now + (int.TryParse(pending.Substring(4).Trim(), out int ms) ? ms : 1000);
                    pending = null;
                    continue;
                }
                s_running = pending;
                string failed = device.Execute(pending, now >= giveUpAt);
                s_running = null;
                if (failed == null || now >= giveUpAt || failed.StartsWith("unknown"))
                {
                    Console.WriteLine("> " + pending);
                    if (failed != null) Console.WriteLine("(" + failed + ")");
                    pending = null;
                    stillSince = Environment.TickCount64;
                }
            }
        }
    }
}
