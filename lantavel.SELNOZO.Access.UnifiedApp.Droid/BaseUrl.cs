using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.BaseUrl))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid
{
    /// <summary>
    /// Base location of the html pages shipped with the app: on Android they are assets, which a
    /// WebView reads from the android_asset folder.
    /// </summary>
    public class BaseUrl : IBaseUrl
    {
        public string Get()
        {
            return "file:///android_asset/";
        }
    }
}
