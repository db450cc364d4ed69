// Stand-in for Mono.Android's Android.App: Application, Activity, AlertDialog, PendingIntent, AlarmManager and the manifest attributes.
using System;
using System.Collections.Generic;
using Android.Content;
using Android.Content.PM;
using Android.Content.Res;
using Android.OS;
using Android.Runtime;
using Android.Views;

namespace Android.App
{
    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
    public sealed class ActivityAttribute : Attribute
    {
        public string Theme { get; set; }
        public string Icon { get; set; }
        public string RoundIcon { get; set; }
        public bool MainLauncher { get; set; }
        public bool NoHistory { get; set; }
        public bool TurnScreenOn { get; set; }
        public ConfigChanges ConfigurationChanges { get; set; }
        public ScreenOrientation ScreenOrientation { get; set; } = ScreenOrientation.Unspecified;
        public SoftInput WindowSoftInputMode { get; set; }
    }

    [AttributeUsage(AttributeTargets.Class, AllowMultiple = false, Inherited = false)]
    public sealed class ApplicationAttribute : Attribute
    {
        public bool Debuggable { get; set; }
    }


    public enum Result { Canceled = 0, Ok = -1, FirstUser = 1 }

    public class Application : ContextWrapper
    {
        /// <summary>The application context, set when the host starts the application.</summary>
        public static Context Context { get; internal set; }

        public Application() { }

        public Application(IntPtr handle, JniHandleOwnership transfer) : base(handle, transfer) { }

        public override Context ApplicationContext => this;

        public virtual void OnCreate() { }

    }

    public class Window : Java.Lang.Object
    {
        internal Window(Activity activity)
        {
            DecorView = new View(activity);
            DecorView.DispatchAttachedToWindow(true);
        }

        public View DecorView { get; }


    }

    public class Activity : ContextWrapper
    {
        private Window _window;

        public Activity() { }

        public Activity(IntPtr handle, JniHandleOwnership transfer) : base(handle, transfer) { }

        public Intent Intent { get; set; }
        public Window Window => _window ??= new Window(this);
        public View CurrentFocus { get; set; }
        public ScreenOrientation RequestedOrientation { get; set; } = ScreenOrientation.Unspecified;
        public bool IsFinishing { get; private set; }
        public override Resources Resources => AndroidHost.Resources;

        /// <summary>The state the host last drove this activity to (created, started, resumed…). Not an Android member.</summary>
        public string LifecycleState { get; private set; } = "initialized";

        protected virtual void OnCreate(Bundle savedInstanceState) { }
        protected virtual void OnStart() { }
        protected virtual void OnRestart() { }
        protected virtual void OnResume() { }
        protected virtual void OnPause() { }
        protected virtual void OnStop() { }
        protected virtual void OnDestroy() { }
        protected virtual void OnActivityResult(int requestCode, [GeneratedEnum] Result resultCode, Intent data) { }
        public virtual void OnRequestPermissionsResult(int requestCode, string[] permissions, [GeneratedEnum] Permission[] grantResults) { }
        public virtual void OnConfigurationChanged(Configuration newConfig) { }
        public virtual void OnBackPressed() { Finish(); }


        public void StartActivityForResult(Intent intent, int requestCode) => AndroidHost.StartActivityForResult(this, intent, requestCode);

        public void RequestPermissions(string[] permissions, int requestCode) => AndroidHost.RequestPermissions(this, permissions, requestCode);

        public virtual void Finish()
        {
            if (IsFinishing) return;
            IsFinishing = true;
            AndroidHost.FinishActivity(this);
        }

        /// <summary>Finishes this activity and every one below it in the task.</summary>
        public void FinishAffinity() => AndroidHost.FinishAffinity(this);

        internal void PerformCreate(Bundle state) { LifecycleState = "created"; OnCreate(state); }
        internal void PerformStart() { LifecycleState = "started"; OnStart(); }
        internal void PerformRestart() { OnRestart(); }
        internal void PerformResume() { LifecycleState = "resumed"; OnResume(); }
        internal void PerformPause() { LifecycleState = "paused"; OnPause(); }
        internal void PerformStop() { LifecycleState = "stopped"; OnStop(); }
        internal void PerformDestroy() { LifecycleState = "destroyed"; OnDestroy(); }
        internal void PerformBackPressed() => OnBackPressed();
    }

    [Flags]
    public enum PendingIntentFlags
    {
        OneShot = 0x40000000,
        NoCreate = 0x20000000,
        CancelCurrent = 0x10000000,
        UpdateCurrent = 0x08000000,
        Immutable = 0x04000000,
    }

    public sealed class PendingIntent : Java.Lang.Object
    {
        private PendingIntent(Context context, Intent intent) { Context = context; Intent = intent; }

        public Context Context { get; }
        public Intent Intent { get; }

        /// <summary>
        /// Every call builds a new object and ignores requestCode and flags, unlike Android. There,
        /// an equal intent with the same request code yields the same pending intent, and flags
        /// such as NoCreate or UpdateCurrent change the result. Here AlarmManager.Cancel only
        /// matches the very object that Set was given.
        /// </summary>
        public static PendingIntent GetActivity(Context context, int requestCode, Intent intent, PendingIntentFlags flags) => new PendingIntent(context, intent);

        public void Send() => AndroidHost.StartActivity(Context, Intent);
    }

