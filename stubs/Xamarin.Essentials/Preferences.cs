// Stand-in for Xamarin.Essentials' Preferences (Android SharedPreferences): values persist in a JSON file under
// AndroidHost.DataDirectory ($ANDROID_STUB_DATA or ~/.android-stub/<package>)/shared_prefs/.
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

        private static string FilePath => Path.Combine(AndroidHost.DataDirectory, "shared_prefs", AndroidHost.PackageName + ".xamarinessentials.json");

        private static Dictionary<string, string> Load()
        {
            var path = FilePath;
            if (!File.Exists(path)) return new Dictionary<string, string>();
            return JsonSerializer.Deserialize<Dictionary<string, string>>(File.ReadAllText(path)) ?? new Dictionary<string, string>();
        }

        private static void Save(Dictionary<string, string> values)
        {
            var path = FilePath;
            Directory.CreateDirectory(Path.GetDirectoryName(path));
            File.WriteAllText(path, JsonSerializer.Serialize(values));
        }

        public static bool ContainsKey(string key)
        {
            lock (s_lock) return Load().ContainsKey(key);
        }

        public static void Remove(string key)
        {
            lock (s_lock)
            {
                var values = Load();
                if (values.Remove(key)) Save(values);
            }
        }

        /// <summary>
        /// Each Get rereads the file under s_lock, and every value is kept as an invariant string,
        /// so a stored "12" answers both the int and long overloads, unlike SharedPreferences,
        /// which keeps each value with its type.
        /// </summary>
        public static string Get(string key, string defaultValue) => Read(key, out var s) ? s : defaultValue;
        public static bool Get(string key, bool defaultValue) => Read(key, out var s) && bool.TryParse(s, out var v) ? v : defaultValue;
        public static int Get(string key, int defaultValue) => Read(key, out var s) && int.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out var v) ? v : defaultValue;
        public static long Get(string key, long defaultValue) => Read(key, out var s) && long.TryParse(s, NumberStyles.Integer, CultureInfo.InvariantCulture, out var v) ? v : defaultValue;

        private static bool Read(string key, out string value)
        {
            lock (s_lock) return Load().TryGetValue(key, out value);
        }
    }
}
