/*
 * Backs a ticket selection view through the IDialogModelTemplate members. It carries the list of
 * ticket items, visibility flags for the form, the loading indicator, the empty-list message and
 * the list, and the confirm button's enabled state, and announces each of these to bindings when
 * it changes. Translated title and button labels and fixed icon codes complete it. The button
 * visibility flags and the cancel button's enabled flag are plain auto-properties with no change
 * notification.
 */
using System.Collections.Generic;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class MultiTicketModel : BindableBase, IDialogModelTemplate
    {
        private IList<MultiTicketItemDto> _tickets;
        private bool _isPositiveButtonEnabled;
        private bool _isFormVisible;
        private bool _isLoadingVisible;
        private bool _isEmptyListVisible;
        private bool _isListVisible;

        public MultiTicketModel()
        {
            // Starts with an empty list, so Tickets is non-null until a caller replaces it.
            Tickets = new List<MultiTicketItemDto>();
        }

        /// <summary>
        /// Notification fires only when the whole list is replaced. A List&lt;T&gt; raises no event
        /// when items are added or removed, so adding to the existing list does not notify bindings
        /// through this property.
        /// </summary>
        public IList<MultiTicketItemDto> Tickets
        {
            get => _tickets;
            set
            {
                _tickets = value;
                OnPropertyChanged(nameof(Tickets));
            }
        }

        /// <summary>
        /// This flag notifies, unlike IsNegativeButtonEnabled below, so the confirm button's
        /// enabled state can change while bound.
        /// </summary>
        public bool IsPositiveButtonEnabled
        {
            get => _isPositiveButtonEnabled;
            set
            {
                _isPositiveButtonEnabled = value;
                OnPropertyChanged(nameof(IsPositiveButtonEnabled));
            }
        }
        public bool IsFormVisible
        {
            get => _isFormVisible;
            set
            {
                _isFormVisible = value;
                OnPropertyChanged(nameof(IsFormVisible));
            }
        }
        public bool IsLoadingVisible
        {
            get => _isLoadingVisible;
            set
            {
                _isLoadingVisible = value;
                OnPropertyChanged(nameof(IsLoadingVisible));
            }
        }
        public bool IsEmptyListVisible
        {
            get => _isEmptyListVisible;
            set
            {
                _isEmptyListVisible = value;
                OnPropertyChanged(nameof(IsEmptyListVisible));
            }
        }
        public bool IsListVisible
        {
            get => _isListVisible;
            set
            {
                _isListVisible = value;
                OnPropertyChanged(nameof(IsListVisible));
            }
        }

        public bool IsPositiveButtonVisible { get; set; } = true;
        public bool IsNegativeButtonVisible { get; set; } = true;
        public bool IsNegativeButtonEnabled { get; set; } = true;
        /// <summary>
        /// Each label getter calls Translate on every read, so a read yields the current
        /// translation of its key.
        /// </summary>
        public string PositiveButtonLabel => "Confirm".Translate();
        public string NegativeButtonLabel => "Cancel".Translate();
        public string TitleLabel => "SelectTickets".Translate();
        public string EmptyListLabel => "NoResults".Translate();
        public string EmptySetIcon => "f656";
        public string TitleIcon => "f145";
    }
}
