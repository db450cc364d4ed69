/*
 * Static coordinator that holds the state of the current scan and drives the scan page view models
 * through their static callbacks. SetBarcodeType classifies a scanned string; ShowResult pushes
 * SessionScanResult to the result view, finishes the scan and then clears per-scan state, while
 * HandleErrors shows an error instead. Order matters: FinishScan reads SessionScanResult and
 * LastScannedTicket, so it must run before DeleteScanResult nulls the session result. All state is
 * static and shared by every caller.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage;
using lantavel.selnozo.access.TransObjects;
using System;
using static lantavel.selnozo.access.TransObjects.ClientSession;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    internal static class ScanResultMediator
    {
        private static IBarcodeModel _lastScannedNonTicket;
        /// <summary>
        /// The setter keeps the value only when the current BarcodeType ranks above Ticket in enum
        /// order, so SetBarcodeType must run first; otherwise the value is logged but discarded.
        /// </summary>
        internal static IBarcodeModel LastScannedNonTicket
        {
            get { return _lastScannedNonTicket; }
            set
            {
                if (BarcodeType > BarcodeType.Ticket)
                {
                    _lastScannedNonTicket = value;
                }
                Singleton<Logger>.Instance.Info($"ScanResultMediator.LastScannedNonTicket: {value}");
            }
        }
        internal static IBarcodeModel LastScannedTicket { get; set; }
        internal static IBarcodeModel CurrentScannedTicket { get; set; }
        internal static BarcodeType BarcodeType { get; set; }
        /// <summary>
        /// Set only by HandleErrors; SetBarcodeType, DeleteScanResult and ShowResult clear it.
        /// </summary>
        internal static Exception Error { get; private set; }


        internal static void SetBarcodeType(string bc)
        {
            Singleton<Logger>.Instance.Info("ScanResultMediator.SetBarcodeType: " + bc);
            BarcodeType = BarcodeTypeService.GetTypeFromString(bc);
            Singleton<Logger>.Instance.Info($"ScanResultMediator.BarcodeType: {BarcodeType}");
            Error = null;
        }

        internal static void FinishScan()
        {
            try
            {
                Singleton<Logger>.Instance.Info($"ScanResultMediator.FinishScan - SessionScanResult is null: { ScanResultViewModel.SessionScanResult == null }, ScanStatus: {ScanViewModel.ScanStatus}");
                // Uses the session result's barcode when it exists and is non-empty, otherwise
                // LastScannedTicket's; any exception here or below is logged and ends the method.
                var barcode = ScanResultViewModel.SessionScanResult == null
                                 ? LastScannedTicket.Barcode
                                 : string.IsNullOrEmpty(ScanResultViewModel.SessionScanResult?.Barcode)
                                     ? LastScannedTicket.Barcode
                                     : ScanResultViewModel.SessionScanResult.Barcode;

                // The last-scanned view is refreshed only on the result screen, and before the
                // null check so it happens even without a session result.
                if (ScanViewModel.ScanStatus == ScanState.Result)
                {
                    ScanResultViewModel.SetLastScannedData?.Invoke();
                }
                if (ScanResultViewModel.SessionScanResult == null)
                {
                    return;
                }

                // The server is told to finish only when the result requests it; AreasChanged
                // fires whenever a session result exists.
                if (ScanResultViewModel.SessionScanResult.ScanMustBeFinished)
                {
                    SessionService.Instance.Session.FinishScan(barcode);
                }
                HeaderViewModel.AreasChanged?.Invoke();
            }
            catch (Exception ex) { Singleton<Logger>.Instance.Error("ScannerViewModel.FinishScan: " + ex.Message); }
        }

        /// <summary>
        /// With deleteTicket false the session result survives; the non-ticket barcode, type and
        /// error are always reset, the field written directly to bypass the setter's type check.
        /// </summary>
        internal static void DeleteScanResult(bool deleteTicket = true)
        {
            Singleton<Logger>.Instance.Info($"ScanResultMediator.DeleteScanResult - launched. ScanStatus: {ScanViewModel.ScanStatus}");
            if (deleteTicket)
            {
                ScanResultViewModel.SessionScanResult = null;
            }
            _lastScannedNonTicket = null;
            BarcodeType = BarcodeType.NotSet;
            Error = null;
        }

        /// <summary>
        /// Full reset: also forgets LastScannedTicket, clears the result view with null data and
        /// hides ticket enrichment.
        /// </summary>
        internal static void DeleteAndSetScanResult()
        {
            try
            {
                DeleteScanResult();
                LastScannedTicket = null;
                ScanResultViewModel.SetData?.Invoke(null, null);
                TicketEnrichmentViewModel.SetVisibility?.Invoke(false);
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("ScanResultMediator.DeleteAndSetScanResult - Error: " + ex.Message);
            }
        }

        internal static void ShowResult()
        {
            Singleton<Logger>.Instance.Info("ScanResultMediator.ShowResult - launched");
            ScanViewModel.ShowFlicker?.Invoke();

            Error = null;
            // The result view gets the session result before DeleteScanResult below nulls it.
            ScanResultViewModel.SetData?.Invoke(ScanResultViewModel.SessionScanResult, null);
            ScanResultViewModel.SetVisibility?.Invoke(true);
            ScanViewModel.SetStatus?.Invoke(ScanState.Result);
            TicketEnrichmentViewModel.DropData?.Invoke();

            // Status is already Result here, so FinishScan refreshes the last-scanned data.
            FinishScan();
            DeleteScanResult();
        }

        internal static void ShowLastScan()
        {
            // Last scan is shown only from the main screen.
            if (ScanViewModel.ScanStatus != ScanState.Main)
            {
                return;
            }

            Singleton<Logger>.Instance.Info("ScanResultMediator.ShowLastScan - launched");
            ScanResultViewModel.ShowLastScanned?.Invoke();
        }

        internal static void HandleErrors(Exception ex)
        {
            // Once a non-EVACException error is recorded, later errors only return to the main
            // screen and keep the first error; with no error or an EVACException the new one
            // replaces it.
            if (Error != null && !(Error is EVACException))
            {
                ScanViewModel.SetStatus?.Invoke(ScanState.Main);
                return;
            }

            Singleton<Logger>.Instance.Info("ScanResultMediator.HandleErrors - launched. Message: " + ex.Message);

            Error = ex;
            ScanViewModel.SetStatus?.Invoke(ScanState.Error);
            ScanResultViewModel.SetData(null, ex);

            // Status is Error here, so FinishScan skips the last-scanned refresh; Error stays set,
            // unlike after ShowResult.
            FinishScan();
        }
    }
}
