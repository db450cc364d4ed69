// Stand-in for the access server's transaction processing: answers each client transaction
// (001's Transaction/TransDef wire types) from the data file and the live state.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using lantavel.selnozo.access.TransObjects;
using HC = lantavel.selnozo.access.TransObjects.HealthCheck;
using static lantavel.selnozo.access.TransObjects.TransDef;

namespace AccessServerStub
{
    public sealed class TransactionHandler
    {
        private readonly ServerState _s;
        private readonly Func<string, bool> _packageExists;
        /// <summary>The server's identity key, made at start; clients encrypt the green pass data they commit with its public part.</summary>
        private readonly RSA _identity = RSA.Create(2048);

        public TransactionHandler(ServerState state, Func<string, bool> packageExists)
        {
            _s = state;
            _packageExists = packageExists;
        }

        private sealed class Caller
        {
            public UserData User;
            public TerminalData Terminal;
            public TransactionHeader Header;
        }

        /// <summary>Builds the reply for one request. Business errors go back as an err payload.</summary>
        public Transaction Handle(Transaction req)
        {
            var reply = new Transaction(req.Header.DeepCopy());
            reply.Header.direction = eDirection.RX;
            reply.Header.passWord = "";
            reply.Header.ParentNodeSupportsBinaryTransactions = true;
            reply.Header.ServerNodeName = _s.Data.Domain.ServerNodeName;
            try
            {
                lock (_s.Lock)
                {
                    var c = Authenticate(req.Header);
                    bool known = CheckSession(c, req);
                    Dispatch(req, reply, c);
                    // Every answer tells a client with a lower version that an update is there (the app's reminder).
                    if (UpdateOffered(req.Header.ClientVersion)) reply.addPayLoad(eTransType.UpdateAvailable, new UpdateAvailableRX());
                    if (!known)
                    {
                        // The server does not know this device's logon (e.g. after a restart).
                        reply.addPayLoad(eTransType.reLogin, new ReLoginRX { RepeatTransaction = false });
                    }
                }
            }
            catch (EVACException ex)
            {
                reply.PayloadList.Clear();
                reply.addPayLoad(eTransType.err, ex.toErrorRX());
            }
            return reply;
        }

        private Caller Authenticate(TransactionHeader h)
        {
            var user = _s.Data.Users.FirstOrDefault(u => string.Equals(u.Name, h.userName, StringComparison.OrdinalIgnoreCase));
            string password;
            try
            {
                password = Util.dP(h.passWord);
            }
            catch (Exception)
            {
                password = null;
            }
            if (user == null || password == null || user.Password != password)
                throw new EVACException(EVACException.eErrorCode.Username_or_password_incorrect);
            if (user.Blocked)
                throw new EVACException(EVACException.eErrorCode.User_blocked);
            var term = _s.Data.Terminals.FirstOrDefault(t => t.No == h.terminalNr);
            if (term == null)
                throw new EVACException(EVACException.eErrorCode.Terminal_not_existant);
            if (user.Terminals.Count > 0 && !user.Terminals.Contains(term.No))
                throw new EVACException(EVACException.eErrorCode.Insufficient_terminal_rights);
            if (term.Locked)
                throw new EVACException(EVACException.eErrorCode.Terminal_Locked);
            return new Caller { User = user, Terminal = term, Header = h };
        }

        /// <summary>
        /// A logon takes the terminal (a soft logon only while no other device holds it). Other
        /// transactions must come from the device holding it; returns False if nobody holds it.
        /// </summary>
        private bool CheckSession(Caller c, Transaction req)
        {
            long key = c.Header.ClientKey;
            bool held = _s.Sessions.TryGetValue(c.Terminal.No, out long holder);
            if (c.Header.transactionType == eTransType.login)
            {
                var tx = req.findFirstPayloadType<loginTX>();
                if (held && holder != key && tx.SoftLogon != 0)
                    throw new EVACException(EVACException.eErrorCode.Terminal_In_Use_Send_Hard_Logon);
                if (c.User.PasswordExpired)
                    throw new EVACException(EVACException.eErrorCode.Password_Expired);
                _s.Sessions[c.Terminal.No] = key;
                return true;
            }
            if (held && holder != key)
                throw new EVACException(EVACException.eErrorCode.Terminal_In_Use_Please_Relogon);
            return held;
        }

