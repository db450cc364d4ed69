/*
 * Enrichment variant bound to the AdditionalTest barcode type that reuses all parsing, checking
 * and display logic of its base class. Its barcode handling differs only in skipping the
 * domain-settings step, so without a ticket scan result a scan is parsed but no validation or
 * state change follows.
 */
using EnrichmentLib = lantavel.selnozo.access.TransObjects.HealthCheck;
using System;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using Xamarin.Forms;
using ClientSession = lantavel.selnozo.access.TransObjects.ClientSession;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.TicketEnrichments
{
    public class GreenPassPlusEnrichmentViewModel : GreenPassEnrichmentViewModel
    {
        #region CONSTRUCTOR
        public GreenPassPlusEnrichmentViewModel() : base(BarcodeType.AdditionalTest) {}
        #endregion

        #region METHODS
        public override void ParseBarcode(ClientSession.ScanResult scanResult, string barcode, BarcodeType barcodeType)
        {
            try
            {
                Logger.Instance.Info("GreenPassEnrichmentViewModel.ParseBarcode");
                if (IsWrongBarcode(barcodeType))
                {
                    return;
                }

                if (barcodeType != BarcodeType.Ticket && barcodeType != EnrichmentType)
                {
                    return;
                }

                ParseData(barcode, barcodeType);
                // Called straight after parsing; it returns at once when scanResult is null, as no
                // domain-settings path exists here.
                ApplyTicketSettings(scanResult);
            }
            catch (Exception ex)
            {
                Logger.Instance.Error("GreenPassEnrichmentViewModel.ParseData - Error: " + ex.Message);
                throw new Exception("GreenPassEnrichmentViewModel.ParseData: " + ex.Message, ex);
            }
        }
        #endregion
    }
}
