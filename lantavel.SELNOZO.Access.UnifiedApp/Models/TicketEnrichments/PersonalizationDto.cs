/*
 * Holds the state of a personal-data enrichment screen for data binding. It keeps the entered
 * name, address and contact fields, a per-field flag saying whether each is required, and
 * per-field error texts. It also keeps flags that toggle the confirmation, warning,
 * missing-ticket, missing-enrichment, result and image panels. Every setter stores its value and
 * then raises a change notification under the property's own name, so bound views refresh. Error
 * setters fall back to a translated "field Missing" text built from the computed label properties.
 * Those labels re-translate on every read, and RefreshTranslations re-notifies them after a
 * language change.
 */
namespace lantavel.SELNOZO.Access.UnifiedApp.Models.TicketEnrichments
{
    using System.Windows.Input;
    using Extensions;
    using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
    using Xamarin.Forms;
    /// <summary>
    /// Enrichment model for personal-data validation: holds the entered fields, one "necessary"
    /// flag per field, and per-field error texts.
    /// </summary>
    public class PersonalizationDto : Models.Base.BindableBase, ITicketEnrichmentDto
    {
        #region members

        /// <summary>
        /// The seven visibility flags are independent booleans and nothing here keeps them mutually
        /// exclusive, so a caller switching panels must also clear the ones it no longer wants
        /// shown.
        /// </summary>
        private bool _isConfirmationVisible;
        private bool _isWarningVisible;
        private bool _isTicketMissingVisible;
        private bool _isEnrichmentMissingVisible;
        private bool _isEnrichmentVisible;
        private bool _isResultVisible;
        private bool _isImageVisible;

        /// <summary>
        /// Stays at the struct default until a caller assigns a color through ResultBgColor.
        /// </summary>
        private Color _resultBgColor;
        /// <summary>
        /// Starts as an empty string rather than null, so a binding to Result reads "" before any
        /// result has been assigned.
        /// </summary>
        private string _result = "";
        private bool _isResultIconVisible;
        /// <summary>
        /// Default glyph code for the result icon, hidden until IsResultIconVisible is set.
        /// </summary>
        private string _resultIcon = "f500";

        /// <summary>
        /// A stored flag only: it is not computed from the per-field error texts, so code that sets
        /// those texts must set this flag as well.
        /// </summary>
        private bool _hasErrors;

        /// <summary>
        /// Kept apart from IsImageVisible, so the image can be hidden and shown again without
        /// assigning a new source.
        /// </summary>
        private ImageSource _image;

        /// <summary>
        /// Raw values as assigned; nothing in this class trims, formats or validates them.
        /// </summary>
        private string _firstName;
        private string _lastName;
        private string _street;
        private string _countryCode;
        private string _zip;
        private string _city;
        private string _eMail;
        private string _phone;

        /// <summary>
        /// Flags mark which fields the check requires; none are required by default.
        /// </summary>
        private bool _isFirstNameNecessary;
        private bool _isLastNameNecessary;
        private bool _isEMailNecessary;
        private bool _isPhoneNecessary;
        private bool _isStreetNecessary;
        private bool _isZIPNecessary;
        private bool _isCityNecessary;
        private bool _isCountryCodeNecessary;

        /// <summary>
        /// The phone signature has a required flag but no value field of its own; its state is
        /// carried only through PhoneSignatureError and PhoneSignatureInfo.
        /// </summary>
        private bool _isPhoneSignatureNecessary;

        /// <summary>
        /// Each error text is stored after its setter's fallback substitution, so a read returns
        /// the substituted text, not the value originally passed in.
        /// </summary>
        private string _firstNameError;
        private string _lastNameError;
        private string _eMailError;
        private string _phoneError;
        private string _streetError;
        private string _zIPError;
        private string _cityError;
        private string _countryCodeError;
        private string _phoneSignatureError;
        /// <summary>
        /// An informational text, not an error, even though it sits with the error fields; its
        /// setter falls back to a label rather than to a "Missing" text.
        /// </summary>
        private string _phoneSignatureInfo;
        #endregion members
        #region properties
        /// <summary>
        /// Every setter writes the field and raises PropertyChanged unconditionally, even when the
        /// new value equals the old one. The name is passed as a string literal, so renaming a
        /// property without updating its literal silently breaks bindings to it.
        /// </summary>
        public bool IsResultIconVisible { get { return _isResultIconVisible; } set { _isResultIconVisible = value; OnPropertyChanged("IsResultIconVisible"); } }
        public string ResultIcon { get { return _resultIcon; } set { _resultIcon = value; OnPropertyChanged("ResultIcon"); } }