        private void Dispatch(Transaction req, Transaction reply, Caller c)
        {
            foreach (var d in req.getAll<ScanDurationTX>())
            {
                var rec = _s.FindScan(d.ServerScanID);
                if (rec != null) rec.ScanDuration_ms = d.ScanDuration_ms;
            }
            switch (req.Header.transactionType)
            {
                case eTransType.login: Login(req, reply, c); break;
                case eTransType.comTest:
                    reply.addPayLoad(eTransType.comTest, new ComTestRX { ServerTimeUTC = DateTime.UtcNow });
                    break;
                case eTransType.GreenPassPublicKey: GreenPassKeys(req, reply); break;
                case eTransType.fileUpdate: break; // nothing to push
                case eTransType.clientSync_UL: SyncUpload(req, reply, c); break;
                case eTransType.clientSync_DL: SyncDownload(req, reply, c); break;
                case eTransType.scan: Scan(req, reply, c); break;
                case eTransType.ticketInfo: TicketInfo(req, reply, c); break;
                case eTransType.commitScan: CommitScan(req, reply); break;
                case eTransType.cancelScan: CancelScan(req, reply); break;
                case eTransType.sharedMediumScan: SharedMediumCommit(req, reply, c); break;
                case eTransType.changePassword: ChangePassword(req, reply, c); break;
                default:
                    if (!_s.Admin.Handle(req, reply, c.User.Rights))
                        throw new EVACException(EVACException.eErrorCode.Unknown_transactionType);
                    break;
            }
        }

        #region logon

        private void Login(Transaction req, Transaction reply, Caller c)
        {
            var d = _s.Data.Domain;
            var cfg = c.Terminal.Config;
            var acs = TerminalAreaChanges(c.Terminal);
            var def = acs.FirstOrDefault(a => a.Id == c.Terminal.DefaultAreaChange) ?? acs.FirstOrDefault() ?? new AreaChangeData();
            var now = DateTime.UtcNow;

            var rx = new LoginRX();
            rx.userID = c.User.Id;
            rx.domainID = d.Id;
            rx.TerminalID = c.Terminal.Id;
            rx.userRechte = c.User.Rights;
            rx.area1ID = def.SourceAreaId;
            rx.area2ID = def.TargetAreaId;
            rx.TargetAreaID = def.EntryAreaId;
            rx.area1Name_122 = SerDes.serStr(AreaName(def.SourceAreaId), 40);
            rx.area2Name_122 = SerDes.serStr(AreaName(def.TargetAreaId), 40);
            rx.serverTimeUTC = now;
            rx.ServerUTCOffset = new LoginRX.ServerTimeUTCOffset((short)TimeZoneInfo.Local.GetUtcOffset(now).TotalMinutes);
            rx.domainName = SerDes.serStr(d.Name, 100);
            rx.SystemGUID = Guid.Parse(d.SystemGuid).ToByteArray();
            rx.WelcomeMessage = SerDes.serStr(d.WelcomeMessage, 18);
            rx.Language = (eLanguage)cfg.Language;
            rx.EntrsStatsVisibility = (eEntryStatsVisibility)cfg.EntryStatsVisibility;
            rx.MaxActiveEvents = d.MaxActiveEvents;
            var next = _s.Data.Events.Where(e => e.DateUtc > now).OrderBy(e => e.DateUtc).FirstOrDefault();
            if (next != null) rx.NextEventStartsAtUTC = next.DateUtc;
            bool update = UpdateOffered(c.Header.ClientVersion);
            rx.ClientUpdateURL = update ? _s.Data.ClientUpdate.File.Replace('\\', '/') : "";
            rx.PersonalizationBarcodeEncryptionKey = d.PersonalizationKey;
            rx.PersonalizationBarcodeEncryptionKeyID = d.PersonalizationKeyId;
            rx.ServerIdentifierPublicKey = Convert.ToBase64String(_identity.ExportSubjectPublicKeyInfo());
            reply.addPayLoad(eTransType.login, rx);

            var tc = new TerminalConfigRX();
            tc.Language = (eLanguage)cfg.Language;
            tc.SyncInterval_s = cfg.SyncInterval_s;
            tc.Syncmode = (ClientSession.eSyncMode)cfg.SyncMode;
            tc.AreaSwitchable = cfg.AreaSwitchable ? -1 : 0;
            tc.AcousticResponse = cfg.AcousticResponse ? -1 : 0;
            tc.DoubleScanTrapTime_s = cfg.DoubleScanTrapTime_s;
            tc.ConnectionCheckerTimeout_s = cfg.ConnectionCheckerTimeout_s;
            tc.EventUUID = SerDes.serStr(cfg.EventUUID, 50);
            tc.FlickerDuration_ms = cfg.FlickerDuration_ms;
            tc.EntryStatsVisibility = (eEntryStatsVisibility)cfg.EntryStatsVisibility;
            tc.ScanMode = (eScanMode)cfg.ScanMode;
            tc.DoubleScanWarningTimeout_s = cfg.DoubleScanWarningTimeout_s;
            tc.Name = SerDes.serStr(c.Terminal.Name, 100);
            tc.DomainDefault = d.Id;
            tc.InfoModeAllowance = (eInfoModeAllowance)cfg.InfoModeAllowance;
            tc.WaitForCommit = cfg.WaitForCommit ? -1 : 0;
            tc.ResultFadeout_s = cfg.ResultFadeout_s;
            tc.ScanCommitTimeout_s = cfg.ScanCommitTimeout_s;
            tc.SettingPIN = cfg.SettingPIN;
            tc.Flags = (eTerminalConfigFlags)cfg.Flags;
            tc.CountingBarcode = cfg.CountingBarcode;
            tc.ScanEngine = cfg.ScanEngine;
            tc.DomainGreenPassSettings = d.GreenPassSettings;
            tc.DomainGreenPassDetails = d.GreenPassDetails?.ToDetails();
            reply.addPayLoad(eTransType.terminalConfig, tc);

            foreach (var sym in _s.Data.Symbologies)
            {
                reply.addPayLoad(eTransType.symbologySetting, new SymbologySettingRX { Symbology = (eSymbology)sym.Symbology, minLength = sym.MinLength, maxLength = sym.MaxLength });
            }
            foreach (var ac in acs)
            {
                var acrx = new AreachangeRX();
                acrx.AreaChangeID = ac.Id;
                acrx.Area1ID = ac.SourceAreaId;
                acrx.Area2ID = ac.TargetAreaId;
                acrx.Area1DisplayName = SerDes.serStr(AreaName(ac.SourceAreaId), 40);
                acrx.Area2DisplayName = SerDes.serStr(AreaName(ac.TargetAreaId), 40);
                acrx.DomainID = d.Id;
                acrx.TargetAreaID = ac.EntryAreaId;
                acrx.IsDefaultAreaChange = ac.Id == def.Id ? -1 : 0;
                acrx.SwitchDirection = ac.Switchable ? -1 : 0;
                reply.addPayLoad(eTransType.areaChange, acrx);
            }
            foreach (var area in _s.Data.Areas)
            {
                var arx = new DomainAreaRX();
                arx.AreaID = area.Id;
                arx.AreaDisplayName = area.Name;
                arx.TotalCapacity = area.Capacity;
                arx.CurrentlyIn = _s.Tickets.Values.Count(t => t.CurAreaId == area.Id);
                reply.addPayLoad(eTransType.domainAreaListElement, arx);
            }
        }

