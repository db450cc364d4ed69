// Not an Android type: the host side of this stand-in, i.e. what the device/OS does around the app
// (starting the application and activities, the activity stack, permissions, broadcasts, dialogs, toasts,
// system services, device settings). A start program or a test drives the app through it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Content.Res;
using Android.OS;

namespace Android.Runtime
{
    public static class AndroidHost
    {
        private static readonly object s_lock = new object();
        private static readonly List<Activity> s_activities = new List<Activity>();
        private static readonly List<(Context ctx, BroadcastReceiver receiver, IntentFilter filter)> s_receivers = new List<(Context, BroadcastReceiver, IntentFilter)>();

        /// <summary>The app's package name.</summary>
        public static string PackageName { get; set; } = "app.package";

        /// <summary>The device's storage: $ANDROID_STUB_DATA or ~/.android-stub.</summary>
        public static string DeviceDirectory
        {
            get => s_deviceDir ?? System.Environment.GetEnvironmentVariable("ANDROID_STUB_DATA") ??
                       Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.UserProfile), ".android-stub");
            set => s_deviceDir = value;
        }
        private static string s_deviceDir;

        /// <summary>The app's private data folder (preferences, granted permissions…): &lt;device&gt;/data/&lt;package&gt;.</summary>
        public static string DataDirectory
        {
            get => s_dataDir ?? Path.Combine(DeviceDirectory, "data", PackageName);
            set => s_dataDir = value;
        }
        private static string s_dataDir;

        /// <summary>The shared external storage: &lt;device&gt;/sdcard.</summary>
        public static string ExternalStorageDirectory => Path.Combine(DeviceDirectory, "sdcard");

        /// <summary>Folder the app's assets are read from ($ANDROID_STUB_ASSETS or ./Assets next to the program).</summary>
        public static string AssetsDirectory { get; set; } = System.Environment.GetEnvironmentVariable("ANDROID_STUB_ASSETS") ?? Path.Combine(AppContext.BaseDirectory, "Assets");

        /// <summary>The app's label and version (manifest versionName / versionCode); default: from the entry assembly.</summary>
        public static string AppLabel { get; set; } = System.Reflection.Assembly.GetEntryAssembly()?.GetName().Name ?? "App";
        public static string VersionName { get; set; } = System.Reflection.Assembly.GetEntryAssembly()?.GetName().Version?.ToString(3) ?? "1.0.0";
        public static long VersionCode { get; set; } = System.Reflection.Assembly.GetEntryAssembly()?.GetName().Version?.Revision is int r && r > 0 ? r : 1;

        public static TextWriter LogWriter { get; set; } = Console.Error;

        public static PackageManager PackageManager { get; } = new PackageManager();
        public static AssetManager Assets { get; } = new AssetManager();
        public static ContentResolver ContentResolver { get; } = new ContentResolver();
        public static Resources Resources { get; } = new Resources();
        public static Configuration Configuration => Resources.Configuration;
        public static Android.Net.ConnectivityManager Connectivity { get; } = new Android.Net.ConnectivityManager();
        public static Android.Net.Wifi.WifiManager Wifi { get; } = new Android.Net.Wifi.WifiManager();
        public static AlarmManager Alarms { get; } = new AlarmManager();
        public static BatteryManager Battery { get; } = new BatteryManager();
        public static Android.Locations.LocationManager Locations { get; } = new Android.Locations.LocationManager();
        public static Android.Views.InputMethods.InputMethodManager InputMethods { get; } = new Android.Views.InputMethods.InputMethodManager();

        /// <summary>The NFC adapter, or null for a device without NFC.</summary>
        public static Android.Nfc.NfcAdapter Nfc { get; set; } = new Android.Nfc.NfcAdapter();

        /// <summary>Settings.Secure values (android_id is made from the machine name).</summary>
        public static Dictionary<string, string> SecureSettings { get; } = new Dictionary<string, string>
        {
            [Android.Provider.Settings.Secure.AndroidId] = MakeAndroidId(),
        };

        /// <summary>Authorities of the FileProviders the manifest declares.</summary>
        public static HashSet<string> FileProviderAuthorities { get; } = new HashSet<string>();

        /// <summary>Permissions the manifest declares (null: no manifest loaded, every request is asked).</summary>
        public static HashSet<string> DeclaredPermissions { get; private set; }

        /// <summary>Runtime ("dangerous") permissions: the user grants them; other declared ones are granted at install.</summary>
        public static HashSet<string> DangerousPermissions { get; } = new HashSet<string>
        {
            "android.permission.CAMERA", "android.permission.READ_EXTERNAL_STORAGE", "android.permission.WRITE_EXTERNAL_STORAGE",
            "android.permission.ACCESS_FINE_LOCATION", "android.permission.ACCESS_COARSE_LOCATION", "android.permission.ACCESS_BACKGROUND_LOCATION",
            "android.permission.RECORD_AUDIO", "android.permission.READ_PHONE_STATE", "android.permission.CALL_PHONE",
            "android.permission.READ_CONTACTS", "android.permission.WRITE_CONTACTS", "android.permission.READ_CALENDAR", "android.permission.WRITE_CALENDAR",
        };

        /// <summary>Installs the app as its AndroidManifest.xml says: package name, version, label, declared permissions
        /// (the non-runtime ones granted) and FileProvider authorities.</summary>
        public static void LoadManifest(string path)
        {
            System.Xml.Linq.XNamespace android = "http://schemas.android.com/apk/res/android";
            var root = System.Xml.Linq.XDocument.Load(path).Root;
            string Attr(System.Xml.Linq.XElement e, string name) => (string)e.Attribute(android + name);
            if ((string)root.Attribute("package") is string package && package.Length > 0) PackageName = package;
            if (Attr(root, "versionName") is string vn) VersionName = vn;
            if (long.TryParse(Attr(root, "versionCode"), out var vc)) VersionCode = vc;
            var app = root.Element("application");
            if (app != null && Attr(app, "label") is string label && !label.StartsWith("@")) AppLabel = label;
            lock (s_lock)
            {
                DeclaredPermissions = new HashSet<string>(root.Elements("uses-permission").Select(e => Attr(e, "name")).Where(n => n != null));
                foreach (var p in DeclaredPermissions.Where(p => !DangerousPermissions.Contains(p))) GrantedPermissions.Add(p);
            }
            if (app != null)
                foreach (var provider in app.Elements("provider"))
                    foreach (var authority in (Attr(provider, "authorities") ?? "").Split(';', StringSplitOptions.RemoveEmptyEntries))
                        FileProviderAuthorities.Add(authority);
        }

        /// <summary>Permissions granted to the app (runtime grants are kept in the data directory, as a device keeps them).</summary>
        public static HashSet<string> GrantedPermissions { get; } = new HashSet<string>();

        private static string GrantsFile => Path.Combine(DataDirectory, "granted_permissions.txt");

        /// <summary>The user grants (or, with false, revokes) a permission in the system settings.</summary>
        public static void SetPermission(string permission, bool granted)
        {
            lock (s_lock)
            {
                if (granted) GrantedPermissions.Add(permission); else GrantedPermissions.Remove(permission);
                var runtime = GrantedPermissions.Where(p => DangerousPermissions.Contains(p)).ToList();
                Directory.CreateDirectory(DataDirectory);
                File.WriteAllLines(GrantsFile, runtime);
            }
        }


        /// <summary>Intents for other apps (installer, other packages…): the host may show or record them.</summary>
        public static Action<Intent> ExternalIntentHandler { get; set; } = i => LogWriter?.WriteLine("I/ActivityManager: START " + i);

        /// <summary>What JavaSystem.Exit does (default: ends the process).</summary>
        public static Action<int> ExitHandler { get; set; } = System.Environment.Exit;

        public static event Action<Android.Widget.Toast> ToastShown;

        /// <summary>The camera's flash was switched on (true) or off.</summary>
        public static Action<bool> TorchSwitched { get; set; }

        public static Application Application { get; private set; }

        /// <summary>The activity on top of the stack.</summary>
        public static Activity CurrentActivity { get { lock (s_lock) return s_activities.LastOrDefault(a => !a.IsFinishing); } }

        public static IReadOnlyList<Activity> Activities { get { lock (s_lock) return s_activities.ToList(); } }

        /// <summary>Creates the application (through its (IntPtr, JniHandleOwnership) constructor, as the runtime does) on the calling thread, which becomes the main thread.</summary>
        public static Application StartApplication(Type applicationType)
        {
            Looper.PrepareMainLooper();
            lock (s_lock)
                if (File.Exists(GrantsFile)) GrantedPermissions.UnionWith(File.ReadAllLines(GrantsFile).Where(l => l.Length > 0));
            var ctor = applicationType.GetConstructor(new[] { typeof(IntPtr), typeof(JniHandleOwnership) });
            var app = (Application)(ctor != null ? ctor.Invoke(new object[] { IntPtr.Zero, JniHandleOwnership.DoNotTransfer }) : Activator.CreateInstance(applicationType));
            Application = app;
            Application.Context = app;
            app.OnCreate();
            return app;
        }

        /// <summary>The intent the launcher sends for the activity marked MainLauncher=true in <paramref name="appAssembly"/>.</summary>
        public static Intent LauncherIntent(System.Reflection.Assembly appAssembly)
        {
            var type = appAssembly.GetTypes().FirstOrDefault(t => typeof(Activity).IsAssignableFrom(t) &&
                t.GetCustomAttributes(typeof(ActivityAttribute), false).Cast<ActivityAttribute>().Any(a => a.MainLauncher));
            if (type == null) throw new InvalidOperationException("No activity with MainLauncher = true in " + appAssembly.GetName().Name);
            return new Intent(Application.Context, type).SetAction(Intent.ActionMain).AddFlags(ActivityFlags.NewTask);
        }

        internal static void StartActivity(Context from, Intent intent)
        {
            if (intent.ActivityType != null) new Handler(Looper.MainLooper).Post(() => LaunchActivity(intent));
            else ExternalIntentHandler?.Invoke(intent);
            if (IsOwnAppDetails(intent)) new Handler(Looper.MainLooper).Post(() => LaunchActivity(intent, typeof(AppInfoActivity)));
        }

        internal static void StartActivityForResult(Activity from, Intent intent, int requestCode)
        {
            if (intent.ActivityType == null) { ExternalIntentHandler?.Invoke(intent); return; }
            StartActivity(from, intent);
        }

        /// <summary>The Settings app's "App info" screen for this app: the device shows it (<see cref="AppInfoActivity"/>).</summary>
        private static bool IsOwnAppDetails(Intent intent) =>
            intent.ActivityType == null && intent.Action == AppInfoActivity.ActionApplicationDetailsSettings && intent.Data?.ToString() == "package:" + PackageName;

        /// <summary>Creates the activity the intent names (or <paramref name="activityType"/>, a screen of the device's own)
        /// and drives it to resumed (OnCreate, OnStart, OnResume); the one below is paused and stopped.</summary>
        public static Activity LaunchActivity(Intent intent, Type activityType = null)
        {
            var below = CurrentActivity;
            var activity = (Activity)Activator.CreateInstance(activityType ?? intent.ActivityType);
            activity.Intent = intent;
            var declared = activity.GetType().GetCustomAttributes(typeof(ActivityAttribute), false).Cast<ActivityAttribute>().FirstOrDefault();
            if (declared != null)
            {
                activity.RequestedOrientation = declared.ScreenOrientation;
            }
            lock (s_lock)
            {
                if ((intent.Flags & ActivityFlags.ClearTask) != 0) s_activities.Clear();
                s_activities.Add(activity);
            }
            below?.PerformPause();
            activity.PerformCreate(null);
            if (activity.IsFinishing) { below?.PerformResume(); return activity; }
            activity.PerformStart();
            activity.PerformResume();
            below?.PerformStop();
            return activity;
        }

        /// <summary>Dialogs on screen, the newest last.</summary>
        public static IReadOnlyList<Dialog> Dialogs { get { lock (s_lock) return s_dialogs.ToList(); } }
        private static readonly List<Dialog> s_dialogs = new List<Dialog>();

        /// <summary>The back key: cancels the newest dialog, or else calls the top activity's OnBackPressed (which finishes it unless overridden).</summary>
        public static void PressBack()
        {
            Dialog dialog;
            lock (s_lock) dialog = s_dialogs.LastOrDefault();
            if (dialog != null) dialog.Cancel();
            else CurrentActivity?.PerformBackPressed();
        }

        internal static void FinishActivity(Activity activity)
        {
            bool wasTop = CurrentActivity == null || activity == Activities.LastOrDefault();
            new Handler(Looper.MainLooper).Post(() =>
            {
                lock (s_lock) s_activities.Remove(activity);
                if (activity.LifecycleState == "resumed") activity.PerformPause();
                if (activity.LifecycleState == "paused" || activity.LifecycleState == "started") activity.PerformStop();
                activity.PerformDestroy();
                var top = CurrentActivity;
                if (wasTop && top != null && top.LifecycleState != "resumed")
                {
                    if (top.LifecycleState == "stopped") { top.PerformRestart(); top.PerformStart(); }
                    top.PerformResume();
                }
            });
        }

        internal static void FinishAffinity(Activity activity)
        {
            List<Activity> toFinish;
            lock (s_lock)
            {
                int i = s_activities.IndexOf(activity);
                toFinish = i < 0 ? new List<Activity> { activity } : s_activities.Take(i + 1).ToList();
            }
            foreach (var a in Enumerable.Reverse(toFinish)) a.Finish();
        }

        internal static Permission CheckPermission(string permission)
        {
            lock (s_lock) return GrantedPermissions.Contains(permission) ? Permission.Granted : Permission.Denied;
        }

        /// <summary>Asks the user for each requested permission not yet granted (a permission group once), then posts the
        /// activity's OnRequestPermissionsResult. The question is the system dialog "Allow … to …?" with the buttons Allow
        /// and Deny (back: deny).</summary>
        internal static void RequestPermissions(Activity activity, string[] permissions, int requestCode)
        {
            var results = new Permission[permissions.Length];
            var answers = new Dictionary<string, bool>();

            void Answer(int i, bool granted)
            {
                answers[PermissionGroup(permissions[i])] = granted;
                if (granted) SetPermission(permissions[i], true);
                results[i] = granted ? Permission.Granted : Permission.Denied;
            }

            void Ask(int i)
            {
                if (i == permissions.Length)
                {
                    activity.OnRequestPermissionsResult(requestCode, permissions, results);
                    return;
                }
                var p = permissions[i];
                if (CheckPermission(p) == Permission.Granted) { results[i] = Permission.Granted; Ask(i + 1); return; }
                if (DeclaredPermissions != null && !DeclaredPermissions.Contains(p)) { results[i] = Permission.Denied; Ask(i + 1); return; }
                if (answers.TryGetValue(PermissionGroup(p), out var earlier)) { Answer(i, earlier); Ask(i + 1); return; }

                bool answered = false;
                new AlertDialog.Builder(activity)
                    .SetTitle($"Allow {AppLabel} to {PermissionText(p)}?")
                    .SetPositiveButton("Allow", (sender, e) => { answered = true; Answer(i, true); })
                    .SetNegativeButton("Deny", (sender, e) => { answered = true; Answer(i, false); })
                    .SetOnDismissListener(new DismissListener(() =>
                    {
                        if (!answered) Answer(i, false);
                        new Handler(Looper.MainLooper).Post(() => Ask(i + 1));
                    }))
                    .Show();
            }

            new Handler(Looper.MainLooper).Post(() => Ask(0));
        }

        internal static string PermissionGroup(string permission)
        {
            switch (permission)
            {
                case "android.permission.READ_EXTERNAL_STORAGE":
                case "android.permission.WRITE_EXTERNAL_STORAGE": return "storage";
                case "android.permission.ACCESS_FINE_LOCATION":
                case "android.permission.ACCESS_COARSE_LOCATION": return "location";
                default: return permission;
            }
        }

        private static string PermissionText(string permission)
        {
            switch (PermissionGroup(permission))
            {
                case "android.permission.CAMERA": return "take pictures and record video";
                case "storage": return "access photos, media, and files on your device";
                case "location": return "access this device's location";
                default: return "use " + permission;
            }
        }

        private sealed class DismissListener : Java.Lang.Object, IDialogInterfaceOnDismissListener
        {
            private readonly Action _action;
            public DismissListener(Action action) { _action = action; }
            public void OnDismiss(IDialogInterface dialog) => _action();
        }

        internal static void RegisterReceiver(Context ctx, BroadcastReceiver receiver, IntentFilter filter)
        {
            lock (s_lock) s_receivers.Add((ctx, receiver, filter));
        }

        internal static void UnregisterReceiver(BroadcastReceiver receiver)
        {
            lock (s_lock)
            {
                if (s_receivers.RemoveAll(r => r.receiver == receiver) == 0) throw new ArgumentException("Receiver not registered: " + receiver);
            }
        }

        /// <summary>Delivers a broadcast to the receivers whose filter has its action, on the main thread.</summary>
        public static void SendBroadcast(Intent intent)
        {
            List<(Context ctx, BroadcastReceiver receiver, IntentFilter filter)> targets;
            lock (s_lock) targets = s_receivers.Where(r => r.filter.HasAction(intent.Action)).ToList();
            foreach (var t in targets) new Handler(Looper.MainLooper).Post(() => t.receiver.OnReceive(t.ctx, intent));
        }

        internal static Java.Lang.Object GetSystemService(string name)
        {
            switch (name)
            {
                case Context.AlarmService: return Alarms;
                case Context.InputMethodService: return InputMethods;
                case Context.ConnectivityService: return Connectivity;
                case Context.WifiService: return Wifi;
                case Context.BatteryService: return Battery;
                case Context.LocationService: return Locations;
                default: return null;
            }
        }


        internal static void OnDialogShown(Dialog dialog)
        {
            lock (s_lock) s_dialogs.Add(dialog);
        }

        internal static void OnDialogDismissed(Dialog dialog)
        {
            lock (s_lock) s_dialogs.Remove(dialog);
        }

        internal static void OnToast(Android.Widget.Toast toast)
        {
            LogWriter?.WriteLine("I/Toast: " + toast.Text);
            ToastShown?.Invoke(toast);
        }

        internal static void Exit(int status) => ExitHandler(status);

        private static string MakeAndroidId()
        {
            ulong h = 1469598103934665603;
            foreach (char c in System.Environment.MachineName) h = (h ^ c) * 1099511628211;
            return h.ToString("x16");
        }
    }
}
