/*
 * Builds display text for a scan: seat location in one of three layouts, a customer name decoded
 * according to its encryption version, and a combined one-line ticket summary. GetSeatData picks
 * the layout, and any text the server has placed in OverriddenSeatData is returned in place of
 * every layout. GetTicketData joins the customer name, the single-line seat text and the ticket
 * type or failed result into one string. The methods are static and keep no state between calls;
 * failures in name decoding and ticket composition are logged and turned into empty strings.
 */
using lantavel.SELNOZO.Access.UnifiedApp.Extensions;
using lantavel.SELNOZO.Access.UnifiedApp.Models;
using lantavel.SELNOZO.Access.UnifiedApp.Models.Enums;
using lantavel.selnozo.access.TransObjects;
using static lantavel.selnozo.access.TransObjects.TransDef;
using System;
using static lantavel.selnozo.access.TransObjects.ClientSession;
using ScanResult = lantavel.selnozo.access.TransObjects.ClientSession.ScanResult;
using static lantavel.selnozo.access.TransObjects.TransDef.ClientSyncDLTicketRX_164;

namespace lantavel.SELNOZO.Access.UnifiedApp.Services
{
    internal static class ScanResultDetailsService
    {
        /// <summary>
        /// Overload for a raw ticket record: each TS field is deserialized with SerDes.deSerStr and
        /// always laid out in two lines, with no override check and no redundancy option.
        /// </summary>
        internal static string GetSeatData(TicketInfoTicketRX ticketInfo)
        {
            Singleton<Logger>.Instance.Info("ScanResultDetailsService.GetSeatData");
            var seatInfo = SerDes.deSerStr(ticketInfo.TSSeatInfo);
            var area = SerDes.deSerStr(ticketInfo.TSAreaText);
            var entryText = SerDes.deSerStr(ticketInfo.TSEntryText);
            var row = SerDes.deSerStr(ticketInfo.TSRow);
            var seat = SerDes.deSerStr(ticketInfo.TSSeat);

            return GetSeatDataInTwoLine(seatInfo, area, entryText, row, seat);
        }

        /// <summary>
        /// Any format other than TwoLines or MultiLine, SingleLine included, falls through to the
        /// single-line layout; omitRedundancy has no effect on the two-line layout.
        /// </summary>
        internal static string GetSeatData(ScanResult sr, bool omitRedundancy, SeatDataResultFormat format)
        {
            Singleton<Logger>.Instance.Info($"ScanResultDetailsService.GetSeatData - Omit: {omitRedundancy}, Format: {format}");

            // Overriden sit data left by the server have the highest priority
            if (!string.IsNullOrEmpty(sr.OverriddenSeatData))
            {
                return sr.OverriddenSeatData;
            }

            if (format == SeatDataResultFormat.TwoLines)
            {
                return GetSeatDataInTwoLine(sr.SeatInfo, sr.AreaText, sr.EntryText, sr.Row, sr.Seat);
            }

            if (format == SeatDataResultFormat.MultiLine)
            {
                return GetSeatDataInMultiLine(sr, omitRedundancy);
            }

            return GetSeatDataInSingleLine(sr, omitRedundancy);
        }

        /// <summary>
        /// Each non-empty part is appended with a leading " / ", and the very first separator is
        /// removed at the end. Example with omitRedundancy true, PriceLevel 0, EntryText "East",
        /// AreaText "East", SeatInfo "", Row "5", Seat "12": entry gives " / East", area is skipped
        /// as equal to entry, seat info is empty, then " / Row 5 / Seat 12", so the result is "East
        /// / Row 5 / Seat 12" with translated labels.
        /// </summary>
        private static string GetSeatDataInSingleLine(ScanResult sr, bool omitRedundancy)
        {
            Singleton<Logger>.Instance.Info("ScanResultDetailsService.GetSeatDataInSingleLine");
            string seatData = "";
            // Ticketprice 
            if (sr.PriceLevel > 0)
            {
                // Price level is shown only when positive and, being first, gets no separator.
                seatData += $"{ "PriceLevelAbbrev".Translate() } {sr.PriceLevel}";
            }

            // Eintrittstext
            seatData += sr.EntryText == "" ? "" : " / " + sr.EntryText;

            // Bereich
            if (!omitRedundancy || sr.EntryText != sr.AreaText)
            {
                // In redundant mode the area is dropped only when it equals the entry text,
                // whether or not that entry text was empty.
                seatData += sr.AreaText == "" ? "" : " / " + sr.AreaText;
            }

            // Platzinfo
            if (!omitRedundancy || sr.AreaText != sr.SeatInfo)
            {
                // Seat info is compared with the area text, not with what was appended, so it is
                // dropped when equal to the area even if the area itself was dropped above.
                seatData += sr.SeatInfo == "" ? "" : " / " + sr.SeatInfo;
            }

            // Reihe
            seatData += sr.Row == "" ? "" : " / " + "Row".Translate() + " " + sr.Row;

            // Platz
            seatData += sr.Seat == "" ? "" : " / " + "Seat".Translate() + " " + sr.Seat;

            // Removes the three-character separator left by the first part when no price level led
            // the string; if every part is empty the result is "".
            if (seatData.StartsWith(" / "))
            {
                seatData = seatData.Remove(0, 3);
            }

            return seatData;
        }