        private bool UpdateOffered(int clientVersion)
        {
            var u = _s.Data.ClientUpdate;
            return u != null && !string.IsNullOrEmpty(u.File) && clientVersion < u.Version && _packageExists(u.File);
        }

        /// <summary>Only keys newer than the highest id the client holds; the client asks until none come back.</summary>
        private void GreenPassKeys(Transaction req, Transaction reply)
        {
            var tx = req.findFirstPayloadType<GreenPassPublicKeyTX>();
            string keyId = tx.KeyID;
            var keys = _s.Data.GreenPassKeys
                .Where(k => k.Id > tx.LastInternalGreenPassID)
                .Where(k => (int)tx.Issuer == 0 || k.Issuer == (int)tx.Issuer)
                .Where(k => string.IsNullOrEmpty(keyId) || k.KeyId == keyId)
                .OrderBy(k => k.Id)
                .Take(_s.Data.KeyPageSize);
            foreach (var k in keys)
            {
                var rx = new GreenPassPublicKeyRX();
                rx.GreenPassPublicKeyID = k.Id;
                rx.InternalGreenPassID = k.Id;
                rx.Issuer = (HC.eGreenPassIssuer)k.Issuer;
                rx.KeyID = k.KeyId;
                rx.RestrictedToTypeOfProof = (HC.eGreenPassTypeOfProof)k.TypeOfProof;
                rx.SymKey = FromB64(k.SymKey);
                rx.RSAPublicKey = k.RsaPublicKey;
                rx.ECDSA_X = FromB64(k.EcdsaX);
                rx.ECDSA_Y = FromB64(k.EcdsaY);
                rx.ECCurve = k.Curve;
                rx.County_ISO2 = k.Country;
                reply.addPayLoad(eTransType.GreenPassPublicKey, rx);
            }
        }

        private void ChangePassword(Transaction req, Transaction reply, Caller c)
        {
            var tx = req.findFirstPayloadType<changePasswordTX>();
            string newPw = Util.dP(SerDes.deSerStr(tx.newPW_122));
            if (newPw == c.User.Password)
                throw new EVACException(EVACException.eErrorCode.New_password_must_differ_from_old_password);
            _s.Apply(new ScanRecord { Kind = "password", User = c.User.Name, Password = newPw, DateUtc = DateTime.UtcNow });
            reply.addPayLoad(eTransType.changePassword, new changePasswordRX());
        }

