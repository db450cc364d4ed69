// Stand-in for Mono.Android's Android.OS: Bundle, Build, and the main thread's Looper/Handler/MessageQueue.
using System;
using System.Collections.Generic;
using System.Threading;
using Android.Runtime;

namespace Android.OS
{
    public enum BuildVersionCodes
    {
        Kitkat = 19, Lollipop = 21, M = 23, N = 24, NMr1 = 25, O = 26, OMr1 = 27, P = 28, Q = 29, R = 30, S = 31, Tiramisu = 33,
    }

    public static class Build
    {
        /// <summary>Maker of the device; the host may set it (e.g. "Zebra Technologies", "CHAINWAY").</summary>
        public static string Manufacturer { get; set; } = "Generic";
        /// <summary>
        /// On a device the Build values come from the system and cannot be set; here they are
        /// defaults that the host may overwrite.
        /// </summary>
        public static string Model { get; set; } = "PC";
        public static string Device { get; set; } = "pc";

        public static class VERSION
        {
            /// <summary>API level the app sees; the host may set it.</summary>
            public static BuildVersionCodes SdkInt { get; set; } = BuildVersionCodes.Q;
            /// <summary>
            /// On Android, Release is the user-visible version string, so Q gives "10". Here it is
            /// the API level as text, so Q gives "29".
            /// </summary>
            public static string Release => ((int)SdkInt).ToString();
        }

        public static class VersionCodes
        {
            public const int N = 24;
            public const int Q = 29;
            public const int R = 30;
        }
    }

    public class Bundle : Java.Lang.Object
    {
        private readonly Dictionary<string, object> _values = new Dictionary<string, object>();

        public Bundle() { }




        public void PutInt(string key, int value) => _values[key] = value;
        public void PutString(string key, string value) => _values[key] = value;

        public string GetString(string key) => _values.TryGetValue(key, out var v) ? v as string : null;
    }

    public static class Environment
    {
        /// <summary>The shared external storage ("/sdcard"), a folder of the host.</summary>
        public static Java.IO.File ExternalStorageDirectory
        {
            get
            {
                // Each read creates the folder on the host. Android only reports the path.
                System.IO.Directory.CreateDirectory(AndroidHost.ExternalStorageDirectory);
                return new Java.IO.File(AndroidHost.ExternalStorageDirectory);
            }
        }
    }

    public interface IBinder { }

    internal sealed class Binder : Java.Lang.Object, IBinder { }

    /// <summary>Queue of timed actions drained by one looper thread.</summary>
    public sealed class MessageQueue : Java.Lang.Object
    {
        private readonly object _lock = new object();
        private readonly List<(long due, long seq, Action action)> _items = new List<(long, long, Action)>();
        private long _seq;
        private bool _quitting;

        internal static long Now => System.Environment.TickCount64;

        internal bool Enqueue(Action action, long delayMillis)
        {
            lock (_lock)
            {
                if (_quitting) return false;
                var item = (Now + Math.Max(0, delayMillis), _seq++, action);
                int i = _items.FindIndex(x => x.due > item.Item1);
                if (i < 0) _items.Add(item); else _items.Insert(i, item);
                Monitor.PulseAll(_lock);
                return true;
            }
        }


        internal void Quit()
        {
            lock (_lock) { _quitting = true; Monitor.PulseAll(_lock); }
        }


        /// <summary>Takes the next due action, waiting up to <paramref name="waitMillis"/> (-1: until quit) for one.</summary>
        internal Action Next(int waitMillis)
        {
            long end = waitMillis < 0 ? long.MaxValue : Now + waitMillis;
            lock (_lock)
            {
                while (true)
                {
                    if (_quitting) return null;
                    long now = Now;
                    if (_items.Count > 0 && _items[0].due <= now)
                    {
                        var a = _items[0].action;
                        _items.RemoveAt(0);
                        return a;
                    }
                    if (now >= end) return null;
                    long until = Math.Min(end, _items.Count > 0 ? _items[0].due : long.MaxValue);
                    long wait = Math.Min(until - now, int.MaxValue);
                    Monitor.Wait(_lock, (int)Math.Max(1, wait));
                }
            }
        }
    }

    public sealed class Looper : Java.Lang.Object
    {
        private static readonly object s_lock = new object();
        private static Looper s_main;
        [ThreadStatic] private static Looper t_current;

        private Looper(Thread thread) { Thread = thread; Queue = new MessageQueue(); }

        public Thread Thread { get; private set; }
        public MessageQueue Queue { get; }
        public bool IsCurrentThread => Thread == System.Threading.Thread.CurrentThread;

        /// <summary>The main thread's looper; made for the calling thread when nothing has prepared it.</summary>
        public static Looper MainLooper
        {
            get { lock (s_lock) return s_main ??= Bind(new Looper(System.Threading.Thread.CurrentThread)); }
        }

        public static Looper MyLooper() => t_current ?? (s_main != null && s_main.IsCurrentThread ? s_main : null);


        /// <summary>Makes the calling thread the main thread (a former main looper that was never run is taken over);
        /// as in Xamarin.Android, awaits on it continue on it (its SynchronizationContext posts to the looper).</summary>
        public static void PrepareMainLooper()
        {
            lock (s_lock)
            {
                if (s_main == null) s_main = Bind(new Looper(System.Threading.Thread.CurrentThread));
                else { s_main.Thread = System.Threading.Thread.CurrentThread; t_current = s_main; }
            }
            SynchronizationContext.SetSynchronizationContext(new LooperSynchronizationContext(s_main));
        }

        private static Looper Bind(Looper looper)
        {
            if (looper.IsCurrentThread) t_current = looper;
            return looper;
        }


        /// <summary>Runs messages for up to <paramref name="millis"/> ms, including delayed ones that fall due meanwhile. Not an Android member.</summary>
        public int RunFor(int millis)
        {
            int n = 0;
            long end = MessageQueue.Now + millis;
            while (true)
            {
                long left = end - MessageQueue.Now;
                if (left < 0) return n;
                var action = Queue.Next((int)left);
                if (action == null) return n;
                action();
                n++;
            }
        }

        public void Quit() => Queue.Quit();
    }

    public class Handler : Java.Lang.Object
    {
        /// <summary>
        /// Android's parameterless Handler throws on a thread that never prepared a looper. Here
        /// such a thread falls back to the main looper, which MainLooper creates for the calling
        /// thread if none exists yet.
        /// </summary>
        public Handler() : this(Looper.MyLooper() ?? Looper.MainLooper) { }

        public Handler(Looper looper) { Looper = looper; }

        public Looper Looper { get; }

        public bool Post(Action action) => Looper.Queue.Enqueue(action, 0);

        public bool PostDelayed(Action action, long delayMillis) => Looper.Queue.Enqueue(action, delayMillis);

    }

    internal sealed class LooperSynchronizationContext : SynchronizationContext
    {
        private readonly Looper _looper;

        public LooperSynchronizationContext(Looper looper) { _looper = looper; }

        public override void Post(SendOrPostCallback d, object state) => _looper.Queue.Enqueue(() => d(state), 0);

        public override void Send(SendOrPostCallback d, object state)
        {
            if (_looper.IsCurrentThread) { d(state); return; }
            using (var done = new ManualResetEventSlim())
            {
                Exception error = null;
                _looper.Queue.Enqueue(() => { try { d(state); } catch (Exception e) { error = e; } finally { done.Set(); } }, 0);
                done.Wait();
                if (error != null) throw error;
            }
        }

        public override SynchronizationContext CreateCopy() => this;
    }
}
