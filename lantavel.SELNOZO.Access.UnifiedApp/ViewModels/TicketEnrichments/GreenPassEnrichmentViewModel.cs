/*
 * Drives the on-screen state of one health-pass enrichment that goes with a ticket scan.
 * ParseBarcode is the entry point: it filters out foreign barcode types and parses a new pass
 * string into _data. It then takes the validation settings from the domain when no ticket scan
 * result exists yet, or from the ticket's scan result. CheckForErrors runs the library check,
 * ParseResult turns its outcome into HasErrors, a colour and a text on the bound Model, and
 * SetResultState derives the EnrichmentResult that decides whether the operator may continue or
 * override. Every assignment to EnrichmentState reruns EnrichmentStateChanged, which recomputes
 * the panel visibility flags, and Reset returns all of this to the empty state.
 */
using EnrichmentLib = lantavel.selnozo.access.TransObjects.HealthCheck;
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Models.TicketEnrichments;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;
using Xamarin.Forms;
using ClientSession = lantavel.selnozo.access.TransObjects.ClientSession;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.TicketEnrichments
{
    public class GreenPassEnrichmentViewModel : BindableBase, ITicketEnrichment
    {
        #region INTERNAL FIELDS
        /// <summary>
        /// Parsed pass of the current scan; null until ParseGreenPass returns a result, and cleared
        /// again by DeleteDataForPreviousErrorResult and Reset.
        /// </summary>
        protected EnrichmentLib.GreenPassData _data;
        /// <summary>
        /// Flag set used by SetResultState; it comes from the domain in
        /// InstantValidateSettingsApplied or from the ticket in ApplyTicketSettings, so it reflects
        /// whichever path ran last.
        /// </summary>
        protected EnrichmentLib.eGreenPassSettings _settings;
        protected EnrichmentLib.GreenPassDetails _details;
        /// <summary>
        /// Written only by AcceptScan and Reset and exposed as an int through GetStatus.
        /// </summary>
        protected EnrichmentLib.eGreenPassStatus _status;
        /// <summary>
        /// Outcome of the last CheckForErrors call; ParseResult, SetResultState,
        /// DeleteDataForPreviousErrorResult and RefreshTranslations all read it.
        /// </summary>
        protected EnrichmentLib.eGreenPassCheckResult _checkResult;
        #endregion

        #region INTERFACE
        /// <summary>
        /// Last barcode string accepted by ParseData, used there to ignore a repeated scan of the
        /// same string.
        /// </summary>
        public string OriginalString { get; protected set; }
        public EnrichmentResult EnrichmentResult { get; protected set; }
        /// <summary>
        /// Defaults to GreenPass and is replaced by the second constructor; every type filter in
        /// this class compares against it.
        /// </summary>
        public BarcodeType EnrichmentType { get; private set; } = BarcodeType.GreenPass;

        private TicketEnrichmentState _enrichmentState;
        public TicketEnrichmentState EnrichmentState
        {
            get => _enrichmentState;
            // Every assignment, including one that repeats the current value, reruns
            // EnrichmentStateChanged, so the visibility flags always match the state.
            protected set
            {
                _enrichmentState = value;
                EnrichmentStateChanged();
            }
        }
        public GreenPassDto Model { get; set; }
        #endregion

        #region CONSTRUCTOR
        /// <summary>
        /// Starts with the enrichment panel hidden, the validation background in the success colour
        /// and the result background in the info colour.
        /// </summary>
        public GreenPassEnrichmentViewModel()
        {
            Model = new GreenPassDto();
            Model.IsEnrichmentVisible = false;
            Model.ValidationResultBgColor = StylesHelper.GetSuccessColor();
            Model.ResultBgColor = StylesHelper.GetInfoColor();
        }

        /// <summary>
        /// Same initial Model as the parameterless constructor, but bound to another barcode type,
        /// as the derived AdditionalTest variant does.
        /// </summary>
        public GreenPassEnrichmentViewModel(BarcodeType enrichmentType)
        {
            Model = new GreenPassDto();
            Model.IsEnrichmentVisible = false;
            Model.ValidationResultBgColor = StylesHelper.GetSuccessColor();
            Model.ResultBgColor = StylesHelper.GetInfoColor();
            EnrichmentType = enrichmentType;
        }
        #endregion

        #region INTERNAL METHODS
        protected virtual void ParseData(string barcode, BarcodeType barcodeType)
        {
            try
            {
                // A repeated scan of the same string changes nothing; since OriginalString is
                // recorded before parsing, this also holds when that parse yielded null.
                if (OriginalString == barcode)
                {
                    return;
                }

                // Ticket scans pass ParseBarcode's filter but carry no pass data, so they stop
                // here.
                if (barcodeType != EnrichmentType)
                {
                    return;
                }

                Logger.Instance.Info("GreenPassEnrichmentViewModel.ParseData");
                OriginalString = barcode;

                // Must run before parsing, because the current _data is handed to ParseGreenPass
                // as its third argument.
                DeleteDataForPreviousErrorResult();
                // The session is cast to the library's public-key provider interface; an
                // InvalidCastException here ends up wrapped by the catch below.
                _data = EnrichmentLib.GreenPassHelper.ParseGreenPass(OriginalString, (EnrichmentLib.IPublicKeyProvider)SessionService.Instance.Session, _data);

                if (_data == null)
                {
                    return;
                }

                ApplyData();
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("GreenPassEnrichmentViewModel.ParseData - Error: " + ex.Message);
                throw new Exception("GreenPassEnrichmentViewModel.ParseData: " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Discards the previous pass when its check produced errors, so the new scan is parsed on
        /// its own. After additionalProofRequired the old pass is kept and passed to the next
        /// parse.
        /// </summary>
        protected void DeleteDataForPreviousErrorResult()
        {
            if (Model.HasErrors && _data != null && _checkResult != EnrichmentLib.eGreenPassCheckResult.additionalProofRequired)
            {
                _data = null;
            }
        }

        protected void ApplyData()
        {
            // With both names empty the name line stays blank; with only one name present the line
            // still shows the label followed by that name.
            if (string.IsNullOrEmpty(_data.FirstName) && string.IsNullOrEmpty(_data.LastName))
            {
                Model.ProofAndName = "";
            }
            else
            {
                Model.ProofAndName = $"{"Name".Translate()}: {_data.FirstName} {_data.LastName}";
            }

            // An unset DateTime means no birth date was parsed, so the date line stays blank
            // rather than showing the minimum date.
            if (_data.DateOfBirth == default)
            {
                Model.ProofDate = "";
            }
            else
            {
                Model.ProofDate = $"{Model.BirthDateLabel}: {_data.DateOfBirth.ToString(System.Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.ShortDatePattern)}";
            }
        }

        /// <summary>
        /// Returns false for a ticket or for this enrichment's own type and true for any other
        /// type. If this enrichment is required and the new type is not one of the required
        /// enrichments, it also switches to the wrong-data warning before returning.
        /// </summary>
        protected virtual bool IsWrongBarcode(BarcodeType barcodeType)
        {
            if (barcodeType == BarcodeType.Ticket || barcodeType == EnrichmentType)
            {
                return false;
            }

            bool isRequiredEnrichment = TicketEnrichmentViewModel.RequredEnrichments.Contains(EnrichmentType);
            bool isNewBarcodeForRequiredEnrichment = TicketEnrichmentViewModel.RequredEnrichments.Contains(barcodeType);

            //Wrong Barcode if there is already a required enrichment
            if (isRequiredEnrichment && !isNewBarcodeForRequiredEnrichment)
            {
                ShowEnrichmentWrong();
                return true;
            }

            //there is already an enrichment and that's not the right one, we don't need to check it 
            return true;
        }

        /// <summary>
        /// Returns false whenever a ticket scan result exists, so ParseBarcode goes on to the
        /// ticket settings. Without one it returns true either way: it validates instantly against
        /// domain settings when that is configured, and otherwise shows that the ticket still has
        /// to be scanned.
        /// </summary>
        protected virtual bool DomainSettingsApplied(ClientSession.ScanResult scanResult, BarcodeType barcodeType)
        {
            try
            {
                if (scanResult != null)
                {
                    return false;
                }

                Logger.Instance.Info("GreenPassEnrichmentViewModel.DomainSettingsApplied");

                if (InstantValidateSettingsApplied(barcodeType))
                {
                    return true;
                }

                ShowTicketMissing();
                return true;
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("GreenPassEnrichmentViewModel.ApplyDomainSettings - Error: " + ex.Message);
                throw new Exception("GreenPassEnrichmentViewModel.ApplyDomainSettings: " + ex.Message, ex);
            }
        }

        protected bool InstantValidateSettingsApplied(BarcodeType barcodeType)
        {
            try
            {
                // Instant validation applies only to enrichment types listed in
                // ValidateInstantlyList.
                if (!SettingsService.ValidateInstantlyList.Contains(EnrichmentType))
                {
                    return false;
                }

                // With the DoNotRequireGreenPass terminal flag, scanning the pass itself does not
                // validate it instantly, and the caller falls back to the ticket-missing message.
                if (SettingsService.TerminalConfigHasFlag(lantavel.selnozo.access.TransObjects.TransDef.eTerminalConfigFlags.DoNotRequireGreenPass) && barcodeType == EnrichmentType)
                {
                    return false;
                }
 
                Logger.Instance.Info("GreenPassEnrichmentViewModel.InstantValidateSettingsApplied");

                _settings = SettingsService.DomainGreenPassSettings;
                _details = SettingsService.DomainGreenPassDetails;
                CheckForErrors();
                // In counting mode the confirmation is not treated as instant validation; the
                // steps below then overwrite what this call set.
                ShowEnrichmentConfirmation(!SettingsService.IsCountingModeEligible);

                if (SettingsService.IsCountingModeEligible)
                {
                    // Replaces the ConfirmationVisible state just set, so the handler hides the
                    // confirmation and shows the result panel instead, while the EnrichmentResult
                    // from SetResultState stays.
                    EnrichmentState = TicketEnrichmentState.CountingBarcode;
                }
                else
                {
                    // Overwrites the EnrichmentResult that SetResultState produced inside
                    // ShowEnrichmentConfirmation.
                    EnrichmentResult = EnrichmentResult.OkClose;
                }

                return true;
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("GreenPassEnrichmentViewModel.InstantValidateSettingsApplied - Error: " + ex.Message);
                throw new Exception("GreenPassEnrichmentViewModel.InstantValidateSettingsApplied: " + ex.Message, ex);
            }
        }

        protected void ApplyTicketSettings(ClientSession.ScanResult scanResult)
        {
            try
            {
                // Without a ticket scan result there are no ticket settings to apply; the domain
                // path in DomainSettingsApplied covers that case.
                if (scanResult == null)
                {
                    return;
                }

                Logger.Instance.Info("GreenPassEnrichmentViewModel.ApplyTicketSettings");

                _settings = scanResult.GreenPassSettings;
                _details = scanResult.GreenPassDetails;

                // A required enrichment with no parsed pass asks for the pass, one with a pass is
                // checked and confirmed, and a non-required enrichment is reset, which also drops
                // any pass parsed so far.
                if (TicketEnrichmentViewModel.RequredEnrichments.Contains(EnrichmentType) && _data == null)
                {
                    ShowEnrichmentMissing();
                }
                else if (TicketEnrichmentViewModel.RequredEnrichments.Contains(EnrichmentType) && _data != null)
                {
                    CheckForErrors();
                    ShowEnrichmentConfirmation();
                }
                else
                {
                    Reset();
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("GreenPassEnrichmentViewModel.ApplyTicketSettings - Error: " + ex.Message);
                throw new Exception("GreenPassEnrichmentViewModel.ApplyTicketSettings: " + ex.Message, ex);
            }
        }

        protected void CheckForErrors()
        {
            try
            {
                // Nothing has been scanned yet, so the previous _checkResult and Model texts stay
                // as they are.
                if (String.IsNullOrEmpty(OriginalString))
                {
                    return;
                }

                Logger.Instance.Info("GreenPassEnrichmentViewModel.CheckForErrors");

                EnrichmentLib.GreenPassCheckResult checkResult = EnrichmentLib.GreenPassHelper.CheckGreenPass(_data, _settings, _details, 30000);
                _checkResult = checkResult.BaseResult;
                // ParseResult also sets HasErrors and the validation colour on Model, which
                // SetResultState and AcceptScan read afterwards.
                Model.ValidationResult = ParseResult(_checkResult).ToUpper();
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("GreenPassEnrichmentViewModel.CheckForErrors - Error: " + ex.Message);
                throw new Exception("GreenPassEnrichmentViewModel.CheckForErrors: " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Maps a check result to HasErrors, a background colour and a display text. Technical and
        /// issuer failures show the result's own translated text, criteria failures share one
        /// generic text, and additionalProofRequired counts as an error but uses the warning
        /// colour. Any value not listed falls through to no errors, success colour and an empty
        /// text.
        /// </summary>
        protected string ParseResult(EnrichmentLib.eGreenPassCheckResult result)
        {
            Logger.Instance.Info($"GreenPassEnrichmentViewModel.ParseResult - {result}");

            switch (result)
            {
                case EnrichmentLib.eGreenPassCheckResult.valid:
                    Model.HasErrors = false;
                    Model.ValidationResultBgColor = StylesHelper.GetSuccessColor();
                    return result.Translate();

                case EnrichmentLib.eGreenPassCheckResult.issuerNotAcknowledged:
                case EnrichmentLib.eGreenPassCheckResult.RequireTicketInfo:
                case EnrichmentLib.eGreenPassCheckResult.publicKeyError:
                case EnrichmentLib.eGreenPassCheckResult.apiError:
                case EnrichmentLib.eGreenPassCheckResult.testIsPositive:
                    Model.HasErrors = true;
                    Model.ValidationResultBgColor = StylesHelper.GetErrorColor();
                    return result.Translate();

                case EnrichmentLib.eGreenPassCheckResult.InvalidDob:
                case EnrichmentLib.eGreenPassCheckResult.typeOfProofNotAllowed:
                case EnrichmentLib.eGreenPassCheckResult.vaccineNotAcknowledged:
                case EnrichmentLib.eGreenPassCheckResult.vaccineNotValidYet:
                case EnrichmentLib.eGreenPassCheckResult.amountOfVaccinationsNotMet:
                case EnrichmentLib.eGreenPassCheckResult.expired:
                    Model.HasErrors = true;
                    Model.ValidationResultBgColor = StylesHelper.GetErrorColor();
                    return Model.DoesNotMatchCriteria;

                case EnrichmentLib.eGreenPassCheckResult.additionalProofRequired:
                    Model.HasErrors = true;
                    Model.ValidationResultBgColor = StylesHelper.GetScanResultWarningColor();
                    return Model.RequireAdditionalProofOfHealthTest;
            }

            // Reached for every result value not named in the switch.
            Model.HasErrors = false;
            Model.ValidationResultBgColor = StylesHelper.GetSuccessColor();
            return "";
        }
        #endregion

        #region INTERFACE METHODS
        /// <summary>
        /// Order matters: the type filters run first, then the parse, and only when no
        /// domain-settings path took over are the ticket settings applied. Exceptions from any step
        /// are logged and rethrown with this method's name as a prefix.
        /// </summary>
        public virtual void ParseBarcode(ClientSession.ScanResult scanResult, string barcode, BarcodeType barcodeType)
        {
            try
            {
                Logger.Instance.Info("GreenPassEnrichmentViewModel.ParseBarcode");
                // Also catches the case where a different enrichment's barcode arrives while this
                // one is required, after which the wrong-data warning is already shown.
                if (IsWrongBarcode(barcodeType))
                {
                    return;
                }

                if (barcodeType != BarcodeType.Ticket && barcodeType != EnrichmentType)
                {
                    return;
                }

                ParseData(barcode, barcodeType);

                if (DomainSettingsApplied(scanResult, barcodeType))
                {
                    return;
                }

                ApplyTicketSettings(scanResult);
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("GreenPassEnrichmentViewModel.ParseData - Error: " + ex.Message);
                throw new Exception("GreenPassEnrichmentViewModel.ParseData: " + ex.Message, ex);
            }
        }

        /// <summary>
        /// Returns the parsed pass object itself, or null when nothing was parsed or it was
        /// cleared.
        /// </summary>
        public object GetData()
        {
            return _data;
        }

        public int GetStatus()
        {
            // Meaningful only after AcceptScan; after Reset it is the unset value.
            return (int)_status;
        }

        public ImageSource GetImage()
        {
            if (_data?.Image == null || _data?.Image == null)
            {
                return null;
            }

            Logger.Instance.Info("GreenPassEnrichmentViewModel.GetImage");
            // The factory builds a new MemoryStream on each call, so the image source can be read
            // more than once.
            return ImageSource.FromStream(() => new System.IO.MemoryStream(_data.Image));
        }

        public void SetImage(ImageSource image)
        {
            Logger.Instance.Info($"GreenPassEnrichmentViewModel.SetImage: {image}");
            Model.Image = image;
            // The image panel is shown exactly when an image is set; passing null hides it.
            Model.IsImageVisible = image != null;
        }

        public bool IsType(BarcodeType barcodeType)
        {
            return barcodeType == EnrichmentType;
        }

        /// <summary>
        /// A scan counts as successful only with a parsed pass and no errors;
        /// additionalProofRequired sets HasErrors and therefore also ends as NotOK.
        /// </summary>
        public void AcceptScan()
        {
            Logger.Instance.Info("GreenPassEnrichmentViewModel.AcceptScan");
            if (_data == null)
            {
                _status = EnrichmentLib.eGreenPassStatus.NotOK;
            }
            else if (Model.HasErrors)
            {
                _status = EnrichmentLib.eGreenPassStatus.NotOK;
            }
            else
            {
                _status = EnrichmentLib.eGreenPassStatus.Success;
            }
        }

        public void Reset()
        {
            try
            {
                Logger.Instance.Info("GreenPassEnrichmentViewModel.Reset");

                // The Model is replaced before EnrichmentState is set, so the state-change handler
                // writes its visibility flags onto the new Model and announces it.
                Model = new GreenPassDto();
                _data = null;
                _details = null;

                // Clearing OriginalString below lets the same pass string be parsed again after a
                // reset.
                _settings = EnrichmentLib.eGreenPassSettings.Unset;
                _status = EnrichmentLib.eGreenPassStatus.unset;

                EnrichmentState = TicketEnrichmentState.NotSet;
                EnrichmentResult = EnrichmentResult.NoErrors;
                OriginalString = "";
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("GreenPassEnrichmentViewModel.Reset - Error: " + ex.Message);
                throw new Exception("GreenPassEnrichmentViewModel.Reset: " + ex.Message, ex);
            }
        }

        public void RefreshTranslations()
        {
            try
            {
                Logger.Instance.Info("GreenPassEnrichmentViewModel.RefreshTranslations");

                // Only the three states with a fixed message get their Result text rebuilt; the
                // other states keep their current text.
                switch (EnrichmentState)
                {
                    case TicketEnrichmentState.EnrichmentMissing: Model.Result = Model.PleaseScanData; break;
                    case TicketEnrichmentState.EnrichmentWrong: Model.Result = Model.WrongDataWarning; break;
                    case TicketEnrichmentState.TicketMissing: Model.Result = Model.DataPresent + Environment.NewLine + Model.PleaseScanTicket; break;
                }
                // This reruns ParseResult on the last check result, so HasErrors and the
                // validation colour are set again as well.
                Model.ValidationResult = ParseResult(_checkResult);

                if (_data != null)
                {
                    ApplyData();
                }
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("GreenPassEnrichmentViewModel.RefreshTranslations - Error: " + ex.Message);
                throw new Exception("GreenPassEnrichmentViewModel.RefreshTranslations: " + ex.Message, ex);
            }
        }
        #endregion

        #region STATE HANDLING

        protected void ShowEnrichmentMissing()
        {
            Logger.Instance.Info("GreenPassEnrichmentViewModel.ShowEnrichmentMissing");

            Model.Result = Model.PleaseScanData;
            EnrichmentState = TicketEnrichmentState.EnrichmentMissing;
            SetResultState();
        }

        protected void ShowEnrichmentWrong()
        {
            Logger.Instance.Info("GreenPassEnrichmentViewModel.ShowEnrichmentWrong");

            Model.Result = Model.WrongDataWarning;
            EnrichmentState = TicketEnrichmentState.EnrichmentWrong;
            SetResultState();
        }

        protected void ShowTicketMissing()
        {
            Logger.Instance.Info("GreenPassEnrichmentViewModel.ShowTicketMissing");

            Model.Result = Model.DataPresent + Environment.NewLine + Model.PleaseScanTicket;
            EnrichmentState = TicketEnrichmentState.TicketMissing;
            SetResultState();
        }

        /// <summary>
        /// Sets the state first, so the visibility flags are updated before SetResultState reads
        /// EnrichmentState.
        /// </summary>
        protected void ShowEnrichmentConfirmation(bool isInstantValidate = false)
        {
            Logger.Instance.Info("GreenPassEnrichmentViewModel.ShowEnrichmentConfirmation");

            EnrichmentState = TicketEnrichmentState.ConfirmationVisible;
            SetResultState(isInstantValidate);
        }

        /// <summary>
        /// Derives EnrichmentResult from _data, HasErrors, EnrichmentState and the setting flags.
        /// Example without instant validation: result expired with UseNoTicketData set but
        /// IsErrorOverrideAllowed clear gives HasErrors true and isNotValid true, so the result is
        /// CanOverride; with neither flag it is DisableContinue. Any state other than
        /// ConfirmationVisible reaches the last branch even without errors.
        /// </summary>
        protected void SetResultState(bool isInstantValidate = false)
        {
            Logger.Instance.Info($"GreenPassEnrichmentViewModel.SetResultState - HasErrors: {Model.HasErrors}, IsInstantValidate: {isInstantValidate}");

            var isOverwritePossible = ((int)_settings & (int)EnrichmentLib.eGreenPassSettings.IsErrorOverrideAllowed) > 0;
            var isTicketMissing = _checkResult == EnrichmentLib.eGreenPassCheckResult.RequireTicketInfo;
            // The additional-proof case can be overridden only when the UseNoPocData flag is set.
            var isRequireAdditionalPocOverwriteable = _checkResult == EnrichmentLib.eGreenPassCheckResult.additionalProofRequired
                ? !isTicketMissing && ((int)_settings & (int)EnrichmentLib.eGreenPassSettings.UseNoPocData) > 0
                : false;
            
            // The UseNoTicketData flag counts only for results other than valid and
            // RequireTicketInfo.
            var isNotValid = _checkResult == EnrichmentLib.eGreenPassCheckResult.RequireTicketInfo
                || _checkResult == EnrichmentLib.eGreenPassCheckResult.valid
                    ? false
                    : ((int)_settings & (int)EnrichmentLib.eGreenPassSettings.UseNoTicketData) > 0;
            
            
            // Without a parsed pass only the general override flag counts.
            if (_data == null)
            {
                if (isOverwritePossible)
                {
                    EnrichmentResult = EnrichmentResult.CanOverride;
                }
                else
                {
                    EnrichmentResult = EnrichmentResult.DisableContinue;
                }
            }
            else if (!Model.HasErrors && EnrichmentState == TicketEnrichmentState.ConfirmationVisible)
            {
                EnrichmentResult = isInstantValidate
                    ? EnrichmentResult.InstantValidate
                    : EnrichmentResult.Ok;
            }
            else
            {
                // Instant validation wins over every override flag, even when the check produced
                // errors.
                if (isInstantValidate)
                {
                    EnrichmentResult = EnrichmentResult.InstantValidate;
                }
                else if (isRequireAdditionalPocOverwriteable || isNotValid || isOverwritePossible)
                {
                    EnrichmentResult = EnrichmentResult.CanOverride;
                }
                else
                {
                    EnrichmentResult = EnrichmentResult.DisableContinue;
                }
            }
        }

        /// <summary>
        /// Maps the state to the panel flags. EnrichmentWrong alone gets the warning background and
        /// the warning, and the result panel shows for any state except NotSet and
        /// ConfirmationVisible. The whole enrichment panel is therefore visible for every state
        /// except NotSet.
        /// </summary>
        protected void EnrichmentStateChanged()
        {
            Model.ResultBgColor = EnrichmentState == TicketEnrichmentState.EnrichmentWrong
                ? StylesHelper.GetWarningColor()
                : StylesHelper.GetInfoColor();
            Model.IsConfirmationVisible = EnrichmentState == TicketEnrichmentState.ConfirmationVisible;
            Model.IsTicketMissingVisible = EnrichmentState == TicketEnrichmentState.TicketMissing;
            Model.IsEnrichmentMissingVisible = EnrichmentState == TicketEnrichmentState.EnrichmentMissing;
            Model.IsWarningVisible = EnrichmentState == TicketEnrichmentState.EnrichmentWrong;
            Model.IsResultVisible = !Model.IsConfirmationVisible && EnrichmentState != TicketEnrichmentState.NotSet;
            Model.IsResultIconVisible = Model.IsTicketMissingVisible;
            Model.IsEnrichmentVisible = Model.IsResultVisible || Model.IsConfirmationVisible;
            
            // The flags are set on Model, so PropertyChanged is raised for the Model property as a
            // whole.
            OnPropertyChanged(nameof(Model));
        }
        #endregion
    }
}