        #endregion

        #region synchronization

        private void SyncUpload(Transaction req, Transaction reply, Caller c)
        {
            int maxId = 0;
            foreach (var s in req.getAll<ClientSyncULScanTX>())
            {
                int terminal = s.TerminalNo != 0 ? s.TerminalNo : c.Terminal.No;
                var date = DateTime.SpecifyKind(s.ScanDateUTC, DateTimeKind.Utc);
                maxId = Math.Max(maxId, s.localScanID);
                // A batch sent again after a lost reply is taken once.
                if (_s.Scans.Any(r => r.Source == "upload" && r.Terminal == terminal && r.LocalScanId == s.localScanID && r.DateUtc == date)) continue;
                _s.Apply(new ScanRecord
                {
                    DateUtc = date,
                    Terminal = terminal,
                    User = c.User.Name,
                    TicketId = s.ServerTicketID,
                    Barcode = SerDes.deSerStr(s.Barcode_142),
                    AreaChangeId = s.AreaChangeID,
                    SourceAreaId = s.sourceAreaID,
                    TargetAreaId = s.targetAreaID,
                    Result = (int)s.result,
                    Source = "upload",
                    State = "done",
                    LocalScanId = s.localScanID,
                    ScanDuration_ms = s.ScanDuration_ms
                });
            }
            reply.addPayLoad(eTransType.clientSync_UL, new ClientSyncULRX { uploadSucceededUntilLocalScanID = maxId });
        }

        /// <summary>
        /// Events plus one page of ticket records with an element id above the one the client
        /// sent; the last page answers the client's own element id, which ends its loop.
        /// </summary>
        private void SyncDownload(Transaction req, Transaction reply, Caller c)
        {
            var tx = req.findFirstPayloadType<ClientSyncDLTX>();
            string filter = SerDes.deSerStr(tx.EventUUID);
            var events = _s.Data.Events.Where(e => string.IsNullOrEmpty(filter) || e.Uuid == filter).OrderBy(e => e.Id).ToList();
            var eventIds = new HashSet<int>(events.Select(e => e.Id));
            var acIds = c.Terminal.AreaChanges;
            var all = _s.Data.Tickets.Where(t => eventIds.Contains(t.EventId) && t.AreaChanges.Any(acIds.Contains))
                .OrderBy(t => _s.Tickets[t.Id].ElementId).ToList();
            var open = all.Where(t => _s.Tickets[t.Id].ElementId > tx.elementID).ToList();
            var page = open.Take(Math.Max(1, _s.Data.SyncPageSize)).ToList();

            var head = new ClientSyncDLRX();
            head.newElementID = page.Count > 0 ? page.Max(t => _s.Tickets[t.Id].ElementId) : tx.elementID;
            head.absoluteRecords = all.Count;
            head.syncronizedRecords = all.Count - open.Count + page.Count;
            head.FillPercentage = all.Count == 0 ? 1f : (float)head.syncronizedRecords / all.Count;
            head.Used164RXes = -1;
            head.EventListMD5 = SerDes.serStr(EventListHash(events), 26);
            var records = new List<ClientSyncDLTicketRX_164>();
            foreach (var t in page)
            {
                foreach (int acId in t.AreaChanges.Where(acIds.Contains))
                {
                    records.Add(TicketRecord(t, acId));
                }
            }
            head.RecordCount = records.Count;
            reply.addPayLoad(eTransType.clientSync_DL, head);
            foreach (var e in events)
            {
                reply.addPayLoad(eTransType.clientSyncEvent_DL, EventRecord(e));
            }
            foreach (var r in records)
            {
                reply.addPayLoad(eTransType.clientSyncElement_164_DL, r);
            }
        }

        private ClientSyncDLEventRX EventRecord(EventData e)
        {
            var rx = new ClientSyncDLEventRX(0);
            rx.ServerEventID = e.Id;
            rx.ActiveFlag = e.Active ? -1 : 0;
            rx.EventUUID = SerDes.serStr(e.Uuid, 50);
            rx.DomainID = _s.Data.Domain.Id;
            if (e.ActiveFromUtc.HasValue && e.ActiveUntilUtc.HasValue)
            {
                rx.ActiveFromUTC = e.ActiveFromUtc.Value;
                rx.ActiveUntilUTC = e.ActiveUntilUtc.Value;
            }
            rx.EventTitle = SerDes.serStr(e.Title, 202);
            rx.EventDateUTC = e.DateUtc;
            return rx;
        }