        /// <summary>
        /// Written out in expanded form, but it behaves exactly like the one-line properties:
        /// store, then notify "Result".
        /// </summary>
        public string Result
        {
            get
            {
                return _result;
            }
            set { _result = value; OnPropertyChanged("Result"); }
        }
        public Color ResultBgColor { get { return _resultBgColor; } set { _resultBgColor = value; OnPropertyChanged("ResultBgColor"); } }
        public bool IsImageVisible { get { return _isImageVisible; } set { _isImageVisible = value; OnPropertyChanged("IsImageVisible"); } }

        public bool IsResultVisible { get { return _isResultVisible; } set { _isResultVisible = value; OnPropertyChanged("IsResultVisible"); } }
        public bool IsEnrichmentVisible { get { return _isEnrichmentVisible; } set { _isEnrichmentVisible = value; OnPropertyChanged("IsEnrichmentVisible"); } }
        public bool IsEnrichmentMissingVisible { get { return _isEnrichmentMissingVisible; } set { _isEnrichmentMissingVisible = value; OnPropertyChanged("IsEnrichmentMissingVisible"); } }
        public bool IsConfirmationVisible { get { return _isConfirmationVisible; } set { _isConfirmationVisible = value; OnPropertyChanged("IsConfirmationVisible"); } }

        public bool IsWarningVisible { get { return _isWarningVisible; } set { _isWarningVisible = value; OnPropertyChanged("IsWarningVisible"); } }
        public bool IsTicketMissingVisible { get { return _isTicketMissingVisible; } set { _isTicketMissingVisible = value; OnPropertyChanged("IsTicketMissingVisible"); } }

        /// <summary>
        /// Setting this flag does not clear or fill any error text; the two must be kept consistent
        /// by the caller.
        /// </summary>
        public bool HasErrors { get { return _hasErrors; } set { _hasErrors = value; OnPropertyChanged("HasErrors"); } }

        public ImageSource Image { get { return _image; } set { _image = value; OnPropertyChanged("Image"); } }

        /// <summary>
        /// Field setters leave the matching error text and HasErrors untouched, so clearing an
        /// error after a correction is up to the caller.
        /// </summary>
        public string FirstName { get { return _firstName; } set { _firstName = value; OnPropertyChanged("FirstName"); } }
        public string LastName { get { return _lastName; } set { _lastName = value; OnPropertyChanged("LastName"); } }
        public string Street { get { return _street; } set { _street = value; OnPropertyChanged("Street"); } }
        public string CountryCode { get { return _countryCode; } set { _countryCode = value; OnPropertyChanged("CountryCode"); } }
        public string ZIP { get { return _zip; } set { _zip = value; OnPropertyChanged("ZIP"); } }
        public string City { get { return _city; } set { _city = value; OnPropertyChanged("City"); } }
        public string EMail { get { return _eMail; } set { _eMail = value; OnPropertyChanged("EMail"); } }
        public string Phone { get { return _phone; } set { _phone = value; OnPropertyChanged("Phone"); } }

