using Android.App;
using Android.Content;
using Android.OS;
using AndroidX.AppCompat.App;

namespace lantavel.SELNOZO.Access.UnifiedApp.Droid
{
    /// <summary>
    /// The launcher entry of the app. It only starts MainActivity, which loads the shared app, and
    /// then finishes, so the back key on the first screen leaves the app. MainActivity.OnActivityResult
    /// restarts the app through this activity.
    /// </summary>
    [Activity(Theme = "@style/MainTheme", Icon = "@mipmap/ic_launcher", RoundIcon = "@mipmap/ic_launcher_round", MainLauncher = true, NoHistory = true)]
    public class SplashActivity : AppCompatActivity
    {
        protected override void OnCreate(Bundle savedInstanceState)
        {
            Android.Util.Log.Info("UnifiedApp", "SplashActivity.OnCreate");
            base.OnCreate(savedInstanceState);

            StartActivity(new Intent(this, typeof(MainActivity)));
            Finish();
        }
    }
}
