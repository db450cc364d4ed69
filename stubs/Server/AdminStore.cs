// Stand-in for the access server's administration data: the items an admin client lists, saves
// and deletes through the admin transactions (001's TransDef *TX/*RX types, sent as "fat"
// payloads). One store of items per kind and domain, keyed by item id, seeded from the data
// file's "admin" section and changed in memory only. The wire types are read by their fields:
// the request's DBItem field is the item, an int field named …DomainID the target domain (0 = the
// caller's own), the other int …ID field the id to delete.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Text.Json;
using lantavel.selnozo.access.TransObjects;
using static lantavel.selnozo.access.TransObjects.TransDef;
using Err = lantavel.selnozo.access.TransObjects.EVACException.eErrorCode;

namespace AccessServerStub
{
    public sealed class AdminStore
    {
        /// <summary>One kind of item with its list, insert/update and delete transactions.</summary>
        private sealed class Kind
        {
            public string Name;
            public Type Item;
            /// <summary>Domains and ticket systems are not kept per domain.</summary>
            public bool Global;
            public eTransType List, InsUpd, Delete;
            public Type ListRX, InsUpdRX, DeleteRX;
            public Err NotFound;
            /// <summary>The list reply holds one item per domain instead of a list (the feedback rule set).</summary>
            public bool Single => !PublicFields(ListRX).Any(f => IsItemList(f.FieldType));
        }

        private static Kind K(Type item, Err notFound, eTransType list, Type listRX, eTransType insUpd = 0, Type insUpdRX = null,
                              eTransType delete = 0, Type deleteRX = null, string name = null, bool global = false)
            => new Kind { Name = name ?? item.Name, Item = item, Global = global, List = list, ListRX = listRX, InsUpd = insUpd, InsUpdRX = insUpdRX, Delete = delete, DeleteRX = deleteRX, NotFound = notFound };