        private static string EventListHash(List<EventData> events)
        {
            var sb = new StringBuilder();
            foreach (var e in events)
            {
                sb.Append(e.Id).Append('|').Append(e.Uuid).Append('|').Append(e.Title).Append('|').Append(e.DateUtc.ToString("o"))
                  .Append('|').Append(e.Active).Append('|').Append(e.ActiveFromUtc?.ToString("o")).Append('|').Append(e.ActiveUntilUtc?.ToString("o")).Append('\n');
            }
            return Convert.ToBase64String(MD5.HashData(Encoding.UTF8.GetBytes(sb.ToString())));
        }

        private ClientSyncDLTicketRX_164 TicketRecord(TicketData t, int acId)
        {
            var ts = _s.Tickets[t.Id];
            var r = new ClientSyncDLTicketRX_164();
            r.ElementID = ts.ElementId;
            r.TicketID = t.Id;
            r.AreaChangeID = acId;
            r.EventID = t.EventId;
            r.Flags = TicketFlags(t);
            r.CurAreaID = ts.CurAreaId;
            r.barcode_142 = SerDes.serStr(t.Barcode, 100);
            r.Scantext = SerDes.serStr(t.ScanText, 50);
            r.PriceLevel = t.PriceLevel;
            r.TSSeatInfo = SerDes.serStr(t.SeatInfo, 20);
            r.TSEntryText = SerDes.serStr(t.EntryText, 20);
            r.TSAreaText = SerDes.serStr(t.AreaText, 20);
            r.TSRow = SerDes.serStr(t.Row, 4);
            r.TSSeat = SerDes.serStr(t.Seat, 4);
            r.MaxTotalScansArea2 = t.MaxEntries;
            r.EntriesInArea2 = ts.Entries;
            r.ValidAfterFirstScanArea2_min = t.ValidAfterFirstScan_min;
            r.AllowedFromArea2UTC = t.ValidFromUtc ?? default;
            r.AllowedUntilArea2UTC = t.ValidUntilUtc ?? default;
            r.FirstEntryArea2UTC = ts.FirstEntryUtc;
            r.LastEntryArea2UTC = ts.LastEntryUtc;
            r.LastEntryToArea2 = ts.LastEntryUtc;
            r.TicketUpdateDateUTC = DateTime.UtcNow;
            r.CustomerData = Customer(t);
            r.PersonalizationSettings = t.PersonalizationSettings;
            r.PersonalizationStatus = t.PersonalizationStatus;
            r.GreenPassSettings = t.GreenPassSettings;
            r.GreenPassStatus = t.GreenPassStatus;
            r.GreenPassDetails = GreenPassDetails(t);
            return r;
        }

        private eTicketFlags TicketFlags(TicketData t)
        {
            var f = eTicketFlags.None;
            if (t.Cancelled) f |= eTicketFlags.Cancelled;
            if (t.MultipleEntries) f |= eTicketFlags.RuleAllowsMultipleEntriesToArea2;
            if (t.DemandConfirmation) f |= eTicketFlags.DemandConfirmation;
            if (_s.Data.Tickets.Count(x => x.Barcode == t.Barcode) > 1) f |= eTicketFlags.SharedMediumFlag;
            return f;
        }

        #endregion

        #region scanning

