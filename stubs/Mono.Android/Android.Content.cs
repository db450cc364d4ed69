// Stand-in for Mono.Android's Android.Content: Context, Intent, broadcasts, dialog interfaces, assets, content resolver.
using System;
using System.Collections.Generic;
using System.IO;
using Android.Content.PM;
using Android.Content.Res;
using Android.OS;
using Android.Runtime;

namespace Android.Content
{
    public abstract class Context : Java.Lang.Object
    {
        public const string AlarmService = "alarm";
        public const string InputMethodService = "input_method";
        public const string ConnectivityService = "connectivity";
        public const string WifiService = "wifi";
        public const string NfcService = "nfc";
        public const string BatteryService = "batterymanager";
        public const string LocationService = "location";

        protected Context() { }

        protected Context(IntPtr handle, JniHandleOwnership transfer) : base(handle, transfer) { }

        public virtual Context ApplicationContext => Android.App.Application.Context;
        public virtual string PackageName => AndroidHost.PackageName;
        public virtual PackageManager PackageManager => AndroidHost.PackageManager;
        public virtual AssetManager Assets => AndroidHost.Assets;
        public virtual ContentResolver ContentResolver => AndroidHost.ContentResolver;
        public virtual Resources Resources => AndroidHost.Resources;
        public virtual ApplicationInfo ApplicationInfo { get; } = new ApplicationInfo();

        public virtual Java.Lang.Object GetSystemService(string name) => AndroidHost.GetSystemService(name);

        /// <summary>
        /// Android can return null when shared storage is unavailable; this stub always creates the
        /// folder under the host's storage directory and returns it.
        /// </summary>
        public virtual Java.IO.File GetExternalFilesDir(string type)
        {
            var dir = Path.Combine(AndroidHost.ExternalStorageDirectory, "Android", "data", PackageName, "files", type ?? "");
            Directory.CreateDirectory(dir);
            return new Java.IO.File(dir);
        }


        public virtual void StartActivity(Intent intent) => AndroidHost.StartActivity(this, intent);

        public virtual void SendBroadcast(Intent intent) => AndroidHost.SendBroadcast(intent);

        public virtual Permission CheckCallingOrSelfPermission(string permission) => AndroidHost.CheckPermission(permission);

        public virtual Permission CheckSelfPermission(string permission) => AndroidHost.CheckPermission(permission);

        /// <summary>
        /// This stub always returns null, while Android returns the current sticky broadcast
        /// matching the filter, or null when there is none.
        /// </summary>
        public virtual Intent RegisterReceiver(BroadcastReceiver receiver, IntentFilter filter)
        {
            AndroidHost.RegisterReceiver(this, receiver, filter);
            return null;
        }

        public virtual void UnregisterReceiver(BroadcastReceiver receiver) => AndroidHost.UnregisterReceiver(receiver);
    }

    public class ContextWrapper : Context
    {
        public ContextWrapper() { }

        public ContextWrapper(IntPtr handle, JniHandleOwnership transfer) : base(handle, transfer) { }
    }

    [Flags]
    public enum ActivityFlags
    {
        GrantReadUriPermission = 0x1,
        GrantWriteUriPermission = 0x2,
        NoHistory = 0x40000000,
        SingleTop = 0x20000000,
        NewTask = 0x10000000,
        ClearTop = 0x04000000,
        ClearTask = 0x8000,
    }

    public class ComponentName : Java.Lang.Object
    {
        public ComponentName(string packageName, string className) { PackageName = packageName; ClassName = className; }
        public string PackageName { get; }
        public string ClassName { get; }
    }

    public class Intent : Java.Lang.Object
    {
        public const string ActionMain = "android.intent.action.MAIN";
        public const string ActionView = "android.intent.action.VIEW";
        public const string ActionInstallPackage = "android.intent.action.INSTALL_PACKAGE";

        private readonly Bundle _extras = new Bundle();

        public Intent() { }

        public Intent(string action) { Action = action; }

        public Intent(string action, Android.Net.Uri uri) { Action = action; Data = uri; }

        /// <summary>
        /// The packageContext argument is ignored here: the component's package always comes from
        /// the host, while Android takes it from packageContext.
        /// </summary>
        public Intent(Context packageContext, Type type)
        {
            ActivityType = type;
            Component = new ComponentName(AndroidHost.PackageName, type.FullName);
        }