        /// <summary>
        /// First line is seat info plus area (area skipped when empty or equal to seat info),
        /// joined by ", "; second line is entry text plus "Row r, Seat s". Example: seatInfo "",
        /// area "Block A", entry "Gate 3", row "7", seat "" gives "Block A" then "Gate 3, Row 7,
        /// Seat ", because the row/seat pair is added when either half is non-empty.
        /// </summary>
        private static string GetSeatDataInTwoLine(string seatInfo, string area, string entryText, string row, string seat)
        {
            Singleton<Logger>.Instance.Info("ScanResultDetailsService.GetSeatDataInTwoLine");
            // Null seat info and null entry text are treated as empty.
            string seatAreaData = seatInfo ?? "";

            if (!string.IsNullOrEmpty(area) && area != seatInfo)
            {
                seatAreaData += seatAreaData == "" ? area : ", " + area;
            }

            string entryAreaSeatData = entryText ?? "";

            if (!string.IsNullOrEmpty(row) || !string.IsNullOrEmpty(seat))
            {
                var seatRow = "Row".Translate() + " " + row + ", " + "Seat".Translate() + " " + seat;
                entryAreaSeatData += entryAreaSeatData == "" ? seatRow : ", " + seatRow;
            }

            // The newline is inserted only when the first line has text, so an empty first line
            // yields just the second line, and both empty yields "".
            return seatAreaData + (string.IsNullOrEmpty(seatAreaData) ? entryAreaSeatData : Environment.NewLine + entryAreaSeatData);
        }

        /// <summary>
        /// Same parts and redundancy rules as the single-line layout, one per line; the seat line
        /// gets no trailing newline, so when Seat is empty the text ends with a newline. The price
        /// uses the full "PriceLevel" key, not the abbreviation.
        /// </summary>
        private static string GetSeatDataInMultiLine(ScanResult sr, bool omitRedundancy)
        {
            string seatData = "";
            // Ticketprice 
            if (sr.PriceLevel > 0)
            {
                seatData += "PriceLevel".Translate() + $" {sr.PriceLevel}" + Environment.NewLine;
            }

            // Eintrittstext
            seatData += sr.EntryText == "" ? "" : sr.EntryText + Environment.NewLine;

            // Bereich
            if (!omitRedundancy || sr.EntryText != sr.AreaText)
            {
                seatData += sr.AreaText == "" ? "" : sr.AreaText + Environment.NewLine;
            }

            // Platzinfo
            if (!omitRedundancy || sr.AreaText != sr.SeatInfo)
            {
                seatData += sr.SeatInfo == "" ? "" : sr.SeatInfo + Environment.NewLine;
            }

            // Reihe
            seatData += sr.Row == "" ? "" : "Row".Translate() + " " + sr.Row + Environment.NewLine;

            // Platz
            seatData += sr.Seat == "" ? "" : "Seat".Translate() + " " + sr.Seat;

            return seatData;
        }

        internal static string GetCustomerData(SharedMediumPermission permission)
        {
            // Unwraps the permission into its nonce and the customer data of its scan result.
            return GetCustomerData(permission.EncNonce, permission.ScanResult.CustomerData);
        }

        /// <summary>
        /// Returns the first available of: decoded full name, then initials; returns "" when
        /// ContainsData is false or neither is present.
        /// </summary>
        internal static string GetCustomerData(int encNonce, CustomerData customerData)
        {
            Singleton<Logger>.Instance.Info($"ScanResultDetailsService.GetCustomerData - ContainsData: {customerData.ContainsData}");
            if (!customerData.ContainsData)
            {
                return "";
            }

            // GetFullName returns "" on any failure, which lets the initials act as fallback.
            var fullName = GetFullName(customerData, encNonce);
            if (fullName != "")
            {
                return fullName;
            }

            if (!string.IsNullOrEmpty(customerData.Initials))
            {
                return customerData.Initials;
            }

            return "";
        }

