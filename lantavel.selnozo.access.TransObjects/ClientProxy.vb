' Every public method follows one pattern: build the request object for its operation, then hand
' it with the matching eTransType to the private generic Send. Send then reads the reply payload
' of the RX type named in the type argument. It wraps the request in a fresh Transaction, runs it
' over the connection of the session given to the constructor, then pulls the first payload of
' type TRX from that same Transaction. The only state is that session reference, so the connection
' is looked up anew on each call and calls share nothing else. Adding an operation means pairing
' the right eTransType with its TX and RX types; a mismatched RX type shows up as a
' deserialization error at run time, not at compile time.
Option Strict On

Imports lantavel.selnozo.access.TransObjects.TransDef

''' <summary>
''' Administration of a domain's data on the server. Each call sends the admin transaction of its
''' kind through the logged-on session's connection and returns what the reply holds. A server
''' error comes back as EVACException (thrown by the connection); a reply without the expected
''' payload as EVACException CL_deserialization_failed.
''' </summary>
''' <remarks>Save calls whose reply carries nothing return True; deletes do the same.</remarks>
<System.CLSCompliant(False)>
Public Class ClientProxy

    ''' <summary>
    ''' Only reference the proxy holds; Send reads its connection property each time, so a
    ''' connection swapped on the session is used by the next call.
    ''' </summary>
    Private _Session As ClientSession

    ''' <param name="key">The caller's key for this proxy. No admin wire type carries it.</param>
    Public Sub New(ByVal session As ClientSession, ByVal key As String)
        ' The session is not checked; a Nothing session fails with NullReferenceException on the
        ' first Send, not here.
        _Session = session
    End Sub

    ''' <summary>
    ''' Sends one transaction with the request payload tx and returns the first reply payload of
    ''' type TRX.
    ''' </summary>
    Private Function Send(Of TRX)(ByVal tType As eTransType, ByVal tx As Object) As TRX
        ' A new Transaction per call; the reply is read back from this same object after
        ' Communicate, so it must not be shared between calls.
        Dim TrO As New Transaction(tType, tx)
        ' Communicate stays outside the Try, so its own exceptions, including server errors, pass
        ' through unchanged instead of being turned into a deserialization failure.
        _Session.connection.Communicate(TrO)
        Try
            Return TrO.findFirstPayloadType(Of TRX)()
        Catch ex As ArgumentException
            Throw New EVACException(EVACException.eErrorCode.CL_deserialization_failed, ex)
        End Try
    End Function

