/*
 * Fills the error page after a failed login and handles the page's buttons. OnAppearing turns the
 * exception into status text on the main thread, with special handling for the hard-logon and
 * expired-password error codes. Try Again and Manual Settings either open the configuration page
 * directly or, when a settings PIN is enrolled, first show the PIN view. In that case
 * _isTryAgainTapped remembers which button opened the PIN view, so GotToConfigPage later opens the
 * configuration page the same way. Restart and explicit login both return to the loading page.
 */
using lantavel.selnozo.access.TransObjects;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingPage;
using System;
using System.Threading.Tasks;
using System.Windows.Input;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ErrorPage
{
    public class ErrorViewModel
    {
        /// <summary>
        /// Set by OnTryAgain and cleared by OnManualSettings and OnCancelPINTapped. After a correct
        /// PIN, GotToConfigPage reads it to choose between LoadConfigPage() and
        /// LoadConfigPage(true).
        /// </summary>
        private bool _isTryAgainTapped;
        public PageLoadingErrorModel Model { get; set; }

        /// <summary>
        /// Each read of one of these properties builds a new Command around its handler.
        /// </summary>
        public ICommand ManualSettings => new Command(OnManualSettings);
        public ICommand TryAgain => new Command(OnTryAgain);
        public ICommand LoginExplicit => new Command(OnLoginExcplicit);
        public ICommand RestartCommand => new Command(OnRestart);
        public ICommand EnterPINCommand => new Command(OnPINEntered);
        public ICommand CancelPINCommand => new Command(OnCancelPINTapped);

        public ErrorViewModel()
        {
            Model = new PageLoadingErrorModel();
        }
        internal async void OnAppearing(Exception ex)
        {
            await SetModelValuesAsync(ex).ConfigureAwait(false);
        }

        private Task SetModelValuesAsync(Exception exception)
        {
            // The model updates run on the main thread because they drive bound UI.
            return Device.InvokeOnMainThreadAsync(() =>
            {
                try
                {
                    // Try Again is offered only on devices without a hardware scanner.
                    Model.IsTryAgainVisible = !Singleton<SettingsService>.Instance.IsHardwareScannerAvailable;
                    Model.StatusText = "LoginFailed".Translate();

                    if (exception is EVACException)
                    {
                        switch ((exception as EVACException).errorCode)
                        {
                            case EVACException.eErrorCode.Terminal_In_Use_Send_Hard_Logon:
                                Model.StatusDescription = "ConfirmHardLogon".Translate();
                                Model.IsLoginExplicitlyVisible = true;
                                break;
                            case EVACException.eErrorCode.Password_Expired:
                                Model.StatusDescription = "PasswordChangeNeeded".Translate();
                                Model.IsChangePasswordVisible = true;
                                break;
                            default:
                                // The translated error-code text is used as a format string, so
                                // any {0} in it becomes a line break.
                                var message = ((exception as EVACException).errorCode).Translate();
                                Model.StatusDescription = string.Format(message, Environment.NewLine);
                                break;
                        }
                    }
                    else
                    {
                        Model.StatusDescription = exception.Message;
                    }
                }
                catch (Exception ex)
                {
                    // Only StatusText is replaced here, so a StatusDescription or visibility flag
                    // set before the failure stays as it was.
                    Model.StatusText = $"CannotResolveError: {ex.Message}";
                }
            });
        }

        private void OnRestart()
        {
            // Replaces the whole main page instead of navigating. OnLoginExcplicit, by contrast,
            // passes false to LoadingView and uses PageExtension.Navigate.
            Application.Current.MainPage = new LoadingView(true);
        }

        private void OnTryAgain()
        {
            Singleton<Logger>.Instance.Info("LoadingErrorViewModel.OnTryAgain : launched");

            if (SettingsService.PinEnrolled)
            {
                // When a PIN is enrolled, the button choice is stored and OnPINEntered finishes
                // the step. Without a PIN, the else branch opens the configuration page at once.
                _isTryAgainTapped = true;
                Model.IsPinViewVisible = true;
            }
            else PageExtension.LoadConfigPage();
        }

        private void OnManualSettings()
        {
            Singleton<Logger>.Instance.Info("LoadingErrorViewModel.OnManualSettings : launched");

            if (SettingsService.PinEnrolled)
            {
                _isTryAgainTapped = false;
                Model.IsPinViewVisible = true;
            }
            else PageExtension.LoadConfigPage(true);
        }
        private void OnLoginExcplicit()
        {
            PageExtension.Navigate(new LoadingView(false));
        }

        private void OnPINEntered()
        {
            // A wrong PIN clears the entry and shows an error, but leaves the PIN view open for
            // another try.
            if (!SettingsService.CheckSettingsPin(Model.PIN))
            {
                Model.PIN = "";
                MessageBoxService.DisplayMessage("Error".Translate(), EVACException.eErrorCode.CL_Wrong_Settings_Pin.Translate());
            }
            else
            {
                Model.IsPinViewVisible = false;
                Model.PIN = "";
                GotToConfigPage();
            }
        }

        private void OnCancelPINTapped()
        {
            _isTryAgainTapped = false;
            Model.IsPinViewVisible = false;
        }

        private void GotToConfigPage()
        {
            Singleton<Logger>.Instance.Info("LoadingErrorViewModel.GotToConfigPage : launched");

            if (_isTryAgainTapped)
                PageExtension.LoadConfigPage();
            else
                PageExtension.LoadConfigPage(true);
        }
    }
}