        /// <summary>
        /// These flags do not start any validation themselves; they only expose which fields are
        /// required so other code or a view can read them.
        /// </summary>
        public bool IsFirstNameNecessary { get { return _isFirstNameNecessary; } set { _isFirstNameNecessary = value; OnPropertyChanged("IsFirstNameNecessary"); } }
        public bool IsLastNameNecessary { get { return _isLastNameNecessary; } set { _isLastNameNecessary = value; OnPropertyChanged("IsLastNameNecessary"); } }
        public bool IsEMailNecessary { get { return _isEMailNecessary; } set { _isEMailNecessary = value; OnPropertyChanged("IsEMailNecessary"); } }
        public bool IsPhoneNecessary { get { return _isPhoneNecessary; } set { _isPhoneNecessary = value; OnPropertyChanged("IsPhoneNecessary"); } }
        public bool IsStreetNecessary { get { return _isStreetNecessary; } set { _isStreetNecessary = value; OnPropertyChanged("IsStreetNecessary"); } }
        public bool IsZIPNecessary { get { return _isZIPNecessary; } set { _isZIPNecessary = value; OnPropertyChanged("IsZIPNecessary"); } }
        public bool IsCityNecessary { get { return _isCityNecessary; } set { _isCityNecessary = value; OnPropertyChanged("IsCityNecessary"); } }
        public bool IsCountryCodeNecessary { get { return _isCountryCodeNecessary; } set { _isCountryCodeNecessary = value; OnPropertyChanged("IsCountryCodeNecessary"); } }

        public bool IsPhoneSignatureNecessary { get { return _isPhoneSignatureNecessary; } set { _isPhoneSignatureNecessary = value; OnPropertyChanged("IsPhoneSignatureNecessary"); } }

        /// <summary>
        /// A null error value is replaced by the translated "missing" text for that field, and an
        /// empty string clears the error. Example: null becomes "First name Missing".
        /// </summary>
        public string FirstNameError { get { return _firstNameError; } set { _firstNameError = value.EmptyOrValue(FirstNameMissing); OnPropertyChanged("FirstNameError"); } }
        /// <summary>
        /// The fallback argument is a computed "Missing" property, so it is translated in the
        /// current language at the moment of assignment. EmptyOrValue is an extension method, so
        /// calling it on a null value does not throw at the call site.
        /// </summary>
        public string LastNameError { get { return _lastNameError; } set { _lastNameError = value.EmptyOrValue(LastNameMissing); OnPropertyChanged("LastNameError"); } }
        public string EMailError { get { return _eMailError; } set { _eMailError = value.EmptyOrValue(EMailMissing); OnPropertyChanged("EMailError"); } }
        public string PhoneError { get { return _phoneError; } set { _phoneError = value.EmptyOrValue(PhoneNumberMissing); OnPropertyChanged("PhoneError"); } }
        public string StreetError { get { return _streetError; } set { _streetError = value.EmptyOrValue(StreetMissing); OnPropertyChanged("StreetError"); } }
        public string ZIPError { get { return _zIPError; } set { _zIPError = value.EmptyOrValue(ZIPCodeMissing); OnPropertyChanged("ZIPError"); } }
        public string CityError { get { return _cityError; } set { _cityError = value.EmptyOrValue(CityMissing); OnPropertyChanged("CityError"); } }
        /// <summary>
        /// Country uses the "Country" translation key, not "CountryCode", so its error text reads
        /// differently from the property name.
        /// </summary>
        public string CountryCodeError { get { return _countryCodeError; } set { _countryCodeError = value.EmptyOrValue(CountryMissing); OnPropertyChanged("CountryCodeError"); } }

        /// <summary>
        /// Unlike the other error setters, this one stores the value as given, without any
        /// substitution.
        /// </summary>
        public string PhoneSignatureError { get { return _phoneSignatureError; } set { _phoneSignatureError = value; OnPropertyChanged("PhoneSignatureError"); } }

        /// <summary>
        /// An empty value falls back to the translated NumberSigned label.
        /// </summary>
        public string PhoneSignatureInfo { get { return _phoneSignatureInfo; } set { _phoneSignatureInfo = value.EmptyOrValue(NumberSignedLabel); OnPropertyChanged("PhoneSignatureInfo"); } }
        #endregion properties
        #region commands

        /// <summary>
        /// Returns a new Command on every read; executing it only hides the image and leaves Image
        /// set.
        /// </summary>
        public ICommand CloseImageCommand => new Command(() => { IsImageVisible = false; });
        #endregion commands
        #region Translation

