/*
 * Loads, repairs and saves the app's XML configuration, held in one static IniData object shared
 * by every instance. The first read of Data parses the config file. If that file is missing, empty
 * or cannot be parsed, defaults are built and written instead. Migrations then run from a config
 * read by SyravioConfigReaderService and from an encrypted copy on external storage. A save writes
 * the whole object to the local file and, for mobile clients with storage permission, hands an
 * encrypted copy to a platform service. File access goes through a reentrant monitor with a
 * timeout, so writes nested inside a read on the same thread do not block.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Serialization;

using lantavel.SELNOZO.Access.UnifiedApp.Constants;
using lantavel.SELNOZO.Access.UnifiedApp.Models;

using Plugin.Permissions;
using Plugin.Permissions.Abstractions;

using Xamarin.Essentials;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
  /// <summary>
  /// All state is static, so instances share one config object, serializer and file flag. Each
  /// constructor call rebuilds the serializer and rechecks whether the file exists.
  /// </summary>
  public sealed class IniDataService : Singleton<IniDataService>
  {
    public IniData Data
    {
      get
      {
        // The lock makes the lazy load run once when several threads arrive together. The first
        // access can throw a TimeoutException from Read when the file lock is not obtained in
        // time.
        lock (_dataLock)
        {
          if (_data == null)
          {
            Read();
          }

          return _data;
        }
      }
    }

    private static readonly object _dataLock = new object();
    private static readonly object _fileLock = new object();
    private static readonly object _encryptedFileLock = new object();
    private static readonly object _instanceLock = new object();

    private static IniData _data;
    private static XmlSerializer _serializer;
    private static readonly string _filename = Path.Combine(ConfigConstants.GLOBAL_PATH, ConfigConstants.FILE_CONFIG);
    private static readonly string _backupFileName = _filename + ".bak";

    /// <summary>
    /// Set by the existence check in the constructor and cleared only when an empty file is
    /// deleted. ReadIniBytes and RestoreBackupIni rely on it instead of checking the disk again.
    /// </summary>
    private static bool _iniExists;

    //
    // Methoden 
    //
    public IniDataService()
    {
      try
      {
        Logger.Instance.Info("IniDataService Constructor : launched");
        _serializer = new XmlSerializer(typeof(IniData));


        _iniExists = System.IO.File.Exists(_filename);
      }
      catch (Exception e)
      {
        Logger.Instance.Error("IniDataService Constructor : Error - " + e.Message);
        throw;
      }
    }

    /// <summary>
    /// The local file is written before the external copy. The external save returns early unless
    /// the client is mobile and has storage permission.
    /// </summary>
    internal void SaveConfig()
    {
      Write();

      SaveConfigToExternalStorage();
    }

    /// <summary>
    /// Works on _data directly, so Data must have been loaded before this is called.
    /// </summary>
    internal void PersistConfigWithCredentials()
    {
      bool gotTerminalConfig = SessionService.Instance.Session.GotTerminalConfig;
      bool isAutoLogin = Convert.ToBoolean(SessionService.Instance.Session.OnlineLogonTerminalConfig.AutoLogin);

      Logger.Instance.Info(string.Format("IniDataService.PersistConfigWithCredentials : launched. GotTerminalConfig: {0}, SaveUserCredentials: {1}, AutoLogin: {2}",
        gotTerminalConfig, _data.SaveUserCredentials, isAutoLogin));

      // Both flags must hold. The decoded user and password are stored under the name AutoLogin
      // only if neither is empty, and they replace any earlier AutoLogin entry.
      if (gotTerminalConfig && isAutoLogin)
      { // save autologin data from terminal config

        string username = CryptoService.DeserializeString(SessionService.Instance.Session.OnlineLogonTerminalConfig.AutoLogonUser);
        string password = CryptoService.DeserializeString(SessionService.Instance.Session.OnlineLogonTerminalConfig.AutoLogonPass);
        if (!string.IsNullOrEmpty(username) && !string.IsNullOrEmpty(password))
        {
          Credential autologinCredential = CredentialService.CreateSymetricCredential("AutoLogin", username, password);
          InsertUpdateCredentials(autologinCredential);
        }
      }

      // The active login is copied to the Last fields before it is cleared. Terminal number and
      // URL are copied only when set, so a zero number or an empty URL never overwrites an earlier
      // value.
      if (!_data.SaveUserCredentials)
      { // erase active user data & backup it, if save-credentials option is unchecked
        _data.LastUserCredentials = _data.UserCredentials;

        if (_data.TerminalNr > 0)
          _data.LastTerminalNr = _data.TerminalNr;
        if (!string.IsNullOrEmpty(_data.ServerURL))
          _data.LastServerURL = _data.ServerURL;

        _data.UserCredentials = null;
        _data.ServerURL = "";
        _data.TerminalNr = 0;

        SaveConfig();

        Logger.Instance.Info("IniDataService.PersistConfigWithCredentials : Finished successful.");

        return;
      }

      Logger.Instance.Info(String.Format("IniDataService.PersistConfigWithCredentials : Finished successful. SaveUserCredentials: true, GotTerminalConfig: {0}, AutoLogin: {1}",
        gotTerminalConfig, isAutoLogin));

      SaveConfig();
    }

    //
    // Methoden lokale Speicherung
    //
    private void Read()
    {
      // Monitor is reentrant, so the Write and SaveConfig calls made below on this thread enter
      // _fileLock again without waiting. Another thread waits at most LOCK_MAX_WAIT and then gets
      // a TimeoutException.
      if (Monitor.TryEnter(_fileLock, ConfigConstants.LOCK_MAX_WAIT))
      {
        try
        {
          Logger.Instance.Info("IniDataService.Read : launched");
          byte[] iniInBytes = ReadIniBytes(_filename);
          Logger.Instance.Info(String.Format("IniDataService.Read : bytes read: {0}", iniInBytes?.Length));

          // A file that exists but has zero length is deleted and treated as missing, so it takes
          // the defaults branch below.
          DeleteIniIfEmpty(iniInBytes);

          if (!_iniExists)
          { // if the ini file doesn't exist, create it from defaults
            Logger.Instance.Info("IniDataService.Read : loadin default values to Ini. None files exist.");
            WriteIniFromDefaults();
            MigrateOldConfigs();
            Logger.Instance.Info("IniDataService.Read : finished successful");

            return;
          }

          Logger.Instance.Info("IniDataService.Read : Reading Ini File");
          ParseIniFile(iniInBytes);
          // ParseIniFile swallows errors and leaves _data untouched. A null here therefore means
          // the file could not be deserialized on the first load.
          if (_data == null)
          { // if the ini file could not be parsed, rebuild it from defaults
            WriteIniFromDefaults();
          }
          // Migrations run after every load, and each one guards itself with its own flag in
          // _data.
          MigrateOldConfigs();
          Logger.Instance.Info("IniDataService.Read : finished successful");
        }
        finally
        {
          Monitor.Exit(_fileLock);
        }
      }
      else
      {
        Logger.Instance.Error("IniDataService.Read: Failed to get file lock!");
        throw new TimeoutException("IniDataService.Read(): Failed to get lock!");
      }
    }

    /// <summary>
    /// The object is serialized to memory before the lock is taken, so the file lock covers only
    /// the disk write. Any failure, including the lock timeout thrown below, is logged by the catch
    /// here and not passed to the caller.
    /// </summary>
    private void Write(bool noBackup = false)
    {
      try
      {
        Logger.Instance.Info("IniDataService.Write : launched");
        var stream = new MemoryStream(2048);
        _serializer.Serialize(stream, _data);
        var content = stream.ToArray();
        if (Monitor.TryEnter(_fileLock, ConfigConstants.LOCK_MAX_WAIT))
        {
          try
          {
            File.WriteAllBytes(_filename, content);
            Logger.Instance.Info("IniDataService.Write : finished successful");
            return;
          }
          finally
          {
            Monitor.Exit(_fileLock);
          }
        }
        else
        {
          Logger.Instance.Error("IniDataService.Write : Failed to get file lock!");
          throw new TimeoutException("IniDataService.Write(): Failed to get lock!");
        }
      }
      catch (Exception e)
      {
        Logger.Instance.Error("IniDataService.Write : Error - " + e.Message);
        Logger.Instance.Error("IniDataService.Write : Error - " + e.StackTrace);
        Logger.Instance.Error("IniDataService.Write : Error - " + e.InnerException);
      }
    }

    /// <summary>
    /// ReadIniBytes returns an empty array rather than null when the file is absent, so Length is
    /// safe here.
    /// </summary>
    private void DeleteIniIfEmpty(byte[] fileContent)
    {
      if (_iniExists && fileContent.Length == 0)
      { // if file already exist but it is empty
        File.Delete(_filename);
        _iniExists = false;
        Logger.Instance.Info($"IniDataService.Read : deleting IniFile because is empty");
      }
    }

    private void WriteIniFromDefaults()
    {
      Logger.Instance.Info("IniDataService.WriteIniFromDefaults : launched");

      _data = new IniData();
      // write is false because the Write call right after this persists the new key together with
      // the defaults.
      _data.ClientKey = GetOrWriteClientKey(false);

      Write(true);
    }

    private void MigrateSyravioConfig()
    {
      try
      {
        // The flag is set before anything is read. Later runs on the same data therefore return
        // here, even when nothing was found or the old config had expired.
        if (_data.CheckedForSyravioConfig)
        {
          return;
        }

        _data.CheckedForSyravioConfig = true;

        var syravioConfigReader = new SyravioConfigReaderService();
        Logger.Instance.Info($"IniDataService.MigrateSyravioConfig - Has Syravio Config: {syravioConfigReader.HasDataInOldConfig}");

        if (!syravioConfigReader.HasDataInOldConfig)
        {
          return;
        }

        var oldConfig = syravioConfigReader.GetOldConfig();

        // Validity
        if (oldConfig.ConfigValidityDateTime.HasValue)
        {
          DateTime? nw = oldConfig.ConfigValidityDateTime.Value;
          // An expired config is ignored completely: nothing below is copied, and SaveConfig is
          // skipped because the return leaves the method.
          if (nw < DateTime.UtcNow)
          {
            // Old config is past its valid date
            return;
          }
          else
          {
            _data.ConfigurationValid = nw;
          }
        }

        // 1. EnergySave
        if (oldConfig.EnergySave.HasValue)
        {
          _data.EnergySaving = oldConfig.EnergySave.Value;
        }

        // 2. EventUUID
        if (!string.IsNullOrEmpty(oldConfig.EventUUID))
        {
          _data.EventRestriction = oldConfig.EventUUID;
        }

        // 3. DisplayDuration
        if (oldConfig.DisplayDuration.HasValue)
        {
          _data.ResultFadeout_s = oldConfig.DisplayDuration.Value;
        }

        // 4. Intro / IntroFinished
        if (oldConfig.IntroFinished.HasValue)
        {
          _data.IsShowIntroActive = !oldConfig.IntroFinished.Value;
        }

        // 5. ClientKey
        if (oldConfig.ClientKey.HasValue)
        {
          _data.ClientKey = oldConfig.ClientKey.Value;
        }

        // 6. Terminal
        if (!string.IsNullOrEmpty(oldConfig.Terminal))
        {
          // A failed parse yields 0, which is treated the same as having no terminal number.
          int.TryParse(oldConfig.Terminal, out var result);
          if (result != 0)
          {
            _data.TerminalNr = result;
          }
        }

        // 7. Url
        if (!string.IsNullOrEmpty(oldConfig.Url))
        {
          _data.ServerURL = oldConfig.Url;
        }

        // 8./9. Cred.
        var username = "";
        if (!string.IsNullOrEmpty(oldConfig.Username))
        {
          username = oldConfig.Username;
        }

        // Without a password no credential is created, even when a user name is present. With a
        // password, the user name may stay empty.
        if (!string.IsNullOrEmpty(oldConfig.Password))
        {

          // IOS Magic
          if (Xamarin.Forms.Device.RuntimePlatform == Device.iOS)
          {
            var pseudoEncrypted = selnozo.access.TransObjects.Util.dP(oldConfig.Password);
            oldConfig.Password = CryptoService.eP(pseudoEncrypted);
          }

          _data.UserCredentials = new Credential
          {
            User = username,
            Name = "LastTriedLogin",
            Symmetric = true,
            Hash = oldConfig.Password
          };
        }

        _data.SaveUserCredentials = true;

        _data.SyravioConfigMigrated = true;
      }
      catch (Exception ex)
      {
        Logger.Instance.Error("IniDataService.MigrateSyravioConfig: Failed - " + ex.Message);
      }
      // Runs after the try completes or after a caught error. Every early return above skips it.
      SaveConfig();
    }

    internal void SaveConfigToExternalStorage()
    {
      if (!SettingsService.Instance.IsMobileClient || !SettingsService.Instance.HasStoragePersmission)
        return;

      try
      {
        var stream = new MemoryStream(2048);
        _serializer.Serialize(stream, _data);
        var encryptedContent = CryptoService.EncryptBytes(stream.ToArray());

        // Where the bytes are stored is up to the platform implementation of
        // IExternalConfigManager. Any failure is only logged.
        DependencyService.Get<Abstractions.IExternalConfigManager>().SaveMigratedConfig(encryptedContent);
      }
      catch (Exception e)
      {
        Logger.Instance.Error("IniDataService.SaveConfigToExternalStorage - Error: " + e.Message);
      }
    }

    internal void LoadConfigFromExternalStorage()
    {
      bool IsAndroid = DeviceInfo.Platform == DevicePlatform.Android;
      Logger.Instance.Info($"IniDataService.LoadConfigFromExternalStorage - IsAndroid: {IsAndroid}, data migrated: {_data.MobileClientConfigMigrated}, is MobileClient: {SettingsService.Instance.IsMobileClient}, has StoragePermission: {SettingsService.Instance.HasStoragePersmission}");

      // Only an Android client that is not a mobile client, has storage permission and has not
      // migrated before imports the external copy. SaveConfigToExternalStorage, by contrast,
      // writes that copy only for mobile clients.
      if (!IsAndroid || _data.MobileClientConfigMigrated || SettingsService.Instance.IsMobileClient || !SettingsService.Instance.HasStoragePersmission)
        return;

      try
      {
        Logger.Instance.Info($"IniDataService.LoadConfigFromExternalStorage - Started");

        var fileContent = DependencyService.Get<Abstractions.IExternalConfigManager>().ReadMigratedConfig();

        if (fileContent != null)
        {
          byte[] decryptedContent = CryptoService.DecryptBytes(fileContent);

          // ParseIniFile replaces the whole _data object, so the local database path is saved
          // first and written back afterward.
          var cachePath = _data.DatabasePath;
          ParseIniFile(decryptedContent);

          // Keep the config path, if unchanged
          _data.DatabasePath = cachePath;

          // Sneak in client key if necessary
          if (_data.ClientKey == 0)
          {
            // With the default write flag this also saves the config, which pushes a copy to
            // external storage when that is allowed.
            GetOrWriteClientKey();
          }
        }
      }
      catch (Exception e1)
      {
        Logger.Instance.Error("IniDataService.LoadConfigFromExternalStorage - Error: " + e1.Message);
      }

      // Update permission info
      var permission = CrossPermissions.Current.CheckPermissionStatusAsync<StoragePermission>().Result;

      if (permission == PermissionStatus.Granted || permission == PermissionStatus.Unknown)
      {
        _data.MobileClientConfigMigrated = true;
      }
    }

    /// <summary>
    /// Order matters: the external import that runs second replaces _data with the parsed external
    /// copy, which can overwrite values the first migration set.
    /// </summary>
    private void MigrateOldConfigs()
    {
      MigrateSyravioConfig();
      LoadConfigFromExternalStorage();
    }

    /// <summary>
    /// File.Copy without overwrite fails when the target exists, so the current file is deleted
    /// first. Errors are logged and not thrown.
    /// </summary>
    private void RestoreBackupIni()
    {
      try
      {
        Logger.Instance.Info("IniDataService.RestoreBackupIni : launched");
        if (_iniExists)
        {
          File.Delete(_filename);
        }

        File.Copy(_backupFileName, _filename);
      }
      catch (Exception e)
      {
        Logger.Instance.Error("IniDataService.RestoreBackupIni : " + e.Message);
      }
    }

    private byte[] ReadIniBytes(string filename)
    {
      Logger.Instance.Info($"IniDataService.ReadIniBytes for {filename} : launched");

      var result = new byte[0];
      // A missing file yields an empty array; a read failure is passed on to the caller.
      if (_iniExists)
      {
        result = File.ReadAllBytes(filename);
      }

      return result;
    }

    /// <summary>
    /// An empty array returns without changing _data, and a deserialization error is only logged.
    /// On any failure the previous object stays in place.
    /// </summary>
    private void ParseIniFile(byte[] inifile)
    {
      try
      {
        Logger.Instance.Info("IniDataService.ParseIniFile : launched");
        if (inifile.Length == 0)
        {
          return;
        }

        var stream = new MemoryStream(inifile);
        stream.Position = 0;

        _data = (IniData)_serializer.Deserialize(stream);

        Logger.Instance.Info("IniDataService.ParseIniFile : successful.");
        Logger.Instance.Info("Data: " + inifile.Length + " bytes");
      }
      catch (Exception e)
      {
        Logger.Instance.Error("IniDataService.ParseIniFile : Error - " + e.Message);
      }
    }

    /// <summary>
    /// If several entries are named AutoLogin, the loop keeps the last one. The active login is a
    /// new Credential, so the stored entry is a separate object.
    /// </summary>
    private void TryGetAutologinCredentials()
    {
      try
      {
        Logger.Instance.Info($"IniDataService.TryGetAutologinCredentials - UserCredentials is null: {_data.UserCredentials == null}, Credentials is null: {_data.Credentials == null}, AutoLoginEnabled: {_data.AutoLoginEnabled}");

        // don't attempt auto-login if this setting disabled
        if (!_data.AutoLoginEnabled)
          return;

        // shouldn't happen, but better be safe than sorry
        if (_data.Credentials == null)
          return;

        if (!_data.Credentials.Any())
          return;

        foreach (var c in _data.Credentials)
        {
          if (c.Name == "AutoLogin")
          {
            _data.UserCredentials = new Credential
            {
              User = c.User,
              Hash = c.Hash,
              Name = c.Name,
              Symmetric = c.Symmetric
            };
            Logger.Instance.Info($"IniDataService.TryGetAutologinCredentials - SetUserCredentials {_data.UserCredentials.Name}, {_data.UserCredentials.User}");
          }
        }
      }
      catch
      {
        // fail silent
      }
    }

    private void InsertUpdateCredentials(Credential c)
    {
      if (c == null)
        return;

      // Example: with entries A and AutoLogin, inserting a new AutoLogin removes the old one and
      // appends the new one, giving A then AutoLogin. The order of the other entries is kept.
      if (_data.Credentials == null || !_data.Credentials.Any())
        _data.Credentials = new Credential[] { };

      //Delete any existing credentials with same name as the one we want to insert
      if (_data.Credentials.Any(x => x.Name == c.Name))
        _data.Credentials = _data.Credentials.Where(x => x.Name != c.Name).ToArray();

      //Convert the array to a list, add the credentials, convert the list back to an array and assign to _data.Credentials
      var tempList = _data.Credentials.ToList();
      tempList.Add(c);
      _data.Credentials = tempList.ToArray();
    }

    //will save to ini, unless write is set to false
    private long GetOrWriteClientKey(bool write = true)
    {
      Logger.Instance.Info("IniDataService.GetOrWriteClientKey : launched");

      if (_data.ClientKey == 0)
      {
        // Produce reasonably unique, positive number
        var random = new Random();
        // The key is milliseconds since the Unix epoch plus a random 0 to 999; for example,
        // 1,000,000 ms and a draw of 250 give 1,000,250. Zero means no key, so only a missing key
        // is filled.
        _data.ClientKey = (long)(DateTime.UtcNow - new DateTime(1970, 1, 1)).TotalMilliseconds + random.Next(1000);
        if (write)
        {
          SaveConfig();
        }
      }

      return _data.ClientKey;
    }
  }
}
