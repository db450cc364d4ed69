/*
 * Drives the bottom menu's check-in, check-out and info-mode buttons and an update-reminder
 * banner. The constructor binds two static hooks to this instance, loads the theme colors and
 * restores the saved button states from settings. Check-in and check-out are exclusive: each one
 * flips the session's AreasReverted flag, tells the header and clears the current scan result.
 * Info mode toggles independently, and every state change recolors the icons. The reminder stays
 * hidden within a configured number of hours after dismissal and outside the Main scan state.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using System;
using System.Windows.Input;
using Xamarin.Forms;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage
{
    public class BottomMenuViewModel
    {
        /// <summary>
        /// Set once by SetColors, which has to run before UpdateButtonStates because the icon
        /// colors are computed from these fields.
        /// </summary>
        Color _activeColor;
        Color _inactiveColor;
        Color _disabledColor;

        public BottomMenuModel Model { get; set; }
        public  ICommand CheckInTapCommand { get { return new Command(OnCheckInTapped); } }
        public  ICommand CheckOutTapCommand { get { return new Command(OnCheckOutTapped); } }
        public  ICommand InfoModeTapCommand { get { return new Command(OnInfoModeTapped); } }
        public  ICommand UpdateReminderCloseCommand { get { return new Command(OnUpdateReminderCloseTapped); } }

        /// <summary>
        /// Static hooks that point at the most recently constructed instance.
        /// </summary>
        internal static Action Relogon { get; set; }
        internal static Action ShowUpdateReminder { get; set; }

        public BottomMenuViewModel()
        {
            Model = new BottomMenuModel();

            SetActions();
            SetColors();
            UpdateButtonStates();
        }

        void SetActions()
        {
            Relogon = RelogonTrigger;
            ShowUpdateReminder = ShowUpdateReminderInternal;
        }

        void SetColors()
        {
            _activeColor = StylesHelper.GetThemeColor();
            _inactiveColor = StylesHelper.GetButtonIncativeColor();
            _disabledColor = StylesHelper.GetButtonDisabledColor();
        }

        void RelogonTrigger()
        {
            Model.UpdateTranslations();
            // Button states are recomputed so the enabled flags and the restored mode follow the
            // settings as they read after logon.
            UpdateButtonStates();
        }

        void UpdateButtonStates()
        {
            // Check-out is enabled when switching areas is allowed and counting mode is off.
            bool isCheckOutEnabled = SettingsService.CanSwitchArea && !SettingsService.IsCountingModeEligible;
            if (Model.IsCheckOutEnabled != isCheckOutEnabled)
            {
                Model.IsCheckOutEnabled = isCheckOutEnabled;
            }
            if (Model.IsInfoEnabled != SettingsService.IsInfoModeEnabled)
            {
                Model.IsInfoEnabled = SettingsService.IsInfoModeEnabled;
            }
            // When info mode was saved as active and the model is not yet active, this call
            // toggles the model flag on.
            if (SettingsService.IsInfoModeActive && SettingsService.IsInfoModeEnabled && !Model.IsInfoActive)
            {
                OnInfoModeTapped();
            }            
            // Check-out is restored only if it was saved as active and is still enabled; otherwise
            // check-in is chosen, which also clears the saved check-out flag.
            if (SettingsService.IsCheckOutActive && isCheckOutEnabled)
            {
                OnCheckOutTapped();
            }
            else
            {
                OnCheckInTapped();
            }

            // Needed because the tap handlers return without recoloring when their mode is already
            // active, while the enabled flags above may still have changed.
            UpdateButtonColors();
        }

        void UpdateButtonColors()
        {
            // Priority is active, then enabled, then disabled, so an active button keeps the theme
            // color even when it is disabled.
            Model.CheckInIconColor = Model.IsCheckInActive ? _activeColor : Model.IsCheckInEnabled ? _inactiveColor : _disabledColor;
            Model.CheckOutIconColor = Model.IsCheckOutActive ? _activeColor : Model.IsCheckOutEnabled ? _inactiveColor : _disabledColor;
            Model.InfoModeIconColor = Model.IsInfoActive ? _activeColor : Model.IsInfoEnabled ? _inactiveColor : _disabledColor;
        }

        void ShowUpdateReminderInternal()
        {            
            var lastDismiss = Singleton<SettingsService>.Instance.ClientUpdateDismissedUTC;
            var hoursToSkip = Singleton<SettingsService>.Instance.Config.UpdateReminderSkipDisplayHours;

            // With a dismissal at 10:00 UTC and 24 skip hours, the banner stays hidden until just
            // after 10:00 UTC the next day.
            if (lastDismiss.AddHours(hoursToSkip) >= DateTime.UtcNow)
                return;

            if ((ScanViewModel.ScanStatus != ScanState.Main))
                return;

            Model.ReminderTitle = "UpdateAvailable".Translate();
            Model.ReminderDescription = "PleaseRestartApp".Translate();

            Model.IsReminderVisible = true;
        }

        void OnCheckInTapped()
        {
            // Check-in has no enabled flag, so it can always be selected unless it is already
            // active.
            if (Model.IsCheckInActive)
                return;

            Model.IsCheckInActive = true;
            Model.IsCheckOutActive = false;
            SettingsService.IsCheckOutActive = false;
            UpdateButtonColors();

            // Check-in clears AreasReverted and check-out sets it, which is the flag the area
            // change list reads when it wraps its entries.
            Singleton<SessionService>.Instance.Session.AreasReverted = false;
            HeaderViewModel.SetCheckIn?.Invoke(true);

            ScanResultMediator.DeleteAndSetScanResult();
        }

        void OnCheckOutTapped()
        {
            if (!Model.IsCheckOutEnabled)
                return;

            if (Model.IsCheckOutActive)
                return;

            Model.IsCheckInActive = false;
            Model.IsCheckOutActive = true;
            SettingsService.IsCheckOutActive = true;
            UpdateButtonColors();

            Singleton<SessionService>.Instance.Session.AreasReverted = true;
            HeaderViewModel.SetCheckIn?.Invoke(false);

            ScanResultMediator.DeleteAndSetScanResult();
        }  
        
        void OnInfoModeTapped()
        {
            if (!SettingsService.IsInfoModeEnabled)
                return;

            // The new value is sent to the header and saved, so UpdateButtonStates can switch it
            // back on after a relogon or a new instance.
            Model.IsInfoActive = !Model.IsInfoActive;

            HeaderViewModel.SetInfoMode?.Invoke(Model.IsInfoActive);
            SettingsService.IsInfoModeActive = Model.IsInfoActive;

            UpdateButtonColors();
        }

        void OnUpdateReminderCloseTapped()
        {
            // Restarts the skip window that ShowUpdateReminderInternal checks against.
            Singleton<SettingsService>.Instance.ClientUpdateDismissedUTC = DateTime.UtcNow;
            Model.IsReminderVisible = false;
        }
    }
}