        /// <summary>
        /// Each translated property calls TranslateExtension.Translate on every read with no
        /// caching, so a binding that re-reads it picks up the current language.
        /// </summary>
        public string DataPresent => TranslateExtension.Translate("PersonalDataPresent");

        public string PleaseScanData => TranslateExtension.Translate("PleaseScanPersonalizationBarcode");

        public string PleaseScanTicket => TranslateExtension.Translate("PleaseScanTicketNow");
        public string WrongDataWarning => TranslateExtension.Translate("PleaseScanPersonalizationWarning");
        /// <summary>
        /// Each "Missing" property below reads this one, so a single translation of "Missing" is
        /// shared by all fields.
        /// </summary>
        public string MissingLabel => TranslateExtension.Translate("Missing");
        /// <summary>
        /// Combines two translations, so the word order is fixed as field then "Missing" whatever
        /// the language.
        /// </summary>
        public string FirstNameMissing => $"{TranslateExtension.Translate("FirstName")} {MissingLabel}";
        /// <summary>
        /// Example trace: if Translate("LastName") returns "Last name" and MissingLabel returns
        /// "missing", this yields "Last name missing", joined by one space.
        /// </summary>
        public string LastNameMissing => $"{TranslateExtension.Translate("LastName")} {MissingLabel}";
        public string EMailMissing => $"{TranslateExtension.Translate("EMail")} {MissingLabel}";
        public string StreetMissing => $"{TranslateExtension.Translate("Street")} {MissingLabel}";
        public string PhoneNumberMissing => $"{TranslateExtension.Translate("PhoneNumber")} {MissingLabel}";
        public string ZIPCodeMissing => $"{TranslateExtension.Translate("ZIPCode")} {MissingLabel}";
        public string CityMissing => $"{TranslateExtension.Translate("City")} {MissingLabel}";
        public string CountryMissing => $"{TranslateExtension.Translate("Country")} {MissingLabel}";
        /// <summary>
        /// Built like the others, but the PhoneSignatureError setter does not fall back to it, so a
        /// caller wanting this text must assign it explicitly.
        /// </summary>
        public string PhoneSignatureMissing => $"{TranslateExtension.Translate("PhoneSignature")} {MissingLabel}";

        /// <summary>
        /// This label is the fallback used by the PhoneSignatureInfo setter, translated at the
        /// moment that setter runs.
        /// </summary>
        public string NumberSignedLabel => TranslateExtension.Translate("NumberSigned");
        /// <summary>
        /// A plain label with no field name prefixed, unlike the "Missing" texts above.
        /// </summary>
        public string PhoneSignatureErrorLabel => TranslateExtension.Translate("PhoneSignatureError");

        /// <summary>
        /// Re-raises only the computed label properties. Error texts that were stored earlier keep
        /// the language they were set in until they are assigned again.
        /// </summary>
        public void RefreshTranslations()
        {
            // Each name must match its property exactly. A property added to the Translation
            // region needs its own line here, or bound views keep showing the old language until
            // they rebind.
            OnPropertyChanged("DataPresent");
            OnPropertyChanged("PleaseScanData");
            OnPropertyChanged("PleaseScanTicket");
            OnPropertyChanged("WrongDataWarning");
            OnPropertyChanged("MissingLabel");

            // The "Missing" texts are notified here, but error properties already assigned from
            // them keep their stored text.
            OnPropertyChanged("FirstNameMissing");
            OnPropertyChanged("LastNameMissing");
            OnPropertyChanged("EMailMissing");
            OnPropertyChanged("StreetMissing");
            OnPropertyChanged("PhoneNumberMissing");
            OnPropertyChanged("ZIPCodeMissing");
            OnPropertyChanged("CityMissing");
            OnPropertyChanged("CountryMissing");
            OnPropertyChanged("PhoneSignatureMissing");

            // Notifying NumberSignedLabel does not update PhoneSignatureInfo, which holds the copy
            // stored when it was last assigned.
            OnPropertyChanged("NumberSignedLabel");
            OnPropertyChanged("PhoneSignatureErrorLabel");
        }
        #endregion
    }
}
