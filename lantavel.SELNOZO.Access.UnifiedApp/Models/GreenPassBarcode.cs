/*
 * Wraps one scanned green-pass record for display. The constructor copies the record's fields into
 * the inherited GreenPassData members, keeps the record itself in _data, and fills the name and
 * date-of-birth texts. Result, HasErrors and ResultBgColor keep their initial values until
 * ApplySettings runs. ApplySettings turns the settings bit mask into bindable flags, stores
 * settings and details, and calls CheckForErrors, which passes record, settings and details to
 * GreenPassHelper.CheckGreenPass. ParseResult maps the returned code onto the Result text and
 * HasErrors, and HasErrors in turn picks ResultBgColor.
 */
using lantavel.selnozo.access.TransObjects.HealthCheck;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using System;
using System.ComponentModel;
using System.Globalization;
using System.Text;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    /// <summary>
    /// The copied record fields live in the inherited GreenPassData members, which this class
    /// assigns without raising any event. The display texts and flags declared below notify through
    /// the PropertyChanged event declared at the end of this class.
    /// </summary>
    public class GreenPassBarcode : GreenPassData, INotifyPropertyChanged
    {
        /// <summary>
        /// Set only by CheckForErrors through ParseResult. It starts as "" and stays "" when the
        /// original string is empty or when the result code falls into ParseResult's default
        /// branch.
        /// </summary>
        public string Result
        {
            get
            {
                return _result;
            }
            set
            {
                _result = value;
                OnPropertyChanged("Result");
            }
        }

        /// <summary>
        /// Built once by SetProofAndName in the constructor. It is empty when both first and last
        /// name are missing.
        /// </summary>
        public string ProofAndName
        {
            get
            {
                return _proofAndName;
            }
            set
            {
                _proofAndName = value;
                OnPropertyChanged("ProofAndName");
            }
        }

        /// <summary>
        /// Written by SetProofDateText, which runs in the constructor and again for the failing
        /// result codes in ParseResult.
        /// </summary>
        public string ProofDate
        {
            get
            {
                return _proofDate;
            }
            set
            {
                _proofDate = value;
                OnPropertyChanged("ProofDate");
            }
        }

        /// <summary>
        /// Rewritten with the translated "valid" text of the GreenPassCheckResult group each time
        /// SetProofDateText runs, whatever the check outcome.
        /// </summary>
        public string Valid
        {
            get
            {
                return _valid;
            }
            set
            {
                _valid = value;
                OnPropertyChanged("Valid");
            }
        }

        /// <summary>
        /// Returns the same record reference that was passed to the constructor.
        /// </summary>
        internal GreenPassData GetData()
        {
            return _data;
        }

        /// <summary>
        /// Stays null until ApplySettings stores the details.
        /// </summary>
        internal GreenPassDetails GetDetails()
        {
            return _details;
        }

        private string _originalString = "";
        private string _result = "";
        private string _proofAndName;
        private string _proofDate;
        private string _valid;
        private Color _resultBgColor = Color.Transparent;
        /// <summary>
        /// Public field with no change notification; the constructor fills it.
        /// </summary>
        public byte[] DataImage;

        /// <summary>
        /// FirstName, LastName, DateOfBirth and Image are not copied here. They are read later
        /// through _data.
        /// </summary>
        public GreenPassBarcode(GreenPassData greenPassData, string originalString)
        {
            Issuer = greenPassData.Issuer;
            TypeOfProof = greenPassData.TypeOfProof;
            VaccineType = greenPassData.VaccineType;
            TestDateUTC = greenPassData.TestDateUTC;
            CurrentlyAllowedTestAge_min = greenPassData.CurrentlyAllowedTestAge_min;
            PrimaryIdentifier = greenPassData.PrimaryIdentifier;
            SecondaryIdentifier = greenPassData.SecondaryIdentifier;
            TypeOfProofText = greenPassData.TypeOfProofText;
            VaccineNameText = greenPassData.VaccineNameText;
            BarcodeMD5 = greenPassData.BarcodeMD5;
            Negative = greenPassData.Negative;
            SignedProof = greenPassData.SignedProof;
            NoOfVaccinations = greenPassData.NoOfVaccinations;
            string base64Result = "iVBORw0KGgoAAAANSUhEUgAAACAAAAAgCAYAAABzenr0AAAAAXNSR0IArs4c6QAAAhJJREFUWAntV89LG0EUfm8Sm5+0kCakJ+2xl3rwpIfepC0U8SyCuHoQL0Wx9Np4Vyzes5FC/4Aeei/00EOpiP+A4kEUt4KYH8Zk5zlTlcDum5jsphRL5rI737zvvW/e2327A9Af/zgDaIqfL9WfN6mxCYCjRBQ32bXHsYEIOwLFyomV+M7ZsgKelih+TtU9FfgJR+oWQ8BqrOkOHS48dLxc4QX0vCHqg70Krv0RUNIdwGF97x1RL6DndddN3+JCwEfHSi/fzru5ZorVJQC5oTlqQ484LpsBzvBvYX0B9y8D2a3adK5Ue9GrZ4J9C5y51LYKwPYI6VIOkOxMqbJ4aqXssEKClYDoAUgqZuzyWoEomI8b5b4MqJ19aLsrojHVWa4HwcqmXX2W/UJTziSet+UZFn0C1M4KBlsDTG/k78qP/KfaxPFMYs9gZIRDpc/otYsFXwYE4Go7vkQYVX31VcsGv4rHyanjXpXAmU8VWs79d9f9/UYAwvpbK/m+gCj9lp0hwUqAeAkC50/n0u/CBNcSfSW4S7eI4AkSjpt+MO7ie9dZAVm7MiKJfmlj7+fYmU189joJMw9WgjARPdy+gH4G2LcgFomUa83mn8dFSljKFMvq5zLIaPUnRDzjPLAlGJCxA0U44ghBMH0uiDRol+OyAvYtvIhi9KU61XxTQi44YmeYPhnhTyHEa+5Q0pmP/93qCggrnVeA5S0OAAAAAElFTkSuQmCC";
            // DataImage receives the UTF-8 bytes of the literal's characters exactly as written.
            // No base64 decoding takes place here.
            DataImage = Encoding.UTF8.GetBytes(base64Result);
            _originalString = originalString;
            // _data must be set before the two calls below, because both read names and date of
            // birth from it. A null greenPassData would already have thrown at the first copy
            // above.
            _data = greenPassData;
            SetProofAndName();
            SetProofDateText();
        }

        private void SetProofAndName()
        {
            // A record with only one name still passes this check. For example, FirstName "Ana"
            // with a null LastName gives the translated label + ": Ana " with a trailing space.
            if (string.IsNullOrEmpty(_data.FirstName) && string.IsNullOrEmpty(_data.LastName))
            {
                ProofAndName = "";
                return;
            }
            
            ProofAndName = "Name".Translate() + ": " + _data.FirstName + " " + _data.LastName;
        }

        private void SetProofDateText()
        {
            var proofLabel = "";
            // Valid is assigned before the early return, so every call refreshes it, even when no
            // date is shown.
            Valid = "valid".Translate("GreenPassCheckResult");

            // default(DateTime), which is DateTime.MinValue, is treated as no date of birth and
            // clears ProofDate.
            if (_data.DateOfBirth == default(System.DateTime))
            {
                ProofDate = "";
                return;
            }
            proofLabel = "DateOfBirth".Translate();
            

            // Uses the current UI culture's short date pattern. For example, under en-US a birth
            // date of 7 March 1990 prints as "3/7/1990".
            ProofDate = $"{proofLabel}: {_data.DateOfBirth.ToString(CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern)}";
        }

        internal string GetOriginalString()
        {
            return _originalString;
        }

        /// <summary>
        /// Set only by ParseResult. Each assignment also replaces ResultBgColor, which raises its
        /// own change.
        /// </summary>
        public bool HasErrors
        {
            get
            {
                return _hasErrors;
            }
            set
            {
                _hasErrors = value;
                // Raises the change under the name "HasErrors".
                OnPropertyChanged(nameof(HasErrors));
                // true selects the first fixed colour and false the second. ResultBgColor is only
                // ever one of these after the first assignment.
                if (_hasErrors)
                {
                    ResultBgColor = Color.FromHex("#FC4141");
                }
                else
                {
                    ResultBgColor = Color.FromHex("#4BB543");
                }
            }
        }

        /// <summary>
        /// Returns the negation of this object's Equals(null). Any exception thrown by an Equals
        /// override becomes false.
        /// </summary>
        public bool HasData()
        {
            try
            {
                return !Equals(null);
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Image is read from the stored record, not from a copied field. A null _data throws
        /// inside the try and yields null.
        /// </summary>
        public byte[] GetImage()
        {
            try
            {
                return _data.Image;
            }
            catch
            {
                return null;
            }
        }

        private bool _hasErrors;
        /// <summary>
        /// Stays at the enum's default value until ApplySettings stores it, and CheckForErrors
        /// passes it on to the checker.
        /// </summary>
        private eGreenPassSettings _settings;
        private GreenPassDetails _details;
        private GreenPassData _data;

        /// <summary>
        /// Each flag is recomputed on every call, so calling again with a new mask clears flags
        /// whose bits are gone. The check at the end runs once per call.
        /// </summary>
        internal void ApplySettings(eGreenPassSettings settings, GreenPassDetails details)
        {
            Singleton<Logger>.Instance.Info($"GreenPassBarcode.ApplySettings - launched. Settings: {settings};");

            // Each flag is a bitwise test. Any set bit of the named mask makes it true; for
            // example, settings equal to OverrideEnabled|UseApiFallback sets just those two.
            IsUnset = ((settings & eGreenPassSettings.Unset) > 0);
            IsGreenPassScanEnabled = ((settings & eGreenPassSettings.GreenPassScanEnabled) > 0);
            IsGreenPassScanDisabled = ((settings & eGreenPassSettings.GreenPassScanDisabled) > 0);
            IsOverrideEnabled = ((settings & eGreenPassSettings.OverrideEnabled) > 0);
            IsExternalApiUsed = ((settings & eGreenPassSettings.UseApiFallback) > 0);
            IsApiFailureOverrideEnabled = ((settings & eGreenPassSettings.ApiFailureOverrideEnabled) > 0);
            IsMissingTestCriteriaOverrideEnabled = ((settings & eGreenPassSettings.MissingTestCriteriaOverrideEnabled) > 0);
            IsLifeBrainAllowed = ((settings & eGreenPassSettings.IsLifeBrainAllowed) > 0);
            var allowsRocDoc = ((settings & eGreenPassSettings.IsRocDocApiEnabled) > 0);
            IsAllProvidersAllowed = ((settings & eGreenPassSettings.AcknowledgeAllIssuers) > 0);

            // Both must be stored before CheckForErrors at the end, which hands them to the
            // checker.
            _settings = settings;
            _details = details;

            Singleton<Logger>.Instance.Info($"GreenPassBarcode.ApplySettings - IsUnset: {IsUnset}, IsGreenPassScanEnabled: {IsGreenPassScanEnabled}, IsGreenPassScanDisabled: {IsGreenPassScanDisabled}, " +
                                              $"IsOverrideEnabled: {IsOverrideEnabled}, IsExternalApiUsed:{IsExternalApiUsed}, IsApiFailureOverrideEnabled: {IsApiFailureOverrideEnabled}," +
                                              $"IsMissingTestCriteriaOverrideEnabled: {IsMissingTestCriteriaOverrideEnabled}, IsRocDocAllowed: {allowsRocDoc}, IsAllProvidersAllowed: {IsAllProvidersAllowed}");

            CheckForErrors();
        }

        /// <summary>
        /// This flag and the ones below it up to IsAllProvidersAllowed are written by
        /// ApplySettings. Setting one directly raises its change but does not re-run the check.
        /// </summary>
        public bool IsUnset
        {
            get
            {
                return _isUnset;
            }
            set
            {
                _isUnset = value;
                OnPropertyChanged(nameof(IsUnset));
            }
        }
        private bool _isUnset;

        public bool IsGreenPassScanEnabled
        {
            get
            {
                return _isGreenPassScanEnabled;
            }
            set
            {
                _isGreenPassScanEnabled = value;
                OnPropertyChanged(nameof(IsGreenPassScanEnabled));
            }
        }
        private bool _isGreenPassScanEnabled;

        public bool IsGreenPassScanDisabled
        {
            get
            {
                return _isGreenPassScanDisabled;
            }
            set
            {
                _isGreenPassScanDisabled = value;
                OnPropertyChanged(nameof(IsGreenPassScanDisabled));
            }
        }
        private bool _isGreenPassScanDisabled;

        public bool IsOverrideEnabled
        {
            get
            {
                return _isOverrideEnabled;
            }
            set
            {
                _isOverrideEnabled = value;
                OnPropertyChanged(nameof(IsOverrideEnabled));
            }
        }
        private bool _isOverrideEnabled;

        public bool IsExternalApiUsed
        {
            get
            {
                return _isExternalApiUsed;
            }
            set
            {
                _isExternalApiUsed = value;
                OnPropertyChanged(nameof(IsExternalApiUsed));
            }
        }
        private bool _isExternalApiUsed;

        public bool IsApiFailureOverrideEnabled
        {
            get
            {
                return _isApiFailureOverrideEnabled;
            }
            set
            {
                _isApiFailureOverrideEnabled = value;
                OnPropertyChanged(nameof(IsApiFailureOverrideEnabled));
            }
        }
        private bool _isApiFailureOverrideEnabled;

        public bool IsMissingTestCriteriaOverrideEnabled
        {
            get
            {
                return _isMissingTestCriteriaOverrideEnabled;
            }
            set
            {
                _isMissingTestCriteriaOverrideEnabled = value;
                OnPropertyChanged(nameof(IsMissingTestCriteriaOverrideEnabled));
            }
        }
        private bool _isMissingTestCriteriaOverrideEnabled;

        public bool IsLifeBrainAllowed
        {
            get
            {
                return _isLifeBrainAllowed;
            }
            set
            {
                _isLifeBrainAllowed = value;
                OnPropertyChanged(nameof(IsLifeBrainAllowed));
            }
        }
        private bool _isLifeBrainAllowed;

        public bool IsAllProvidersAllowed
        {
            get
            {
                return _isAllProvidersAllowed;
            }
            set
            {
                _isAllProvidersAllowed = value;
                OnPropertyChanged(nameof(IsAllProvidersAllowed));
            }
        }
        private bool _isAllProvidersAllowed;

        /// <summary>
        /// Transparent until HasErrors is first assigned. Before ApplySettings, or when the
        /// original string is empty, it stays transparent.
        /// </summary>
        public Color ResultBgColor
        {
            get
            {
                return _resultBgColor;
            }
            set
            {
                _resultBgColor = value;
                OnPropertyChanged("ResultBgColor");
            }
        }

        private void CheckForErrors()
        {
            // With no original string the check is skipped entirely. Result, HasErrors and the
            // background keep their initial values.
            if (string.IsNullOrEmpty(_originalString))
            {
                return;
            }

            // The call returns its result directly, so ApplySettings does not return until the
            // check has finished.
            var result = GreenPassHelper.CheckGreenPass(_data, _settings, _details, 30000);
            Singleton<Logger>.Instance.Info($"GreenPassBarcode.CheckForErrors - APIFetchingSuccess: {result.APIFetchingSuccess}, BaseResult: {result.BaseResult}");
            Result = ParseResult(result.BaseResult);
        }

        /// <summary>
        /// Every branch assigns HasErrors, so each check also resets the background colour.
        /// </summary>
        private string ParseResult(eGreenPassCheckResult result)
        {
            switch (result)
            {
                // Uses the code's own translated text.
                case eGreenPassCheckResult.RESULT_FAIL:
                    HasErrors = true;
                    return result.Translate();
                case eGreenPassCheckResult.valid:
                    HasErrors = false;
                    return result.Translate();
                // Date-related failures refresh the proof date text and show the code's own
                // translated text.
                case eGreenPassCheckResult.RESULT_FAIL_DATE_WRONG_RANGE:
                case eGreenPassCheckResult.expired:    
                    SetProofDateText();
                    HasErrors = true;
                    return result.Translate();
                // All these codes share one generic translated text and count as errors.
                case eGreenPassCheckResult.RESULT_OK_BUT_NOT_VALID_UNTIL:
                case eGreenPassCheckResult.apiError:
                case eGreenPassCheckResult.publicKeyError:
                case eGreenPassCheckResult.RESULT_FAIL_VACCINE_OR_TESTTYPE_CANNOT_BE_DETERMINED:
                case eGreenPassCheckResult.vaccineNotAcknowledged:
                case eGreenPassCheckResult.RESULT_FAIL_VACCINE_INVALID_AND_NOT_VACCINATED:
                case eGreenPassCheckResult.RESULT_FAIL_QR_CODE_INVALID:
                    SetProofDateText();
                    HasErrors = true;
                    return "DoesNotMatchCriteria".Translate("GreenPassCheckResult");
                // Any code not listed, including any added to the enum later, counts as no error
                // and shows an empty text with the no-error colour.
                default:
                    HasErrors = false;
                    return "";
            }
        }

        /// <summary>
        /// Starts from the test date in local time and adds the allowed age for the proof type. For
        /// example, a PCR test at 10:00 with a 72-hour PCRTestAge_TimeSpan gives 10:00 three days
        /// later. Recovery takes the record's expiry date instead, and other types keep the test
        /// time unchanged.
        /// </summary>
        private string UpdateValidityTimeStamp()
        {
            var validityTimeStamp = _data.TestDateUTC.ToLocalTime();
            try
            {
                if (_data.TypeOfProof == eGreenPassTypeOfProof.Antibody_Test)
                {
                    validityTimeStamp = validityTimeStamp.Add(_details.AntiBodyTestAge_TimeSpan);
                }
                if (_data.TypeOfProof == eGreenPassTypeOfProof.Antigen_Test)
                {
                    validityTimeStamp = validityTimeStamp.Add(_details.AntigenTestAge_TimeSpan);
                }
                if (_data.TypeOfProof == eGreenPassTypeOfProof.PCR_Test)
                {
                    validityTimeStamp = validityTimeStamp.Add(_details.PCRTestAge_TimeSpan);
                }
                if (_data.TypeOfProof == eGreenPassTypeOfProof.Recovery)
                {
                    // This assigns the expiry date instead of adding to the test date.
                    validityTimeStamp = _data.ClientDetermined_TestExpiyDateUTC.ToLocalTime();
                }
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("GreenPassBarcode.UpdateValidityTimeStamp: Error - " + ex.Message);
            }
            
            // Fills the translated template's first placeholder with the timestamp in the current
            // culture's default format.
            return string.Format(eGreenPassCheckResult.RESULT_OK_BUT_NOT_VALID_UNTIL.Translate(), validityTimeStamp.ToString());
        }


        // INotifyPropertyChanged implementation
        public event PropertyChangedEventHandler PropertyChanged;

        /// <summary>
        /// Every call in this class passes a string, so each call resolves to this overload.
        /// </summary>
        protected virtual void OnPropertyChanged(string propertyName)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// This overload reports the fixed name "sender", whatever the argument.
        /// </summary>
        protected virtual void OnPropertyChanged(object sender)
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs("sender"));
        }
    }
}