        /// <summary>
        /// EncryptionVersion selects the decoding: 0 is plain text, 1 uses DecryptPersonalData with
        /// the nonce, and 3 decrypts one combined string. Any other version, or any exception,
        /// yields "".
        /// </summary>
        private static string GetFullName(CustomerData cd, int encNonce)
        {
            try
            {
                Singleton<Logger>.Instance.Info($"ScanResultDetailsService.GetFullName(encryption version: {cd.EncryptionVersion})");
                string fullName = "";
                if (cd.EncryptionVersion == 0)
                {
                    fullName += cd.FirstName == null ? "" : cd.FirstName;
                    var lastName = cd.LastName == null ? "" : cd.LastName;
                    // The space is added only after a non-empty first name: first "" and last
                    // "Meyer" gives "Meyer", while first "Ann" and last "" gives "Ann ".
                    fullName += fullName == "" ? lastName : " " + lastName;
                }
                else if (cd.EncryptionVersion == 1)
                {
                    // Each name part is decrypted separately with the permission's nonce, then
                    // joined by the same rule as version 0.
                    fullName += CryptoService.DecryptPersonalData(cd.FirstName, encNonce);
                    var lastName = CryptoService.DecryptPersonalData(cd.LastName, encNonce);
                    fullName += fullName == "" ? lastName : " " + lastName;
                }
                else if (cd.EncryptionVersion == 3)
                {
                    var encObject = cd.FullName;
                    // Both names come from one decrypted string, split at FirstnameLength:
                    // "AnnMeyer" with length 3 gives "Ann Meyer". A length beyond the string makes
                    // Substring throw, which the catch below turns into "".
                    var decryptedFullString = CryptoService.DecryptWith2FK(encObject.EncArray);

                    if (decryptedFullString == "")
                    {
                        fullName = "";
                    }
                    else
                    {
                        fullName = decryptedFullString.Substring(0, encObject.FirstnameLength) + " " + decryptedFullString.Substring(encObject.FirstnameLength, decryptedFullString.Length - encObject.FirstnameLength);
                    }
                }

                return fullName;
            }
            catch (Exception ex)
            {
                // The error is logged and swallowed, so callers receive "" and fall back to
                // initials.
                Singleton<Logger>.Instance.Error($"ScanResultDetailsService.GetFullName(encryption version: {cd.EncryptionVersion}) - Error: {ex.Message}");
            }
            return "";
        }

        /// <summary>
        /// Result shape is "name || seat (type, result)". Example: customer "Ann Meyer", seat text
        /// "Row 5 / Seat 12", type "Adult", failed scan: "Ann Meyer || Row 5 / Seat 12 (Adult,
        /// translated result)". A null permission throws in GetCustomerData and the catch returns
        /// "".
        /// </summary>
        internal static string GetTicketData(SharedMediumPermission curSMP)
        {
            try
            {
                Singleton<Logger>.Instance.Info($"ScanResultDetailsService.GetTicketData - ContainsData: {curSMP != null}");
                var customerData = GetCustomerData(curSMP);
                var ticketData = "";
                // Always single line without redundancy removal, though a server override still
                // replaces the seat text.
                ticketData = GetSeatData(curSMP.ScanResult, false, SeatDataResultFormat.SingleLine);
                if (!string.IsNullOrEmpty(curSMP.TicketType))
                {
                    ticketData += " (" + curSMP.TicketType;
                    // Successful scans only close the bracket; failed ones add the Result enum
                    // name translated with the "ScanResult" argument.
                    if (curSMP.ScanResult.ScanIsOK)
                    {
                        ticketData += ")";
                    }
                    else
                    {
                        ticketData += ", " + curSMP.ScanResult.Result.ToString().Translate(@"ScanResult") + ")";
                    }
                }
                else if (!curSMP.ScanResult.ScanIsOK)
                {
                    // Without a ticket type, a bracket is added only for a failed scan.
                    ticketData += " (" + curSMP.ScanResult.Result.ToString().Translate(@"ScanResult") + ")";
                }

                if (!string.IsNullOrEmpty(customerData))
                {
                    // The customer name is put in front only when one was found.
                    ticketData = customerData + " || " + ticketData;
                }

                return ticketData;
            }
            catch (Exception ex)
            {
                Singleton<Logger>.Instance.Error("ScanResultDetailsService.GetTicketData - Error: " + ex.Message);
                return "";
            }
        }
    }
}
