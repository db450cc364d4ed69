/*
 * Drives app start-up from the loading page. OnAppearing records whether a soft login is wanted
 * and starts a one-shot 500 ms timer. The timer handler runs start-up once, resolves the hardware
 * scanner and may divert to the permissions page. Otherwise it chains initialization through
 * callbacks: IniDataService finishing starts SessionService, and SessionService finishing sets up
 * orientation and routes and continues to the intro or to login. Login runs on a separate task,
 * checks configuration expiry, logs on, and then offers an update dialog or loads the sync or
 * configuration page; EVACException failures go to ErrorView.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Views.DownloadUpdatePage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.ErrorPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.PermissionsPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages;
using lantavel.SELNOZO.Access.UnifiedApp.Views.SyncPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.TutorialPage;
using System;
using System.Threading.Tasks;
using System.Timers;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.LoadingPage
{
    public class LoadingViewModel : BindableBase
    {
        /// <summary>
        /// Set when the update dialog is answered, so InstallNewVersion navigates only for the
        /// first answer it receives.
        /// </summary>
        private bool _isDialogOptionSelected;
        private Timer _startupTimer;
        private bool _softLogin;
        /// <summary>
        /// Makes the body of Startup run once per instance, even if OnAppearing starts the timer
        /// again on a later appearance.
        /// </summary>
        private bool _firstTime = true;
        private bool _isLoading;
        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                _isLoading = value;
                OnPropertyChanged(nameof(IsLoading));
            }
        }
        public LoadingViewModel()
        {
            Singleton<Logger>.Instance.Info("LoadingViewModel : launched");
            InitializeTimer();
        }
        internal void OnAppearing(bool softLogin)
        {
            // Stored here and read later by LoginAsync, after the start-up chain finishes. The
            // value from the latest OnAppearing before that point is the one used.
            _softLogin = softLogin;
            _startupTimer?.Start();
        }
        private void InitializeTimer()
        {
            // With AutoReset false, each Start fires Elapsed once after 500 ms. The handler then
            // runs on a thread-pool thread, not on the UI thread.
            _startupTimer = new Timer(500);
            _startupTimer.AutoReset = false;
            _startupTimer.Elapsed += Startup;
        }
        private void Startup(object sender, ElapsedEventArgs e)
        {
            if (!_firstTime)
            {
                return;
            }

            Singleton<Logger>.Instance.Info($"LoadingViewModel.Startup");
            _firstTime = false;
            _startupTimer?.Stop();
            TryInitializeHardwareScanner();

            // When the permissions page is needed, start-up stops here and the initialization
            // chain is never started.
            if (DevicePermissionService.NeedsToLoadPermissionPage(true))
            {
                PageExtension.LoadPage(new PermissionsView());
                return;
            }

            // Set Initialize Callbacks
            Singleton<IniDataService>.FinishedInitialization = IniDataServiceFinished;
            // The callbacks are assigned before Init so that each service's completion is not
            // missed. SessionService is started only from IniDataServiceFinished.
            Singleton<SessionService>.FinishedInitialization = SessionServiceFinished;
            Singleton<IniDataService>.Init();
        }
        /// <summary>
        /// Leaves SessionService.Scanner null when no engine is registered, the engine reports
        /// Default (no reader found), or resolving it throws, so later code only has to test for null.
        /// </summary>
        private void TryInitializeHardwareScanner()
        {
            try
            {
                if (SessionService.Scanner == null)
                    SessionService.Scanner = DependencyService.Get<IScanEngine>(DependencyFetchTarget.GlobalInstance);

                if (SessionService.Scanner == null)
                    return;

                if (SessionService.Scanner.ScanEngineType == ScanEngineType.Default)
                    SessionService.Scanner = null;
            }
            catch
            {
                SessionService.Scanner = null;
            }
        }
        /// <summary>
        /// The success flag is only logged; SessionService initialization starts whether or not
        /// IniDataService succeeded.
        /// </summary>
        private void IniDataServiceFinished(bool e)
        {
            Singleton<Logger>.Instance.Info($"LoadingViewModel.IniDataServiceFinished Successful: {e}");
            Singleton<SessionService>.Init();
        }
        private void SessionServiceFinished(bool e)
        {
            // Likewise, this continues to login whatever value the flag has.
            Singleton<Logger>.Instance.Info($"LoadingViewModel.SessionServiceFinished Successful: {e}");
            SetInitialDependencies();
            ContinueLogin();
        }
        private void SetInitialDependencies()
        {
            try
            {
                Singleton<Logger>.Instance.Info($"LoadingViewModel.SetInitialDependencies");

                // When rotation is active, the orientation is reset to Normal before the intro or
                // login page is loaded.
                if (Singleton<SettingsService>.Instance.IsRotatedActivated)
                    SessionService.OrientationService.SetOrientation(DeviceOrientation.Normal);

                // Registers named routes so these views can be reached by their route strings.
                Routing.RegisterRoute("CallSupportPage", typeof(CallSupportView));
                Routing.RegisterRoute("FeedbackPage", typeof(FeedbackView));
                Routing.RegisterRoute("FaqPage", typeof(FaqView));
                Routing.RegisterRoute("TourPage", typeof(TourView));
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"LoadingViewModel.SetInitialDependencies: Error - {ex.Message}");
            }
        }
        private void ContinueLogin()
        {
            // The intro takes priority, and login is not started on this path.
            if (Singleton<SettingsService>.Instance.ShouldLoadShowIntro)
            {
                Singleton<Logger>.Instance.Info($"LoadingViewModel.LoadingIntroPage");
                PageExtension.LoadPage(new TutorialView());
            }
            else
            {
                Singleton<Logger>.Instance.Info($"LoadingViewModel.ProceedingWithLogin");
                LoginAsync();
            }
        }
        /// <summary>
        /// Runs Login on a separate task with the stored _softLogin value.
        /// </summary>
        private async void LoginAsync() => await Task.Factory.StartNew(() => Login(_softLogin)).ConfigureAwait(false);
        private void Login(bool softLogin = true)
        {
            Singleton<Logger>.Instance.Info($"LoadingViewModel.TryLoginAsync : launched, SoftLogin: {softLogin}");

            bool isLoggedOn;

            try
            {
                // Runs before the logon, so an expired configuration reaches ErrorView without any
                // logon attempt.
                CheckConfigExpiration();
                IsLoading = true;
                isLoggedOn = LoginService.Logon(softLogin);
                IsLoading = false;

                // If the update dialog was shown, navigation is left to InstallNewVersion.
                // Otherwise control falls through to the page choice below.
                if (isLoggedOn && CheckForNewVersion())
                {
                    return;
                }
            }
            catch (selnozo.access.TransObjects.EVACException ex)
            {
                // IsLoading is reset here because the exception may have come from Logon after
                // IsLoading was set to true.
                IsLoading = false;
                Singleton<Logger>.Instance.Warn($"LoadingViewModel.TryLoginAsync: Failed. Exception: {ex.errorCode}");
                PageExtension.LoadPage(new ErrorView(ex));
                return;
            }

            // For example, a successful logon without the update dialog loads SyncView, and a
            // failed logon loads the configuration page.
            if (isLoggedOn)
            {
                Singleton<Logger>.Instance.Info($"LoadingViewModel.TryLoginAsync: Everything OK. Loading Sync Page");
                PageExtension.LoadPage(new SyncView());
            }
            else
            {
                Singleton<Logger>.Instance.Warn($"LoadingViewModel.TryLoginAsync: Login failed. Loading Config Page");
                PageExtension.LoadConfigPage();
            }
        }
        /// <summary>
        /// A null validity means no expiry. Otherwise, a value earlier than local now throws
        /// CL_Config_Expired, shown on ErrorView.
        /// </summary>
        private void CheckConfigExpiration()
        {
            var validUntilDate = Singleton<SettingsService>.Instance.Config.ConfigurationValid;
            Singleton<Logger>.Instance.Info($"LoadingViewModel.CheckConfigExpiration : Checking configuration validity for timestamp: {validUntilDate}");

            if (validUntilDate == null)
            {
                return;
            }

            if (validUntilDate < DateTime.Now)
            {
                throw new selnozo.access.TransObjects.EVACException(selnozo.access.TransObjects.EVACException.eErrorCode.CL_Config_Expired);
            }
        }

        /// <summary>
        /// Returns true only when the update dialog was shown; if showing it threw, false lets
        /// Login load the next page.
        /// </summary>
        private bool CheckForNewVersion()
        {
            // The install source is only written to the log.
            var installSource = DependencyService.Get<IPackageInstallSource>().GetInstallSource();
            var isMobileClient = Singleton<SettingsService>.Instance.IsMobileClient;
            var hasLink = !string.IsNullOrEmpty(Singleton<SessionService>.Instance.Session.NewerVersionAvailableLink);
            var locallyLoggedin = Singleton<SessionService>.Instance.Session.LocallyLoggedOn;
            var hasStoragePermission = Singleton<SettingsService>.Instance.HasStoragePersmission;
            Singleton<Logger>.Instance.Info($"LoadingViewModel.CheckForNewVersion - Install Source: {installSource}, Is MobileClient: {isMobileClient}, Has Link: {hasLink}, Locally Loggedin: {locallyLoggedin}, Has Storage Permission: {hasStoragePermission}");

            // The dialog is offered only when all four conditions hold: mobile client, non-empty
            // update link, not logged on locally, and storage permission granted. For example, a
            // locally logged-on mobile client gets false, and Login loads SyncView.
            if (!isMobileClient || !hasLink || locallyLoggedin || !hasStoragePermission)
            {
                return false;
            }

            try
            {
                Singleton<Logger>.Instance.Info($"LoadingViewModel.CheckForNewVersion : launched. New version available: {Singleton<SessionService>.Instance.Session.NewerVersionAvailableLink}");
                MessageBoxService.AskForConfirmation(InstallNewVersion, $"UpdateAppTitle".Translate(), $"UpdateAppText".Translate(), "Install".Translate());
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"LoadingViewModel.CheckForNewVersion : Error - {ex.Message}");
                return false;
            }

            return true;
        }

        private void InstallNewVersion(bool? result)
        {
            try
            {
                if (_isDialogOptionSelected)
                {
                    return;
                }

                // A null result counts as declining, just like false, and leads to SyncView; only
                // true opens DownloadUpdateView.
                if (!result.HasValue || !result.Value)
                {
                    _isDialogOptionSelected = true;
                    PageExtension.LoadPage(new SyncView());
                    return;
                }

                // The flag is set before navigating so that any later callback returns early.
                _isDialogOptionSelected = true;
                PageExtension.LoadPage(new DownloadUpdateView());
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error($"LoginService.InstallNewVersion : Error - {ex.Message}");
            }
        }
    }
}
