// Stand-in for Xamarin.Essentials' Android Battery, Geolocation, Vibration, Launcher, PhoneDialer and Email:
// each reads the Android stand-in's device state or hands an intent to the host.
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Android.App;
using Android.Content;
using Android.OS;
using Android.Runtime;

namespace Xamarin.Essentials
{
    public enum BatteryState { Unknown = 0, Charging = 1, Discharging = 2, Full = 3, NotCharging = 4, NotPresent = 5 }

    public enum BatteryPowerSource { Unknown = 0, Battery = 1, AC = 2, Usb = 3, Wireless = 4 }

    public static class Battery
    {
        private static BatteryManager Manager => (BatteryManager)Application.Context.GetSystemService(Context.BatteryService);

        /// <summary>0.0-1.0, or -1 without a battery.</summary>
        public static double ChargeLevel => Manager.Present ? Manager.Level / 100.0 : -1;

        /// <summary>
        /// State comes from plug and level alone: plugged below 100 is Charging and 100 or more is
        /// Full, so NotCharging and Unknown never come back, whereas Essentials reads the battery
        /// status Android reports.
        /// </summary>
        public static BatteryState State =>
            !Manager.Present ? BatteryState.NotPresent
            : Manager.Plugged == BatteryPlugged.None ? BatteryState.Discharging
            : Manager.Level >= 100 ? BatteryState.Full
            : BatteryState.Charging;

        public static BatteryPowerSource PowerSource
        {
            get
            {
                switch (Manager.Plugged)
                {
                    case BatteryPlugged.Ac: return BatteryPowerSource.AC;
                    case BatteryPlugged.Usb: return BatteryPowerSource.Usb;
                    case BatteryPlugged.Wireless: return BatteryPowerSource.Wireless;
                    default: return Manager.Present ? BatteryPowerSource.Battery : BatteryPowerSource.Unknown;
                }
            }
        }
    }

    public class Location
    {
        public Location(double latitude, double longitude, DateTimeOffset timestamp)
        {
            Latitude = latitude; Longitude = longitude; Timestamp = timestamp;
        }

        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public DateTimeOffset Timestamp { get; set; }
    }

    public static class Geolocation
    {
        /// <summary>The newest fix any provider has (null when there is none); needs a location permission.</summary>
        public static Task<Location> GetLastKnownLocationAsync()
        {
            var ctx = Application.Context;
            if (ctx.CheckSelfPermission(Android.Manifest.Permission.AccessFineLocation) != Android.Content.PM.Permission.Granted)
                throw new PermissionException("LocationWhenInUse permission was not granted: Denied");
            var lm = (Android.Locations.LocationManager)ctx.GetSystemService(Context.LocationService);
            Android.Locations.Location best = null;
            foreach (var provider in lm.GetProviders(true))
            {
                var l = lm.GetLastKnownLocation(provider);
                if (l != null && (best == null || l.Time > best.Time)) best = l;
            }
            return Task.FromResult(best == null ? null : new Location(best.Latitude, best.Longitude, DateTimeOffset.FromUnixTimeMilliseconds(best.Time)));
        }
    }

    public static class Vibration
    {
        public static void Vibrate() => Vibrate(TimeSpan.FromMilliseconds(500));

        public static void Vibrate(double duration) => Vibrate(TimeSpan.FromMilliseconds(duration));

        public static void Vibrate(TimeSpan duration)
        {
            if (Application.Context.CheckSelfPermission(Android.Manifest.Permission.Vibrate) != Android.Content.PM.Permission.Granted)
                throw new PermissionException("You need to declare using the permission: `android.permission.VIBRATE` in your AndroidManifest.xml");
            // The duration is only logged and no vibrator is driven, unlike Essentials, which
            // makes the device vibrate.
            Android.Util.Log.Info("Vibrator", $"vibrate {(long)duration.TotalMilliseconds} ms");
        }
    }

    public static class Launcher
    {
        public static Task<bool> TryOpenAsync(string uri) => TryOpenAsync(new Uri(uri));

        public static Task<bool> TryOpenAsync(Uri uri)
        {
            var intent = new Intent(Intent.ActionView, Android.Net.Uri.Parse(uri.AbsoluteUri));
            intent.SetFlags(ActivityFlags.NewTask);
            Application.Context.StartActivity(intent);
            // This always gives true once the intent is started, while Essentials first checks
            // that some activity can open the URI and gives false when none can.
            return Task.FromResult(true);
        }
    }

    public static class PhoneDialer
    {
        public const string FeatureTelephony = "android.hardware.telephony";

        public static void Open(string number)
        {
            if (!Application.Context.PackageManager.HasSystemFeature(FeatureTelephony)) throw new FeatureNotSupportedException();
            var intent = new Intent("android.intent.action.DIAL", Android.Net.Uri.Parse("tel:" + number));
            intent.SetFlags(ActivityFlags.NewTask);
            Application.Context.StartActivity(intent);
        }
    }


    public class EmailMessage
    {
        public string Subject { get; set; }
        public string Body { get; set; }
        public List<string> To { get; set; } = new List<string>();
    }

    public static class Email
    {
        /// <summary>Opens a mail composer with the message (an ACTION_SENDTO intent for the host).</summary>
        public static Task ComposeAsync(EmailMessage message)
        {
            var intent = new Intent("android.intent.action.SENDTO", Android.Net.Uri.Parse("mailto:" + string.Join(",", message?.To ?? new List<string>())));
            intent.PutExtra("android.intent.extra.SUBJECT", message?.Subject);
            intent.PutExtra("android.intent.extra.TEXT", message?.Body);
            intent.SetFlags(ActivityFlags.NewTask);
            Application.Context.StartActivity(intent);
            return Task.CompletedTask;
        }
    }
}
