/*
 * Bindable state for a discount-confirmation enrichment view. The view binds to the flags, colour,
 * icon and result text, and each notifying setter raises PropertyChanged with its property name
 * after storing the value. The confirm label is rebuilt from translations on every read.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Models.TicketEnrichments
{
    using Extensions;
    using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
    using Xamarin.Forms;
    public class DiscountConfirmationDto : Models.Base.BindableBase, ITicketEnrichmentDto
    {
        private string _result = "";
        private Color _resultBgColor;
        /// <summary>
        /// Starts true with a preset icon code, so the icon shows before any result is assigned.
        /// </summary>
        private bool _isResultIconVisible = true;
        private string _resultIcon = "f02c";
        private bool _isResultVisible;

        private bool _isEnrichmentVisible;
        private bool _isConfirmationVisible;
        public Color ResultBgColor { get { return _resultBgColor; } set { _resultBgColor = value; OnPropertyChanged("ResultBgColor"); } }

        public bool IsResultVisible { get { return _isResultVisible; } set { _isResultVisible = value; OnPropertyChanged("IsResultVisible"); } }
        public bool IsResultIconVisible { get { return _isResultIconVisible; } set { _isResultIconVisible = value; OnPropertyChanged("IsResultIconVisible"); } }
        public string ResultIcon { get { return _resultIcon; } set { _resultIcon = value; OnPropertyChanged("ResultIcon"); } }

        public bool IsEnrichmentVisible { get { return _isEnrichmentVisible; } set { _isEnrichmentVisible = value; OnPropertyChanged("IsEnrichmentVisible"); } }
        public bool IsConfirmationVisible { get { return _isConfirmationVisible; } set { _isConfirmationVisible = value; OnPropertyChanged("IsConfirmationVisible"); } }
        /// <summary>
        /// The auto-properties here raise no PropertyChanged, so a bound view sees their values
        /// only when it reads them again.
        /// </summary>
        public bool IsWarningVisible { get; set; }

        public bool IsTicketMissingVisible { get; set; }

        public bool IsEnrichmentMissingVisible { get; set; }
        public bool HasErrors { get; set; }
        public string Result { get { return _result; } set { _result = value; OnPropertyChanged("Result"); } }
        /// <summary>
        /// Joins two translated texts with a space and ends with a colon and a space; no change
        /// event is raised for it.
        /// </summary>
        public string ConfirmTicketTypeLabel { get { return $"{TranslateExtension.Translate("PleaseConfirm")} {TranslateExtension.Translate("TicketType")}: "; } }


        public void RefreshTranslations()
        {

        }
    }
}
