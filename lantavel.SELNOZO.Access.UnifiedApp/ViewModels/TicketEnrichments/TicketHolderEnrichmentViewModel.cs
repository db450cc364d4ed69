/*
 * Handles the ticket-holder part of a scan's enrichment. It fetches the customer data attached to
 * a scan result, shows it as the result, and adds the ticket-holder type once to
 * TicketEnrichmentViewModel's shared list of required enrichments. Every change of EnrichmentState
 * runs EnrichmentStateChanged, which recomputes the model's visibility flags and raises a change
 * notification for Model, so the bound view follows the state. Reset returns to an empty,
 * info-coloured model in the NotSet state, and errors are logged and rethrown wrapped with the
 * method's name.
 */
using System;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using ScanResult = lantavel.selnozo.access.TransObjects.ClientSession.ScanResult;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Models.TicketEnrichments;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.TicketEnrichments
{
    public class TicketHolderEnrichmentViewModel : BindableBase, ITicketEnrichment
    {
        #region Property

        /// <summary>
        /// Holds the same text as Model.Result after a successful parse and "" after Reset.
        /// </summary>
        public string OriginalString { get; private set; }

        public BarcodeType EnrichmentType
        {
            get { return BarcodeType.TicketHolder; }
        }

        private TicketEnrichmentState _enrichmentState;

        public TicketEnrichmentState EnrichmentState
        {
            get => _enrichmentState;
            // Every assignment, even of the current value, recomputes the visibility flags and
            // notifies the view.
            protected set
            {
                _enrichmentState = value;
                EnrichmentStateChanged();
            }
        }

        public EnrichmentResult EnrichmentResult { get; private set; }

        public TicketHolderDto Model { get; set; }

        #endregion Property

        #region Constructor

        /// <summary>
        /// Starts with an info-coloured model; Reset replaces the model with another info-coloured one.
        /// </summary>
        public TicketHolderEnrichmentViewModel()
        {
            Model = new TicketHolderDto();
            Model.ResultBgColor = StylesHelper.GetInfoColor();
        }

        #endregion Constructor

        #region Methods

        private void ApplyTicketSettings(ScanResult scanResult)
        {
            try
            {
                // A null scan result leaves the state and model untouched, while an empty ticket
                // holder resets everything.
                if (scanResult == null)
                    return;
                Singleton<Logger>.Instance.Info("TicketHolderEnrichmentViewModel.ApplyTicketSettings");

                string settings = GetTicketHolder(scanResult);
                if (string.IsNullOrEmpty(settings))
                {
                    Reset();
                    return;
                }

                Model.Result = OriginalString = settings;
                // The shared list gets TicketHolder at most once, however many scans are parsed.
                if (!TicketEnrichmentViewModel.RequredEnrichments.Contains(BarcodeType.TicketHolder))
                    TicketEnrichmentViewModel.RequredEnrichments.Add(BarcodeType.TicketHolder);
                ShowEnrichmentConfirmation();
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error(
                    "TicketHolderEnrichmentViewModel.ApplyTicketSettings - Error: " + ex.Message);
                throw new Exception("TicketHolderEnrichmentViewModel.ApplyTicketSettings: " + ex.Message, ex);
            }
        }

        /// <summary>
        /// barcode and barcodeType are not used; only scanResult decides the outcome.
        /// </summary>
        public void ParseBarcode(ScanResult scanResult, string barcode, BarcodeType barcodeType)
        {
            try
            {
                Singleton<Logger>.Instance.Info("TicketHolderEnrichmentViewModel.ParseBarcode");
                ApplyTicketSettings(scanResult);
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("TicketHolderEnrichmentViewModel.ParseBarcode - Error: " + ex.Message);
                // Each level wraps the error again, so a failure in GetTicketHolder reaches the
                // caller with three method-name prefixes and the original exception as the
                // innermost InnerException.
                throw new Exception("TicketHolderEnrichmentViewModel.ParseBarcode: " + ex.Message, ex);
            }
        }

        public object GetData()
        {
            return null;
        }

        public ImageSource GetImage()
        {
            return null;
        }

        public int GetStatus()
        {
            return 0;
        }

        public void SetImage(ImageSource image)
        {
        }

        public bool IsType(BarcodeType barcodeType)
        {
            // True only for BarcodeType.TicketHolder.
            return barcodeType == EnrichmentType;
        }

        public void AcceptScan()
        {
        }

        public void Reset()
        {
            try
            {
                Singleton<Logger>.Instance.Info("TicketHolderEnrichmentViewModel.Reset");
                // The model is replaced before the state is set, so the state change writes its
                // flags onto the new model and the Model notification reaches the view.
                Model = new TicketHolderDto { ResultBgColor = StylesHelper.GetInfoColor() };
                EnrichmentState = TicketEnrichmentState.NotSet;
                EnrichmentResult = EnrichmentResult.NoErrors;
                OriginalString = "";
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("TicketHolderEnrichmentViewModel.Reset - Error: " + ex.Message);
                throw new Exception("TicketHolderEnrichmentViewModel.Reset: " + ex.Message, ex);
            }
        }

        public void RefreshTranslations()
        {
        }

        private void ShowEnrichmentConfirmation()
        {
            Singleton<Logger>.Instance.Info("TicketHolderEnrichmentViewModel.SetEnrichmentConfirmation");
            // ConfirmationVisible is the only state in which the result text and enrichment are
            // shown.
            EnrichmentState = TicketEnrichmentState.ConfirmationVisible;
            EnrichmentResult = EnrichmentResult.NoErrors;
        }

        #endregion Methods

        #region TicketHolder

        private string GetTicketHolder(ScanResult scanResult)
        {
            try
            {
                Singleton<Logger>.Instance.Info("TicketHolderEnrichmentViewModel.GetTicketHolder");
                string ticketHolder =
                    ScanResultDetailsService.GetCustomerData(scanResult.EncNonce, scanResult.CustomerData);
                // Null and empty both come back as "", so the caller's empty check covers both.
                if (string.IsNullOrEmpty(ticketHolder))
                {
                    return "";
                }

                return ticketHolder;
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("TicketHolderEnrichmentViewModel.GetTicketHolder - Error: " + ex.Message);
                throw new Exception("TicketHolderEnrichmentViewModel.GetTicketHolder: " + ex.Message, ex);
            }
        }

        private void EnrichmentStateChanged()
        {
            // Each flag matches exactly one state, so at most one is true, and NotSet leaves them
            // all false.
            Model.IsConfirmationVisible = EnrichmentState == TicketEnrichmentState.ConfirmationVisible;
            Model.IsTicketMissingVisible = EnrichmentState == TicketEnrichmentState.TicketMissing;
            Model.IsEnrichmentMissingVisible = EnrichmentState == TicketEnrichmentState.EnrichmentMissing;
            Model.IsWarningVisible = EnrichmentState == TicketEnrichmentState.EnrichmentWrong;
            Model.IsResultVisible = Model.IsConfirmationVisible;
            Model.IsEnrichmentVisible = Model.IsConfirmationVisible;
            OnPropertyChanged(nameof(Model));
        }
        #endregion TicketHolder
    }
}
