/*
 * Holds the personal data read from a personalised ticket, which of its fields are required, and
 * the validation texts the UI shows for them. The constructor copies the fields from a
 * PersonalData instance. ApplySettings then turns the settings bit flags into per-field required
 * flags and runs CheckForErrors. CheckForErrors writes an error text for each required field that
 * is blank, and it asks the current session to verify the phone signature when that check is
 * switched on. Notifications go through the event declared here, and HasErrors is raised once at
 * the end of each check.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using static lantavel.selnozo.access.TransObjects.TransDef;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.selnozo.access.TransObjects;
using System.ComponentModel;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// Personal data from a personalised ticket, plus per-field "necessary" flags and error texts
    /// for display. OriginalString keeps the raw scanned text.
    /// </summary>
    public class PersonalizationBarcode : PersonalData, INotifyPropertyChanged
    {
		/// <summary>
		/// Copies the fields one by one.
		/// </summary>
		public PersonalizationBarcode(PersonalData personalData, string originalString)
        {
            // personalData must not be null, because this first read would throw. The flags and
            // error texts are not set here, so a new instance has every flag false, no error texts
            // and HasErrors false until ApplySettings runs.
            FirstName = personalData.FirstName;
            LastName = personalData.LastName;
            Street = personalData.Street;
            CountryCode = personalData.CountryCode;
            ZIP = personalData.ZIP;
            City = personalData.City;
            EMail = personalData.EMail;
            Phone = personalData.Phone;
            PhoneSignature = personalData.PhoneSignature;
            OriginalString = originalString;
        }

        #region Properties
        /// <summary>
        /// CheckForErrors writes _hasErrors directly and raises the notification once at the end.
        /// </summary>
        private bool _hasErrors;
		/// <summary>
		/// The setter notifies on every assignment, including an unchanged value, so the assignment
		/// at the end of CheckForErrors always raises HasErrors once.
		/// </summary>
		public bool HasErrors
		{
			get => _hasErrors;
			set
			{
				_hasErrors = value;
				OnPropertyChanged(nameof(HasErrors));
			}
		}

        /// <summary>
        /// Returns the result of Equals(null), negated. Any exception counts as no data.
        /// </summary>
        public bool HasData()
        {
            try
            {
                // With default reference equality an instance never equals null, so this returns
                // true. Any other result would have to come from an Equals override in the base
                // type.
                return !Equals(null);
            }
            catch
            {
                return false;
            }
        }

        #region Necessary fields
        /// <summary>
        /// Changing a flag does not re-run validation. The error texts reflect the flags as they
        /// stood the last time CheckForErrors ran.
        /// </summary>
        private bool _isFirstNameNecessary;
        public bool IsFirstNameNecessary
        {
            get => _isFirstNameNecessary;
            set
            {
                _isFirstNameNecessary = value;
                OnPropertyChanged(nameof(IsFirstNameNecessary));
                // Also raises FirstName so the UI refreshes how that field is shown when the
                // requirement changes. The same pattern follows for each field.
                OnPropertyChanged(nameof(FirstName));
            }
        }

        private bool _isLastNameNecessary;
        public bool IsLastNameNecessary
        {
            get => _isLastNameNecessary;
            set
            {
                _isLastNameNecessary = value;
                OnPropertyChanged(nameof(IsLastNameNecessary));
                OnPropertyChanged(nameof(LastName));
            }
        }

        private bool _isEMailNecessary;
        public bool IsEMailNecessary
        {
            get => _isEMailNecessary;
            set
            {
                _isEMailNecessary = value;
                OnPropertyChanged(nameof(IsEMailNecessary));
                OnPropertyChanged(nameof(EMail));
            }
        }

        private bool _isPhoneNecessary;
        public bool IsPhoneNecessary
        {
            get => _isPhoneNecessary;
            set
            {
                _isPhoneNecessary = value;
                OnPropertyChanged(nameof(IsPhoneNecessary));
                OnPropertyChanged(nameof(Phone));
            }
        }

        private bool _isStreetNecessary;
        public bool IsStreetNecessary
        {
            get => _isStreetNecessary;
            set
            {
                _isStreetNecessary = value;
                OnPropertyChanged(nameof(IsStreetNecessary));
                OnPropertyChanged(nameof(Street));
            }
        }

        private bool _isZIPNecessary;
        public bool IsZIPNecessary
        {
            get => _isZIPNecessary;
            set
            {
                _isZIPNecessary = value;
                OnPropertyChanged(nameof(IsZIPNecessary));
                OnPropertyChanged(nameof(ZIP));
            }
        }

        private bool _isCityNecessary;
        public bool IsCityNecessary
        {
            get => _isCityNecessary;
            set
            {
                _isCityNecessary = value;
                OnPropertyChanged(nameof(IsCityNecessary));
                OnPropertyChanged(nameof(City));
            }
        }
        
        private bool _isCountryCodeNecessary;
        public bool IsCountryCodeNecessary
        {
            get => _isCountryCodeNecessary;
            set
            {
                _isCountryCodeNecessary = value;
                OnPropertyChanged(nameof(IsCountryCodeNecessary));
                OnPropertyChanged(nameof(CountryCode));
            }
        }

        /// <summary>
        /// ApplySettings never sets this flag, so it must be set before ApplySettings for the
        /// signature check to run.
        /// </summary>
        private bool _isPhoneSignatureNecessary;
        public bool IsPhoneSignatureNecessary
        {
            get => _isPhoneSignatureNecessary;
            set
            {
                _isPhoneSignatureNecessary = value;
                OnPropertyChanged(nameof(IsPhoneSignatureNecessary));
                OnPropertyChanged(nameof(PhoneSignature));
            }
        }
        #endregion   

        #region Error Messages

        /// <summary>
        /// Each of these setters notifies only its own name, unlike the flag setters, which also
        /// raise the matching data field.
        /// </summary>
        private string _firstNameError;
		public string FirstNameError
		{
			get => _firstNameError;
			set
			{
				_firstNameError = value;
				OnPropertyChanged(nameof(FirstNameError));
			}
		}

		private string _lastNameError;
		public string LastNameError
		{
			get => _lastNameError;
			set
			{
				_lastNameError = value;
				OnPropertyChanged(nameof(LastNameError));
			}
		}

		private string _eMailError;
		public string EMailError
		{
			get => _eMailError;
			set
			{
				_eMailError = value;
				OnPropertyChanged(nameof(EMailError));
			}
		}

		private string _phoneError;
		public string PhoneError
		{
			get => _phoneError;
			set
			{
				_phoneError = value;
				OnPropertyChanged(nameof(PhoneError));
			}
		}

		private string _streetError;
		public string StreetError
		{
			get => _streetError;
			set
			{
				_streetError = value;
				OnPropertyChanged(nameof(StreetError));
			}
		}

		private string _zIPError;
		public string ZIPError
		{
			get => _zIPError;
			set
			{
				_zIPError = value;
				OnPropertyChanged(nameof(ZIPError));
			}
		}

		private string _cityError;
		public string CityError
		{
			get => _cityError;
			set
			{
				_cityError = value;
				OnPropertyChanged(nameof(CityError));
			}
		}

        private string _countryCodeError;
        public string CountryCodeError
        {
            get => _countryCodeError;
            set
            {
                _countryCodeError = value;
                OnPropertyChanged(nameof(CountryCodeError));
            }
        }
        
        private string _phoneSignatureError;
		public string PhoneSignatureError
		{
			get => _phoneSignatureError;
			set
			{
				_phoneSignatureError = value;
				OnPropertyChanged(nameof(PhoneSignatureError));
			}
		}

        /// <summary>
        /// Holds a success text rather than an error. In this class it is written only when the
        /// session accepts the signature.
        /// </summary>
        private string _phoneSignatureInfo;
        public string PhoneSignatureInfo
        {
            get => _phoneSignatureInfo;
            set
            {
                _phoneSignatureInfo = value;
                OnPropertyChanged(nameof(PhoneSignatureInfo));
            }
        }
        #endregion

        /// <summary>
        /// Unlike the other properties it raises no change notification, so a binding to it does
        /// not refresh when it is set.
        /// </summary>
        public ePersonalizationStatus PersonalizationStatus { get; set; }

        #endregion

        #region Methods

        /// <summary>
        /// Settings is a flags value, and each bit marks one required field. Any set bit counts,
        /// which is why "&gt; 0" is used. The validation runs right after the flags are applied.
        /// </summary>
        internal void ApplySettings(ePersonalizationSettings settings)
        {
            // Example: settings with only FirstName_Necessary and City_Necessary set make those
            // two flags true and the other six false. Every flag is assigned on each call, so a
            // bit that was cleared since an earlier call turns its flag back off.
            IsFirstNameNecessary = (settings & ePersonalizationSettings.FirstName_Necessary) > 0;
            IsLastNameNecessary = (settings & ePersonalizationSettings.LastName_Necessary) > 0;
            IsEMailNecessary = (settings & ePersonalizationSettings.EMail_Necessary) > 0;
            IsPhoneNecessary = (settings & ePersonalizationSettings.Phone_Necessary) > 0;
            IsZIPNecessary = (settings & ePersonalizationSettings.ZIP_Necessary) > 0;
            IsCountryCodeNecessary = (settings & ePersonalizationSettings.Country_Necessary) > 0;
            IsStreetNecessary = (settings & ePersonalizationSettings.Street_Necessary) > 0;
            IsCityNecessary = (settings & ePersonalizationSettings.City_Necessary) > 0;
            // Runs only after all eight flags are assigned, so the validation sees the complete
            // set. Each setter above has already raised its own two notifications.
            CheckForErrors();
        }

        /// <summary>
        /// Only sets errors and never clears them. _hasErrors and the error texts from an earlier
        /// run stay, so a second call can only add errors.
        /// </summary>
        private void CheckForErrors()
        {
            // Each field is checked on its own, with no early exit, so one call reports every
            // blank required field, not just the first.
            if (IsFirstNameNecessary)
            {
                // IsNullOrWhiteSpace already covers null and empty, so a blank-only value counts
                // as missing.
                if (string.IsNullOrEmpty(FirstName) || string.IsNullOrWhiteSpace(FirstName))
                {
                    _hasErrors = true;
                    // Example: if "FirstName" translates to "First name" and "Missing" to
                    // "missing", the text becomes "First name missing", which is the translated
                    // field name, a space, then the translated word.
                    FirstNameError = $"{TranslateExtension.Translate(nameof(FirstName))} {TranslateExtension.Translate("Missing")}";
                }
            }
            if (IsLastNameNecessary)
            {
                if (string.IsNullOrEmpty(LastName) || string.IsNullOrWhiteSpace(LastName))
                {
                    _hasErrors = true;
                    LastNameError = $"{TranslateExtension.Translate(nameof(LastName))} {TranslateExtension.Translate("Missing")}";
                }
            }
            if (IsEMailNecessary)
            {
                if (string.IsNullOrEmpty(EMail) || string.IsNullOrWhiteSpace(EMail))
                {
                    _hasErrors = true;
                    EMailError = $"{TranslateExtension.Translate(nameof(EMail))} {TranslateExtension.Translate("Missing")}";
                }
            }
            if (IsStreetNecessary)
            {
                if (string.IsNullOrEmpty(Street) || string.IsNullOrWhiteSpace(Street))
                {
                    _hasErrors = true;
                    StreetError = $"{TranslateExtension.Translate(nameof(Street))} {TranslateExtension.Translate("Missing")}";
                }
            }
            if (IsPhoneNecessary)
            {
                if (string.IsNullOrEmpty(Phone) || string.IsNullOrWhiteSpace(Phone))
                {
                    _hasErrors = true;
                    // These fields use their own translation keys instead of the property name.
                    PhoneError = $"{TranslateExtension.Translate("PhoneNumber")} {TranslateExtension.Translate("Missing")}";
                }
            }
            if (IsZIPNecessary)
            {
                if (string.IsNullOrEmpty(ZIP) || string.IsNullOrWhiteSpace(ZIP))
                {
                    _hasErrors = true;
                    // The ZIP and country texts use the keys "ZIPCode" and "Country", so their
                    // labels can differ from the property names.
                    ZIPError = $"{TranslateExtension.Translate("ZIPCode")} {TranslateExtension.Translate("Missing")}";
                }
            }
            if (IsCityNecessary)
            {
                if (string.IsNullOrEmpty(City) || string.IsNullOrWhiteSpace(City))
                {
                    _hasErrors = true;
                    CityError = $"{TranslateExtension.Translate(nameof(City))} {TranslateExtension.Translate("Missing")}";
                }
            }
            if (IsCountryCodeNecessary)
            {
                if (string.IsNullOrEmpty(CountryCode) || string.IsNullOrWhiteSpace(CountryCode))
                {
                    _hasErrors = true;
                    CountryCodeError = $"{TranslateExtension.Translate("Country")} {TranslateExtension.Translate("Missing")}";
                }
            }
            // The signature is verified by the session only when it is present. An empty signature
            // is reported as missing, not as invalid.
            if (IsPhoneSignatureNecessary)
            {
                if (string.IsNullOrEmpty(PhoneSignature) || string.IsNullOrWhiteSpace(PhoneSignature))
                {
                    _hasErrors = true;
                    PhoneSignatureError = $"{TranslateExtension.Translate(nameof(PhoneSignature))} {TranslateExtension.Translate("Missing")}";
                }
                else
                {
                    // The session receives this whole object rather than only the signature
                    // string. The chain from Singleton to Session has no null checks, so a missing
                    // session throws here.
                    if (Singleton<SessionService>.Instance.Session.CheckPhoneNumberSignature(this))
                    {
                        // A valid signature sets an info text and no error.
                        PhoneSignatureInfo = TranslateExtension.Translate("NumberSigned");   
                    }
                    else
                    {
                        // A rejected signature sets the error text and leaves PhoneSignatureInfo
                        // as it was. When IsPhoneSignatureNecessary is false, neither the session
                        // nor these texts are touched.
                        _hasErrors = true;
                        PhoneSignatureError = TranslateExtension.Translate("PhoneSignatureError");
                    }
                }
            }
            // Assigning the property at the end raises one HasErrors notification for the whole
            // check.
            HasErrors = _hasErrors;
        }
        /// <summary>
        /// This event carries every notification raised in this file, with this object as the
        /// sender.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;
        protected virtual void OnPropertyChanged(string propertyName)
        {
            // The null-conditional call reads the delegate once, so with no subscribers nothing is
            // invoked, and an unsubscribe between the check and the call cannot cause a null
            // invoke.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }
        /// <summary>
        /// Always raises the literal name "sender", whatever object is passed in.
        /// </summary>
        protected virtual void OnPropertyChanged(object sender)
        {
            // nameof yields the parameter's name and never its value. Calls that pass a string
            // bind to the string overload, so every call in this file goes to that overload and
            // not to this one.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(nameof(sender)));
        }
        #endregion
    }
}
