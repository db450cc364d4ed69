// Stand-in for Mono.Android's Android.Nfc, Android.Provider, Android.Util, Android.Manifest and namespaces the app only names in `using` lines.
using System;
using System.Linq;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;

namespace Android.Nfc
{
    [Flags]
    public enum NfcReaderFlags { NfcA = 1, NfcB = 2, NfcF = 4, NfcV = 8, NfcBarcode = 16, SkipNdefCheck = 128, NoPlatformSounds = 256 }

    public class Tag : Java.Lang.Object
    {
        private readonly byte[] _id;

        /// <summary>A tag as the reader saw it: its id and, for an NDEF tag, its message. Not an Android constructor.</summary>
        public Tag(byte[] id, NdefMessage ndefMessage = null) { _id = id; NdefMessage = ndefMessage; }

        internal NdefMessage NdefMessage { get; }

        public byte[] GetId() => _id.ToArray();

    }


    public class NdefMessage : Java.Lang.Object
    {
    }

    public class NfcAdapter : Java.Lang.Object
    {
        private IReaderCallback _callback;

        internal NfcAdapter() { }

        public bool IsEnabled { get; set; } = true;

        /// <summary>The device's adapter, or null when the host says it has no NFC.</summary>
        public static NfcAdapter GetDefaultAdapter(Context context) => AndroidHost.Nfc;

        public void EnableReaderMode(Activity activity, IReaderCallback callback, NfcReaderFlags flags, Bundle extras)
        {
            _callback = callback;
        }

        public void DisableReaderMode(Activity activity) => _callback = null;


        /// <summary>Hands a tag held to the reader to the reader-mode callback (off the main thread, as on a device). Not an Android member.</summary>
        public bool DeliverTag(Tag tag)
        {
            var cb = _callback;
            if (cb == null || !IsEnabled) return false;
            System.Threading.Tasks.Task.Run(() => cb.OnTagDiscovered(tag)).Wait();
            return true;
        }

        public interface IReaderCallback
        {
            void OnTagDiscovered(Tag tag);
        }
    }
}

namespace Android.Nfc.Tech
{
    public sealed class Ndef : Java.Lang.Object
    {
        private Ndef(Tag tag) { Tag = tag; }

        public Tag Tag { get; }

        /// <summary>The NDEF view of a tag, or null when the tag isn't NDEF formatted.</summary>
        public static Ndef Get(Tag tag) => tag?.NdefMessage != null ? new Ndef(tag) : null;
    }
}

namespace Android.Provider
{
    public static class Settings
    {
        public static class Secure
        {
            public const string AndroidId = "android_id";

            public static string GetString(ContentResolver resolver, string name) =>
                AndroidHost.SecureSettings.TryGetValue(name, out var v) ? v : null;
        }
    }
}

namespace Android.Util
{
    /// <summary>Android's logcat: lines go to <see cref="AndroidHost.LogWriter"/> (standard error by default).</summary>
    public static class Log
    {
        private static int Write(char level, string tag, string msg)
        {
            var line = $"{level}/{tag}: {msg}";
            lock (typeof(Log)) AndroidHost.LogWriter?.WriteLine(line);
            return line.Length;
        }

        public static int Info(string tag, string msg) => Write('I', tag, msg);
        public static int Warn(string tag, string msg) => Write('W', tag, msg);
        public static int Error(string tag, string msg) => Write('E', tag, msg);
        public static int Error(string tag, string format, params object[] args) => Write('E', tag, args == null || args.Length == 0 ? format : Format(format, args));
        public static int Info(string tag, string format, params object[] args) => Write('I', tag, args == null || args.Length == 0 ? format : Format(format, args));

        private static string Format(string format, object[] args)
        {
            try { return string.Format(format, args); }
            catch (FormatException) { return format + " " + string.Join(" ", args); }
        }
    }
}

namespace Android
{
    public static class Manifest
    {
        public static class Permission
        {
            public const string Camera = "android.permission.CAMERA";
            public const string Nfc = "android.permission.NFC";
            public const string ReadExternalStorage = "android.permission.READ_EXTERNAL_STORAGE";
            public const string WriteExternalStorage = "android.permission.WRITE_EXTERNAL_STORAGE";
            public const string AccessFineLocation = "android.permission.ACCESS_FINE_LOCATION";
            public const string Vibrate = "android.permission.VIBRATE";
        }
    }
}

// Namespaces the app names in `using` lines only; each holds one small type so the namespace exists.
namespace Android.Media
{
    public enum Stream { Music = 3, Notification = 5 }
}

namespace Android.Hardware
{
    public enum CameraFacing { Back = 0, Front = 1 }
}

namespace Android.Hardware.Camera2
{
    public enum CameraAccessErrorType { CameraDisabled = 1, CameraDisconnected = 2, CameraError = 3 }
}

namespace Android.OS
{
    public enum BatteryPlugged { None = 0, Ac = 1, Usb = 2, Wireless = 4 }

    /// <summary>The device's battery; the host sets its level and charger.</summary>
    public class BatteryManager : Java.Lang.Object
    {
        public bool Present { get; set; } = true;
        /// <summary>Charge in percent (0-100).</summary>
        public int Level { get; set; } = 100;
        public BatteryPlugged Plugged { get; set; } = BatteryPlugged.Ac;
    }
}

namespace Android.Locations
{
    public class Location : Java.Lang.Object
    {
        public Location(string provider) { Provider = provider; }
        public string Provider { get; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        /// <summary>Fix time, milliseconds since the epoch (UTC).</summary>
        public long Time { get; set; }
    }

    /// <summary>Location fixes: the host records the last known one per provider.</summary>
    public class LocationManager : Java.Lang.Object
    {

        private readonly System.Collections.Generic.Dictionary<string, Location> _last = new System.Collections.Generic.Dictionary<string, Location>();

        public Location GetLastKnownLocation(string provider) => _last.TryGetValue(provider, out var l) ? l : null;

        public System.Collections.Generic.IList<string> GetProviders(bool enabledOnly) => new System.Collections.Generic.List<string>(_last.Keys);

    }
}