        private void Scan(Transaction req, Transaction reply, Caller c)
        {
            var tx = req.findFirstPayloadType<ScanTX>();
            var now = DateTime.UtcNow;
            string bc = SerDes.deSerStr(tx.Barcode_142);
            string filter = SerDes.deSerStr(tx.EventUUID);
            var ac = FindAreaChange(c.Terminal, tx.sourceAreaID, tx.targetAreaID);
            var matches = _s.Data.Tickets.Where(t => t.Barcode == bc).ToList();
            var tickets = ac == null ? new List<TicketData>() : matches.Where(t => t.AreaChanges.Contains(ac.Id)).ToList();

            if (tickets.Count == 0)
            {
                var result = matches.Count > 0 ? eScanResult.NOKWrongAreachange : eScanResult.NOKBarcodeNotFound;
                var rec = Record(c, tx, ac, matches.FirstOrDefault(), (int)result, "done", "online", now);
                reply.addPayLoad(eTransType.scan, MakeScanRX(matches.FirstOrDefault(), new ServerState.Verdict { Result = result }, rec.ScanId, false, 0));
                return;
            }
            if (tickets.Count > 1)
            {
                // Shared medium: the client picks the persons and commits them with sharedMediumScan.
                var elements = new List<SharedMediumElementRX>();
                foreach (var t in tickets)
                {
                    var v = _s.Evaluate(t, ac, tx.sourceAreaID, tx.targetAreaID, c.Terminal.No, filter, now);
                    elements.Add(MakeSharedElement(t, v, tx, c));
                }
                var best = elements.Select(e => e.result).OrderByDescending(r => (int)r).First();
                var head = MakeScanRX(null, new ServerState.Verdict { Result = best }, 0, false, 0);
                head.scanFlags = eScanFlags.sharedMedium;
                head.scanText = SerDes.serStr(tickets.Count + " tickets", 50);
                reply.addPayLoad(eTransType.scan, head);
                foreach (var e in elements) reply.addPayLoad(eTransType.sharedMediumScanElement, e);
                return;
            }
            var ticket = tickets[0];
            var verdict = _s.Evaluate(ticket, ac, tx.sourceAreaID, tx.targetAreaID, c.Terminal.No, filter, now);
            bool ok = scanIsOK(verdict.Result);
            var checks = ok ? EntryChecks(ticket) : eScanFlags.none;
            bool pending = ok && ((tx.ScanAction & eScanAction.CommitmentNecessary) != 0 || checks != eScanFlags.none);
            var scan = Record(c, tx, ac, ticket, (int)verdict.Result, pending ? "pending" : "done", "online", now);
            var rx = MakeScanRX(ticket, verdict, scan.ScanId, pending, c.Terminal.Config.ScanCommitTimeout_s);
            rx.scanFlags |= checks;
            reply.addPayLoad(eTransType.scan, rx);
        }

        /// <summary>
        /// What an OK entry still needs on site, as the local store decides it offline: a
        /// confirmation, a personalization (unless done and not asked again), a green pass
        /// (unless passed and not to be confirmed).
        /// </summary>
        private static eScanFlags EntryChecks(TicketData t)
        {
            var f = eScanFlags.none;
            if (t.DemandConfirmation) f |= eScanFlags.DiscountConfirmationNeeded;
            var ps = t.PersonalizationSettings;
            var st = t.PersonalizationStatus;
            if ((ps & ePersonalizationSettings.PersonalizationChecksEnabled) != 0
                && ((st & ePersonalizationStatus.OnSitePersonalized) == 0 || (ps & ePersonalizationSettings.OnSitePersonalizationMandatoryWhenAlreadyPersonalized) != 0)
                && ((st & ePersonalizationStatus.PrePersonalized) == 0 || (ps & ePersonalizationSettings.OnSitePersonalizationMandatoryWhenPrePersonalized) != 0))
                f |= eScanFlags.PersonalizationNeeded;
            if ((t.GreenPassSettings & HC.eGreenPassSettings.GreenPass_Required) != 0
                && ((t.GreenPassStatus & HC.eGreenPassStatus.OnSiteGreenPassed) == 0 || (t.GreenPassSettings & HC.eGreenPassSettings.ConfirmScan) != 0))
                f |= eScanFlags.GreenPassNeeded;
            return f;
        }

        private HC.GreenPassDetails GreenPassDetails(TicketData t) => (t.GreenPassDetails ?? _s.Data.Domain.GreenPassDetails)?.ToDetails();

        private ScanRecord Record(Caller c, ScanTX tx, AreaChangeData ac, TicketData t, int result, string state, string source, DateTime now)
        {
            var rec = new ScanRecord
            {
                DateUtc = now,
                Terminal = c.Terminal.No,
                User = c.User.Name,
                TicketId = t?.Id ?? 0,
                Barcode = SerDes.deSerStr(tx.Barcode_142),
                AreaChangeId = ac?.Id ?? 0,
                SourceAreaId = tx.sourceAreaID,
                TargetAreaId = tx.targetAreaID,
                Result = result,
                State = state,
                Source = source
            };
            _s.Apply(rec);
            return rec;
        }

        private ScanRX MakeScanRX(TicketData t, ServerState.Verdict v, int scanId, bool pending, int commitTimeout_s)
        {
            var rx = new ScanRX();
            rx.result = v.Result;
            rx.scanText = SerDes.serStr(t?.ScanText ?? "", 50);
            rx.scanFlags = pending ? eScanFlags.commitmentNecessary : eScanFlags.none;
            rx.ServerScanID = scanId;
            rx.DTFromUTC_OrLocalTimeOfDay = v.From;
            rx.DTUntilUTC_OrLocalTime = v.Until;
            rx.ServerTimeout_ms = pending ? commitTimeout_s * 1000 : 0;
            if (t != null)
            {
                rx.TSSeatInfo = SerDes.serStr(t.SeatInfo, 20);
                rx.TSEntryText = SerDes.serStr(t.EntryText, 20);
                rx.TSAreaText = SerDes.serStr(t.AreaText, 20);
                rx.TSRow = SerDes.serStr(t.Row, 4);
                rx.TSSeat = SerDes.serStr(t.Seat, 4);
                rx.PL = t.PriceLevel;
                rx.EventID = t.EventId;
                rx.ServerTicketID = t.Id;
                rx.CustomerData = Customer(t);
                rx.PersonalizationSettings = t.PersonalizationSettings;
                rx.GreenPassSettings = t.GreenPassSettings;
                rx.GreenPassDetails = GreenPassDetails(t);
            }
            return rx;
        }

