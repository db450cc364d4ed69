// Stand-in for Xamarin.Essentials' Preferences (Android SharedPreferences): values persist in a JSON file under
// AndroidHost.DataDirectory ($ANDROID_STUB_DATA or ~/.android-stub/<package>)/shared_prefs/.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Text.Json;
using Android.Runtime;

namespace Xamarin.Essentials
{
    public static class Preferences
    {
        private static readonly object s_lock = new object();

        private static string SharedName(string sharedName) => sharedName ?? AndroidHost.PackageName + ".xamarinessentials";

        private static string FilePath(string sharedName) => Path.Combine(AndroidHost.DataDirectory, "shared_prefs", SharedName(sharedName) + ".json");

        private static Dictionary<string, string> Load(string sharedName)
        {
            var path = FilePath(sharedName);
            if (!File.Exists(path)) return new Dictionary<string, string>();
            return JsonSerializer.Deserialize<Dictionary<string, string>>(File.ReadAllText(path)) ?? new Dictionary<string, string>();
        }

        private static void Save(string sharedName, Dictionary<string, string> values)
        {
            var path = FilePath(sharedName);
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, JsonSerializer.Serialize(values));
        }

        public static bool ContainsKey(string key) => ContainsKey(key, null);

        public static bool ContainsKey(string key, string sharedName)
        {
            lock (s_lock) return Load(sharedName).ContainsKey(key);
        }

        public static void Remove(string key) => Remove(key, null);

        public static void Remove(string key, string sharedName)
        {
            lock (s_lock)
            {
                var values = Load(sharedName);
                if (values.Remove(key)) Save(sharedName, values);
            }
        }

        public static void Clear() => Clear(null);

        public static void Clear(string sharedName)
        {
            lock (s_lock) Save(sharedName, new Dictionary<string, string>());
        }

        public static string Get(string key, string defaultValue) => Get(key, defaultValue, null);
        public static bool Get(string key, bool defaultValue) => Get(key, defaultValue, null);
        public static int Get(string key, int defaultValue) => Get(key, defaultValue, null);
        public static double Get(string key, double defaultValue) => Get(key, defaultValue, null);
        public static float Get(string key, float defaultValue) => Get(key, defaultValue, null);
        public static long Get(string key, long defaultValue) => Get(key, defaultValue, null);
        public static DateTime Get(string key, DateTime defaultValue) => Get(key, defaultValue, null);

        public static void Set(string key, string value) => Set(key, value, null);
        public static void Set(string key, bool value) => Set(key, value, null);
        public static void Set(string key, int value) => Set(key, value, null);
        public static void Set(string key, double value) => Set(key, value, null);
        public static void Set(string key, float value) => Set(key, value, null);
        public static void Set(string key, long value) => Set(key, value, null);
        public static void Set(string key, DateTime value) => Set(key, value, null);

        public static string Get(string key, string defaultValue, string sharedName) => Read(key, sharedName, out var s) ? s : defaultValue;
        public static bool Get(string key, bool defaultValue, string sharedName) => Read(key, sharedName, out var s) && bool.TryParse(s, out var v) ? v : defaultValue;
        public static int Get(string key, int defaultValue, string sharedName) => Read(key, sharedName, out var s) && int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out var v) ? v : defaultValue;
        public static double Get(string key, double defaultValue, string sharedName) => Read(key, sharedName, out var s) && double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : defaultValue;
        public static float Get(string key, float defaultValue, string sharedName) => Read(key, sharedName, out var s) && float.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out var v) ? v : defaultValue;
        public static long Get(string key, long defaultValue, string sharedName) => Read(key, sharedName, out var s) && long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out var v) ? v : defaultValue;
        public static DateTime Get(string key, DateTime defaultValue, string sharedName) => Read(key, sharedName, out var s) && long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out var v) ? DateTime.FromBinary(v) : defaultValue;

        public static void Set(string key, string value, string sharedName) => Write(key, value, sharedName);
        public static void Set(string key, bool value, string sharedName) => Write(key, value.ToString(), sharedName);
        public static void Set(string key, int value, string sharedName) => Write(key, value.ToString(CultureInfo.InvariantCulture), sharedName);
        public static void Set(string key, double value, string sharedName) => Write(key, value.ToString("R", CultureInfo.InvariantCulture), sharedName);
        public static void Set(string key, float value, string sharedName) => Write(key, value.ToString("R", CultureInfo.InvariantCulture), sharedName);
        public static void Set(string key, long value, string sharedName) => Write(key, value.ToString(CultureInfo.InvariantCulture), sharedName);
        public static void Set(string key, DateTime value, string sharedName) => Write(key, value.ToBinary().ToString(CultureInfo.InvariantCulture), sharedName);

        private static bool Read(string key, string sharedName, out string value)
        {
            lock (s_lock) return Load(sharedName).TryGetValue(key, out value);
        }

        /// <summary>As on Android, setting null removes the key.</summary>
        private static void Write(string key, string value, string sharedName)
        {
            lock (s_lock)
            {
                var values = Load(sharedName);
                if (value == null) values.Remove(key); else values[key] = value;
                Save(sharedName, values);
            }
        }
    }
}
