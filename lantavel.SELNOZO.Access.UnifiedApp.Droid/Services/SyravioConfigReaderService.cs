/*
 * Reads settings that an earlier app left in Xamarin.Essentials Preferences and gathers them into
 * one SyravioConfigData for migration. Each getter first checks that its key exists and turns any
 * exception into null, so a caller can tell "not stored" apart from a stored value. GetData calls
 * all the getters and then removes only the stored JSON configuration. After that, HasOldConfig
 * reports false, so call HasOldConfig before GetData if the check matters.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using Xamarin.Essentials;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Services.SyravioConfigReaderService))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Services
{
    public class SyravioConfigReaderService : ISyravioConfigReader
    {
        /// <summary>
        /// The defaults passed to Preferences.Get are reached only after ContainsKey has succeeded,
        /// so they never stand in for a missing key; a missing key makes the getter return null
        /// instead.
        /// </summary>
        private static long DEFAULT_LONG_VALUE = 0;
        private static int DEFAULT_RESULT_DISPLAY_DURATION = 3;
        private static int DEFAULT_DOUBLE_SCAN_GATE_TIMEOUT_SECONDS = 3;
        /// <summary>
        /// Preference keys are matched exactly, including case, so the two lowercase keys below
        /// must stay as written to find their values.
        /// </summary>
        private static string CURRENT_CONFIGURATION = "CURRENT_CONFIGURATION";
        private static string DOUBLE_SCAN_GATE = "DOUBLE_SCAN_GATE";
        private static string SELECTED_AREA_CHANGE = "SELECTED_AREA_CHANGE";
        private static string CLIENT_KEY = "CLIENT_KEY";
        private static string ENERGY_SAVING_ENABLED = "energy_saving_enabled";
        private static string RESULT_DISPLAY_DURATION = "display_duration";
        private static string ONBOARDING_ALREADY_SHOWN = "ONBOARDING_ALREADY_SHOWN";

        public SyravioConfigReaderService()
        {

        }
        public SyravioConfigData GetData()
        {
            var configData = new SyravioConfigData();
            configData.JSON = GetJSON();
            configData.ClientKey = GetClientKey();
            configData.IntroFinished = GetIsIntroFinished();
            configData.CurrentAreaChangeName = GetSelectedAreaChangeName();
            configData.DoubleScanTimeout = GetDoubleScanTimeout();
            configData.DisplayDuration = GetResultDisplayTimeout();
            configData.EnergySave = GetEnergySaveEnabled();
            // Clear current settings of old preferences because we dont want them anymore
            try
            {
                // Only the JSON entry is removed, and only after GetJSON has read it; the other
                // keys stay. Any exception from the removal is ignored and the collected data is
                // still returned.
                Preferences.Remove(CURRENT_CONFIGURATION);
            }
            catch
            {
            }
            return configData;
        }

        public string GetJSON()
        {
            try
            {
                // When the key is absent, jsonValue is null and the Replace call below throws; the
                // catch turns that into a null result.
                var jsonValue = Preferences.Get(CURRENT_CONFIGURATION, null)?.ToString();
                // Unescape needed cause the original string was encoded
                jsonValue = jsonValue.Replace("\\u003d", "=");
                return jsonValue;
            }
            catch
            {
                // DO Nothing
            }
            return null;
        }

        public long? GetClientKey()
        {
            try
            {
                // Every getter below follows this pattern: check the key, read it, and turn any
                // exception into null. A null result therefore means the value is not stored or
                // could not be read.
                if (Preferences.ContainsKey(CLIENT_KEY))
                {
                    return Preferences.Get(CLIENT_KEY, DEFAULT_LONG_VALUE);
                }
            }
            catch
            {
            }
            return null;
        }

        public bool? GetIsIntroFinished()
        {
            try
            {
                if (Preferences.ContainsKey(ONBOARDING_ALREADY_SHOWN))
                {
                    return Preferences.Get(ONBOARDING_ALREADY_SHOWN, false);
                }
            }
            catch
            {
                // Do Nothing
            }
            return null;
        }

        public string GetSelectedAreaChangeName()
        {
            try
            {
                if (Preferences.ContainsKey(SELECTED_AREA_CHANGE))
                {
                    return Preferences.Get(SELECTED_AREA_CHANGE, null);
                }
            }
            catch
            {
                // Do Nothing
            }
            return null;
        }

        public int? GetDoubleScanTimeout()
        {
            try
            {
                if (Preferences.ContainsKey(DOUBLE_SCAN_GATE))
                {
                    return Preferences.Get(DOUBLE_SCAN_GATE, DEFAULT_DOUBLE_SCAN_GATE_TIMEOUT_SECONDS);
                }
            }
            catch
            {
                // Do Nothing
            }
            return null;
        }

        public int? GetResultDisplayTimeout()
        {
            try
            {
                if (Preferences.ContainsKey(RESULT_DISPLAY_DURATION))
                {
                    return Preferences.Get(RESULT_DISPLAY_DURATION, DEFAULT_RESULT_DISPLAY_DURATION);
                }
            }
            catch
            {
                // Do Nothing
            }
            return null;
        }

        public bool? GetEnergySaveEnabled()
        {
            try
            {
                if (Preferences.ContainsKey(ENERGY_SAVING_ENABLED))
                {
                    return Preferences.Get(ENERGY_SAVING_ENABLED, false);
                }
            }
            catch
            {
                // Do Nothing
            }
            return null;
        }

        /// <summary>
        /// Checks only the JSON entry, not the other keys, and has no try/catch, unlike the
        /// getters.
        /// </summary>
        public bool HasOldConfig()
        {
            return Preferences.ContainsKey(CURRENT_CONFIGURATION);
        }
    }
}
