// Stand-in for Xamarin.Essentials' Android Platform, AppInfo, DeviceInfo, DeviceDisplay, MainThread and exceptions.
using System;
using Android.App;
using Android.OS;
using Android.Runtime;

namespace Xamarin.Essentials
{
    public static class Platform
    {
        private static Activity s_initActivity;

        public static void Init(Activity activity, Bundle bundle)
        {
            s_initActivity = activity;
        }

        /// <summary>The activity on top (the host tracks the activities, as Essentials' lifecycle callbacks do).</summary>
        public static Activity CurrentActivity => AndroidHost.CurrentActivity ?? s_initActivity;

    }

    public class FeatureNotSupportedException : NotSupportedException
    {
        public FeatureNotSupportedException() { }
        public FeatureNotSupportedException(string message) : base(message) { }
    }


    public class PermissionException : UnauthorizedAccessException
    {
        public PermissionException(string message) : base(message) { }
    }

    public static class MainThread
    {
        public static bool IsMainThread => Looper.MainLooper.IsCurrentThread;
    }

    public static class AppInfo
    {
        private static Android.Content.PM.PackageInfo Info =>
            Application.Context.PackageManager.GetPackageInfo(Application.Context.PackageName, Android.Content.PM.PackageInfoFlags.None);

        public static string PackageName => Application.Context.PackageName;

        public static string Name => Application.Context.ApplicationInfo.LoadLabel(Application.Context.PackageManager);

        public static string VersionString => Info.VersionName;

        public static Version Version => Version.TryParse(VersionString, out var v) ? v : new Version(0, 0);

        public static string BuildString => Info.LongVersionCode.ToString(System.Globalization.CultureInfo.InvariantCulture);
    }

    public readonly struct DevicePlatform : IEquatable<DevicePlatform>
    {
        private readonly string _name;
        private DevicePlatform(string name) { _name = name; }
        public static DevicePlatform Android { get; } = new DevicePlatform("Android");
        public bool Equals(DevicePlatform other) => _name == other._name;
        public override bool Equals(object obj) => obj is DevicePlatform p && Equals(p);
        public override int GetHashCode() => _name?.GetHashCode() ?? 0;
        public static bool operator ==(DevicePlatform a, DevicePlatform b) => a.Equals(b);
        public static bool operator !=(DevicePlatform a, DevicePlatform b) => !a.Equals(b);
        public override string ToString() => _name ?? string.Empty;
    }

    public readonly struct DeviceIdiom : IEquatable<DeviceIdiom>
    {
        private readonly string _name;
        private DeviceIdiom(string name) { _name = name; }
        public static DeviceIdiom Phone { get; } = new DeviceIdiom("Phone");
        public bool Equals(DeviceIdiom other) => _name == other._name;
        public override bool Equals(object obj) => obj is DeviceIdiom p && Equals(p);
        public override int GetHashCode() => _name?.GetHashCode() ?? 0;
        public static bool operator ==(DeviceIdiom a, DeviceIdiom b) => a.Equals(b);
        public static bool operator !=(DeviceIdiom a, DeviceIdiom b) => !a.Equals(b);
        public override string ToString() => _name ?? string.Empty;
    }

    public enum DeviceType { Unknown = 0, Physical = 1, Virtual = 2 }

    public static class DeviceInfo
    {
        public static string Manufacturer => Build.Manufacturer;
        public static string Model => Build.Model;
        public static string Name => Build.Device;
        public static string VersionString => Build.VERSION.Release;
        public static DevicePlatform Platform => DevicePlatform.Android;
        /// <summary>
        /// Idiom is always Phone and DeviceType always Physical here, while Essentials works both
        /// out from the device, so tablets and emulators are not told apart.
        /// </summary>
        public static DeviceIdiom Idiom => DeviceIdiom.Phone;
        public static DeviceType DeviceType => DeviceType.Physical;
    }


    public readonly struct DisplayInfo
    {
        public DisplayInfo(double width, double height)
        {
            Width = width; Height = height;
        }

        public double Width { get; }
        public double Height { get; }
    }

    /// <summary>
    /// KeepScreenOn only stores the value and touches no window, unlike Essentials, which sets
    /// FLAG_KEEP_SCREEN_ON on the current activity.
    /// </summary>
    public static class DeviceDisplay
    {
        /// <summary>Whether the activity's window keeps the screen on (FLAG_KEEP_SCREEN_ON).</summary>
        public static bool KeepScreenOn { get; set; }

        /// <summary>The display in pixels: a 1080×1920 phone, turned as the resources' configuration says.</summary>
        public static DisplayInfo MainDisplayInfo =>
            AndroidHost.Configuration.Orientation == Android.Content.Res.Orientation.Landscape
                ? new DisplayInfo(1920, 1080)
                : new DisplayInfo(1080, 1920);
    }
}
