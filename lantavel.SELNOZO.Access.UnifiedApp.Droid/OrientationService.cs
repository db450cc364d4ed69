/*
 * Android implementation of IOrientationService, registered with the Xamarin.Forms
 * DependencyService. It reads and writes the RequestedOrientation of the current activity that
 * Xamarin.Essentials reports, so both methods need that activity to exist.
 */
using Xamarin.Essentials;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.OrientationService))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid
{
    public class OrientationService : IOrientationService
    {
        public void SetOrientation(DeviceOrientation orientation)
        {
            Platform.CurrentActivity.RequestedOrientation = orientation == DeviceOrientation.Portrait ? Android.Content.PM.ScreenOrientation.ReversePortrait : Android.Content.PM.ScreenOrientation.Portrait;
        }

        /// <summary>
        /// This is an explicit interface implementation, so it can be called only through
        /// IOrientationService. The four fixed orientations map one to one, and any other requested
        /// value, such as Unspecified or Sensor, returns Unknown.
        /// </summary>
        DeviceOrientation IOrientationService.GetOrientation()
        {
            switch (Platform.CurrentActivity.RequestedOrientation)
            {
                case Android.Content.PM.ScreenOrientation.Landscape:
                    return DeviceOrientation.Landscape;
                case Android.Content.PM.ScreenOrientation.Portrait:
                    return DeviceOrientation.Portrait;
                case Android.Content.PM.ScreenOrientation.ReversePortrait:
                    return DeviceOrientation.ReversePortrait;
                case Android.Content.PM.ScreenOrientation.ReverseLandscape:
                    return DeviceOrientation.ReverseLandscape;
                default:
                    return DeviceOrientation.Unknown;
            }
        }
    }
}
