/*
 * Orders multi-ticket items for display. Successful scans come before failed ones, then items are
 * ordered by the area, entry, row and seat texts of the scan result, then by the ticket data
 * string, and finally by seat info.
 */
using System.Collections.Generic;

namespace lantavel.SELNOZO.Access.UnifiedApp.Models
{
    public class MultiTicketItemDtoComparer : IComparer<MultiTicketItemDto>
    {
        public int Compare(MultiTicketItemDto x, MultiTicketItemDto y)
        {
            // A different scan outcome decides at once: the item whose ScanIsOK is true sorts
            // first, so an OK item compared with a failed one returns -1.
            if (x.TicketPermission.ScanResult.ScanIsOK != y.TicketPermission.ScanResult.ScanIsOK)
            {
                return x.TicketPermission.ScanResult.ScanIsOK ? -1 : 1;
            }

            if (!x.TicketPermission.ScanResult.AreaText.Equals(y.TicketPermission.ScanResult.AreaText))
            {
                return string.Compare(x.TicketPermission.ScanResult.AreaText, y.TicketPermission.ScanResult.AreaText);
            }

            // Same group, check EntryText
            if (!x.TicketPermission.ScanResult.EntryText.Equals(y.TicketPermission.ScanResult.EntryText))
            {
                return string.Compare(x.TicketPermission.ScanResult.EntryText, y.TicketPermission.ScanResult.EntryText);
            }

            // Same group, check Row
            if (!x.TicketPermission.ScanResult.Row.Equals(y.TicketPermission.ScanResult.Row))
            {
                // Rows compare as text, not numbers: string.Compare("10", "9") is negative, so row
                // 10 sorts before row 9.
                return string.Compare(x.TicketPermission.ScanResult.Row, y.TicketPermission.ScanResult.Row);
            }

            // Same group and row, check Seat
            if (!x.TicketPermission.ScanResult.Seat.Equals(y.TicketPermission.ScanResult.Seat))
            {
                return string.Compare(x.TicketPermission.ScanResult.Seat, y.TicketPermission.ScanResult.Seat);
            }

            // The same group, row and seat. Check the ticket number
            if (!x.TicketData.Equals(y.TicketData))
            {
                return string.Compare(x.TicketData, y.TicketData);
            }

            // This is the last tiebreaker. It returns 0 when SeatInfo also compares equal,
            // treating the two items as equal in order.
            return string.Compare(x.TicketPermission.ScanResult.SeatInfo, y.TicketPermission.ScanResult.SeatInfo);
        }
    }
}
