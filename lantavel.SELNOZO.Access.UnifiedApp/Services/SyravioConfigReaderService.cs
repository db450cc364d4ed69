using System;
using System.Globalization;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using Newtonsoft.Json;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    /// <summary>
    /// Reads the configuration an older app left on the device (through the platform's
    /// ISyravioConfigReader) for migration. The old configuration is a JSON object whose fields
    /// carry the names of SyravioConfigData; the separately stored values (client key, intro,
    /// area change, timeouts, energy saving) are read by the platform reader and win over it.
    /// </summary>
    internal class SyravioConfigReaderService
    {
        private readonly ISyravioConfigReader _reader;

        internal SyravioConfigReaderService()
        {
            _reader = DependencyService.Get<ISyravioConfigReader>();
        }

        internal bool HasDataInOldConfig => _reader != null && _reader.HasOldConfig();

        internal SyravioConfigData GetOldConfig()
        {
            SyravioConfigData stored = _reader.GetData();
            SyravioConfigData config = null;

            if (!string.IsNullOrEmpty(stored.JSON))
            {
                try
                {
                    config = JsonConvert.DeserializeObject<SyravioConfigData>(stored.JSON);
                }
                catch (Exception ex)
                {
                    Singleton<Logger>.Instance.Error("SyravioConfigReaderService.GetOldConfig - Error: " + ex.Message);
                }
            }
            config = config ?? new SyravioConfigData();

            config.JSON = stored.JSON;
            config.ClientKey = stored.ClientKey ?? config.ClientKey;
            config.IntroFinished = stored.IntroFinished ?? config.IntroFinished;
            config.CurrentAreaChangeName = stored.CurrentAreaChangeName ?? config.CurrentAreaChangeName;
            config.DoubleScanTimeout = stored.DoubleScanTimeout ?? config.DoubleScanTimeout;
            config.DisplayDuration = stored.DisplayDuration ?? config.DisplayDuration;
            config.EnergySave = stored.EnergySave ?? config.EnergySave;

            config.ConfigValidityDateTime = config.ConfigValidityDateTime ?? ParseDate(config.ConfigValidity);
            config.BarcodeValidityDateTime = config.BarcodeValidityDateTime ?? ParseDate(config.BarcodeValidity);
            return config;
        }

        /// <summary>
        /// A validity text as UTC time; empty or unreadable text gives null.
        /// </summary>
        private static DateTime? ParseDate(string value)
        {
            if (DateTime.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out DateTime result))
            {
                return result;
            }
            return null;
        }
    }
}
