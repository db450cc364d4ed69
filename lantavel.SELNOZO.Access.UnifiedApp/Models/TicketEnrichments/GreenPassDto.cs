/*
 * Bindable view state for a green-pass enrichment. Flags pick which panel shows: confirmation,
 * warning, missing ticket or data, result, or image. Two colours tint the result and validation
 * areas, and text properties carry the proof, its date and the check outcome. Every settable
 * property raises PropertyChanged with its own name after storing the value, so a bound view
 * refreshes on each assignment. The translation properties call TranslateExtension on each get and
 * never notify.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Models.TicketEnrichments
{
    using selnozo.access.TransObjects.HealthCheck;
    using Extensions;
    using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
    using Xamarin.Forms;
    public class GreenPassDto : Models.Base.BindableBase, ITicketEnrichmentDto
    {
        #region members

        private bool _isConfirmationVisible;
        private bool _isWarningVisible;
        private bool _isTicketMissingVisible;
        private bool _isEnrichmentMissingVisible;
        private bool _isEnrichmentVisible;
        private bool _isResultVisible;
        private bool _isImageVisible;

        private Color _validationResultBgColor;

        private Color _resultBgColor;
        private string _result = "";
        /// <summary>
        /// False by default, so the preset icon stays hidden until a caller turns it on.
        /// </summary>
        private bool _isResultIconVisible;
        /// <summary>
        /// Preset icon code, used unless ResultIcon is reassigned.
        /// </summary>
        private string _resultIcon = "f7fd";
        private string _proofAndName;
        private string _proofDate;
        private string _validationResult;
        private bool _hasErrors;

        private ImageSource _image;
        #endregion members

        #region properties

        /// <summary>
        /// Does nothing, so fields keep their declared defaults: Result is empty, the icon code is
        /// preset and every flag is false.
        /// </summary>
        public GreenPassDto()
        {
        }

        public Color ResultBgColor { get { return _resultBgColor; } set { _resultBgColor = value; OnPropertyChanged("ResultBgColor"); } }
        /// <summary>
        /// Kept separate from ResultBgColor, so the validation line and the overall result can
        /// carry different colours.
        /// </summary>
        public Color ValidationResultBgColor { get { return _validationResultBgColor; } set { _validationResultBgColor = value; OnPropertyChanged("ValidationResultBgColor"); } }

        public bool IsResultIconVisible { get { return _isResultIconVisible; } set { _isResultIconVisible = value; OnPropertyChanged("IsResultIconVisible"); } }
        public string ResultIcon { get { return _resultIcon; } set { _resultIcon = value; OnPropertyChanged("ResultIcon"); } }

        public bool IsImageVisible { get { return _isImageVisible; } set { _isImageVisible = value; OnPropertyChanged("IsImageVisible"); } }
        public bool IsResultVisible { get { return _isResultVisible; } set { _isResultVisible = value; OnPropertyChanged("IsResultVisible"); } }
        public bool IsEnrichmentVisible { get { return _isEnrichmentVisible; } set { _isEnrichmentVisible = value; OnPropertyChanged("IsEnrichmentVisible"); } }
        public bool IsEnrichmentMissingVisible { get { return _isEnrichmentMissingVisible; } set { _isEnrichmentMissingVisible = value; OnPropertyChanged("IsEnrichmentMissingVisible"); } }
        public bool IsConfirmationVisible { get { return _isConfirmationVisible; } set { _isConfirmationVisible = value; OnPropertyChanged("IsConfirmationVisible"); } }
        public bool IsWarningVisible { get { return _isWarningVisible; } set { _isWarningVisible = value; OnPropertyChanged("IsWarningVisible"); } }
        public bool IsTicketMissingVisible { get { return _isTicketMissingVisible; } set { _isTicketMissingVisible = value; OnPropertyChanged("IsTicketMissingVisible"); } }

        public string Result { get { return _result; } set { _result = value; OnPropertyChanged("Result"); } }

        /// <summary>
        /// ProofAndName, ProofDate and ValidationResult start null, and a bound label shows nothing
        /// until they are set.
        /// </summary>
        public string ProofAndName { get { return _proofAndName; } set { _proofAndName = value; OnPropertyChanged("ProofAndName"); } }
        public string ProofDate { get { return _proofDate; } set { _proofDate = value; OnPropertyChanged("ProofDate"); } }
        public string ValidationResult { get { return _validationResult; } set { _validationResult = value; OnPropertyChanged("ValidationResult"); } }
        /// <summary>
        /// Here HasErrors notifies on change, whereas in the discount and ticket-holder DTOs it is
        /// a plain auto-property.
        /// </summary>
        public bool HasErrors { get { return _hasErrors; } set { _hasErrors = value; OnPropertyChanged("HasErrors"); } }

        public ImageSource Image { get { return _image; } set { _image = value; OnPropertyChanged("Image"); } }

        #endregion properties

        #region Translation

        /// <summary>
        /// Each text is looked up again on every read, so a language change appears once the view
        /// rereads the property; RefreshTranslations below raises nothing to force that.
        /// </summary>
        public string DataPresent => TranslateExtension.Translate("GreenPassPresent");

        public string PleaseScanTicket => TranslateExtension.Translate("PleaseScanTicketNow");
        public string PleaseScanData => TranslateExtension.Translate("PleaseScanProofOfHealth");
        public string WrongDataWarning => TranslateExtension.Translate("PleaseScanProofOfHealthWarning");
        /// <summary>
        /// DoesNotMatchCriteria and ValidLabel pass a second argument, GreenPassCheckResult,
        /// alongside the key, unlike the other lookups.
        /// </summary>
        public string DoesNotMatchCriteria => TranslateExtension.Translate("DoesNotMatchCriteria", "GreenPassCheckResult");
        public string RequireAdditionalProofOfHealthTest => TranslateExtension.Translate("RequireAdditionalProofOfHealthTest");
        public string ValidLabel => TranslateExtension.Translate("valid", "GreenPassCheckResult");
        public string BirthDateLabel => TranslateExtension.Translate("DateOfBirth");
        #endregion

        #region Funktion

        /// <summary>
        /// Has no body, so calling it changes no state.
        /// </summary>
        public void RefreshTranslations()
        {
        }

        #endregion
    }
}
