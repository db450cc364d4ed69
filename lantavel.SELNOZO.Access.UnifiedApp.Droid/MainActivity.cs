/*
 * Hosts the Xamarin.Forms app in a portrait-locked Android activity. OnCreate stores itself in
 * Instance and initializes Xamarin.Essentials, Forms, the carousel renderer and ZXing before
 * loading App. SetDisplayOptions sets system UI flags on Android 10 and older, and a nested
 * listener reapplies them once the system reports that all flags are cleared. Permission results
 * go to Plugin.Permissions and the ZXing handler, then to the base class. An activity result with
 * request code 1 ends the session and schedules SplashActivity to start five seconds after the
 * process exits.
 */
using System;

using Android.App;
using Android.Content;
using Android.Content.PM;
using Android.Content.Res;
using Android.Media;
using Android.Net;
using Android.OS;
using Android.Runtime;
using Android.Views;
using Android.Widget;
using AndroidX.AppCompat.App;
using AndroidX.Core.Content;
using AndroidX.Core.View;
using CarouselView.FormsPlugin.Droid;
using Plugin.Permissions;
using Xamarin.Essentials;
using ZXing.Net.Mobile.Android;
using ZXing.Net.Mobile.Forms.Android;
using static Android.Views.View;

namespace lantavel.SELNOZO.Access.UnifiedApp.Droid
{
    /// <summary>
    /// Because of ConfigurationChanges, rotation, keyboard, UI-mode and color-mode changes reach
    /// OnConfigurationChanged instead of recreating the activity and reloading the Forms app.
    /// </summary>
    [Activity(Theme = "@style/MainTheme", Icon = "@mipmap/ic_launcher", RoundIcon = "@mipmap/ic_launcher_round", ConfigurationChanges = ConfigChanges.ScreenSize | ConfigChanges.Orientation | ConfigChanges.UiMode | ConfigChanges.KeyboardHidden | ConfigChanges.Keyboard | ConfigChanges.ColorMode, ScreenOrientation = ScreenOrientation.Portrait, MainLauncher = false, TurnScreenOn = true, WindowSoftInputMode = SoftInput.AdjustResize)]
    public class MainActivity : Xamarin.Forms.Platform.Android.FormsAppCompatActivity, Android.Views.View.IOnApplyWindowInsetsListener
    {
        /// <summary>
        /// Set in OnCreate, so it is null before the first OnCreate and afterwards refers to the
        /// most recently created activity.
        /// </summary>
        internal static MainActivity Instance { get; private set; }

        protected override void OnCreate(Bundle savedInstanceState)
        {
            Android.Util.Log.Info(Constants.APP_TAG, "MainActivity.OnCreate");
            base.OnCreate(savedInstanceState);

            Instance = this;

            // These platform inits must run before LoadApplication, because Forms has to be
            // initialized before App builds any Forms elements.
            Xamarin.Essentials.Platform.Init(this, savedInstanceState);
            Xamarin.Forms.Forms.Init(this, savedInstanceState);
            CarouselViewRenderer.Init();

            ZXing.Net.Mobile.Forms.Android.Platform.Init();

            SetDisplayOptions();

            LoadApplication(new App());
        }

        protected override void OnStart()
        {
            // Runs before base.OnStart on every start, including the first one; nothing happens
            // when no handler is set.
            UnifiedApp.Services.DevicePermissionService.ReturnedFromSettings?.Invoke();
            base.OnStart();
        }

        public override void OnRequestPermissionsResult(int requestCode, string[] permissions, [GeneratedEnum] Permission[] grantResults)
        {
            Android.Util.Log.Info(Constants.APP_TAG, "MainActivity.OnRequestPermissionsResult");
            // Every result reaches both permission libraries and then the base class.
            PermissionsImplementation.Current.OnRequestPermissionsResult(requestCode, permissions, grantResults);
            PermissionsHandler.OnRequestPermissionsResult(requestCode, permissions, grantResults);

            base.OnRequestPermissionsResult(requestCode, permissions, grantResults);
        }