    public enum AlarmType { RtcWakeup = 0, Rtc = 1, ElapsedRealtimeWakeup = 2, ElapsedRealtime = 3 }

    public class AlarmManager : Java.Lang.Object
    {
        /// <summary>Alarms set and not yet fired: (wall-clock millis, intent). Not an Android member.</summary>
        public List<(long TriggerAtMillis, PendingIntent Operation)> Pending { get; } = new List<(long, PendingIntent)>();

        /// <summary>
        /// The alarm type is ignored and triggerAtMillis is always read as wall-clock time, unlike
        /// Android, where the ElapsedRealtime types count from boot. Such a value, say 60000, minus
        /// the current epoch millis is negative, so delay is 0 and the alarm fires on the next
        /// main-loop turn. Also unlike Android, setting the same PendingIntent again adds a second
        /// alarm instead of replacing the first.
        /// </summary>
        public void Set(AlarmType type, long triggerAtMillis, PendingIntent operation)
        {
            var entry = (triggerAtMillis, operation);
            Pending.Add(entry);
            long delay = Math.Max(0, triggerAtMillis - Java.Lang.JavaSystem.CurrentTimeMillis());
            new Handler(Looper.MainLooper).PostDelayed(() =>
            {
                if (Pending.Remove(entry)) operation.Send();
            }, delay);
        }

        public void Cancel(PendingIntent operation) => Pending.RemoveAll(p => p.Operation == operation);
    }

    public class Dialog : Java.Lang.Object, IDialogInterface
    {
        protected Dialog(Context context) { Context = context; }

        public Context Context { get; }
        public bool IsShowing { get; private set; }
        internal IDialogInterfaceOnDismissListener DismissListener { get; set; }

        public virtual void Show()
        {
            IsShowing = true;
            AndroidHost.OnDialogShown(this);
        }

        public void Dismiss()
        {
            if (!IsShowing) return;
            IsShowing = false;
            AndroidHost.OnDialogDismissed(this);
            DismissListener?.OnDismiss(this);
        }

        public void Cancel() => Dismiss();
    }

    public class AlertDialog : Dialog
    {
        private readonly Dictionary<int, Android.Widget.Button> _buttons = new Dictionary<int, Android.Widget.Button>();
        private EventHandler<DialogClickEventArgs> _itemHandler;

        protected internal AlertDialog(Context context) : base(context) { }

        public string Title { get; private set; }
        public string Message { get; private set; }
        public IReadOnlyList<string> Items { get; private set; } = new string[0];

        /// <summary>The dialog's button for DialogInterface.ButtonPositive/Negative/Neutral, or null.</summary>
        public Android.Widget.Button GetButton(int whichButton) => _buttons.TryGetValue(whichButton, out var b) ? b : null;

        /// <summary>Taps the list item at <paramref name="which"/>: runs the items handler, then the dialog closes.</summary>
        public void ClickItem(int which)
        {
            _itemHandler?.Invoke(this, new DialogClickEventArgs(which));
            Dismiss();
        }

        internal void Apply(Builder b)
        {
            Title = b.TitleText;
            Message = b.MessageText;
            DismissListener = b.DismissListener;
            if (b.ItemTexts != null) { Items = b.ItemTexts; _itemHandler = b.ItemHandler; }
            foreach (var kv in b.ButtonHandlers)
            {
                int which = kv.Key;
                var handler = kv.Value.handler;
                var button = new Android.Widget.Button(Context) { Text = kv.Value.text };
                button.Click += (s, e) =>
                {
                    handler?.Invoke(this, new DialogClickEventArgs(which));
                    Dismiss();
                };
                _buttons[which] = button;
            }
        }

        public class Builder : Java.Lang.Object
        {
            internal string TitleText;
            internal string MessageText;
            internal string[] ItemTexts;
            internal EventHandler<DialogClickEventArgs> ItemHandler;
            internal IDialogInterfaceOnDismissListener DismissListener;
            internal readonly SortedDictionary<int, (string text, EventHandler<DialogClickEventArgs> handler)> ButtonHandlers =
                new SortedDictionary<int, (string, EventHandler<DialogClickEventArgs>)>();

            public Builder(Context context) { Context = context; }

            public Context Context { get; }

            public Builder SetTitle(string title) { TitleText = title; return this; }
            public Builder SetMessage(string message) { MessageText = message; return this; }
            public Builder SetPositiveButton(string text, EventHandler<DialogClickEventArgs> handler) { ButtonHandlers[DialogInterface.ButtonPositive] = (text, handler); return this; }
            public Builder SetNegativeButton(string text, EventHandler<DialogClickEventArgs> handler) { ButtonHandlers[DialogInterface.ButtonNegative] = (text, handler); return this; }
            public Builder SetItems(string[] items, EventHandler<DialogClickEventArgs> handler) { ItemTexts = items; ItemHandler = handler; return this; }
            public Builder SetOnDismissListener(IDialogInterfaceOnDismissListener listener) { DismissListener = listener; return this; }

            protected virtual AlertDialog NewDialog() => new AlertDialog(Context);

            public AlertDialog Create()
            {
                var dialog = NewDialog();
                dialog.Apply(this);
                return dialog;
            }

            public AlertDialog Show()
            {
                var dialog = Create();
                dialog.Show();
                return dialog;
            }
        }
    }
}