        /// <summary>The activity class this intent names explicitly (null for an implicit intent).</summary>
        public Type ActivityType { get; }
        public ComponentName Component { get; private set; }
        public string Action { get; set; }
        public Android.Net.Uri Data { get; set; }
        public string Type { get; set; }
        public ActivityFlags Flags { get; set; }
        public string Package { get; set; }

        public Intent SetAction(string action) { Action = action; return this; }
        public Intent SetFlags(ActivityFlags flags) { Flags = flags; return this; }
        public Intent AddFlags(ActivityFlags flags) { Flags |= flags; return this; }
        public Intent SetDataAndType(Android.Net.Uri data, string type) { Data = data; Type = type; return this; }
        public Intent SetPackage(string packageName) { Package = packageName; return this; }
        public Intent SetComponent(ComponentName component) { Component = component; return this; }

        public Intent PutExtra(string name, string value) { _extras.PutString(name, value); return this; }

        public string GetStringExtra(string name) => _extras.GetString(name);

        public override string ToString() => $"Intent {{ act={Action} dat={Data} typ={Type} cmp={Component?.ClassName} flg={Flags} }}";
    }

    public class IntentFilter : Java.Lang.Object
    {
        private readonly List<string> _actions = new List<string>();

        public IntentFilter() { }

        public IntentFilter(string action) { _actions.Add(action); }

        public void AddAction(string action) => _actions.Add(action);

        public bool HasAction(string action) => _actions.Contains(action);

        public IEnumerable<string> Actions => _actions;
    }

    public abstract class BroadcastReceiver : Java.Lang.Object
    {
        protected BroadcastReceiver() { }

        public abstract void OnReceive(Context context, Intent intent);
    }

    public interface IDialogInterface
    {
        void Cancel();
        void Dismiss();
    }

    public static class DialogInterface
    {
        public const int ButtonPositive = -1;
        public const int ButtonNegative = -2;
    }

    public interface IDialogInterfaceOnDismissListener
    {
        void OnDismiss(IDialogInterface dialog);
    }


    public class DialogClickEventArgs : EventArgs
    {
        public DialogClickEventArgs(int which) { Which = which; }

        public int Which { get; }
    }

    public class ContentResolver : Java.Lang.Object
    {
    }
}

namespace Android.Content.Res
{
    public enum HardKeyboardHidden
    {
        Undefined = 0,
        No = 1,
        Yes = 2,
    }

    public enum Orientation
    {
        Undefined = 0,
        Portrait = 1,
        Landscape = 2,
    }

    public class Configuration : Java.Lang.Object
    {
        /// <summary>
        /// These are fixed defaults in this stub (keyboard hidden, portrait orientation); on
        /// Android they reflect the device's current configuration.
        /// </summary>
        public HardKeyboardHidden HardKeyboardHidden { get; set; } = HardKeyboardHidden.Yes;
        public Orientation Orientation { get; set; } = Orientation.Portrait;
    }

    public class Resources : Java.Lang.Object
    {
        public Configuration Configuration { get; } = new Configuration();
    }

    /// <summary>The app's assets: files in <see cref="AndroidHost.AssetsDirectory"/>.</summary>
    public class AssetManager : Java.Lang.Object
    {
        public Stream Open(string fileName)
        {
            var path = Path.Combine(AndroidHost.AssetsDirectory, fileName);
            if (!File.Exists(path)) throw new Java.IO.FileNotFoundException(fileName);
            return File.OpenRead(path);
        }

        public string[] List(string path)
        {
            var dir = Path.Combine(AndroidHost.AssetsDirectory, path ?? "");
            if (!Directory.Exists(dir)) return new string[0];
            var names = new List<string>();
            foreach (var entry in Directory.EnumerateFileSystemEntries(dir)) names.Add(Path.GetFileName(entry));
            return names.ToArray();
        }
    }
}

namespace Java.IO
{
    public class IOException : Java.Lang.Exception
    {
        public IOException(string message) : base(message) { }
    }

    public class FileNotFoundException : IOException
    {
        public FileNotFoundException(string message) : base(message) { }
    }
}

