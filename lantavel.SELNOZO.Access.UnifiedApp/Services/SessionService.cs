/*
 * Singleton that owns the app-wide ClientSession and static handles to platform services.
 * Construction builds the session once, since it lives in a static field that later instances
 * reuse, then resolves platform interfaces from the Xamarin DependencyService. InitSessionSettings
 * must follow construction to load client settings into the session, and ShutdownSession ends it.
 * Each step logs and swallows its exceptions, so failures appear as null handles, a null session
 * or a false return.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Constants;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.selnozo.access.TransObjects;
using System;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    public sealed class SessionService : Singleton<SessionService>
    {
        /// <summary>
        /// Fetched as a new instance per SessionService object and used only to load the
        /// translation dictionary.
        /// </summary>
        private ITranslationFileService _translator = DependencyService.Get<ITranslationFileService>(DependencyFetchTarget.NewInstance);
        /// <summary>
        /// Static, so every instance and both Session and CurrentSession return the same session.
        /// </summary>
        private static ClientSession _session;
        public static IDeviceId DeviceId;
        public static IDownloadService DownloadService;
        public static ICloseApplication CloseAppService;
        public static IOrientationService OrientationService;
        public static IWifiSettings WiFiSettingsService;
        public static IKeyboardHelper KeyboardHelperService;
        /// <summary>
        /// SetInterfaces leaves NfcService and Scanner untouched; Scanner can be set only from
        /// inside this assembly.
        /// </summary>
        public static INfcService NfcService;
        public static IScanEngine Scanner { get; internal set; }
        public ClientSession Session { get { return _session; } }
        /// <summary>
        /// The session if one was built, without creating the service.
        /// </summary>
        internal static ClientSession CurrentSession { get { return _session; } }

        public SessionService()
        {
            PrepareSession();
            SetInterfaces();
        }

        internal void PrepareSession()
        {
            // Skips rebuilding when a session exists; if building throws, _session stays null and
            // the next call retries.
            if (_session == null)
            {
                try
                {
                    Singleton<Logger>.Instance.Info("SessionService.PrepareSession : App init started");
                    // Process-wide HTTP settings: up to 10 connections per endpoint, no Expect:
                    // 100-continue handshake, and Nagle disabled so small packets go out without
                    // waiting to be coalesced.
                    System.Net.ServicePointManager.DefaultConnectionLimit = 10;
                    System.Net.ServicePointManager.Expect100Continue = false;
                    System.Net.ServicePointManager.UseNagleAlgorithm = false;
                    
                    Singleton<Logger>.Instance.Info("SessionService.PrepareSession : Reading Dictionary");
                    var dict = _translator.LoadTranslationFile(ConfigConstants.TRANSLATIONFILE);
                    Singleton<Logger>.Instance.Info("SessionService.PrepareSession : Ini file read");
                    // The session takes the configured language, whether a debugger is attached,
                    // and the loaded dictionary.
                    _session = new ClientSession(Singleton<SettingsService>.Instance.Config.Language, System.Diagnostics.Debugger.IsAttached, dict);

                    Session.DeviceInfoProvider = new DeviceInfoService();
                    Singleton<Logger>.Instance.Info("SessionService.PrepareSession : Session initialized, loading inidata into session");
                }
                catch (Exception ex)
                {
                    Singleton<Logger>.Instance.Error("SessionService.PrepareSession : " + ex.Message);
                }
            }
        }

        /// <summary>
        /// True only when settings exist and initialization completes; null settings, a null
        /// session or any exception give false.
        /// </summary>
        internal bool InitSessionSettings()
        {
            try
            {
                Singleton<Logger>.Instance.Info("SessionService.InitSessionSettings : launched");
                var settings = Singleton<SettingsService>.Instance.GetClientSettings();
                if (settings != null)
                {
                    _session.InitOrReInitSession(settings, null);
                    _session.ClientSupportsScanFinish = true;
                    return true;
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("SessionService.InitSessionSettings - failed: " + ex.Message);
            }
            return false;
        }

        /// <summary>
        /// Each handle is resolved only while null, so the first one found is kept across instances
        /// and a failed lookup is retried on the next construction.
        /// </summary>
        private void SetInterfaces()
        {
            Singleton<Logger>.Instance.Info("SessionService.SetInterfaces : launched");
            if (DeviceId == null)
            {
                DeviceId = TryGetInterface<IDeviceId>();
            }
            if (DownloadService == null)
            {
                DownloadService = TryGetInterface<IDownloadService>();
            }
            if (CloseAppService == null)
            {
                CloseAppService = TryGetInterface<ICloseApplication>();
            }
            if (OrientationService == null)
            {
                OrientationService = TryGetInterface<IOrientationService>();
            }
            if (WiFiSettingsService == null)
            {
                WiFiSettingsService = TryGetInterface<IWifiSettings>();
            }
            if (KeyboardHelperService == null)
            {
                KeyboardHelperService = TryGetInterface<IKeyboardHelper>();
            }
            Singleton<Logger>.Instance.Info("SessionService.SetInterfaces : finished");
        }

        /// <summary>
        /// Returns the shared global instance, or null when the lookup throws.
        /// </summary>
        private T TryGetInterface<T>() where T : class
        {
            try
            {
                return DependencyService.Get<T>(DependencyFetchTarget.GlobalInstance);
            }
            catch { }

            return null;
        }

        /// <summary>
        /// With no session built, the call throws and only the logged error results.
        /// </summary>
        public static void ShutdownSession()
        {
            try
            {
                Singleton<Logger>.Instance.Info("SessionService.ShutdownSession : launched");
                _session.Shutdown(null, null);
                Singleton<Logger>.Instance.Info("SessionService.ShutdownSession : finished");
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("SessionService.ShutdownSession : Error - " + ex.Message);
            }
        }
    }
}
