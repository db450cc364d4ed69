/*
 * Presents a dialog listing the permissions from a shared-medium scan and lets the user tick which
 * ones to commit. Callers open it through the static ShowForm delegate, which rebuilds the ticket
 * list, sorts it and sets the visibility flags on Model. Confirming sends the checked permissions
 * to the session and shows the result; cancelling resets the dialog and returns the scan screen to
 * its main state. Reset cancels a shared CancellationTokenSource so that a list still being built
 * stops before it writes to Model.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using lantavel.selnozo.access.TransObjects;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using lantavel.SELNOZO.Access.UnifiedApp.Abstractions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Services;
using lantavel.SELNOZO.Access.UnifiedApp.Styles;
using Xamarin.Forms;

namespace lantavel.SELNOZO.Access.UnifiedApp.ViewModels.ScanPage
{
    public class MultiTicketViewModel : IDialogViewModelTemplate
    {
        /// <summary>
        /// Read from the singleton on every access, so a replaced session is picked up without
        /// rebuilding this view model.
        /// </summary>
        private ClientSession _session => Singleton<SessionService>.Instance.Session;
        /// <summary>
        /// Cancelled and replaced in Reset; SetMultiPermissionData checks it before and during the
        /// build.
        /// </summary>
        private CancellationTokenSource _cts = new CancellationTokenSource();

        /// <summary>
        /// Static, and each constructor overwrites it, so the most recently created instance
        /// receives every Show call.
        /// </summary>
        public static Action<IList<SharedMediumPermission>> ShowForm;
        public ICommand PositiveButtonCommand => new Command(OnConfirmTapped);

        public ICommand NegativeButtonCommand => new Command(() =>
        {
            OnCancelTapped();
        });

        public ICommand SelectedItemChangedCommand => new Command<MultiTicketItemDto>(SelectedIndexChanged);

        public MultiTicketModel Model { get; set; }

        public MultiTicketViewModel()
        {
            Model = new MultiTicketModel();

            // The async lambda returns nothing to the caller, so exceptions are not observed
            // there; Show and SetMultiPermissionData catch their own.
            ShowForm = async p => { await Show(p).ConfigureAwait(false); };
        }

        /// <summary>
        /// A null list returns without changing the form, so whatever was on screen stays. The work
        /// runs synchronously and a completed task is returned.
        /// </summary>
        private Task Show(IList<SharedMediumPermission> ticketList)
        {
            try
            {
                if(ticketList == null)
                {
                    return Task.CompletedTask;
                }

                ClearValues();
                Model.IsFormVisible = true;
                return SetMultiPermissionData(ticketList);
            }
            catch (Exception e)
            {
                Model.IsFormVisible = false;
                ScanResultMediator.HandleErrors(e);
            }

            return Task.CompletedTask;
        }

        private void OnConfirmTapped()
        {
            try
            {
                Singleton<Logger>.Instance.Info("MultiTicketViewModel.OnConfirmTapped - launched");
                // Only checked items are committed, in their current sorted order.
                var ticketList = Model.Tickets.Where(f => f.IsChecked).Select(g => g.TicketPermission).ToList();

                // Stored in a static property so the result screen can read it after ShowResult.
                ScanResultViewModel.SessionScanResult = _session.CommitSharedMediumScan(ticketList);

                // Runs before ShowResult so the dialog is hidden and emptied before the result
                // appears.
                Reset();
                ScanResultMediator.ShowResult();
            }
            catch (Exception e)
            {
                Model.IsFormVisible = false;
                ScanResultMediator.HandleErrors(e);
            }
        }

        private void OnCancelTapped()
        {
            Reset();
            ScanResultMediator.FinishScan();
            ScanViewModel.SetStatus(Models.Enums.ScanState.Main);
        }

        private void Reset()
        {
            try
            {
                // Cancels first so a build in progress stops, then creates a new source so the
                // next Show is not cancelled at the start.
                _cts?.Cancel();
                ClearValues();
                Model.IsFormVisible = false;
                _cts = new CancellationTokenSource();
            }
            catch (Exception e)
            {
                Model.IsFormVisible = false;
                ScanResultMediator.HandleErrors(e);
            }
        }

        private Task SetMultiPermissionData(IList<SharedMediumPermission> ticketList)
        {
            try
            {
                if (ticketList == null) return Task.CompletedTask;

                if (!_cts.IsCancellationRequested)
                {
                    var tempList = new List<MultiTicketItemDto>();
                    bool isPositiveButtonEnabled = false;

                    foreach (var item in ticketList)
                    {
                        string ticketData = ScanResultDetailsService.GetTicketData(item);
                        var itemDto = new MultiTicketItemDto(item, ticketData, item.ScanResult.ScanIsOK);

                        ChangeColors(itemDto);
                        tempList.Add(itemDto);
                        // Enabled if at least one permission scanned OK, e.g. ScanIsOK values
                        // false, true, false give true.
                        isPositiveButtonEnabled = isPositiveButtonEnabled || item.ScanResult.ScanIsOK;

                        // An early return here leaves the loading state set by ClearValues in
                        // place, and Model.Tickets is not replaced.
                        if (_cts.IsCancellationRequested)
                        {
                            return Task.CompletedTask;
                        }
                    }

                    tempList = Sort(tempList);
                    
                    // Index is the position after sorting, so the first sorted item gets 0.
                    tempList.ForEach(x => x.Index = tempList.IndexOf(x));

                    Model.Tickets = tempList;
                    Model.IsLoadingVisible = false;
                    // An empty input list shows the empty-list state, and the list view stays
                    // hidden.
                    Model.IsEmptyListVisible = !Model.Tickets.Any(); 
                    Model.IsListVisible = !Model.IsEmptyListVisible;
                    Model.IsPositiveButtonEnabled = isPositiveButtonEnabled;
                }
            }
            catch (Exception e)
            {
                Model.IsFormVisible = false;
                ScanResultMediator.HandleErrors(e);
            }

            return Task.CompletedTask;
        }

        private List<MultiTicketItemDto> Sort(List<MultiTicketItemDto> tempList)
        {
            // Descending on a bool puts OK scans first; ties then sort ascending by area, entry,
            // row, seat, ticket text and seat info. For example, an OK scan in area B comes before
            // a failed one in area A.
            return tempList.OrderByDescending(s => s.TicketPermission.ScanResult.ScanIsOK)
                .ThenBy(s => s.TicketPermission.ScanResult.AreaText)
                .ThenBy(s => s.TicketPermission.ScanResult.EntryText)
                .ThenBy(s => s.TicketPermission.ScanResult.Row)
                .ThenBy(s => s.TicketPermission.ScanResult.Seat)
                .ThenBy(s => s.TicketData)
                .ThenBy(s => s.TicketPermission.ScanResult.SeatInfo)
                .ToList();
        }

        private void SelectedIndexChanged(MultiTicketItemDto selected)
        {
            try
            {
                // Taps on disabled items change nothing, not even the button state.
                if (!selected.IsEnabled) return;

                foreach (MultiTicketItemDto ticket in Model.Tickets)
                {
                    // Matches by TicketID and toggles only the first match.
                    if (ticket.TicketPermission.TicketID == selected.TicketPermission.TicketID)
                    {
                        ticket.IsChecked = !ticket.IsChecked;
                        ChangeColors(ticket);
                        break;
                    }
                }

                // After a tap the button depends on whether anything is checked, not on the scan
                // results used when the list was built.
                Model.IsPositiveButtonEnabled = Model.Tickets.Any(x => x.IsChecked);

                //need to trigger this event to refresh collection
                Model.Tickets = Model.Tickets;
            }
            catch (Exception e)
            {
                Model.IsFormVisible = false;
                ScanResultMediator.HandleErrors(e);
            }
        }

        private void ChangeColors(MultiTicketItemDto item)
        {
            try
            {
                if (item.IsEnabled)
                {
                    // Checked and unchecked items get different glyphs, colours and backgrounds;
                    // checked items use the success colour at 40% alpha on the background.
                    item.SelectedIcon = item.IsChecked ? "f058" : "f111";
                    item.SelectedFontColor = item.IsChecked ? StylesHelper.GetSuccessColor() : StylesHelper.GetTextMediumLightColor();
                    item.TicketBgColor = item.IsChecked ? StylesHelper.GetSuccessColor().MultiplyAlpha(0.4) : Color.White;
                }
                else
                {
                    // Disabled items get a fixed glyph and the disabled background whatever their
                    // IsChecked value.
                    item.SelectedIcon = "f056";
                    item.SelectedFontColor = StylesHelper.GetTextMediumLightColor();
                    item.TicketBgColor = StylesHelper.GetResutDisabledColor();
                }
            }
            catch (Exception e)
            {
                Model.IsFormVisible = false;
                ScanResultMediator.HandleErrors(e);
            }
        }

        /// <summary>
        /// Puts the form into its loading state with the button disabled; SetMultiPermissionData
        /// later clears the loading flag and shows either the list or the empty view.
        /// </summary>
        private void ClearValues()
        {
            try
            {
                Model.IsLoadingVisible = true;
                Model.IsPositiveButtonEnabled = false;
                Model.IsListVisible = false;
                Model.IsEmptyListVisible = false;
                // Empties the current list in place rather than assigning a new one.
                Model.Tickets.Clear();
            }
            catch (Exception e)
            {
                Model.IsFormVisible = false;
                ScanResultMediator.HandleErrors(e);
            }
        }
    }
}