namespace Android.Content.PM
{
    public enum Permission
    {
        Denied = -1,
        Granted = 0,
    }

    [Flags]
    public enum ConfigChanges
    {
        Mcc = 0x1, Mnc = 0x2, Locale = 0x4, Touchscreen = 0x8, Keyboard = 0x10, KeyboardHidden = 0x20, Navigation = 0x40,
        Orientation = 0x80, ScreenLayout = 0x100, UiMode = 0x200, ScreenSize = 0x400, SmallestScreenSize = 0x800,
        Density = 0x1000, LayoutDirection = 0x2000, ColorMode = 0x4000, FontScale = 0x40000000,
    }

    public enum ScreenOrientation
    {
        Unspecified = -1, Landscape = 0, Portrait = 1, User = 2, Behind = 3, Sensor = 4, Nosensor = 5,
        SensorLandscape = 6, SensorPortrait = 7, ReverseLandscape = 8, ReversePortrait = 9, FullSensor = 10,
        UserLandscape = 11, UserPortrait = 12, FullUser = 13, Locked = 14,
    }

    public class InstallSourceInfo : Java.Lang.Object
    {
        public InstallSourceInfo(string installing) { InstallingPackageName = installing; }
        public string InstallingPackageName { get; }
    }

    public class PackageManager : Java.Lang.Object
    {
        /// <summary>Packages installed on the device (name → installer package name or null).</summary>
        public Dictionary<string, string> InstalledPackages { get; } = new Dictionary<string, string>();

        /// <summary>Features the device has (e.g. "android.hardware.camera.flash").</summary>
        public HashSet<string> SystemFeatures { get; } = new HashSet<string>();

        /// <summary>
        /// Android resolves the package's launcher activity and returns null when it has none. This
        /// stub returns an intent for any installed package, naming a component made from the
        /// package name plus ".Launcher".
        /// </summary>
        public Intent GetLaunchIntentForPackage(string packageName)
        {
            if (!InstalledPackages.ContainsKey(packageName)) return null;
            var intent = new Intent(Intent.ActionMain).SetPackage(packageName);
            intent.SetComponent(new ComponentName(packageName, packageName + ".Launcher"));
            return intent;
        }

        public string GetInstallerPackageName(string packageName)
        {
            if (!InstalledPackages.TryGetValue(packageName, out var installer)) throw new ArgumentException("Unknown package: " + packageName);
            return installer;
        }

        public InstallSourceInfo GetInstallSourceInfo(string packageName) => new InstallSourceInfo(GetInstallerPackageName(packageName));

        public bool HasSystemFeature(string name) => SystemFeatures.Contains(name);

        /// <summary>The app's own package info (version from the host); other packages: installed ones with no version.</summary>
        public PackageInfo GetPackageInfo(string packageName, PackageInfoFlags flags)
        {
            if (packageName == AndroidHost.PackageName) return new PackageInfo(packageName, AndroidHost.VersionName, AndroidHost.VersionCode);
            if (!InstalledPackages.ContainsKey(packageName)) throw new NameNotFoundException(packageName);
            // Other installed packages get no version name and version code 0 here, and the flags
            // are ignored, whereas Android reports the package's real version.
            return new PackageInfo(packageName, null, 0);
        }

        public class NameNotFoundException : Java.Lang.Exception
        {
            public NameNotFoundException(string name) : base(name) { }
        }
    }

    [Flags]
    public enum PackageInfoFlags { None = 0, Activities = 1, MetaData = 128 }

    public class PackageInfo : Java.Lang.Object
    {
        internal PackageInfo(string packageName, string versionName, long versionCode)
        {
            PackageName = packageName; VersionName = versionName; LongVersionCode = versionCode;
        }

        public string PackageName { get; }
        public string VersionName { get; }
        public long LongVersionCode { get; }
        public int VersionCode => (int)LongVersionCode;
    }

    public class ApplicationInfo : Java.Lang.Object
    {
        /// <summary>
        /// The PackageManager argument is ignored: the label always comes from the host rather than
        /// from the package's manifest.
        /// </summary>
        public string LoadLabel(PackageManager pm) => AndroidHost.AppLabel;
    }
}