        private static readonly Kind[] Kinds =
        {
            K(typeof(AreaChangeItem), Err.Areachange_not_found, eTransType.areaChangeList, typeof(ACListRX), eTransType.areaChangeInsUpd, typeof(ACInsUpdRX), eTransType.areaChangeDelete, typeof(ACDeleteRX)),
            K(typeof(AreaItem), Err.Area_not_found, eTransType.areaList, typeof(AreaListRX), eTransType.areaInsUpd, typeof(AreaInsUpdRX), eTransType.areaDelete, typeof(AreaDeleteRX)),
            K(typeof(AutoReportItem), Err.AutoReport_not_Found, eTransType.autoReportList, typeof(AutoReportListRX), eTransType.autoReportInsUpd, typeof(AutoReportInsUpdRX), eTransType.autoReportDelete, typeof(AutoReportDeleteRX)),
            K(typeof(AutoScanScheduleItem), Err.AutoScanSchedule_not_Found, eTransType.autoScanScheduleList, typeof(AutoScanScheduleListRX), eTransType.autoScanScheduleInsUpd, typeof(AutoScanScheduleInsUpdRX), eTransType.autoScanScheduleDelete, typeof(AutoScanScheduleDeleteRX)),
            K(typeof(CancellationReasonMappingItem), Err.CancellationReasonMapping_not_Found, eTransType.cancellationReasonMappingList, typeof(CancellationReasonMappingListRX), eTransType.cancellationReasonMappingInsUpd, typeof(CancellationReasonMappingInsUpdRX), eTransType.cancellationReasonMappingDelete, typeof(CancellationReasonMappingDeleteRX)),
            K(typeof(DomainItem), Err.Internal_error, eTransType.domainList, typeof(DomainListRX), eTransType.domainInsUpd, typeof(DomainInsUpdRX), eTransType.domainDelete, typeof(DomainDeleteRX), global: true),
            K(typeof(EventItem), Err.Event_not_found, eTransType.eventList, typeof(EventListRX), eTransType.eventInsUpd, typeof(EventInsUpdRX), eTransType.eventDelete, typeof(EventDelRX)),
            K(typeof(LocalEventItem), Err.Local_event_not_found, eTransType.localEventList, typeof(LocalEventListRX), eTransType.localEventInsUpd, typeof(LocalEventInsUpdRX), eTransType.localEventDelete, typeof(LocalEventDeleteRX)),
            K(typeof(MediaItem), Err.Media_not_found, eTransType.MediaList, typeof(MediaListRX), eTransType.MediaInsUpd, typeof(MediaInsUpdRX), eTransType.MediaDelete, typeof(MediaDeleteRX)),
            K(typeof(RuleSetItem), Err.No_ruleset_defined, eTransType.ruleSetList, typeof(RuleSetListRX), eTransType.ruleSetInsUpd, typeof(RuleSetInsUpdRX), eTransType.ruleSetDelete, typeof(RuleSetDeleteRX)),
            K(typeof(FeedbackRuleSet), Err.Internal_error, eTransType.FeedbackRuleList, typeof(FeedbackRuleListRX), eTransType.FeedbackRuleInsUpd, typeof(FeedbackRuleInsUpdRX)),
            K(typeof(ScanExceptionItem), Err.ScanException_not_found, eTransType.scanExceptionList, typeof(ScanExceptionListRX), eTransType.scanExceptionInsUpd, typeof(ScanExceptionInsUpdRX), eTransType.scanExceptionDelete, typeof(ScanExceptionDeleteRX)),
            K(typeof(TerminalConfigItem), Err.TerminalConfig_not_Found, eTransType.TerminalConfigList, typeof(TerminalConfigListRX), eTransType.TerminalConfigInsUpd, typeof(TerminalConfigInsUpdRX), eTransType.TerminalConfigDelete, typeof(TerminalConfigDeleteRX)),
            K(typeof(TerminalItem), Err.Terminal_not_existant, eTransType.terminalList, typeof(TerminalListRX), eTransType.terminalInsUpd, typeof(TerminalInsUpdRX), eTransType.terminalDelete, typeof(TerminalDeleteRX)),
            K(typeof(TSItem), Err.Ticketsystem_not_found, eTransType.TSList, typeof(TSListRX), eTransType.TSInsUpd, typeof(TSInsUpdRX), eTransType.TSDelete, typeof(TSDeleteRX), global: true),
            K(typeof(DomainTSLinkItem), Err.DomainTicketsystemLink_not_found, eTransType.domainTSLinkList, typeof(DTSLinkListRX), eTransType.domainTSLinkInsUpd, typeof(DTSLinkInsUpdRX), eTransType.domainTSLinkDelete, typeof(DTSLinkDeleteRX)),
            K(typeof(UserItem), Err.User_not_found, eTransType.userList, typeof(UserListRX), eTransType.userInsUpd, typeof(UserInsUpdRX), eTransType.userDelete, typeof(UserDelRX)),
            K(typeof(UserRoleItem), Err.UserRole_not_found, eTransType.UserRoleList, typeof(userRoleListRX), eTransType.UserRoleInsUpd, typeof(userRoleInsUpdRX), eTransType.UserRoleDelete, typeof(userRoleDelRX)),
            K(typeof(VenueItem), Err.Internal_error, eTransType.venueList, typeof(VenueListRX)),
        };

        /// <summary>Rights bit an admin transaction needs (TransDef.eUserRights.admin).</summary>
        private const int AdminRight = (int)eUserRights.admin;

        private readonly int _ownDomain;
        /// <summary>(kind, domain) -> items by id.</summary>
        private readonly Dictionary<(Kind, int), SortedDictionary<int, DBItem>> _items = new Dictionary<(Kind, int), SortedDictionary<int, DBItem>>();

        /// <param name="seed">Domain id -> kind name -> items as JSON objects of the kind's item type.</param>
        public AdminStore(Dictionary<int, Dictionary<string, JsonElement[]>> seed, int ownDomain)
        {
            _ownDomain = ownDomain;
            if (seed == null) return;
            foreach (var domain in seed)
            {
                foreach (var list in domain.Value)
                {
                    var kind = Kinds.FirstOrDefault(k => k.Name == list.Key) ?? throw new ArgumentException("Unknown admin item kind " + list.Key);
                    foreach (var json in list.Value)
                    {
                        var item = (DBItem)json.Deserialize(kind.Item, ServerData.JsonOptions);
                        Put(kind, kind.Global ? 0 : domain.Key, item);
                    }
                }
            }
        }

