/*
 * Bindable state for the ticket-holder enrichment view, following the same pattern as the other
 * enrichment DTOs: notifying setters for colour, icon, result and visibility, and plain
 * auto-properties for the remaining flags.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Models.TicketEnrichments
{
    using Extensions;
    using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
    using Xamarin.Forms;
    public class TicketHolderDto : Models.Base.BindableBase, ITicketEnrichmentDto
    {
        private Color _resultBgColor;
        /// <summary>
        /// No initializer, so Result starts null here, whereas the discount and green-pass DTOs
        /// start with an empty string.
        /// </summary>
        private string _result;
        /// <summary>
        /// The icon shows by default with its own preset code.
        /// </summary>
        private bool _isResultIconVisible = true;
        private string _resultIcon = "f507";

        private bool _isEnrichmentVisible;
        private bool _isConfirmationVisible;
        private bool _isResultVisible;
        public Color ResultBgColor { get { return _resultBgColor; } set { _resultBgColor = value; OnPropertyChanged("ResultBgColor"); } }
        public bool IsResultIconVisible { get { return _isResultIconVisible; } set { _isResultIconVisible = value; OnPropertyChanged("IsResultIconVisible"); } }
        public string ResultIcon { get { return _resultIcon; } set { _resultIcon = value; OnPropertyChanged("ResultIcon"); } }

        public string Result { get { return _result; } set { _result = value; OnPropertyChanged("Result"); } }
        public bool IsEnrichmentVisible { get { return _isEnrichmentVisible; } set { _isEnrichmentVisible = value; OnPropertyChanged("IsEnrichmentVisible"); } }
        public bool IsConfirmationVisible { get { return _isConfirmationVisible; } set { _isConfirmationVisible = value; OnPropertyChanged("IsConfirmationVisible"); } }
        public bool IsResultVisible { get { return _isResultVisible; } set { _isResultVisible = value; OnPropertyChanged("IsResultVisible"); } }
        /// <summary>
        /// These four raise no PropertyChanged, so a view bound to them picks up changes only when
        /// it reads them again.
        /// </summary>
        public bool IsWarningVisible { get; set; }
        public bool IsTicketMissingVisible { get; set; }
        public bool HasErrors { get; set; }
        public bool IsEnrichmentMissingVisible { get; set;}
        /// <summary>
        /// Has no body, so calling it changes nothing.
        /// </summary>
        public void RefreshTranslations()
        {

        }
    }
     

}