        internal void SetDisplayOptions()
        {
            Android.Util.Log.Info(Constants.APP_TAG, "MainActivity.SetDisplayOptions");
            // Each call registers a new listener, which replaces the previous one on the decor
            // view.
            Window.DecorView.SetOnSystemUiVisibilityChangeListener(new SystemUiVisibilityChangeListener(this));
            // Starts from the current flags, so the ORs below only add flags and never clear one
            // that is already set.
            var uiOptions = (int)Window.DecorView.SystemUiVisibility;

            // API 24 (N) and older get only LowProfile; API 25 to 29 get immersive-sticky
            // fullscreen with hidden navigation; above API 29 (Q) nothing is changed.
            if (Build.VERSION.SdkInt <= BuildVersionCodes.Q)
            {
                if (Build.VERSION.SdkInt <= BuildVersionCodes.N)
                {
                    uiOptions |= (int)SystemUiFlags.LowProfile;
                    Window.DecorView.SystemUiVisibility = (StatusBarVisibility)uiOptions;
                }
                else
                {
                    uiOptions |= (int)SystemUiFlags.LowProfile;
                    uiOptions |= (int)SystemUiFlags.Fullscreen;
                    uiOptions |= (int)SystemUiFlags.HideNavigation;
                    uiOptions |= (int)SystemUiFlags.ImmersiveSticky;
                    uiOptions |= (int)SystemUiFlags.LayoutHideNavigation;
                    uiOptions |= (int)SystemUiFlags.LayoutFullscreen;

                    Window.DecorView.SystemUiVisibility = (StatusBarVisibility)uiOptions;
                }
            }
        }

        public class SystemUiVisibilityChangeListener : Java.Lang.Object, IOnSystemUiVisibilityChangeListener
        {
            private MainActivity _mainActivity;

            public SystemUiVisibilityChangeListener(MainActivity activity) { _mainActivity = activity; }

            public void OnSystemUiVisibilityChange([GeneratedEnum] StatusBarVisibility visibility)
            {
                Android.Util.Log.Info(Constants.APP_TAG, "MainActivity.OnSystemUiVisibilityChange");
                // A value of 0 means no visibility flags are set, so SetDisplayOptions is called
                // again to restore them.
                if (visibility == 0)
                {
                    _mainActivity.SetDisplayOptions();
                }
            }
        }

        /// <summary>
        /// Passes the insets through unchanged, so no padding is consumed here.
        /// </summary>
        public WindowInsets OnApplyWindowInsets(View v, WindowInsets insets)
        {
            return insets;
        }

        protected override void OnActivityResult(int requestCode, [GeneratedEnum] Result resultCode, Intent data)
        {
            Android.Util.Log.Info(Constants.APP_TAG, $"MainActivity.OnActivityResult: RequestCode - {requestCode.ToString()}. ResultCode - {resultCode.ToString()}");

            // Restart sequence: shut down the session, schedule SplashActivity, close every
            // activity in the task, then end the process.
            if (requestCode == 1)
            {
                UnifiedApp.Services.SessionService.ShutdownSession();

                Intent intent = new Intent(Application.Context, typeof(SplashActivity));
                // CancelCurrent drops any earlier pending intent with request code 1, so only one
                // restart is ever scheduled.
                PendingIntent pending = PendingIntent.GetActivity(Application.Context, 1, intent, PendingIntentFlags.CancelCurrent);
                AlarmManager alarmManager = (AlarmManager)Application.Context.GetSystemService(Context.AlarmService);
                // The RTC alarm fires at wall-clock now plus 5000 ms; the system delivers it after
                // this process has exited.
                alarmManager.Set(AlarmType.Rtc, Java.Lang.JavaSystem.CurrentTimeMillis() + 5000, pending);

                Xamarin.Essentials.Platform.CurrentActivity.FinishAffinity();
                // Exit(0) ends the process, so base.OnActivityResult is never reached for request
                // code 1.
                Java.Lang.JavaSystem.Exit(0);
            }

            base.OnActivityResult(requestCode, resultCode, data);
        }

        public override void OnConfigurationChanged(Configuration newConfig)
        {
            Android.Util.Log.Info(Constants.APP_TAG, $"MainActivity.OnConfigurationChanged");
            base.OnConfigurationChanged(newConfig);
        }
    }
}
