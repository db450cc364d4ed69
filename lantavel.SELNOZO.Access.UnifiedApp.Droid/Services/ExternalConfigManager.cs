using System.IO;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Constants;

[assembly: Xamarin.Forms.Dependency(typeof(lantavel.SELNOZO.Access.UnifiedApp.Droid.Services.ExternalConfigManager))]
namespace lantavel.SELNOZO.Access.UnifiedApp.Droid.Services
{
    /// <summary>
    /// Keeps the encrypted configuration copy in the shared external storage, outside the app's own
    /// folders, so that it outlives the mobile client and a later installation finds it. Both
    /// directions need the storage permission, which the caller checks.
    /// </summary>
    public class ExternalConfigManager : IExternalConfigManager
    {
        private static string FilePath => Path.Combine(Android.OS.Environment.ExternalStorageDirectory.AbsolutePath, ConfigConstants.ANDROIDAPP, ConfigConstants.FILE_CONFIG);

        public void SaveMigratedConfig(byte[] content)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(FilePath));
            File.WriteAllBytes(FilePath, content);
        }

        /// <summary>
        /// Null when no copy has been saved.
        /// </summary>
        public byte[] ReadMigratedConfig()
        {
            if (!File.Exists(FilePath))
            {
                return null;
            }
            return File.ReadAllBytes(FilePath);
        }
    }
}
