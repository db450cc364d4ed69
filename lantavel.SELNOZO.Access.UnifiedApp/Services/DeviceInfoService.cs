/*
 * Implements IDeviceInfoDataProvider by reading Xamarin.Essentials Battery and Geolocation on each
 * call. Each method catches its own exceptions, logs them and returns an empty value, so callers
 * never see a failure.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.selnozo.access.TransObjects;
using Xamarin.Essentials;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    /// <summary>
    /// Gives the session the battery state and the last known location of the device. Where the
    /// device cannot tell, the empty value is returned (no battery data, no location).
    /// </summary>
    internal class DeviceInfoService : IDeviceInfoDataProvider
    {
        public TransDef.BatteryStats GetBatteryStats()
        {
            try
            {
                double level = Battery.ChargeLevel;
                TransDef.eBatteryFlags flags;

                // A missing battery is tested before the level, so it reports No_Battery whatever
                // the level reads.
                if (Battery.State == BatteryState.NotPresent)
                {
                    flags = TransDef.eBatteryFlags.No_Battery;
                }
                else if (level < 0)
                {
                    flags = TransDef.eBatteryFlags.Unknown;
                }
                else
                {
                    // Bands: 0.05 or less is Critical, up to 0.33 is Low, above is High; for
                    // example 0.2 gives Low and 0.34 gives High.
                    flags = level <= 0.05 ? TransDef.eBatteryFlags.Critical
                        : level <= 0.33 ? TransDef.eBatteryFlags.Low
                        : TransDef.eBatteryFlags.High;
                }

                if (Battery.State == BatteryState.Charging)
                {
                    // Charging is OR-ed onto the band, so a phone at 0.2 on charge reports Low |
                    // Charging.
                    flags |= TransDef.eBatteryFlags.Charging;
                }

                // For example 0.456 rounds to 46; a negative level is sent as 0.
                byte percentage = level < 0 ? (byte)0 : (byte)Math.Round(level * 100);
                // Both AC and USB count as external power.
                bool onACPower = Battery.PowerSource == BatteryPowerSource.AC || Battery.PowerSource == BatteryPowerSource.Usb;
                return new TransDef.BatteryStats(percentage, flags, onACPower);
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("DeviceInfoService.GetBatteryStats - Error: " + ex.Message);
                return new TransDef.BatteryStats();
            }
        }

        public TransDef.GeoLocation GetGeoLocation()
        {
            try
            {
                // .Result blocks until the lookup finishes; a failing lookup surfaces as an
                // AggregateException, which the catch below handles.
                Location location = Geolocation.GetLastKnownLocationAsync().Result;
                if (location == null)
                {
                    return default(TransDef.GeoLocation);
                }

                // The doubles are narrowed to float, and the timestamp is converted to UTC.
                return new TransDef.GeoLocation
                {
                    Latitude = (float)location.Latitude,
                    Longitude = (float)location.Longitude,
                    TimeStampUTC = location.Timestamp.UtcDateTime
                };
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("DeviceInfoService.GetGeoLocation - Error: " + ex.Message);
                return default(TransDef.GeoLocation);
            }
        }
    }
}