        private SharedMediumElementRX MakeSharedElement(TicketData t, ServerState.Verdict v, ScanTX tx, Caller c)
        {
            var e = new SharedMediumElementRX();
            e.TakeValuesFromRX(MakeScanRX(t, v, 0, false, 0));
            e.TakeValuesFromTX(tx);
            e.Tickettype = SerDes.serStr(t.TicketType, 50);
            e.UserID = c.User.Id;
            e.TerminalID = c.Terminal.Id;
            e.DomainID = _s.Data.Domain.Id;
            var last = _s.Tickets[t.Id].Scans.FirstOrDefault();
            e.LastScanDateUTC = last?.DateUtc ?? default;
            return e;
        }

        /// <summary>Takes the persons the client chose from a shared medium; every one must still be OK.</summary>
        private void SharedMediumCommit(Transaction req, Transaction reply, Caller c)
        {
            var now = DateTime.UtcNow;
            var chosen = new List<(TicketData, AreaChangeData, ScanTX)>();
            foreach (var el in req.getAll<SharedMediumElementTX>())
            {
                var tx = el.SharedMediumElementRX.GetScanTX();
                var t = _s.Data.Tickets.FirstOrDefault(x => x.Id == el.SharedMediumElementRX.ServerTicketID);
                var ac = FindAreaChange(c.Terminal, tx.sourceAreaID, tx.targetAreaID);
                if (t == null || ac == null || !t.AreaChanges.Contains(ac.Id))
                    throw new EVACException(EVACException.eErrorCode.SharedMediumScan_Result_differs);
                var v = _s.Evaluate(t, ac, tx.sourceAreaID, tx.targetAreaID, c.Terminal.No, SerDes.deSerStr(tx.EventUUID), now);
                if (!scanIsOK(v.Result))
                    throw new EVACException(EVACException.eErrorCode.SharedMediumScan_cannot_commit_NOK_scans);
                chosen.Add((t, ac, tx));
            }
            foreach (var (t, ac, tx) in chosen)
            {
                Record(c, tx, ac, t, (int)eScanResult.OK, "done", "shared", now);
            }
            reply.addPayLoad(eTransType.sharedMediumScan, new SharedMediumCommitRX { CommitedPersons = chosen.Count });
        }

        private void CommitScan(Transaction req, Transaction reply)
        {
            var tx = req.findFirstPayloadType<CommitScanTX>();
            var scan = _s.FindScan(tx.ScanID);
            if (scan == null || scan.State == "cancelled" || scan.State == "timedout" || (scan.State == "pending" && _s.OpenPendingScan(scan.TicketId, DateTime.UtcNow) != scan))
                throw new EVACException(EVACException.eErrorCode.Pending_Scan_not_Found);
            if (scan.State == "pending")
            {
                _s.Apply(new ScanRecord { Kind = "commit", ScanId = scan.ScanId, DateUtc = DateTime.UtcNow });
            }
            reply.addPayLoad(eTransType.commitScan, new CommitScanRX());
        }

        private void CancelScan(Transaction req, Transaction reply)
        {
            var tx = req.findFirstPayloadType<CancelScanTX>();
            var scan = _s.FindScan(tx.ScanID);
            if (scan == null || scan.State != "pending")
                throw new EVACException(EVACException.eErrorCode.Pending_Scan_not_Found);
            _s.Apply(new ScanRecord { Kind = "cancel", ScanId = scan.ScanId, Reason = (int)tx.CancelScanReason, DateUtc = DateTime.UtcNow });
            reply.addPayLoad(eTransType.cancelScan, new CancelScanRX());
        }