        /// <summary>Answers an admin transaction; False if the type is none of them.</summary>
        public bool Handle(Transaction req, Transaction reply, int callerRights)
        {
            var tType = req.Header.transactionType;
            var kind = Kinds.FirstOrDefault(k => k.List == tType || (k.InsUpd != 0 && k.InsUpd == tType) || (k.Delete != 0 && k.Delete == tType));
            if (kind == null) return false;
            if ((callerRights & AdminRight) == 0)
                throw new EVACException(Err.Insufficient_user_rights);
            object tx = req.PayloadList.FirstOrDefault(p => p.tType == tType).obj
                        ?? throw new EVACException(Err.Cannot_parse_transaction_parameter);
            if (tType == kind.List) reply.addPayLoad(tType, List(kind, tx));
            else if (tType == kind.InsUpd) reply.addPayLoad(tType, InsUpd(kind, tx));
            else reply.addPayLoad(tType, Delete(kind, tx));
            return true;
        }

        private object List(Kind kind, object tx)
        {
            var items = Items(kind, Domain(kind, tx)).Values;
            object rx = Activator.CreateInstance(kind.ListRX);
            var field = PublicFields(kind.ListRX).First(f => typeof(DBItem).IsAssignableFrom(f.FieldType) || IsItemList(f.FieldType));
            if (IsItemList(field.FieldType))
            {
                var list = (System.Collections.IList)Activator.CreateInstance(field.FieldType);
                foreach (var item in items) list.Add(item);
                field.SetValue(rx, list);
            }
            else if (items.Count > 0)
            {
                field.SetValue(rx, items.First());
            }
            return rx;
        }

        /// <summary>A new item (id 0) gets the next free id of its kind; a changed one must exist.</summary>
        private object InsUpd(Kind kind, object tx)
        {
            var field = PublicFields(tx.GetType()).FirstOrDefault(f => typeof(DBItem).IsAssignableFrom(f.FieldType));
            var item = field?.GetValue(tx) as DBItem ?? throw new EVACException(Err.Cannot_parse_transaction_parameter);
            int domain = Domain(kind, tx);
            if (!kind.Global && item is DBDomainItem di)
            {
                if (DomainField(tx) == null && di.OVDomainID != 0) domain = di.OVDomainID;
                di.OVDomainID = domain;
            }
            var items = Items(kind, domain);
            if (item.Id == 0)
            {
                item.Id = _items.Where(e => e.Key.Item1 == kind).SelectMany(e => e.Value.Keys).DefaultIfEmpty(0).Max() + 1;
            }
            else if (!items.ContainsKey(item.Id) && !kind.Single)
            {
                throw new EVACException(kind.NotFound);
            }
            if (kind.Single) items.Clear();
            items[item.Id] = item;
            return Activator.CreateInstance(kind.InsUpdRX);
        }

        private object Delete(Kind kind, object tx)
        {
            var idField = PublicFields(tx.GetType()).FirstOrDefault(f => f.FieldType == typeof(int) && f.Name.EndsWith("ID", StringComparison.OrdinalIgnoreCase)
                                                                     && (kind.Global || f.Name.IndexOf("domainid", StringComparison.OrdinalIgnoreCase) < 0))
                          ?? throw new EVACException(Err.Cannot_parse_transaction_parameter);
            int id = (int)idField.GetValue(tx);
            if (!Items(kind, Domain(kind, tx)).Remove(id))
                throw new EVACException(kind.NotFound);
            return Activator.CreateInstance(kind.DeleteRX);
        }

        private int Domain(Kind kind, object tx)
        {
            if (kind.Global) return 0;
            var f = DomainField(tx);
            int d = f == null ? 0 : (int)f.GetValue(tx);
            return d == 0 ? _ownDomain : d;
        }

        private static FieldInfo DomainField(object tx)
            => PublicFields(tx.GetType()).FirstOrDefault(f => f.FieldType == typeof(int) && f.Name.EndsWith("DomainID", StringComparison.OrdinalIgnoreCase));

        private SortedDictionary<int, DBItem> Items(Kind kind, int domain)
        {
            if (!_items.TryGetValue((kind, domain), out var items))
            {
                items = new SortedDictionary<int, DBItem>();
                _items[(kind, domain)] = items;
            }
            return items;
        }

        private void Put(Kind kind, int domain, DBItem item)
        {
            if (!kind.Global && item is DBDomainItem di) di.OVDomainID = domain;
            Items(kind, domain)[item.Id] = item;
        }

        private static FieldInfo[] PublicFields(Type t) => t.GetFields(BindingFlags.Public | BindingFlags.Instance);

        private static bool IsItemList(Type t)
            => t.IsGenericType && t.GetGenericTypeDefinition() == typeof(List<>) && typeof(DBItem).IsAssignableFrom(t.GetGenericArguments()[0]);
    }
}
