/*
 * Shared names and numbers for configuration: file names for translations, logon data, app config
 * and the local SQLite database, Android package identifiers, a media folder name, timeouts and
 * intervals, and a root folder path.
 */
using System;
using System.ComponentModel;

namespace lantavel.SELNOZO.Access.UnifiedApp.Constants
{
  [EditorBrowsable(EditorBrowsableState.Never)]
  public static class ConfigConstants
  {
    public const string TRANSLATIONFILE = "Translation.txt";
    /// <summary>
    /// The two downgrader identifiers differ only in the case of the letter after the second dot.
    /// </summary>
    public const string ANDROIDDOWNGRADER = "SELNOZO.Access.mobileclient.downgrader";
    public const string ANDROIDDOWNGRADER1 = "SELNOZO.Access.Mobileclient.downgrader";
    public const string ANDROIDAPP = "SELNOZO.Access.Mobileclient";
    public const string DOWNGRADERPARAM = "downloadurl";
    public const string FILE_LOGIN_CONFIG = "LogonData.config";
    public const string FILE_CONFIG = "EvacApp.config";
    public const string LOCAL_DB = "LocalDB.sqlite";
    public const string MEDIA_PATH = "Media";
    public const int CLIENTTIMEOUT_MS = 240000;
    public const int SYNC_INTERVAL_S = 3;
    public const int SCANCOMMITTIMEOUT_S = 20;
    public const int LOCK_MAX_WAIT = 500;
    public const int CONNECTIONCHECKTIMEOUT_MS = 3000;
    public const int SCAN_ENGINE_INIT_TIMEOUT = 10000;
    public const int DB_SPEED_OPTIMIZATION_LEVEL = 174080;

    public const string LOREM_IPSUM = "Lorem ipsum dolor sit amet, consectetur adipiscing elit, sed do eiusmod tempor incididunt ut labore et dolore magna aliqua. Ut enim ad minim veniam, quis nostrud exercitation ullamco laboris nisi ut aliquip ex ea commodo consequat. ";

    /// <summary>
    /// Resolved once, when the class is first used, to the platform's local application data
    /// folder; unlike the const members, it is evaluated at run time rather than compiled into
    /// callers.
    /// </summary>
    public static readonly string GLOBAL_PATH = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
  }
}
