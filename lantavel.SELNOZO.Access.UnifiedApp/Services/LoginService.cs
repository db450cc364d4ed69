/*
 * Runs the login sequence through ClientSession. It loads the saved settings and decides from
 * stored credentials, URL and the autologin setting whether a logon may be tried. It then calls
 * the session logon and, on success, opens the local SQLite database and refreshes entries and
 * settings. Logon failures reach the caller as EVACException.
 */
using System;

using SELNOZO.Access.LocalDB_Standard;

using lantavel.selnozo.access.TransObjects;
using static lantavel.selnozo.access.TransObjects.TransDef;

using lantavel.SELNOZO.Access.UnifiedApp.Constants;
using lantavel.SELNOZO.Access.UnifiedApp.Models;

using Xamarin.Essentials;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
  internal static class LoginService
  {
    /// <summary>
    /// Passed unchanged to every session logon; they stay null until other code assigns them.
    /// </summary>
    public static ClientSession.LockIniForUpdate LockDelegate;
    public static ClientSession.UnlockIniForUpdate UnlockDelegate;

    static ClientSession _session => SessionService.Instance.Session;

    internal static bool Logon(bool softLogon = true)
    {
      Logger.Instance.Info("LoginService.Logon : launched");
      //init with saved local configs
      if (!SessionService.Instance.InitSessionSettings())
      {
        return false;
      }

      // Without stored credentials, a logon still goes ahead when a stored URL exists and
      // autologin is enabled. Otherwise false is returned without contacting the server.
      if (!_session.SessionHasPersistedCredentials)
      {
        if (!_session.SessionHasPersistedUrl)
        {
          return false;
        }

        if (!SettingsService.Instance.AutoLoginEnabled)
        {
          return false;
        }
      }

      if (ServerLocalLogin(softLogon))
      {
        OnSuccessfulLogin();
        return true;
      }
      else
      {
        return false;
      }
    }

    /// <summary>
    /// InitLocalDB reads the session's logon result, so this runs only after ServerLocalLogin has
    /// succeeded.
    /// </summary>
    private static void OnSuccessfulLogin()
    {
      Logger.Instance.Info("LoginService.OnSuccessfulLogin : launched");
      InitLocalDB();
      _session.GetEntries();

      SettingsService.Instance.RefreshConfig();
      Logger.Instance.Info("LoginService.OnSuccessfulLogin : finished");
    }

    private static bool ServerLocalLogin(bool softLogon)
    {
      try
      {
        Logger.Instance.Info("LoginService.ServerLocalLogin : launched");
        _session.Logon(true, LockDelegate, UnlockDelegate, softLogon);
        return true;
      }
      catch (EVACException e)
      {
        // allow model to display this error
        throw e;
      }
      catch (Exception e)
      {
        // Any error other than EVACException is logged and replaced by a general server error, so
        // callers only ever see EVACException.
        Logger.Instance.Error("LoginService.ServerLocalLogin : " + e.Message);
        throw new EVACException(EVACException.eErrorCode.CL_General_server_error);
      }
    }

    private static void InitLocalDB()
    {
      Logger.Instance.Info("LoginService.InitLocalDB : launched");
      ClientSettings _clientsettings = _session.ClientSettings;
      LoginRX loginRX = _session.LogonResult;
      // Entry status is tracked in the database only when the visibility setting is anything other
      // than None.
      var localDB = new LocalDB_SQLite(loginRX.domainID, _clientsettings.UserCredentials.TerminalNo, _clientsettings.LocalDBPath, _clientsettings.LogDelegate,
                                       new Guid(loginRX.SystemGUID).ToString(), _clientsettings.EntryStatusVisibility != eEntryStatsVisibility.None, _clientsettings.MediaPath, ConfigConstants.DB_SPEED_OPTIMIZATION_LEVEL);
      _session.InitDB(SyncFrontendService.Instance, localDB, false);
    }
  }
}
