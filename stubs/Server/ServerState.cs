// Stand-in for the access server's live state: where each ticket is, its entries and last
// scans, pending (commit-needing) scans, logged-on terminals and the sync element ids.
// Every scan taken is kept in memory and appended as one JSON line to the state file; on
// start the state file is replayed, so ticket states survive a restart.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using lantavel.selnozo.access.TransObjects;

namespace AccessServerStub
{
    /// <summary>One line of the state file.</summary>
    public sealed class ScanRecord
    {
        /// <summary>scan, commit, cancel or password.</summary>
        public string Kind { get; set; } = "scan";
        public int ScanId { get; set; }
        public DateTime DateUtc { get; set; }
        public int Terminal { get; set; }
        public string User { get; set; } = "";
        public int TicketId { get; set; }
        public string Barcode { get; set; } = "";
        public int AreaChangeId { get; set; }
        public int SourceAreaId { get; set; }
        public int TargetAreaId { get; set; }
        public int Result { get; set; }
        /// <summary>online, upload or shared.</summary>
        public string Source { get; set; } = "online";
        /// <summary>done, pending, committed, cancelled or timedout.</summary>
        public string State { get; set; } = "done";
        public int LocalScanId { get; set; }
        public int ScanDuration_ms { get; set; }
        public int Reason { get; set; }
        public string Password { get; set; }
    }

    public sealed class TicketState
    {
        public int ElementId;
        public int CurAreaId;
        public int Entries;
        public DateTime FirstEntryUtc;
        public DateTime LastEntryUtc;
        /// <summary>Latest first.</summary>
        public readonly List<ScanRecord> Scans = new List<ScanRecord>();
    }

    public sealed class ServerState
    {
        private readonly object _lock = new object();
        private readonly string _stateFile;
        private bool _replaying;
        private int _elementCounter;
        private int _scanCounter;

        public ServerData Data { get; }
        public object Lock => _lock;
        public readonly Dictionary<int, TicketState> Tickets = new Dictionary<int, TicketState>();
        /// <summary>All scans taken, in order.</summary>
        public readonly List<ScanRecord> Scans = new List<ScanRecord>();
        /// <summary>Terminal number -> client key of the device logged on there.</summary>
        public readonly Dictionary<int, long> Sessions = new Dictionary<int, long>();
        /// <summary>The administration items (in memory only).</summary>
        public readonly AdminStore Admin;

        public ServerState(ServerData data, string stateFile)
        {
            Data = data;
            _stateFile = stateFile;
            Admin = new AdminStore(data.Admin, data.Domain.Id);
            foreach (var t in data.Tickets)
            {
                Tickets[t.Id] = new TicketState { ElementId = ++_elementCounter };
            }
            if (!string.IsNullOrEmpty(_stateFile) && File.Exists(_stateFile))
            {
                _replaying = true;
                foreach (var line in File.ReadAllLines(_stateFile))
                {
                    if (string.IsNullOrWhiteSpace(line)) continue;
                    Apply(JsonSerializer.Deserialize<ScanRecord>(line, ServerData.JsonOptions));
                }
                _replaying = false;
            }
        }

        public int LastElementId => _elementCounter;

        /// <summary>Takes a record: keeps it, appends it to the state file and updates the ticket.</summary>
        public void Apply(ScanRecord r)
        {
            switch (r.Kind)
            {
                case "scan":
                    if (r.ScanId == 0) r.ScanId = ++_scanCounter;
                    else _scanCounter = Math.Max(_scanCounter, r.ScanId);
                    Scans.Add(r);
                    if (Tickets.TryGetValue(r.TicketId, out var ts))
                    {
                        int pos = 0;
                        while (pos < ts.Scans.Count && ts.Scans[pos].DateUtc > r.DateUtc) pos++;
                        ts.Scans.Insert(pos, r);
                        if (ts.Scans.Count > 5) ts.Scans.RemoveAt(5);
                        if (r.State == "done" && TransDef.scanIsOK((TransDef.eScanResult)r.Result))
                        {
                            Enter(r);
                        }
                    }
                    break;
                case "commit":
                case "cancel":
                    var pending = FindScan(r.ScanId);
                    if (pending == null) return;
                    if (r.Kind == "commit" && pending.State == "pending")
                    {
                        pending.State = "committed";
                        Enter(pending);
                    }
                    else if (r.Kind == "cancel")
                    {
                        pending.State = "cancelled";
                    }
                    break;
                case "password":
                    var user = Data.Users.FirstOrDefault(u => u.Name == r.User);
                    if (user != null)
                    {
                        user.Password = r.Password;
                        user.PasswordExpired = false;
                    }
                    break;
            }
            if (!_replaying && !string.IsNullOrEmpty(_stateFile))
            {
                File.AppendAllText(_stateFile, JsonSerializer.Serialize(r, ServerData.JsonOptions) + Environment.NewLine);
            }
        }

        public ScanRecord FindScan(int scanId)
        {
            for (int i = Scans.Count - 1; i >= 0; i--)
            {
                if (Scans[i].ScanId == scanId && Scans[i].Kind == "scan") return Scans[i];
            }
            return null;
        }

        /// <summary>Moves the ticket of an OK scan into the scan's target area.</summary>
        private void Enter(ScanRecord r)
        {
            var ts = Tickets[r.TicketId];
            var ac = Data.AreaChanges.FirstOrDefault(a => a.Id == r.AreaChangeId);
            bool intoArea2 = ac == null || ac.TargetAreaId == r.TargetAreaId;
            ts.CurAreaId = r.TargetAreaId;
            if (intoArea2)
            {
                ts.Entries++;
                if (ts.FirstEntryUtc == default) ts.FirstEntryUtc = r.DateUtc;
                if (r.DateUtc > ts.LastEntryUtc) ts.LastEntryUtc = r.DateUtc;
            }
            ts.ElementId = ++_elementCounter;
        }