        /// <summary>What a scan would give, plus the ticket's last five scans; nothing is recorded.</summary>
        private void TicketInfo(Transaction req, Transaction reply, Caller c)
        {
            var tx = req.findFirstPayloadType<TicketInfoTX>().scanTX;
            var now = DateTime.UtcNow;
            string bc = SerDes.deSerStr(tx.Barcode_142);
            var ac = FindAreaChange(c.Terminal, tx.sourceAreaID, tx.targetAreaID);
            var tickets = _s.Data.Tickets.Where(t => t.Barcode == bc).ToList();
            var infos = new List<TicketInfoTicketRX>();
            foreach (var t in tickets)
            {
                var ts = _s.Tickets[t.Id];
                var ev = _s.EventOf(t);
                var v = ac != null && t.AreaChanges.Contains(ac.Id)
                    ? _s.Evaluate(t, ac, tx.sourceAreaID, tx.targetAreaID, c.Terminal.No, SerDes.deSerStr(tx.EventUUID), now)
                    : new ServerState.Verdict { Result = eScanResult.NOKWrongAreachange };
                var rx = new TicketInfoTicketRX();
                rx.TicketID = t.Id;
                rx.EventTitle = SerDes.serStr(ev?.Title ?? "", 202);
                if (ev != null) rx.EventDateUTC = ev.DateUtc;
                rx.Flags = TicketFlags(t);
                rx.CurAreaName = SerDes.serStr(AreaName(ts.CurAreaId), 40);
                rx.PriceLevel = t.PriceLevel;
                rx.Scantext = SerDes.serStr(t.ScanText, 50);
                rx.TSSeatInfo = SerDes.serStr(t.SeatInfo, 20);
                rx.TSEntryText = SerDes.serStr(t.EntryText, 20);
                rx.TSAreaText = SerDes.serStr(t.AreaText, 20);
                rx.TSRow = SerDes.serStr(t.Row, 4);
                rx.TSSeat = SerDes.serStr(t.Seat, 4);
                rx.ScanWouldResultIn = v.Result;
                var last = ts.Scans.Select(ScanInfo).ToList();
                if (last.Count > 0) rx.ScanInfo1 = last[0];
                if (last.Count > 1) rx.ScanInfo2 = last[1];
                if (last.Count > 2) rx.ScanInfo3 = last[2];
                if (last.Count > 3) rx.ScanInfo4 = last[3];
                if (last.Count > 4) rx.ScanInfo5 = last[4];
                rx.CustomerData = Customer(t);
                infos.Add(rx);
            }
            if (infos.Count == 0)
            {
                infos.Add(new TicketInfoTicketRX { ScanWouldResultIn = eScanResult.NOKBarcodeNotFound, IsUnknownBarcode = true });
            }
            reply.addPayLoad(eTransType.ticketInfo, new TicketInfoRX { ResultCount = infos.Count });
            foreach (var i in infos) reply.addPayLoad(eTransType.TicketInfoTicket, i);
        }

        private ScanInfoRX ScanInfo(ScanRecord s)
        {
            var i = new ScanInfoRX();
            i.TerminalNo = s.Terminal;
            i.WantedSourceAreaName = SerDes.serStr(AreaName(s.SourceAreaId), 40);
            i.WantedTargetAreaName = SerDes.serStr(AreaName(s.TargetAreaId), 40);
            i.ScanDateUTC = s.DateUtc;
            i.ScanResult = (eScanResult)s.Result;
            return i;
        }

        #endregion

        #region helpers

        private List<AreaChangeData> TerminalAreaChanges(TerminalData term)
        {
            return term.AreaChanges.Select(id => _s.Data.AreaChanges.FirstOrDefault(a => a.Id == id)).Where(a => a != null).ToList();
        }

        /// <summary>The terminal's area change for the scanned direction (reversed only where switchable).</summary>
        private AreaChangeData FindAreaChange(TerminalData term, int sourceAreaId, int targetAreaId)
        {
            var acs = TerminalAreaChanges(term);
            return acs.FirstOrDefault(a => a.SourceAreaId == sourceAreaId && a.TargetAreaId == targetAreaId)
                ?? acs.FirstOrDefault(a => a.Switchable && a.SourceAreaId == targetAreaId && a.TargetAreaId == sourceAreaId);
        }

        private string AreaName(int id) => _s.Data.Areas.FirstOrDefault(a => a.Id == id)?.Name ?? "";

        private static CustomerData Customer(TicketData t)
        {
            var cd = new CustomerData();
            cd.EncryptionVersion = 0;
            cd.FirstName = t.FirstName;
            cd.LastName = t.LastName;
            cd.Initials = Initials(t.FirstName) + Initials(t.LastName);
            return cd;
        }

        private static string Initials(string name) => string.IsNullOrEmpty(name) ? "" : name.Substring(0, 1).ToUpperInvariant() + ".";

        private static byte[] FromB64(string s) => string.IsNullOrEmpty(s) ? null : Convert.FromBase64String(s);

        #endregion
    }
}
