/*
 * Holds what a permissions page shows: a list of icon, text and description entries, a title, a
 * continue button text and a command. The caller sets each of these, and each raises a change
 * notification. A dictionary holds one flag per permission.
 */
using System.Collections.Generic;
using System.Windows.Input;
using Plugin.Permissions.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PagePermissionsModel : BindableBase
    {
        string _continueButtonText;
        ICommand _continueCommand;
        string _title;
        IList<IconTextDescriptionModel> _permissions;

        public IList<IconTextDescriptionModel> Permissions
        {
            get => _permissions;
            set
            {
                _permissions = value;
                OnPropertyChanged(nameof(Permissions));
            }
        }

        public PagePermissionsModel()
        {
            // Created empty so callers can add entries at once. Because it is a plain
            // auto-property, replacing or filling it raises no change notification.
            PermissionRationalesToShow = new Dictionary<Permission, bool>();
        }

        /// <summary>
        /// Unlike the other page models, the title and button text are not translated here; the
        /// caller supplies the final text.
        /// </summary>
        public string Title
        {
            get => _title;
            set
            {
                _title = value;
                OnPropertyChanged(nameof(Title));
            }
        }

        public string ContinueButtonText
        {
            get => _continueButtonText;
            set
            {
                _continueButtonText = value;
                OnPropertyChanged(nameof(ContinueButtonText));
            }
        }

        /// <summary>
        /// The command is assigned from outside. This model only stores it and announces when it is
        /// replaced.
        /// </summary>
        public ICommand ContinueCommand
        {
            get => _continueCommand;
            set
            {
                _continueCommand = value;
                OnPropertyChanged(nameof(ContinueCommand));
            }
        }

        public Dictionary<Permission,bool> PermissionRationalesToShow { get; set; }
    }
}