        /// <summary>Pending scans older than the terminal's commit timeout no longer hold the ticket.</summary>
        public ScanRecord OpenPendingScan(int ticketId, DateTime nowUtc)
        {
            foreach (var s in Tickets[ticketId].Scans)
            {
                if (s.State != "pending") continue;
                var term = Data.Terminals.FirstOrDefault(t => t.No == s.Terminal);
                int timeout_s = term?.Config.ScanCommitTimeout_s ?? 30;
                if (s.DateUtc.AddSeconds(timeout_s) < nowUtc)
                {
                    s.State = "timedout";
                }
                else
                {
                    return s;
                }
            }
            return null;
        }

        public EventData EventOf(TicketData t) => Data.Events.FirstOrDefault(e => e.Id == t.EventId);

        public static bool EventIsActive(EventData ev, DateTime nowUtc)
        {
            if (ev.ActiveFromUtc.HasValue && ev.ActiveUntilUtc.HasValue)
            {
                return ev.ActiveFromUtc.Value <= nowUtc && ev.ActiveUntilUtc.Value >= nowUtc;
            }
            return ev.Active;
        }

        /// <summary>Outcome of the scan rules for one ticket.</summary>
        public sealed class Verdict
        {
            public TransDef.eScanResult Result;
            public DateTime From;
            public DateTime Until;
        }

        /// <summary>
        /// The scan rules, first failing rule wins: cancelled, event inactive, event filter,
        /// pending commit, double scan (not for the terminal's counting barcode), already inside,
        /// not in the source area, entries used up, expired after first entry, outside the
        /// validity window.
        /// </summary>
        public Verdict Evaluate(TicketData t, AreaChangeData ac, int sourceAreaId, int targetAreaId, int terminalNo, string eventFilter, DateTime nowUtc)
        {
            var v = new Verdict { Result = TransDef.eScanResult.OK };
            var ts = Tickets[t.Id];
            var ev = EventOf(t);
            var term = Data.Terminals.FirstOrDefault(x => x.No == terminalNo);
            bool intoArea2 = targetAreaId == ac.TargetAreaId;
            // The terminal's counting barcode counts every +/- press, so no double scan for it.
            bool counting = term != null && !string.IsNullOrEmpty(term.Config.CountingBarcode) && term.Config.CountingBarcode == t.Barcode;
            if (t.Cancelled)
            {
                v.Result = TransDef.eScanResult.NOKCancelled;
            }
            else if (ev == null || !EventIsActive(ev, nowUtc))
            {
                v.Result = TransDef.eScanResult.NOKEventNotActivated;
                if (ev != null && ev.ActiveFromUtc.HasValue && ev.ActiveUntilUtc.HasValue)
                {
                    v.From = ev.ActiveFromUtc.Value;
                    v.Until = ev.ActiveUntilUtc.Value;
                }
            }
            else if (!string.IsNullOrEmpty(eventFilter) && eventFilter != ev.Uuid)
            {
                v.Result = TransDef.eScanResult.NOKEventUUIDMismatch;
            }
            else if (OpenPendingScan(t.Id, nowUtc) != null)
            {
                v.Result = TransDef.eScanResult.NOKCommitmentPending;
            }
            else if (!counting && LastOKScanBy(ts, terminalNo, nowUtc, term?.Config.DoubleScanTrapTime_s ?? 0) is ScanRecord last)
            {
                v.Result = TransDef.eScanResult.NOKDoubleScan;
                v.From = last.DateUtc;
            }
            else if (ts.CurAreaId == targetAreaId && !(intoArea2 && t.MultipleEntries))
            {
                v.Result = TransDef.eScanResult.NOKAlreadyInTargetArea;
                v.From = ts.LastEntryUtc;
            }
            else if (ts.CurAreaId != 0 && ts.CurAreaId != sourceAreaId && ts.CurAreaId != targetAreaId)
            {
                v.Result = TransDef.eScanResult.NOKNotBeenInSourceArea;
            }
            else if (intoArea2 && t.MaxEntries > 0 && ts.Entries >= t.MaxEntries)
            {
                v.Result = TransDef.eScanResult.NOKTooManyTotalEntries;
            }
            else if (intoArea2 && t.ValidAfterFirstScan_min > 0 && ts.FirstEntryUtc != default
                     && (nowUtc - ts.FirstEntryUtc).TotalMinutes >= t.ValidAfterFirstScan_min)
            {
                v.Result = TransDef.eScanResult.NOKValidityExpired;
                v.Until = ts.FirstEntryUtc.AddMinutes(t.ValidAfterFirstScan_min);
            }
            else if ((t.ValidFromUtc.HasValue && t.ValidFromUtc.Value > nowUtc) || (t.ValidUntilUtc.HasValue && t.ValidUntilUtc.Value < nowUtc))
            {
                v.Result = TransDef.eScanResult.NOKRuleIntervalMissmatch;
                v.From = t.ValidFromUtc ?? default;
                v.Until = t.ValidUntilUtc ?? default;
            }
            return v;
        }

        private static ScanRecord LastOKScanBy(TicketState ts, int terminalNo, DateTime nowUtc, int trapTime_s)
        {
            if (trapTime_s <= 0) return null;
            foreach (var s in ts.Scans)
            {
                if (s.Terminal == terminalNo && s.State != "cancelled" && s.State != "timedout"
                    && TransDef.scanIsOK((TransDef.eScanResult)s.Result) && s.DateUtc.AddSeconds(trapTime_s) > nowUtc)
                {
                    return s;
                }
            }
            return null;
        }
    }
}