#Region "Lists"
    Public Function getAreachangeList(ByVal domainID As Integer) As List(Of AreaChangeItem)
        ' The reply's list field is returned as received: Send's exceptions propagate unchanged,
        ' and a reply whose result is unset yields Nothing, not an empty list.
        Return Send(Of ACListRX)(eTransType.areaChangeList, New ACListTX With {.targetDomainID = domainID}).result
    End Function

    Public Function getAreaList(ByVal domainID As Integer) As List(Of AreaItem)
        ' Payload member names differ in case across types (targetDomainID here, TargetDomainID
        ' elsewhere); VB binds them case-insensitively, so the casing carries no meaning.
        Return Send(Of AreaListRX)(eTransType.areaList, New AreaListTX With {.targetDomainID = domainID}).result
    End Function

    Public Function getAutoReportList(ByVal domainID As Integer) As List(Of AutoReportItem)
        ' This reply names its list AutoReports instead of result; each RX type's field has to be
        ' looked up rather than assumed.
        Return Send(Of AutoReportListRX)(eTransType.autoReportList, New AutoReportListTX With {.TargetDomainID = domainID}).AutoReports
    End Function

    Public Function GetCancellationReasonMappingList(ByVal domainID As Integer) As List(Of CancellationReasonMappingItem)
        ' This request and the scan-exception list request name the domain DomainID instead of
        ' TargetDomainID, so the property to set differs per TX type.
        Return Send(Of CancellationReasonMappingListRX)(eTransType.cancellationReasonMappingList, New CancellationReasonMappingListTX With {.DomainID = domainID}).result
    End Function

    Public Function GetDomainList() As List(Of DomainItem)
        ' Domain and TS lists take no domain ID; the request object is sent as constructed, with
        ' no field set here.
        Return Send(Of DomainListRX)(eTransType.domainList, New DomainListTX).result
    End Function

    Public Function GetEventList(ByVal includeImportedTickets As Boolean, ByVal domainID As Integer, ByVal includeArchivedEvents As Boolean) As List(Of EventItem)
        ' domainID sits between the two flags in the parameter list, unlike the other list calls
        ' where it is the only or first argument.
        Return Send(Of EventListRX)(eTransType.eventList, New EventListTX With {.includeImportedTickets = includeImportedTickets, .TargetDomainID = domainID, .IncludeArchivedEvents = includeArchivedEvents}).result
    End Function

    Public Function GetLocalEventList(ByVal domainID As Integer) As List(Of EventItem)
        Return Send(Of LocalEventListRX)(eTransType.localEventList, New LocalEventListTX With {.TargetDomainID = domainID}).result
    End Function

    Public Function GetMediaList(ByVal domainID As Integer) As List(Of MediaItem)
        Return Send(Of MediaListRX)(eTransType.MediaList, New MediaListTX With {.targetDomainID = domainID}).result
    End Function

    Public Function GetRulesetList(ByVal domainID As Integer) As List(Of RuleSetItem)
        Return Send(Of RuleSetListRX)(eTransType.ruleSetList, New RuleSetListTX With {.targetDomainID = domainID}).result
    End Function

    Public Function GetFeedbackRuleList(ByVal domainID As Integer) As FeedbackRuleSet
        ' Returns one FeedbackRuleSet rather than a list; InsupdFeedbackRuleList sends the same
        ' type back.
        Return Send(Of FeedbackRuleListRX)(eTransType.FeedbackRuleList, New FeedbackRuleListTX With {.TargetDomainID = domainID}).result
    End Function

    Public Function GetScanExceptionList(ByVal domainID As Integer) As List(Of ScanExceptionItem)
        Return Send(Of ScanExceptionListRX)(eTransType.scanExceptionList, New ScanExceptionListTX With {.DomainID = domainID}).result
    End Function

    Public Function getTerminalConfigList(ByVal domainID As Integer) As List(Of TerminalConfigItem)
        ' The list field is TerminalConfigs here; like AutoReports, it does not follow the result
        ' naming.
        Return Send(Of TerminalConfigListRX)(eTransType.TerminalConfigList, New TerminalConfigListTX With {.TargetDomainID = domainID}).TerminalConfigs
    End Function

    Public Function getTerminalList(ByVal domainID As Integer) As List(Of TerminalItem)
        Return Send(Of TerminalListRX)(eTransType.terminalList, New TerminalListTX With {.TargetDomainID = domainID}).result
    End Function

    Public Function GetTSList() As List(Of TSItem)
        Return Send(Of TSListRX)(eTransType.TSList, New TSListTX).result
    End Function

    ''' <param name="supportsEncryption">False asks for the links with plain passwords (encryption version 0).</param>
    Public Function getTSLinkList(ByVal domainID As Integer, ByVal supportsEncryption As Boolean) As List(Of DomainTSLinkItem)
        ' True asks for SupportedEncryptionVersion 1; only versions 0 and 1 can be requested
        ' through this method.
        Return Send(Of DTSLinkListRX)(eTransType.domainTSLinkList, New DTSLinkListTX With {.targetDomainID = domainID, .SupportedEncryptionVersion = If(supportsEncryption, 1, 0)}).result
    End Function

    Public Function getUserList(ByVal domainID As Integer) As List(Of UserItem)
        Return Send(Of UserListRX)(eTransType.userList, New UserListTX With {.targetDomainID = domainID}).result
    End Function

    Public Function getuserRoleList(ByVal domainID As Integer) As List(Of UserRoleItem)
        Return Send(Of userRoleListRX)(eTransType.UserRoleList, New userRoleListTX With {.targetDomainID = domainID}).result
    End Function

    Public Function GetVenueList(ByVal domainID As Integer, ByVal reLoad As Boolean) As List(Of VenueItem)
        Return Send(Of VenueListRX)(eTransType.venueList, New VenueListTX With {.TargetDomainID = domainID, .reLoad = reLoad}).result
    End Function
#End Region

#Region "Insert / update"
    Public Function insupdAreaChange(ByVal item As AreaChangeItem) As Boolean
        ' The reply is fetched only so that Send checks it holds ACInsUpdRX. Its contents are
        ' dropped, and a reply lacking that payload raises instead of reaching the True below.
        Send(Of ACInsUpdRX)(eTransType.areaChangeInsUpd, New ACInsUpdTX With {.AreaChangeItem = item})
        ' True is the only return value; any failure arrives as an exception, so callers never see
        ' False.
        Return True
    End Function

    Public Function insupdArea(ByVal item As AreaItem) As Boolean
        Send(Of AreaInsUpdRX)(eTransType.areaInsUpd, New AreaInsUpdTX With {.AreaItem = item})
        Return True
    End Function

    Public Function insupdAutoReport(ByVal item As AutoReportItem) As Boolean
        Send(Of AutoReportInsUpdRX)(eTransType.autoReportInsUpd, New AutoReportInsUpdTX With {.AutoReport = item})
        Return True
    End Function

    Public Function insupdAutoScanSchedule(ByVal item As AutoScanScheduleItem) As Boolean
        Send(Of AutoScanScheduleInsUpdRX)(eTransType.autoScanScheduleInsUpd, New AutoScanScheduleInsUpdTX With {.AutoScanSchedule = item})
        Return True
    End Function

    ''' <returns>The number of tickets the mapping was applied to.</returns>
    Public Function InsupdCancellationReasonMapping(ByVal item As CancellationReasonMappingItem, ByVal applyNow As Boolean) As Integer
        ' applyNow travels as ApplyInstantly, and the count comes from the reply's AffectedTickets
        ' field.
        Return Send(Of CancellationReasonMappingInsUpdRX)(eTransType.cancellationReasonMappingInsUpd, New CancellationReasonMappingInsUpdTX With {.CancellationReasonMappingItem = item, .ApplyInstantly = applyNow}).AffectedTickets
    End Function

    Public Function insUpdDomain(ByVal item As DomainItem, ByVal setStandardRuleSetOnly As Boolean, ByVal setPersonalizationSettingsOnly As Boolean) As Boolean
        ' Both settings-only flags are forwarded as given; no combination is rejected here.
        Send(Of DomainInsUpdRX)(eTransType.domainInsUpd, New DomainInsUpdTX With {.domainItem = item, .setStandardRuleSetOnly = setStandardRuleSetOnly, .setPersonalizationSettingsOnly = setPersonalizationSettingsOnly})
        Return True
    End Function

    ''' <returns>The reply with the counts of the tickets fetched for the event.</returns>
    Public Function InsUpdEvent(ByVal item As EventItem, ByVal fetchNow As Boolean, ByVal domainID As Integer, ByVal personalizationSettingsOnly As Boolean, ByVal streamingSettingsOnly As Boolean, ByVal healthcheckSettingsOnly As Boolean) As EventInsUpdRX
        ' Unlike the other saves, the whole reply is returned; the three settings-only flags are
        ' forwarded independently of each other and of fetchNow.
        Return Send(Of EventInsUpdRX)(eTransType.eventInsUpd, New EventInsUpdTX With {.eventItem = item, .doFetch = fetchNow, .TargetDomainID = domainID, .PersonalizationSettingsOnly = personalizationSettingsOnly, .StreamingSettingsOnly = streamingSettingsOnly, .HealthcheckSettingsOnly = healthcheckSettingsOnly})
    End Function

    Public Function InsUpdMedia(ByVal item As MediaItem) As Boolean
        Send(Of MediaInsUpdRX)(eTransType.MediaInsUpd, New MediaInsUpdTX With {.MediaItem = item})
        Return True
    End Function

    Public Function insupdRuleset(ByVal item As RuleSetItem) As Boolean
        Send(Of RuleSetInsUpdRX)(eTransType.ruleSetInsUpd, New RuleSetInsUpdTX With {.RuleSetItem = item})
        Return True
    End Function

    Public Function InsupdFeedbackRuleList(ByVal domainID As Integer, ByVal ruleSet As FeedbackRuleSet) As Boolean
        ' The domain travels as TargetDomainID beside the FeedbackRuleSet, the same type
        ' GetFeedbackRuleList returns.
        Send(Of FeedbackRuleInsUpdRX)(eTransType.FeedbackRuleInsUpd, New FeedbackRuleInsUpdTX With {.TargetDomainID = domainID, .FeedbackRuleSetItem = ruleSet})
        Return True
    End Function

    Public Function InsupdScanException(ByVal item As ScanExceptionItem) As Boolean
        Send(Of ScanExceptionInsUpdRX)(eTransType.scanExceptionInsUpd, New ScanExceptionInsUpdTX With {.ScanExceptionItem = item})
        Return True
    End Function

    Public Function insupdTerminalConfig(ByVal item As TerminalConfigItem) As Boolean
        Send(Of TerminalConfigInsUpdRX)(eTransType.TerminalConfigInsUpd, New TerminalConfigInsUpdTX With {.TerminalConfig = item})
        Return True
    End Function

    Public Function insUpdTerminal(ByVal item As TerminalItem) As Boolean
        Send(Of TerminalInsUpdRX)(eTransType.terminalInsUpd, New TerminalInsUpdTX With {.TerminalItem = item})
        Return True
    End Function

    Public Function InsUpdTS(ByVal item As TSItem) As Boolean
        Send(Of TSInsUpdRX)(eTransType.TSInsUpd, New TSInsUpdTX With {.TSItem = item})
        Return True
    End Function

    Public Function InsUpdUser(ByVal item As UserItem, ByVal sendInvitationLink As Boolean) As Boolean
        ' sendInvitationLink travels beside the item as SendInvitationLink.
        Send(Of UserInsUpdRX)(eTransType.userInsUpd, New UserInsUpdTX With {.userItem = item, .SendInvitationLink = sendInvitationLink})
        Return True
    End Function

    Public Function InsUpduserRole(ByVal item As UserRoleItem) As Boolean
        Send(Of userRoleInsUpdRX)(eTransType.UserRoleInsUpd, New userRoleInsUpdTX With {.userRoleItem = item})
        Return True
    End Function

    Public Function insUpdLocalEvent(ByVal item As EventItem) As Boolean
        ' Local events are saved with their own transaction type, separate from InsUpdEvent, and
        ' with none of its flags or domain ID.
        Send(Of LocalEventInsUpdRX)(eTransType.localEventInsUpd, New LocalEventInsUpdTX With {.eventItem = item})
        Return True
    End Function
#End Region

#Region "Delete"
    Public Function deleteAreaChange(ByVal domainID As Integer, ByVal id As Integer) As Boolean
        ' Most deletes take (domainID, id), but deleteLocalEvent and DeleteEvent take (id,
        ' domainID), so positional calls must follow each signature.
        Send(Of ACDeleteRX)(eTransType.areaChangeDelete, New ACDeleteTX With {.targetDomainID = domainID, .AreaChangeID = id})
        Return True
    End Function

    Public Function deleteArea(ByVal domainID As Integer, ByVal id As Integer) As Boolean
        Send(Of AreaDeleteRX)(eTransType.areaDelete, New AreaDeleteTX With {.targetDomainID = domainID, .AreaID = id})
        Return True
    End Function

    Public Function deleteAutoReport(ByVal domainID As Integer, ByVal id As Integer) As Boolean
        Send(Of AutoReportDeleteRX)(eTransType.autoReportDelete, New AutoReportDeleteTX With {.TargetDomainID = domainID, .AutoReportID = id})
        Return True
    End Function

    Public Function deleteAutoScanSchedule(ByVal domainID As Integer, ByVal id As Integer) As Boolean
        Send(Of AutoScanScheduleDeleteRX)(eTransType.autoScanScheduleDelete, New AutoScanScheduleDeleteTX With {.TargetDomainID = domainID, .AutoScanScheduleID = id})
        Return True
    End Function

    ''' <returns>The number of tickets the removal was applied to.</returns>
    Public Function DeleteCancellationReasonMapping(ByVal domainID As Integer, ByVal id As Integer, ByVal applyNow As Boolean) As Integer
        ' As with the mapping save, applyNow becomes ApplyInstantly and the count is the reply's
        ' AffectedTickets.
        Return Send(Of CancellationReasonMappingDeleteRX)(eTransType.cancellationReasonMappingDelete, New CancellationReasonMappingDeleteTX With {.DomainID = domainID, .CancellationReasonMappingID = id, .ApplyInstantly = applyNow}).AffectedTickets
    End Function

    Public Function deleteDomain(ByVal id As Integer) As Boolean
        ' Domain and TS deletes carry only the ID, with no target domain.
        Send(Of DomainDeleteRX)(eTransType.domainDelete, New DomainDeleteTX With {.domainID = id})
        Return True
    End Function

    Public Function deleteLocalEvent(ByVal id As Integer, ByVal domainID As Integer) As Boolean
        ' Here the ID comes first and is sent as TSEventID.
        Send(Of LocalEventDeleteRX)(eTransType.localEventDelete, New LocalEventDeleteTX With {.TSEventID = id, .TargetDomainID = domainID})
        Return True
    End Function

    Public Function DeleteEvent(ByVal id As Integer, ByVal domainID As Integer) As Boolean
        Send(Of EventDelRX)(eTransType.eventDelete, New EventDelTX With {.eventID = id, .TargetDomainID = domainID})
        Return True
    End Function

    Public Function DeleteMedia(ByVal domainID As Integer, ByVal id As Integer) As Boolean
        Send(Of MediaDeleteRX)(eTransType.MediaDelete, New MediaDeleteTX With {.targetDomainID = domainID, .mediaID = id})
        Return True
    End Function

    Public Function deleteRuleset(ByVal domainID As Integer, ByVal id As Integer) As Boolean
        Send(Of RuleSetDeleteRX)(eTransType.ruleSetDelete, New RuleSetDeleteTX With {.targetDomainID = domainID, .RuleSetID = id})
        Return True
    End Function

    Public Function DeleteScanException(ByVal domainID As Integer, ByVal id As Integer) As Boolean
        Send(Of ScanExceptionDeleteRX)(eTransType.scanExceptionDelete, New ScanExceptionDeleteTX With {.TargetDomainID = domainID, .ScanExceptionID = id})
        Return True
    End Function

    Public Function deleteTerminalConfig(ByVal domainID As Integer, ByVal id As Integer) As Boolean
        Send(Of TerminalConfigDeleteRX)(eTransType.TerminalConfigDelete, New TerminalConfigDeleteTX With {.TargetDomainID = domainID, .TerminalConfigID = id})
        Return True
    End Function

    Public Function deleteTerminal(ByVal domainID As Integer, ByVal item As TerminalItem) As Boolean
        ' Only item.Id is sent; a Nothing item throws NullReferenceException before any request is
        ' built.
        Send(Of TerminalDeleteRX)(eTransType.terminalDelete, New TerminalDeleteTX With {.targetDomainID = domainID, .TerminalID = item.Id})
        Return True
    End Function

    Public Function DeleteTS(ByVal id As Integer) As Boolean
        Send(Of TSDeleteRX)(eTransType.TSDelete, New TSDeleteTX With {.TSID = id})
        Return True
    End Function

    Public Function DeleteUser(ByVal domainID As Integer, ByVal id As Integer) As Boolean
        Send(Of UserDelRX)(eTransType.userDelete, New UserDelTX With {.targetDomainID = domainID, .UserID = id})
        Return True
    End Function

    Public Function DeleteuserRole(ByVal domainID As Integer, ByVal id As Integer) As Boolean
        Send(Of userRoleDelRX)(eTransType.UserRoleDelete, New userRoleDelTX With {.targetDomainID = domainID, .userRoleID = id})
        Return True
    End Function
#End Region

End Class
