/*
 * Builds the info-mode result screen for a scanned barcode. The constructor publishes SetData, a
 * static delegate bound to the newest instance, through which the barcode and its TicketInfos are
 * handed in. SetModel first lets UnknowwnBacodeOfflineHandled show an offline unknown-barcode
 * message. Otherwise it turns each ticket entry into a swipe page with GetSwipePageDetails, which
 * in turn builds up to five scan-history rows with GetScanHistory. When no page survives, the
 * unknown-barcode text is shown instead, and IsLoading is cleared whatever happens.
 */
using static lantavel.selnozo.access.TransObjects.ClientSession;
using static lantavel.selnozo.access.TransObjects.TransDef;
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Base;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.InfoModeResultPage
{
    public class InfoModeResultViewModel
    {
        public PageInfoModeModel Model { get; set; }
        /// <summary>
        /// Because this is static, it points at whichever instance was constructed last; each new
        /// view model replaces it.
        /// </summary>
        internal static Action<string, TicketInfos> SetData { get; private set; }
        public InfoModeResultViewModel()
        {
            Model = new PageInfoModeModel();
            SetData = async (string bc, TicketInfos ti) => await SetModel(bc, ti).ConfigureAwait(false);
        }

        private Task SetModel(string barcode, TicketInfos ticketInfo)
        {
            try
            {
                // The title is set first so the barcode shows even when the offline check or page
                // building ends early.
                Model.Title = barcode;

                if (UnknowwnBacodeOfflineHandled(ticketInfo))
                    return Task.CompletedTask;

                var encNonce = ticketInfo.encNonce;

                var swipePagesList = new List<InfoModeSwipePage>();
                // Entries for which GetSwipePageDetails returns null are skipped. For example,
                // three entries with one result below NOKBarcodeNotFound give two pages.
                foreach (var info in ticketInfo.TicketInfoList)
                {
                    var swipePage = GetSwipePageDetails(info, encNonce);
                    if (swipePage != null)
                    {
                        swipePagesList.Add(swipePage);
                    }
                }

                if (swipePagesList.Any())
                {
                    Model.IsErrorMessageVisible = false;
                    Model.Pages = swipePagesList;
                }
                else
                {
                    // Reached when the list is empty or every entry was dropped.
                    Model.ErrorText = Model.UnknownBarcodeText;
                    Model.IsErrorMessageVisible = true;
                }
            }
            catch (Exception e)
            {
                // An exception that has an inner exception is replaced by that inner exception;
                // otherwise the original is rethrown. In both cases the finally block still clears
                // IsLoading.
                if (e.InnerException != null)
                    throw e.InnerException;

                throw;
            }
            finally
            {
                Model.IsLoading = false;
            }
            return Task.CompletedTask;
        }

        #region Helper Methodes
        private bool UnknowwnBacodeOfflineHandled(TicketInfos ticketInfo)
        {
            try
            {
                // With a live connection the normal path always runs, even for unknown barcodes.
                if (Singleton<SessionService>.Instance.Session.ConnectionIsExisting)
                    return false;

                var allUnknown = true;
                // allUnknown starts true and stays true only if every entry is NOKBarcodeNotFound.
                // A null ticketInfo, a null list or an empty list also leaves it true, so the
                // offline message is shown. For example, entries NOKBarcodeNotFound and OK give
                // false, so SetModel goes on to build pages.
                ticketInfo?.TicketInfoList?.ForEach(x => allUnknown = allUnknown && x.ScanWouldResultIn == eScanResult.NOKBarcodeNotFound);
                if (!allUnknown)
                    return false;

                Model.ErrorText = Model.UnknownBarcodeText + "," + Environment.NewLine + Model.NoOfflineInfo;
                Model.IsErrorMessageVisible = true;
                return true;
            }
            catch
            {
                // Any failure falls back to the normal page-building path.
                return false;
            }
        }

        /// <summary>
        /// Returns null for results below NOKBarcodeNotFound, so SetModel drops them.
        /// NOKBarcodeNotFound is kept as a warning page without event date and time. On an exception,
        /// the partly filled page is still returned after the message is shown.
        /// </summary>
        private InfoModeSwipePage GetSwipePageDetails(TicketInfoTicketRX ti, int encNonce)
        {
            var infoModeSwipePage = new InfoModeSwipePage();
            try
            {
                // The five fixed scan slots are handed to GetScanHistory, which drops the empty
                // ones.
                var scanInfos = new[] { ti.ScanInfo1, ti.ScanInfo2, ti.ScanInfo3, ti.ScanInfo4, ti.ScanInfo5 };

                // The subheader and expected result are filled before the filter below, but a
                // dropped entry's page is discarded anyway.
                infoModeSwipePage.InfoSubHeader = CryptoService.DeserializeString(ti.Scantext);

                //Need to show additional data for non warning results only
                infoModeSwipePage.ExpectedScanResult = ti.ScanWouldResultIn.ToString().Translate("ScanResult");
                if (ti.ScanWouldResultIn < eScanResult.NOKBarcodeNotFound)
                    return null;

                var isWarningOnly = ti.ScanWouldResultIn == eScanResult.NOKBarcodeNotFound;

                infoModeSwipePage.EventTitle = CryptoService.DeserializeString(ti.EventTitle);
                infoModeSwipePage.EventDate = isWarningOnly ? "-" : ti.EventDateUTC.ToLocalTime().ToShortDateString();
                infoModeSwipePage.EventTime = isWarningOnly ? "-" : ti.EventDateUTC.ToLocalTime().ToShortTimeString();

                // An encNonce of zero leaves the customer name empty instead of calling
                // GetCustomerData.
                if (encNonce == 0)
                {
                    infoModeSwipePage.CustomerName = "";
                }
                else
                {
                    var customerData = ti.CustomerData;
                    infoModeSwipePage.CustomerName = ScanResultDetailsService.GetCustomerData(encNonce, customerData);
                }

                infoModeSwipePage.SeatInfo = ScanResultDetailsService.GetSeatData(ti);

                // Ordering of eScanResult matters: values from OK up count as
                // success.
                var allGood = ti.ScanWouldResultIn >= eScanResult.OK;
                // Color and icon follow the same threshold, so a NOKBarcodeNotFound page gets the
                // error color and the error icon string.
                infoModeSwipePage.ExpectedResultColor = allGood ? StylesHelper.GetTextSuccessColor() : StylesHelper.GetTextErrorColor();
                infoModeSwipePage.ExpectedResultIcon = allGood ? "f058" : "f12a";

                infoModeSwipePage.ScanHistoryList = new List<InfoModeScanHistory>(GetScanHistory(scanInfos));
                // The header shows whether any slot held a real scan.
                infoModeSwipePage.HistoryHeader = infoModeSwipePage.ScanHistoryList.Any() ? "ScanHistory".Translate() : "NoScansYet".Translate();
            }
            catch (Exception ex)
            {
                MessageBoxService.DisplayMessage("Error", $"GetSwipePageDetails: {ex.Message}");
            }

            return infoModeSwipePage;
        }
        private IList<InfoModeScanHistory> GetScanHistory(ScanInfoRX[] scanInfos)
        {
            IList<InfoModeScanHistory> scanHistory = new List<InfoModeScanHistory>();

            try
            {
                foreach (var scanInfo in scanInfos)
                {
                    // Slots with a terminal number of zero or below count as empty. For example,
                    // scans only in slots 1 and 2 give two rows.
                    if (scanInfo.TerminalNo <= 0)
                        continue;

                    var infoModeScanHistory = new InfoModeScanHistory
                    {
                        ScanDate = scanInfo.ScanDateUTC.ToLocalTime().ToShortDateString(),
                        ScanTime = scanInfo.ScanDateUTC.ToLocalTime().ToLongTimeString(),
                        Terminal = scanInfo.TerminalNo.ToString(),
                        SourceArea = CryptoService.DeserializeString(scanInfo.WantedSourceAreaName),
                        TargetArea = CryptoService.DeserializeString(scanInfo.WantedTargetAreaName)
                    };

                    // Uses the same OK threshold as the page result, but a failed row gets a
                    // different icon string from the page's error icon.
                    var allGood = scanInfo.ScanResult >= eScanResult.OK;
                    infoModeScanHistory.ResultColor = allGood ? StylesHelper.GetTextSuccessColor() : StylesHelper.GetTextErrorColor();
                    infoModeScanHistory.ResultIcon = allGood ? "f058" : "f057";
                    infoModeScanHistory.ResultText = scanInfo.ScanResult.ToString().Translate("ScanResult");

                    scanHistory.Add(infoModeScanHistory);
                }
            }
            catch (Exception ex)
            {
                // Rows built before the failure are still returned.
                MessageBoxService.DisplayMessage("Error".Translate(), $"GetScanHistory: {ex.Message}");
            }

            return scanHistory;
        }
        #endregion
    }
}
