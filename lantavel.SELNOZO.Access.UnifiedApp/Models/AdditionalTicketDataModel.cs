/*
 * Holds the bindable screen state for collecting a personalization barcode and a proof-of-health
 * barcode alongside a ticket scan. The constructor fixes the translated texts and calls
 * ResetOptions to set the buttons, prompts, info colour, image and holder fields. Set*Data parses
 * a scanned string into a barcode object, and the Has* checks and Accept* status mapping are
 * derived from that object. Drop* clears one barcode and hides its panels. Warning methods switch
 * a prompt and the shared info colour, and the next successful Set* call for that barcode restores
 * both.
 */
using lantavel.selnozo.access.TransObjects;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using lantavel.selnozo.access.TransObjects.HealthCheck;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using System;
using Xamarin.Forms;
using Xamarin.Forms.Shapes;
using ScanState = lantavel.SELNOZO.Access.UnifiedApp.Models.Enums.ScanState;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class AdditionalTicketDataModel : BindableBase
    {
        /// <summary>
        /// Get-only initializers run once per instance, so these texts keep the language that was
        /// active when the model was built.
        /// </summary>
        public string PersonalDataPresent { get; } = "PersonalDataPresent".Translate();
        public string GreenPassDataPresent { get; } = "GreenPassPresent".Translate();
        public string PleaseScanTicketNow { get; } = "PleaseScanTicketNow".Translate();
        public string PleaseScanPersonalizationBarcode { get; } = "PleaseScanPersonalizationBarcode".Translate();

        public string Cancel { get; } = "Cancel".Translate();
        public string Accept { get; } = "Accept".Translate();
        public string Override { get; } = "Override".Translate();
        public string PleaseScanPersonalizationWarning { get; } = "PleaseScanPersonalizationWarning".Translate();
        public string PleaseScanGreenPassBarcode { get; } = "PleaseScanProofOfHealth".Translate();
        public string PleaseScanGreenPassBarcodeWarning { get; } = "PleaseScanProofOfHealthWarning".Translate();

        /// <summary>
        /// Unlike the fields above, this text is translated again on every read.
        /// </summary>
        public string SecondsRemaining
        {
            get { return "...secondsLeft".Translate(); }
        }
        /// <summary>
        /// Starts at 20. Nothing in this class counts it down, and ResetOptions does not restore
        /// it.
        /// </summary>
        private int _timerSecondsRemaining = 20;

        public AdditionalTicketDataModel()
        {
            // Field initializers have already run at this point, so the translated Accept, Cancel
            // and prompt texts exist before ResetOptions copies them into the label properties.
            ResetOptions();
        }


        #region Properties

        string _ticketHolder;
        public string TicketHolder
        {
            get { return _ticketHolder; }
            set { _ticketHolder = value; OnPropertyChanged(nameof(TicketHolder)); }
        }

        bool _isTicketHolderVisible;
        public bool IsTicketHolderVisible
        {
            get { return _isTicketHolderVisible; }
            set { _isTicketHolderVisible = value; OnPropertyChanged(nameof(IsTicketHolderVisible)); }
        }

        ImageSource _displayImage;
        public ImageSource DisplayImage
        {
            get { return _displayImage; }
            set { _displayImage = value; OnPropertyChanged(nameof(DisplayImage)); }
        }

        bool _hasDisplayImage;
        public bool HasDisplayImage
        {
            get { return _hasDisplayImage; }
            set { _hasDisplayImage = value; OnPropertyChanged(nameof(HasDisplayImage)); }
        }

        bool _hasDisplayImageGreenPassOnly;
        public bool HasDisplayImageGreenPassOnly
        {
            get { return _hasDisplayImageGreenPassOnly; }
            set { _hasDisplayImageGreenPassOnly = value; OnPropertyChanged(nameof(HasDisplayImageGreenPassOnly)); }
        }

        bool _isFormVisible;
        public bool IsFormVisible
        {
            get { return _isFormVisible; }
            set { _isFormVisible = value; OnPropertyChanged(nameof(IsFormVisible)); }
        }

        /// <summary>
        /// Derived from the backing field. Setting Personalization raises a change notification
        /// only for Personalization, not for this property, so bindings to this property are not
        /// refreshed automatically.
        /// </summary>
        public bool HasPersonalization
        {
            get
            {
                return _personalization != null;
            }
        }

        /// <summary>
        /// Same as HasPersonalization: it has no notification of its own and only reflects whether
        /// GreenPass is non-null.
        /// </summary>
        public bool HasGreenPass
        {
            get
            {
                return _greenPass != null;
            }
        }


        string _discountName;
        public string DiscountName
        {
            get { return _discountName; }
            set { _discountName = value; OnPropertyChanged(nameof(DiscountName)); }
        }

        public int TimerSecondsRemaining
        {
            get { return _timerSecondsRemaining; }
            set { _timerSecondsRemaining = value; OnPropertyChanged(nameof(TimerSecondsRemaining)); }
        }

        GreenPassBarcode _greenPass;
        public GreenPassBarcode GreenPass
        {
            get { return _greenPass; }
            set { _greenPass = value; OnPropertyChanged(nameof(GreenPass)); }
        }

        PersonalizationBarcode _personalization;
        public PersonalizationBarcode Personalization
        {
            get { return _personalization; }
            set { _personalization = value; OnPropertyChanged(nameof(Personalization)); }
        }


        bool _isBarcodeInfoVisible;
        public bool IsBarcodeInfoVisible
        {
            get { return _isBarcodeInfoVisible; }
            set { _isBarcodeInfoVisible = value; OnPropertyChanged(nameof(IsBarcodeInfoVisible)); }
        }

        bool _isPersonalizationNeededVisible;
        public bool IsPersonalizationNeededVisible
        {
            get { return _isPersonalizationNeededVisible; }
            set { _isPersonalizationNeededVisible = value; OnPropertyChanged(nameof(IsPersonalizationNeededVisible)); }
        }

        bool _isGreenPassNeededVisible;
        public bool IsGreenPassNeededVisible
        {
            get { return _isGreenPassNeededVisible; }
            set { _isGreenPassNeededVisible = value; OnPropertyChanged(nameof(IsGreenPassNeededVisible)); }
        }

        bool _isGreenPassValidateInstantly;
        public bool IsGreenPassValidateInstantly
        {
            get { return _isGreenPassValidateInstantly; }
            set { _isGreenPassValidateInstantly = value; OnPropertyChanged(nameof(IsGreenPassValidateInstantly)); }
        }




        bool _isPersonalizationVisible;
        public bool IsPersonalizationVisible
        {
            get { return _isPersonalizationVisible; }
            set { _isPersonalizationVisible = value; OnPropertyChanged(nameof(IsPersonalizationVisible)); }
        }

        bool _isGreenPassVisible;
        public bool IsGreenPassVisible
        {
            get { return _isGreenPassVisible; }
            set { _isGreenPassVisible = value; OnPropertyChanged(nameof(IsGreenPassVisible)); }
        }

        bool _isPersonalizationAndBarcodeVisible;
        /// <summary>
        /// Stored in a field with a different name from the property. That field is this property's
        /// only storage.
        /// </summary>
        public bool IsPersonalizationConfirmationVisible
        {
            get { return _isPersonalizationAndBarcodeVisible; }
            set { _isPersonalizationAndBarcodeVisible = value; OnPropertyChanged(nameof(IsPersonalizationConfirmationVisible)); }
        }



        bool _isGreenPassConfirmationVisible;
        public bool IsGreenPassConfirmationVisible
        {
            get { return _isGreenPassConfirmationVisible; }
            set { _isGreenPassConfirmationVisible = value; OnPropertyChanged(nameof(IsGreenPassConfirmationVisible)); }
        }

        bool _isDiscountVisible;
        public bool IsDiscountVisible
        {
            get { return _isDiscountVisible; }
            set { _isDiscountVisible = value; OnPropertyChanged(nameof(IsDiscountVisible)); }
        }

        bool _isAcceptButtonVisible;
        public bool IsAcceptButtonVisible
        {
            get { return _isAcceptButtonVisible; }
            set { _isAcceptButtonVisible = value; OnPropertyChanged(nameof(IsAcceptButtonVisible)); }
        }

        bool _isCancelButtonVisible;
        public bool IsCancelButtonVisible
        {
            get { return _isCancelButtonVisible; }
            set { _isCancelButtonVisible = value; OnPropertyChanged(nameof(IsCancelButtonVisible)); }
        }

        bool _isAcceptButtonEnabled;
        public bool IsAcceptButtonEnabled
        {
            get { return _isAcceptButtonEnabled; }
            set { _isAcceptButtonEnabled = value; OnPropertyChanged(nameof(IsAcceptButtonEnabled)); }
        }

        bool _isCancelButtonEnabled;
        public bool IsCancelButtonEnabled
        {
            get { return _isCancelButtonEnabled; }
            set { _isCancelButtonEnabled = value; OnPropertyChanged(nameof(IsCancelButtonEnabled)); }
        }

        string _acceptButtonLabel;
        public string AcceptButtonLabel
        {
            get { return _acceptButtonLabel; }
            set { _acceptButtonLabel = value; OnPropertyChanged(nameof(AcceptButtonLabel)); }
        }

        string _cancelButtonLabel;
        public string CancelButtonLabel
        {
            get { return _cancelButtonLabel; }
            set { _cancelButtonLabel = value; OnPropertyChanged(nameof(CancelButtonLabel)); }
        }

        string _PleaseScanPersonalizationLabel;
        public string PleaseScanPersonalizationLabel
        {
            get { return _PleaseScanPersonalizationLabel; }
            set { _PleaseScanPersonalizationLabel = value; OnPropertyChanged(nameof(PleaseScanPersonalizationLabel)); }
        }

        string _pleaseScanGreenPassLabel;
        public string PleaseScanGreenPassLabel
        {
            get { return _pleaseScanGreenPassLabel; }
            set { _pleaseScanGreenPassLabel = value; OnPropertyChanged(nameof(PleaseScanGreenPassLabel)); }
        }

        Color _BarcodeInfoBGColor;
        public Color BarcodeInfoBGColor
        {
            get { return _BarcodeInfoBGColor; }
            set { _BarcodeInfoBGColor = value; OnPropertyChanged(nameof(BarcodeInfoBGColor)); }
        }

        /// <summary>
        /// Plain auto-properties with no change notification. In this class they are written only
        /// by AcceptPersonalizationData and AcceptGreenPassData.
        /// </summary>
        public TransDef.ePersonalizationStatus PersonalizationStatus 
        {
            get; set;
        }
        public eGreenPassStatus GreenPassStatus
        {
            get; set;
        }

        #endregion Properties

        /// <summary>
        /// Restores labels, info colour and buttons to their defaults and clears the image and
        /// holder. Barcode data, panel visibility, the statuses and the timer are left as they are,
        /// so callers that need a full reset must also call the Drop* methods.
        /// </summary>
        internal void ResetOptions()
        {
            AcceptButtonLabel = Accept;
            CancelButtonLabel = Cancel;
            PleaseScanPersonalizationLabel = PleaseScanPersonalizationBarcode;
            PleaseScanGreenPassLabel = PleaseScanGreenPassBarcode;
            BarcodeInfoBGColor = StylesHelper.GetInfoColor();
            IsAcceptButtonEnabled = true;
            IsAcceptButtonVisible = true;
            IsCancelButtonEnabled = true;
            IsCancelButtonVisible = true;
            DisplayImage = null;
            HasDisplayImage = false;
            HasDisplayImageGreenPassOnly = false;
            // Uses an empty string rather than null, so text bindings get a value.
            TicketHolder = "";
            IsTicketHolderVisible = false;

        }

        /// <summary>
        /// Parses the raw scan, wraps the result together with the original string, and replaces
        /// any earlier personalization.
        /// </summary>
        public void SetPersonalizationData(string originalString, ScanState stateComingFrom)
        {
            lantavel.selnozo.access.TransObjects.PersonalData personalData = lantavel.selnozo.access.TransObjects.PersonalizationHelper.ParsePersonalizationBarcode(originalString);

            Personalization = new PersonalizationBarcode(personalData, originalString);

            // Only a warning state differs from the default prompt. The constructor's ResetOptions
            // call makes the label non-null before this comparison. For example, after
            // SetWrongBarcodePersonalizationWarning this branch puts back the prompt and the info
            // colour. Because the colour is shared, this also clears a warning colour that was set
            // by the green-pass warning.
            if (PleaseScanPersonalizationLabel.Equals(PleaseScanPersonalizationBarcode) == false)
            {
                PleaseScanPersonalizationLabel = PleaseScanPersonalizationBarcode;
                BarcodeInfoBGColor = StylesHelper.GetInfoColor();
            }
        }

        public void SetGreenPassData(string originalString, ScanState stateComingFrom)
        {
            // Parsing depends on the current session from the SessionService singleton. The log
            // entry is written only after parsing returns.
            GreenPassData personalData = GreenPassHelper.ParseGreenPass(originalString, Singleton<SessionService>.Instance.Session);

            Singleton<Logger>.Instance.Info($"AdditionalTicketData.SetGreenPassData - launched.");

            GreenPass = new GreenPassBarcode(personalData, originalString);

            // Mirrors the personalization branch: a leftover warning prompt is replaced, and the
            // shared colour goes back to the info colour.
            if (PleaseScanGreenPassLabel.Equals(PleaseScanGreenPassBarcode) == false)
            {
                PleaseScanGreenPassLabel = PleaseScanGreenPassBarcode;
                BarcodeInfoBGColor = StylesHelper.GetInfoColor();
            }
        }

        /// <summary>
        /// The personalization and green-pass warnings share BarcodeInfoBGColor, so whichever
        /// warning method runs last determines the colour.
        /// </summary>
        public void SetWrongBarcodePersonalizationWarning()
        {
            PleaseScanPersonalizationLabel = PleaseScanPersonalizationWarning;
            BarcodeInfoBGColor = StylesHelper.GetWarningColor();
        }
        public void SetWrongBarcodeGreenPassWarning()
        {
            PleaseScanGreenPassLabel = PleaseScanGreenPassBarcodeWarning;
            BarcodeInfoBGColor = StylesHelper.GetWarningColor();
        }

        /// <summary>
        /// IsBarcodeInfoVisible is shared with the green-pass flow, so dropping either barcode
        /// hides the info panel for both. Labels and colour are not reset here.
        /// </summary>
        public void DropPersonalizationData()
        {
            Personalization = null;
            IsPersonalizationVisible = false;
            IsBarcodeInfoVisible = false;
            IsPersonalizationConfirmationVisible = false;
            IsPersonalizationNeededVisible = false;
        }

        public void DropProofOfHealthData()
        {
            GreenPass = null;
            IsGreenPassVisible = false;
            IsBarcodeInfoVisible = false;
            IsGreenPassConfirmationVisible = false;
            IsGreenPassNeededVisible = false;
        }

        /// <summary>
        /// Maps the scan to a status. No barcode gives unset, a barcode with errors gives
        /// OnSiteIncompleteDataOverridden, and a clean barcode gives OnSitePersonalized. Call it
        /// after the scan is final, because the status is not updated when Personalization changes
        /// later.
        /// </summary>
        public void AcceptPersonalizationData()
        {
            if (HasPersonalization)
            {
                if (Personalization.HasErrors)
                {
                    PersonalizationStatus = TransDef.ePersonalizationStatus.OnSiteIncompleteDataOverridden;
                }
                else
                {
                    PersonalizationStatus = TransDef.ePersonalizationStatus.OnSitePersonalized;
                }
            }
            else
            {
                PersonalizationStatus = TransDef.ePersonalizationStatus.unset;
            }
        }

        /// <summary>
        /// Unlike personalization, a missing proof of health is not left unset but gives NotOK, the
        /// same as a barcode with errors. Only a barcode without errors gives Success.
        /// </summary>
        public void AcceptGreenPassData()
        {
            if (_greenPass != null)
            {
                if (GreenPass.HasErrors)
                {
                    GreenPassStatus = eGreenPassStatus.NotOK;
                }
                else
                {
                    GreenPassStatus = eGreenPassStatus.Success;
                }
            }
            else
            {
                GreenPassStatus = eGreenPassStatus.NotOK;
            }
        }

        /// <summary>
        /// Visibility and enabled state are always set to the same value. For example,
        /// SetAcceptButton(true, false) shows and enables the button with the Override text, and
        /// SetAcceptButton(false, true) hides and disables it but still sets the label to Accept.
        /// </summary>
        public void SetAcceptButton(bool isVisible, bool labelAccept)
        {
            IsAcceptButtonVisible = IsAcceptButtonEnabled = isVisible;
            AcceptButtonLabel = labelAccept ? Accept : Override;
        }
    }
}
