/*
 * Holds the bindable state of the ticket enrichment view: the five enrichment view models, the
 * form and loading flags, a countdown value, and the accept and cancel buttons' visibility,
 * enabled state and labels. The fixed labels are translated on each read. The two button labels
 * are translated once and then replaced by callers. RefreshTranslations raises only the countdown
 * label.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.TicketEnrichments;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class TicketEnrichmentModel : BindableBase
    {
        /// <summary>
        /// Getter-only labels with no backing fields, so each read goes through Translate and
        /// follows the active language.
        /// </summary>
        public string CloseLabel { get => "Close".Translate(); }
        public string CancelLabel { get => "Cancel".Translate(); }
        public string AcceptLabel { get => "Accept".Translate(); }
        public string OverrideLabel { get => "Override".Translate(); }
        public string SecondsRemainingLabel { get => "...secondsLeft".Translate(); }

        bool _isAcceptButtonVisible = true;
        bool _isCancelButtonVisible = true;
        bool _isAcceptButtonEnabled = true;
        bool _isCancelButtonEnabled = true;
        /// <summary>
        /// Translated once when the model is built, so after a language change they keep the old
        /// text until a caller assigns new labels.
        /// </summary>
        string _acceptButtonLabel = "Accept".Translate();
        string _cancelButtonLabel = "Cancel".Translate();

        /// <summary>
        /// Raises the change for SecondsRemainingLabel alone, so views keep the earlier text of the
        /// other getter labels until they re-read them on their own.
        /// </summary>
        internal void RefreshTranslations()
        {
            OnPropertyChanged(nameof(SecondsRemainingLabel));
        }

        /// <summary>
        /// Creates all five enrichment view models up front, so none is null after construction;
        /// GreenPassPlusEnrichment receives the plus variant through its base-typed property.
        /// </summary>
        public TicketEnrichmentModel()
        {
            DiscountEnrichment = new DiscountEnrichmentViewModel();
            GreenPassEnrichment = new GreenPassEnrichmentViewModel();
            GreenPassPlusEnrichment = new GreenPassPlusEnrichmentViewModel();
            PersonalizationEnrichment = new PersonalizationEnrichmentViewModel();
            TicketHolderEnrichment = new TicketHolderEnrichmentViewModel();
        }

        /// <summary>
        /// These are plain auto-properties, so replacing one does not notify bound views.
        /// </summary>
        public DiscountEnrichmentViewModel DiscountEnrichment { get; set; }
        public GreenPassEnrichmentViewModel GreenPassEnrichment { get; set; }
        public GreenPassEnrichmentViewModel GreenPassPlusEnrichment { get; set; }
        public PersonalizationEnrichmentViewModel PersonalizationEnrichment { get; set; }
        public TicketHolderEnrichmentViewModel TicketHolderEnrichment { get; set; }

        bool _isFormVisible;
        public bool IsFormVisible
        {
            get => _isFormVisible;
            set
            {
                _isFormVisible = value;
                OnPropertyChanged(nameof(IsFormVisible));
            }
        }

        bool _isLoading;
        public bool IsLoading
        {
            get => _isLoading;
            set
            {
                _isLoading = value;
                OnPropertyChanged(nameof(IsLoading));
            }
        }

        int _timerSecondsRemaining;
        public int TimerSecondsRemaining
        {
            get => _timerSecondsRemaining;
            set
            {
                // Stored as given with no lower bound, so it holds zero or negative values if a
                // caller sets them.
                _timerSecondsRemaining = value;
                OnPropertyChanged(nameof(TimerSecondsRemaining));
            }
        }

        public bool IsAcceptButtonVisible
        {
            get => _isAcceptButtonVisible;
            set
            {
                _isAcceptButtonVisible = value;
                OnPropertyChanged(nameof(IsAcceptButtonVisible));
            }
        }

        public bool IsCancelButtonVisible
        {
            get => _isCancelButtonVisible;
            set
            {
                _isCancelButtonVisible = value;
                OnPropertyChanged(nameof(IsCancelButtonVisible));
            }
        }

        public bool IsAcceptButtonEnabled
        {
            get => _isAcceptButtonEnabled;
            set
            {
                _isAcceptButtonEnabled = value;
                OnPropertyChanged(nameof(IsAcceptButtonEnabled));
            }
        }

        public bool IsCancelButtonEnabled
        {
            get => _isCancelButtonEnabled;
            set
            {
                _isCancelButtonEnabled = value;
                OnPropertyChanged(nameof(IsCancelButtonEnabled));
            }
        }

        public string AcceptButtonLabel
        {
            get => _acceptButtonLabel;
            set
            {
                _acceptButtonLabel = value;
                OnPropertyChanged(nameof(AcceptButtonLabel));
            }
        }

        public string CancelButtonLabel
        {
            get => _cancelButtonLabel;
            set
            {
                _cancelButtonLabel = value;
                OnPropertyChanged(nameof(CancelButtonLabel));
            }
        }
    }
}
