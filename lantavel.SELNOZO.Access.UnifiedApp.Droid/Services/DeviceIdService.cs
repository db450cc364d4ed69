/*
 * Returns the device's Android ID, read from the secure settings through the application's content
 * resolver, as the IDeviceId dependency.
 */
using Android.App;
using Android.Provider;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Services.DeviceIdService))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Services
{
    public class DeviceIdService : IDeviceId
    {
        public string Get()
        {
            return Settings.Secure.GetString(Application.Context.ContentResolver, Settings.Secure.AndroidId);
        }
    }
}
