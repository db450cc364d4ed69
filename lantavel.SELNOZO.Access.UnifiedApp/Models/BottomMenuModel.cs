/*
 * Backs the bottom menu bar of the check-in page with three modes (check-in, info and check-out),
 * each with an Active flag, an Enabled flag and an icon color, plus a reminder banner with title
 * and description. Every settable property raises a change notification through the inherited
 * OnPropertyChanged. Nothing here keeps the Active flags mutually exclusive; callers switch modes
 * by setting them. Button labels are translated on read and re-announced by UpdateTranslations,
 * while the icon glyphs are constants.
 */
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// Type that represents one of three buttons in the menu bar on the bottom of the app on the check in page
    /// </summary>
    public class BottomMenuModel
        : BindableBase
    {
        #region Backing fields

        private bool _isCheckInActive;
        private bool _isCheckInEnabled;
        private bool _isInfoActive;
        private bool _isInfoEnabled;
        private bool _isCheckOutActive;
        private bool _isCheckOutEnabled;
        private bool _isReminderVisible;
        private string _reminderTitle;
        private string _reminderDescription;
        private Color _checkInIconColor;
        private Color _checkOutIconColor;
        private Color _infoModeIconColor;


        #endregion

        /// <summary>
        /// Starts in check-in mode: check-in enabled and active, info and check-out inactive.
        /// IsInfoEnabled and IsCheckOutEnabled keep their default false, so those buttons start
        /// disabled until a caller enables them, and the three icon colors keep default(Color).
        /// </summary>
        public BottomMenuModel()
        {
            IsCheckInEnabled = true;
            IsCheckInActive = true;
            IsInfoActive = false;
            IsCheckOutActive = false;
        }

        #region Properties

        public bool IsCheckInActive
        {
            get { return _isCheckInActive; }
            set
            {
                _isCheckInActive = value;
                OnPropertyChanged();
            }
        }

        public bool IsCheckInEnabled
        {
            get { return _isCheckInEnabled; }
            set
            {
                _isCheckInEnabled = value;
                OnPropertyChanged();
            }
        }

        public bool IsInfoActive
        {
            get { return _isInfoActive; }
            set
            {
                _isInfoActive = value;
                OnPropertyChanged();
            }
        }

        public bool IsInfoEnabled
        {
            get { return _isInfoEnabled; }
            set
            {
                _isInfoEnabled = value;
                OnPropertyChanged();
            }
        }

        public bool IsCheckOutActive
        {
            get { return _isCheckOutActive; }
            set
            {
                _isCheckOutActive = value;
                OnPropertyChanged();
            }
        }

        public bool IsCheckOutEnabled
        {
            get { return _isCheckOutEnabled; }
            set
            {
                _isCheckOutEnabled = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Flag if the reminder should be shown
        /// </summary>
        public bool IsReminderVisible
        {
            get { return _isReminderVisible; }
            set
            {
                _isReminderVisible = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Title of the reminder
        /// </summary>
        public string ReminderTitle
        {
            get { return _reminderTitle; }
            set
            {
                _reminderTitle = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Description of the reminder
        /// </summary>
        public string ReminderDescription
        {
            get { return _reminderDescription; }
            set
            {
                _reminderDescription = value;
                OnPropertyChanged();
            }
        }

        /// <summary>
        /// Translated on every read; a bound view only shows a new language after
        /// UpdateTranslations raises a notification for this property.
        /// </summary>
        public string CheckInButtonLabel
        {
            get { return "CheckIn".Translate(); }
        }

        public string CheckOutButtonLabel
        {
            get { return "CheckOut".Translate(); }
        }

        public string InfoModeButtonLabel
        {
            get { return "InfoMode".Translate(); }
        }

        /// <summary>
        /// The icon glyphs are fixed single-character strings that never change, so they need no
        /// change notification.
        /// </summary>
        public string CheckInIcon
        {
            get { return "\uf2f6"; }
        }

        public string CheckOutIcon
        {
            get { return "\uf2f5"; }
        }

        public string InfoModeIcon
        {
            get { return "\uf733"; }
        }

        public string IconInfo
        {
            get { return "\uf05a"; }
        }

        public string IconCloseFull
        {
            get { return "\uf057"; }
        }

        public Color CheckInIconColor
        {
            get { return _checkInIconColor; }
            set
            {
                _checkInIconColor = value;
                OnPropertyChanged();
            }
        }

        public Color CheckOutIconColor
        {
            get { return _checkOutIconColor; }
            set
            {
                _checkOutIconColor = value;
                OnPropertyChanged();
            }
        }

        public Color InfoModeIconColor
        {
            get { return _infoModeIconColor; }
            set
            {
                _infoModeIconColor = value;
                OnPropertyChanged();
            }
        }

        #endregion

        /// <summary>
        /// Raises notifications for the three button labels so bound views read them again in the
        /// current language. Reminder title and description are plain values and are not refreshed
        /// here; to change their language they have to be reassigned.
        /// </summary>
        internal void UpdateTranslations()
        {
            OnPropertyChanged(nameof(CheckInButtonLabel));
            OnPropertyChanged(nameof(CheckOutButtonLabel));
            OnPropertyChanged(nameof(InfoModeButtonLabel));
        }
    }
}
