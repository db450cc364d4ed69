/*
 * Handles the discount-confirmation kind of ticket enrichment. ParseBarcode passes the scan to
 * ApplyTicketSettings, which stores the scan text and builds Model.Result from the label and that
 * text. It then shows the confirmation if this enrichment type is in
 * TicketEnrichmentViewModel.RequredEnrichments, and otherwise resets. Every assignment to
 * EnrichmentState runs EnrichmentStateChanged, which maps the state onto the Model's visibility
 * flags and raises one change notification for Model. The logging methods wrap any exception in a
 * new one whose message is prefixed with the method name, keeping the original as the inner
 * exception.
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
    public class DiscountEnrichmentViewModel : BindableBase, ITicketEnrichment
    {
        /// <summary>
        /// Written only through the EnrichmentState setter, so the Model's visibility flags always
        /// follow it.
        /// </summary>
        private TicketEnrichmentState _enrichmentState;

        public string OriginalString { get; private set; }

        public BarcodeType EnrichmentType => BarcodeType.DiscountConfirmation;

        public TicketEnrichmentState EnrichmentState
        {
            get => _enrichmentState;
            // Runs EnrichmentStateChanged on every assignment, even when the value is unchanged,
            // so each set recomputes the flags and notifies the bindings.
            protected set
            {
                _enrichmentState = value;
                EnrichmentStateChanged();
            }
        }

        public EnrichmentResult EnrichmentResult { get; private set; }

        public DiscountConfirmationDto Model { get; set; }

        public DiscountEnrichmentViewModel()
        {
            // The info background colour is set here and again when Reset replaces Model with a
            // new DTO.
            Model = new DiscountConfirmationDto
            {
                ResultBgColor = StylesHelper.GetInfoColor()
            };
        }

        private void ApplyTicketSettings(ScanResult scanResult)
        {
            try
            {
                // A null scan returns early and leaves OriginalString, Model and the state as they
                // were.
                if(scanResult == null)
                {
                    return;
                }

                Singleton<Logger>.Instance.Info("DiscountEnrichmentViewModel.ApplyTicketSettings");

                OriginalString = scanResult.ScanText;

                // For example, the label "Confirm" and the scan text "ABC" give "Confirm ABC".
                Model.Result = Model.ConfirmTicketTypeLabel + " " + OriginalString;

                // If the type is not required, Reset replaces Model with a new DTO and clears
                // OriginalString, so the Result built just above is discarded.
                if (TicketEnrichmentViewModel.RequredEnrichments.Contains(EnrichmentType))
                {
                    ShowEnrichmentConfirmation();
                    return;
                }

                Reset();
            }
            catch (Exception e)
            {
                Singleton<Logger>.Instance.Error("DiscountEnrichmentViewModel.ApplyTicketSettings - Error: " + e.Message);
                throw new Exception("DiscountEnrichmentViewModel.ApplyTicketSettings: " + e.Message, e);
            }
        }

        public void ParseBarcode(ScanResult scanResult, string barcode, BarcodeType barcodeType)
        {
            try
            {
                Singleton<Logger>.Instance.Info("DiscountEnrichmentViewModel.ParseBarcode");

                ApplyTicketSettings(scanResult);
            }
            catch (Exception e)
            {
                Singleton<Logger>.Instance.Error("DiscountEnrichmentViewModel.ParseBarcode - Error: " + e.Message);
                throw new Exception("DiscountEnrichmentViewModel.ParseBarcode: " + e.Message, e);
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
            return;
        }

        public bool IsType(BarcodeType barcodeType)
        {
            return barcodeType == EnrichmentType;
        }

        public void AcceptScan()
        {

        }

        public void Reset()
        {
            try
            {
                Singleton<Logger>.Instance.Info("DiscountEnrichmentViewModel.Reset");

                // EnrichmentState is assigned after Model is replaced, so EnrichmentStateChanged
                // writes the flags to the new DTO and the notification points bindings at it.
                Model = new DiscountConfirmationDto { ResultBgColor = StylesHelper.GetInfoColor() };
                EnrichmentState = TicketEnrichmentState.NotSet;
                EnrichmentResult = EnrichmentResult.NoErrors;
                // With an empty scan text, a later RefreshTranslations yields the label followed
                // by a single space.
                OriginalString = "";
            }
            catch (Exception e)
            {
                Singleton<Logger>.Instance.Error("DiscountEnrichmentViewModel.Reset - Error: " + e.Message);
                throw new Exception("DiscountEnrichmentViewModel.Reset: " + e.Message, e);
            }
        }

        public void RefreshTranslations()
        {
            try
            {
                Singleton<Logger>.Instance.Info("DiscountEnrichmentViewModel.RefreshTranslations");

                // Rebuilds Result from the label's current value while keeping the stored scan
                // text.
                Model.Result = Model.ConfirmTicketTypeLabel + " " + OriginalString;
            }
            catch (Exception e)
            {
                Singleton<Logger>.Instance.Error("DiscountEnrichmentViewModel.RefreshTranslations - Error: " + e.Message);
                throw new Exception("DiscountEnrichmentViewModel.RefreshTranslations: " + e.Message, e);
            }
        }

        private void ShowEnrichmentConfirmation()
        {
            Singleton<Logger>.Instance.Info("DiscountEnrichmentViewModel.SetEnrichmentConfirmation");

            // Going through the setter makes the confirmation, result and enrichment sections
            // visible together.
            EnrichmentState = TicketEnrichmentState.ConfirmationVisible;
            EnrichmentResult = EnrichmentResult.NoErrors;
        }

        private void EnrichmentStateChanged()
        {
            // Each flag matches one state, so at most one of these four is true; NotSet leaves all
            // four false.
            Model.IsConfirmationVisible = EnrichmentState == TicketEnrichmentState.ConfirmationVisible;
            Model.IsTicketMissingVisible = EnrichmentState == TicketEnrichmentState.TicketMissing;
            Model.IsEnrichmentMissingVisible = EnrichmentState == TicketEnrichmentState.EnrichmentMissing;
            Model.IsWarningVisible = EnrichmentState == TicketEnrichmentState.EnrichmentWrong;

            // The result and enrichment sections appear only together with the confirmation.
            Model.IsResultVisible = Model.IsConfirmationVisible;
            Model.IsEnrichmentVisible = Model.IsConfirmationVisible;

            // One notification for Model makes the bindings re-read every flag through it.
            OnPropertyChanged(nameof(Model));
        }
    }
}
