/*
 * Backs the settings page: each ICommand property wraps a private handler that either writes a
 * setting to the SettingsService singleton, pushes a subpage onto the main navigation stack, or
 * pops back after changing the soft scan button. Displayed values are copied into the Model once,
 * on the first OnAppearing. When a settings PIN is enrolled, deleting the terminal and opening the
 * configuration both go through the PIN view. The _fromDelete flag tells OnPINEntered which of the
 * two to continue with: the delete confirmation or the configuration page. Confirmed deletion
 * clears login data, stops frontend sync and loads the loading view.
 */
using System;
using System.Collections.Generic;
using System.Windows.Input;
using lantavel.SELNOZO.Access.UnifiedApp.Controls;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Views.LoadingPage;
using lantavel.SELNOZO.Access.UnifiedApp.Views.SettingsPage.Subpages;
using Xamarin.Essentials;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.SettingsPage
{
    public class SettingsViewModel
    {

        #region Properties
        /// <summary>
        /// Set only when a delete request opened the PIN view, so OnPINEntered continues with the
        /// delete confirmation instead of the configuration page; cleared after a correct PIN or a
        /// cancel.
        /// </summary>
        private bool _fromDelete = false;
        /// <summary>
        /// Delete current terminal
        /// </summary>
        public ICommand DeleteTermialCommand => new Command(DeleteTermialTapped);

        /// <summary>
        /// Command for clicking on the config button
        /// </summary>
        public ICommand ConfigTapCommand => new Command(OnConfigButtonTapped);

        /// <summary>
        /// Command for clicking on the powersaving mode
        /// </summary>
        public ICommand PowerSavingModeTapCommand => new Command(OnPowerSavingModeTapped);

        /// <summary>
        /// Command for clicking on the faq
        /// </summary>
        public ICommand FaqTapCommand => new Command(OnFaqTapped);

        /// <summary>
        /// Command for clicking on the view tour
        /// </summary>
        public ICommand ViewTourTapCommand => new Command(OnViewTourTapped);

        /// <summary>
        /// Command for clicking on the support button
        /// </summary>
        public ICommand SupportTapCommand => new Command(OnSupportTappped);

        /// <summary>
        /// Command for clicking on the feedback button
        /// </summary>
        public ICommand GiveFeedbackTapCommand => new Command(OnGiveFeedbackTappped);

        /// <summary>
        /// Command for clicking on the agb button
        /// </summary>
        public ICommand TermsTapCommand => new Command(OnTermsTapped);

        /// <summary>
        /// Command for change the Results display time
        /// </summary>
        public ICommand ResultsDisplaySelectedChangeCommand => new Command<object>(OnResultsDisplaySelectedChanged);

        /// <summary>
        /// Command for showing the soft scan button
        /// </summary>
        public ICommand SoftScanShowTapCommand => new Command(OnSoftScanShowTapped);

        /// <summary>
        /// Command for moving the soft scan button
        /// </summary>
        public ICommand SoftScanMoveTapCommand => new Command(OnSoftScanMoveTapped);

        /// <summary>
        /// Command for rotating the screen
        /// </summary>
        public ICommand ScreenRotateTapCommand => new Command(OnScreenRotateTapped);

        /// <summary>
        /// Command for entering a PIN
        /// </summary>
        public ICommand EnterPINCommand => new Command(OnPINEntered);

        /// <summary>
        /// Command for cancelling the PIN view
        /// </summary>
        public ICommand CancelPINCommand => new Command(OnCancelPINTapped);

        /// <summary>
        /// Filled by SetModelValues; the handlers read its switch, selection and PIN values back
        /// when a command fires.
        /// </summary>
        public PageSettingsModel Model { get; set; }

        #endregion

        #region ctor

        public SettingsViewModel()
        {
            Singleton<Logger>.Instance.Info("SettingsViewModel.ctor : launched");
            Model = new PageSettingsModel();
        }

        #endregion

        #region public methods

        public void OnAppearing()
        {
            // Values load only on the first appearance of this instance, so later appearances keep
            // whatever the Model holds, including user changes.
            if (_firstTime is false)
            {
                return;
            }
            _firstTime = false;

            SetModelValues();
        }

        #endregion

        #region private methods

        /// <summary>
        /// Starts true and is cleared by the first OnAppearing.
        /// </summary>
        private bool _firstTime = true;

        /// <summary>
        /// MAin method for setting the viewmodel properties
        /// </summary>
        private void SetModelValues()
        {
            Singleton<Logger>.Instance.Info($"{nameof(SettingsViewModel)}.SetModelValues : launched");

            //Terminal id
            Model.DeviceName = "Terminal".Translate() + $" {Singleton<SessionService>.Instance.Session.StoredTerminalNo}";

            //Validity date
            var confValid = Singleton<SettingsService>.Instance.Config.ConfigurationValid;

            // Without a validity value, the date and time fields keep whatever the Model already
            // had.
            if (confValid != null)
            {
                Model.ValidityDate = confValid.Value.ToShortDateString();
                Model.ValidityTime = confValid.Value.ToShortTimeString();
            }

            // Eleven entries: index 0 is Default, indexes 1 to 9 are durations in seconds, and the
            // last one (index 10) is Unlimited; the index doubles as the stored display time, see
            // OnResultsDisplaySelectedChanged.
            Model.ResultsDisplayValues = new List<string>
            {
                "Default".Translate(),
                string.Format("DurationSecond".Translate(), "1"),
                string.Format("DurationSeconds".Translate(), "2"),
                string.Format("DurationSeconds".Translate(), "3"),
                string.Format("DurationSeconds".Translate(), "4"),
                string.Format("DurationSeconds".Translate(), "5"),
                string.Format("DurationSeconds".Translate(), "6"),
                string.Format("DurationSeconds".Translate(), "7"),
                string.Format("DurationSeconds".Translate(), "8"),
                string.Format("DurationSeconds".Translate(), "9"),
                "Unlimited".Translate()
            };

            //Energie saving
            Model.IsEnergySavingActivated = Singleton<SettingsService>.Instance.IsEnergySavingActive;

            // Maps the stored display time to a list index: -1 selects index 10 (Unlimited); a
            // value equal to the current selection resets it to 0; a value from 0 to 9 selects
            // that index, e.g. 4 selects the four-seconds entry; 10 or more falls back to 0
            // (Default).
            if (Singleton<SettingsService>.Instance.ScanResultDisplayTime < 0)
                Model.SelectedResultsDisplay = Model.ResultsDisplayValues.Count - 1;
            else if (Singleton<SettingsService>.Instance.ScanResultDisplayTime == Model.SelectedResultsDisplay)
                Model.SelectedResultsDisplay = 0;
            else if (Singleton<SettingsService>.Instance.ScanResultDisplayTime < Model.ResultsDisplayValues.Count - 1)
                Model.SelectedResultsDisplay = Singleton<SettingsService>.Instance.ScanResultDisplayTime;
            else
                Model.SelectedResultsDisplay = 0;

            Singleton<Logger>.Instance.Info($"{nameof(SettingsViewModel)}.SetModelValues : finished");
        }

        //btn_delete_terminal_clicked
        private void DeleteTermialTapped()
        {
            // With an enrolled PIN the confirmation is deferred: the PIN view opens, and
            // OnPINEntered asks for confirmation after a correct PIN.
            if (SettingsService.PinEnrolled)
            {
                _fromDelete = true;
                Model.IsPinViewVisible = true;
                return;
            }

            // DeleteTerminal is passed as the callback and receives the dialog result.
            MessageBoxService.AskForConfirmation(DeleteTerminal,
                                                 "Delete".Translate(),
                                                 "DeleteConfig".Translate(),
                                                 "Yes".Translate(),
                                                 "No".Translate());
        }

        private void DeleteTerminal(bool? result)
        {
            // A null result ends without action, the same as an answer of No.
            if (result == null)
                return;

            if (result == true)
            {
                // Login data is removed and frontend sync stopped before the loading view is
                // created with true and loaded.
                Singleton<SettingsService>.Instance.DeleteLoginData();
                Singleton<SyncFrontendService>.Instance.StopSyncFrontend();
                new LoadingView(true).LoadPage();
            }
        }

        //btn_edit_config_clicked
        private void OnConfigButtonTapped()
        {
            // Same PIN gate as for deletion, but _fromDelete stays false, so a correct PIN leads
            // to the configuration page.
            if (SettingsService.PinEnrolled)
            {
                Model.IsPinViewVisible = true;
                return;
            }
            GotToConfigPage();
        }

        private static void GotToConfigPage()
        {
            // Loads the configuration page without forcing manual entry and without pushing it
            // onto the navigation stack.
            PageExtension.LoadConfigPage(forceLoadManualEntry: false, pushOntoStack: false);
        }

        //chbx_settings_power_saving_mode_tapped
        private void OnPowerSavingModeTapped()
        {
            // Copies the switch state to settings; the screen is kept on only while energy saving
            // is off.
            Singleton<SettingsService>.Instance.IsEnergySavingActive = Model.IsEnergySavingActivated;
            DeviceDisplay.KeepScreenOn = !Model.IsEnergySavingActivated;
        }

        //btn_settings_faq_clicked
        private async void OnFaqTapped()
        {
            var newPage = new FaqView();
            var navigation = Application.Current.MainPage.Navigation;

            // The page is pushed only if the top of the stack is not already a FaqView, so
            // repeated taps don't stack duplicates; FAQ and tour are pushed without animation, the
            // other subpages with it.
            if (navigation.NavigationStack[navigation.NavigationStack.Count - 1].GetType() != newPage.GetType())
                await navigation.PushAsync(newPage, false);
        }

        //btn_settings_view_tour_clicked
        private async void OnViewTourTapped()
        {
            var newPage = new TourView();
            var navigation = Application.Current.MainPage.Navigation;

            // Same duplicate check as for the FAQ, here against TourView.
            if (navigation.NavigationStack[navigation.NavigationStack.Count - 1].GetType() != newPage.GetType())
                await navigation.PushAsync(newPage, false);
        }

        //btn_settings_support_clicked
        private async void OnSupportTappped()
        {
            var newPage = new CallSupportView();
            var navigation = Application.Current.MainPage.Navigation;

            // Same top-of-stack check, for CallSupportView, pushed with animation.
            if (navigation.NavigationStack[navigation.NavigationStack.Count - 1].GetType() != newPage.GetType())
                await navigation.PushAsync(newPage, true);
        }

        //btn_settings_feedback_clicked
        private async void OnGiveFeedbackTappped()
        {
            var newPage = new FeedbackView();
            var navigation = Application.Current.MainPage.Navigation;

            // Same check for FeedbackView.
            if (navigation.NavigationStack[navigation.NavigationStack.Count - 1].GetType() != newPage.GetType())
                await navigation.PushAsync(newPage, true);
        }

        //btn_settings_agb_clicked
        private async void OnTermsTapped()
        {
            var newPage = new TermsView();
            var navigation = Application.Current.MainPage.Navigation;

            // Same check for TermsView.
            if (navigation.NavigationStack[navigation.NavigationStack.Count - 1].GetType() != newPage.GetType())
                await navigation.PushAsync(newPage, true);
        }

        //cmb_settings_results_selected_changed
        private void OnResultsDisplaySelectedChanged(object sender)
        {
            // Inverse of the mapping in SetModelValues: the last index (10, Unlimited) is stored
            // as -1 and any other index as is, so Default stores 0 and index 3 stores 3.
            int value = Model.SelectedResultsDisplay == (Model.ResultsDisplayValues.Count - 1) ? -1 : Model.SelectedResultsDisplay;
            Singleton<SettingsService>.Instance.ScanResultDisplayTime = value;
        }

        //chbx_settings_soft_scan_show_tapped

        private void OnSoftScanShowTapped()
        {
            // Persists the switch state, then applies it to the live button through the Scanner
            // delegate when one is assigned.
            Singleton<SettingsService>.Instance.ShouldShowSoftButton = Model.IsSoftScanButtonVisible;

            if (Scanner.SetSoftScanButtonVisibility != null)
                Scanner.SetSoftScanButtonVisibility(Model.IsSoftScanButtonVisible);

            var np = Application.Current.MainPage as NavigationPage;
            // After the change, the current page is popped on the main thread, returning to the
            // previous page.
            Device.BeginInvokeOnMainThread(async () =>
            {
                await np.PopAsync(true);
            });
        }

        //chbx_settings_soft_scan_move_tapped
        private void OnSoftScanMoveTapped()
        {
            // Moving implies showing: both flags are set to true before the button is made visible
            // and the page is popped.
            Singleton<SettingsService>.Instance.ShouldShowSoftButton = true;
            Singleton<SettingsService>.Instance.IsSoftButtonMovable = true;

            if (Scanner.SetSoftScanButtonVisibility != null)
                Scanner.SetSoftScanButtonVisibility(true);

            var np = Application.Current.MainPage as NavigationPage;
            Device.BeginInvokeOnMainThread(async () =>
            {
                await np.PopAsync(true);
            });
        }

        //btn_settings_rotate_clicked
        private void OnScreenRotateTapped()
        {
            // The current orientation is read before the flag is toggled and passed to
            // SetOrientation in either branch.
            DeviceOrientation orientation = SessionService.OrientationService.GetOrientation();
            // The choice is stored, so the rotation is restored at the next start.
            Model.IsRotated = !Model.IsRotated;

            if (Model.IsRotated)
            {
                SessionService.OrientationService.SetOrientation(orientation);
                return;
            }

            SessionService.OrientationService.SetOrientation(orientation);
        }

        private void OnPINEntered()
        {
            // A wrong PIN clears the entry and shows the error while the PIN view stays open.
            if (SettingsService.CheckSettingsPin(Model.PIN) == false)
            {
                Model.PIN = "";
                MessageBoxService.DisplayMessage("Error".Translate(), selnozo.access.TransObjects.EVACException.eErrorCode.CL_Wrong_Settings_Pin.Translate());
                return;
            }

            // On a correct PIN the view closes and the entry is cleared before continuing.
            Model.IsPinViewVisible = false;
            Model.PIN = "";

            if (_fromDelete == true)
            {
                // Reset before asking, so the flag doesn't carry over to a later PIN entry.
                _fromDelete = false;
                MessageBoxService.AskForConfirmation(DeleteTerminal,
                                                    "Delete".Translate(),
                                                    "DeleteConfig".Translate(),
                                                    "Yes".Translate(),
                                                    "No".Translate());
            }
            else
            {
                GotToConfigPage();
            }
        }

        private void OnCancelPINTapped()
        {
            // Cancelling resets _fromDelete, so a later correct PIN opens the configuration page
            // unless deletion is requested again.
            _fromDelete = false;
            Model.IsPinViewVisible = false;
        }

        #endregion
    }
}
