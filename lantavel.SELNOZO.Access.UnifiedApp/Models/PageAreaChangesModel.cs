/*
 * Model for choosing an area change. It holds a list of AreaChange entries, a notifying
 * form-visibility flag, and translated title and button labels for IDialogModelTemplate.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using System.Collections.Generic;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class PageAreaChangesModel : BindableBase, IDialogModelTemplate
    {
        private bool _isFormVisible;

        public string TitleIcon => "f362";

        public string TitleLabel => "SelectAreaChange".Translate();

        public string NegativeButtonLabel => "Cancel".Translate();

        public string PositiveButtonLabel => "Confirm".Translate();

        /// <summary>
        /// The button flags are plain auto-properties, so setting them after binding raises no
        /// notification.
        /// </summary>
        public bool IsNegativeButtonVisible { get; set; } = true;

        public bool IsPositiveButtonVisible { get; set; } = true;

        public bool IsNegativeButtonEnabled { get; set; } = true;

        public bool IsPositiveButtonEnabled { get; set; } = true;

        public List<AreaChange> AreaChanges { get; set; }

        public bool IsFormVisible
        {
            get => _isFormVisible;
            set
            {
                _isFormVisible = value;
                OnPropertyChanged(nameof(IsFormVisible));
            }
        }

        public PageAreaChangesModel()
        {
            AreaChanges = new List<AreaChange>();
        }

        /// <summary>
        /// Raises change notifications for the three translated labels, so bindings read them again
        /// and pick up the current translation. TitleIcon is a fixed string and needs none.
        /// </summary>
        internal void UpdateTranslations()
        {
            OnPropertyChanged(nameof(TitleLabel));
            OnPropertyChanged(nameof(NegativeButtonLabel));
            OnPropertyChanged(nameof(PositiveButtonLabel));
        }
    }
}
