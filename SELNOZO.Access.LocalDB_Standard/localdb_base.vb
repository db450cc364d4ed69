' Decides ticket scans at area entrances against locally stored ticket data and holds the scans
' that still need confirmation until they are committed or cancelled. It also caches event lists,
' upload guards and entry statistics. DoLocalScan and DoLocalTicketInfo read the Scan payload of a
' Transaction, run getScanResult's ordered checks and write ScanRX or TicketInfo payloads back.
' OKPleaseCommit results wait in ScanDataToCommit until CommitLocalScan or CancelLocalScan handles
' them. Each cache is either Shared across instances or private to one instance, chosen once in
' the constructor and picked again by every accessor property. Database work by scanning,
' synchronization, system and other contexts is serialized through an ownership value claimed with
' Interlocked calls, and raising the shutdown flag makes waiting non-System requests fail so that
' ShutdownAndWait can take System ownership and close.
Option Explicit On

Imports System.Text
Imports System.Threading

Imports lantavel.selnozo.access.TransObjects
Imports lantavel.selnozo.access.TransObjects.HealthCheck
Imports lantavel.selnozo.access.TransObjects.TransDef

Partial Public MustInherit Class LocalDB_Base
    Implements ILocalStore

    ''' <summary>
    ''' Dates at or before this UTC midnight count as unset. validDate rejects them, getScanResult
    ''' copies the activation window only when both bounds lie after it, and ShouldWriteSyncDownload
    ''' clamps earlier dates to it so that unset values on both sides compare equal.
    ''' </summary>
    Protected Shared ReadOnly DEFAULTNULLDATE As New DateTime(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)

    ''' <summary>
    ''' With useSharedCaches True the instance reads and writes the Shared collections, so every
    ''' instance built that way sees the same pending scans, event cache, guard entries and list
    ''' hashes. With False it builds its own private collections here and never touches the Shared
    ''' ones.
    ''' </summary>
    Public Sub New(useSharedCaches As Boolean, terminalNo As Integer)
        Me.TerminalNo = terminalNo
        _useSharedCaches = useSharedCaches
        ' In shared mode the private collections stay Nothing; the accessor properties never reach
        ' them because they test the same flag.
        If Not (useSharedCaches) Then
            _PrivateEventCache = New Dictionary(Of Integer, TransDef.ClientSyncDLEventRX)
            _PrivateEventListDict = New Dictionary(Of Integer, String)
            _PrivateCacheGuardDict = New Dictionary(Of Integer, Dictionary(Of GuardKey, TicketInfoEntry))
            _PrivateToDelete = New Queue(Of LocalTicketInfo.TicketTerminal)
            _PrivateScanDataToCommit = New Dictionary(Of LocalTicketInfo.TicketTerminal, LocalScanData)
        End If
        ' Built after TerminalNo and the cache mode are set, because the entry statistics cache
        ' receives this instance; unlike the other caches it is always per instance.
        _EntryStatsCache = New EntryStatsCache(Me)

    End Sub

    ''' <summary>
    ''' Backs the flag that TryRequestOwnership and WaitIfScanIsRunning read through _shutDown and
    ''' SyncIdling_DeleteUnusedTickets reads through this property.
    ''' </summary>
    Protected Property Shutdown As Boolean
        Get
            Return _shutDown
        End Get
        Set(value As Boolean)
            _shutDown = value
        End Set
    End Property
    Public Sub ShutdownAndWait(Optional shutDownInProgressCallback As ClientSession.ShutDownInProgressCallback = Nothing) Implements ILocalStore.ShutdownAndWait
        ' Clearing the priority flag first means a context that reaches WaitIfScanIsRunning from
        ' now on does not start a new wait.
        _PriorityDBActionOngoing = False
        ' Once Shutdown is set, the other contexts' waiting ownership requests return False and
        ' the WaitIfScanIsRunning loop ends. The System request below still waits for the owner.
        Me.Shutdown = True
        ' GiveBackOwnership in the Finally resets the owner to Unset whatever context holds it, so
        ' the context is freed even when closing throws.
        Try
            ' Waits at most 10000 rounds of 100 ms, calling the callback every 20 rounds; the
            ' Boolean result is not checked, so closing proceeds once the wait ends either way.
            RequestOwnershipForShutdown(shutDownInProgressCallback)
            DeInitializeCommandsAndClose()
        Finally
            GiveBackOwnership(eDBContextOwner.System)
        End Try
    End Sub
    ''' <summary>
    ''' Only raises the flag. Ownership requests from every context but System start failing and
    ''' idle ticket deletion stops, but nothing is closed and no ownership is taken.
    ''' </summary>
    Public Sub PrepareShutdown() Implements ILocalStore.PrepareShutdown
        Me.Shutdown = True
    End Sub

    ' Shared DB cache or private DB cache
    Protected ReadOnly _useSharedCaches As Boolean

    ''' <summary>
    ''' Scratch queue for ScanAlreadyPending, which fills it with timed-out keys and drains it again
    ''' while holding the ScanDataToCommit lock.
    ''' </summary>
    Private ReadOnly Property ToDelete As Queue(Of LocalTicketInfo.TicketTerminal)
        Get
            If _useSharedCaches Then Return _SharedToDelete
            Return _PrivateToDelete
        End Get
    End Property
    ''' <summary>
    ''' Working record reused by every DoLocalScan call on this instance; Renew overwrites it at the
    ''' start of each scan, which is why a pending confirmation is stored as a DeepCopy instead of
    ''' this object.
    ''' </summary>
    Private _curScanData As New LocalScanData
    Private _shutDown As Boolean = False
    Protected _ScanLock As Object = New Object
    ''' <summary>
    ''' Pending confirmations keyed by ticket and terminal. The dictionary object itself is the lock
    ''' that every method here takes before reading or writing it. Entries leave through
    ''' CommitLocalScan, CancelLocalScan, or ScanAlreadyPending once they are older than the commit
    ''' timeout plus 5 seconds.
    ''' </summary>
    Private ReadOnly Property ScanDataToCommit As Dictionary(Of LocalTicketInfo.TicketTerminal, LocalScanData)
        Get
            If _useSharedCaches Then Return _SharedScanDataToCommit
            Return _PrivateScanDataToCommit
        End Get
    End Property
    ' Caches the pending scans which must be cleared
    Private Shared ReadOnly _SharedToDelete As New Queue(Of LocalTicketInfo.TicketTerminal)
    Private ReadOnly _PrivateToDelete As Queue(Of LocalTicketInfo.TicketTerminal)
    ' Caches the local scan data
    Private Shared ReadOnly _SharedScanDataToCommit As New Dictionary(Of LocalTicketInfo.TicketTerminal, LocalScanData)
    Private ReadOnly _PrivateScanDataToCommit As Dictionary(Of LocalTicketInfo.TicketTerminal, LocalScanData)
    Public Property SessionID As Integer
    ''' <summary>
    ''' Seconds a pending confirmation may wait before it counts as stale; getScanResult and
    ''' DoLocalScan hand it to the client multiplied by 1000 as CommitmentTimeout_ms.
    ''' </summary>
    Public Property ScanCommitTimeout_s As Integer Implements ILocalStore.ScanCommitTimeout_s

    ''' <summary>
    ''' Claims a ticket for the current scan in the Shared _TicketLock list, so the claim holds
    ''' across all instances. Tickets without data or with ServerTicketID 0 are not locked. A second
    ''' claim for an ID already in the list throws Scan_inbetween_please_repeat and leaves the first
    ''' claim in place.
    ''' </summary>
    Private Sub GetTicketLock(scanData As LocalScanData)
        If scanData.TicketData IsNot Nothing Then
            If scanData.TicketData.ServerTicketID <> 0 Then
                SyncLock _TicketLock
                    If _TicketLock.Contains(scanData.TicketData.ServerTicketID) Then
                        Throw New EVACException(EVACException.eErrorCode.Scan_inbetween_please_repeat)
                    End If
                    _TicketLock.Add(scanData.TicketData.ServerTicketID)
                End SyncLock
            End If
        End If
    End Sub
    ''' <summary>
    ''' Releases a claim made by GetTicketLock; an ID that is not in the list is ignored, so a
    ''' release without a claim has no effect.
    ''' </summary>
    Private Sub RemoveTicketLock(scanData As LocalScanData)
        If scanData.TicketData IsNot Nothing Then
            If scanData.TicketData.ServerTicketID <> 0 Then
                SyncLock _TicketLock
                    If _TicketLock.Contains(scanData.TicketData.ServerTicketID) Then
                        _TicketLock.Remove(scanData.TicketData.ServerTicketID)
                    End If
                End SyncLock
            End If
        End If
    End Sub
    ''' <summary>
    ''' Shared regardless of the cache mode, so relay scans running on different instances still
    ''' exclude each other per ServerTicketID; all access locks the list itself.
    ''' </summary>
    Private Shared ReadOnly _TicketLock As New List(Of Integer)

    ''' <summary>
    ''' Passes straight through to GetTicketInfoByBarcode and requests no ownership of its own.
    ''' </summary>
    Public Function GetTicketData(encNonce As Integer, barcode As String, areaChangeId As Integer) As List(Of LocalTicketInfo) Implements ILocalStore.GetTicketData
        Return GetTicketInfoByBarcode(encNonce, barcode, areaChangeId)
    End Function

    ''' <summary>
    ''' Answers a ticket information request by running a full local scan that stores nothing. The
    ''' embedded scan of the TicketInfoTX becomes a Scan payload, and DoLocalScan runs with
    ''' insertScanRecord False, so neither RegisterScan nor ScanDataToCommit is written. The results
    ''' then become TicketInfoTicket payloads followed by one TicketInfo payload carrying the result
    ''' count.
    ''' </summary>
    Public Sub DoLocalTicketInfo(trO As Transaction,
                                 curAC As ClientSession.AreaChange,
                                 allACIDs() As Integer,
                                 relayDomainID As Integer,
                                 checkForSourceArea As Boolean,
                                 instanceName As String,
                                 tickets As List(Of LocalTicketInfo),
                                 verifiedBySignature As Boolean,
                                 areaDict As Dictionary(Of Integer, String),
                                 overridePersonalizationRequirements As Boolean,
                                 overrideGreenPassRequirements As Boolean) _
        Implements ILocalStore.DoLocalTicketInfo
        Dim infoScanTX = trO.findFirstPayloadType(Of TransDef.TicketInfoTX).scanTX
        ' DoLocalScan reads its input from the Scan payload, so the payload has to be added before
        ' the call.
        trO.addPayLoad(eTransType.Scan, infoScanTX)
        DoLocalScan(trO,
                    curAC,
                    allACIDs,
                    False,
                    relayDomainID,
                    checkForSourceArea,
                    instanceName,
                    tickets,
                    verifiedBySignature,
                    overridePersonalizationRequirements,
                    overrideGreenPassRequirements)
        ' After DoLocalScan the Scan payload holds a ScanRX; for a shared medium the per-person
        ' results sit in SharedMediumElementRX payloads, each of which yields its own ScanRX.
        Dim resultScanRX = trO.findFirstPayloadType(Of TransDef.ScanRX)
        Dim sharedMediumElementsRX As List(Of SharedMediumElementRX) = trO.getAll(Of SharedMediumElementRX)
        ' Both results were read above, so the payload list can be emptied and the reply carries
        ' only the ticket info payloads added below.
        trO.ClearPayloadList()

        Dim TIRX As New TicketInfoRX
        Dim inactivePermissions As New List(Of TicketInfoTicketRX)
        ' For a shared medium every element yields one TicketInfoTicket. Elements whose scan would
        ' give NOKEventNotActivated are held back and appended after the others, so permissions
        ' for active events come first. Example: results OK, NOKEventNotActivated, OK go out as
        ' OK, OK, NOKEventNotActivated with ResultCount 3.
        If (resultScanRX.scanFlags And eScanFlags.sharedMedium) = eScanFlags.sharedMedium Then
            For Each sme In sharedMediumElementsRX
                Dim sr = sme.GetScanRX
                ' Every element is counted, including those held back for the end of the list.
                TIRX.ResultCount += 1
                Dim ticket As TicketInfoTicketRX = GetSinglePermissionTicketInfo(sr, tickets, relayDomainID, areaDict)
                If ticket.ScanWouldResultIn = eScanResult.NOKEventNotActivated Then
                    inactivePermissions.Add(ticket)
                Else
                    trO.addPayLoad(eTransType.TicketInfoTicket, ticket)
                End If
            Next
            For Each permission As TicketInfoTicketRX In inactivePermissions
                trO.addPayLoad(eTransType.TicketInfoTicket, permission)
            Next
        Else
            ' A single-permission scan always reports ResultCount 1.
            trO.addPayLoad(eTransType.TicketInfoTicket, GetSinglePermissionTicketInfo(resultScanRX, tickets, relayDomainID, areaDict))
            TIRX.ResultCount = 1
        End If
        ' The TicketInfo summary follows every TicketInfoTicket payload.
        trO.addPayLoad(eTransType.TicketInfo, TIRX)
    End Sub
    ''' <summary>
    ''' Finds the ticket behind a scan result by ServerTicketID; the loop does not stop at a hit, so
    ''' with duplicates the last matching ticket wins. IDs of 0 or below match nothing, and the
    ''' reply then carries only ScanWouldResultIn. When a ticket is found, title and date come from
    ''' the event cache, scan text and area name go through SerDes.serStr with widths 50 and 40, and
    ''' seat and customer data come from the scan result.
    ''' </summary>
    Private Function GetSinglePermissionTicketInfo(resultRX As ScanRX, allTickets As List(Of LocalTicketInfo), domainID As Integer, areaDict As Dictionary(Of Integer, String)) As TicketInfoTicketRX
        Dim ti As LocalTicketInfo = Nothing
        If resultRX.ServerTicketID > 0 Then
            For Each lti As LocalTicketInfo In allTickets
                If lti.ServerTicketID = resultRX.ServerTicketID Then
                    ti = lti
                End If
            Next
        End If
        Dim rx As New TicketInfoTicketRX()
        rx.ScanWouldResultIn = resultRX.result
        If ti IsNot Nothing Then
            Dim ev As TransDef.ClientSyncDLEventRX = GetEventByLocalEventID(ti.LocalEventID)
            ' areaDict must contain the ticket's curAreaID; a missing key makes the Dictionary
            ' indexer throw KeyNotFoundException.
            rx.CurAreaName = SerDes.serStr(areaDict(ti.curAreaID), 40)
            rx.EventDateUTC = ev.EventDateUTC
            rx.EventTitle = ev.EventTitle
            rx.Flags = ti.Flags
            rx.PriceLevel = ti.PriceLevel
            rx.Scantext = SerDes.serStr(ti.scanText, 50)
            rx.TicketID = ti.ServerTicketID
            rx.TSAreaText = resultRX.TSAreaText
            rx.TSEntryText = resultRX.TSEntryText
            rx.TSRow = resultRX.TSRow
            rx.TSSeat = resultRX.TSSeat
            rx.TSSeatInfo = resultRX.TSSeatInfo
            ' Up to five earlier scans are copied, one slot per ScanCount step. Example: ScanCount
            ' 3 fills ScanInfo1 to ScanInfo3 and leaves ScanInfo4 and ScanInfo5 unset.
            If ti.LastScanInfo IsNot Nothing Then
                With ti.LastScanInfo
                    If .ScanCount > 0 Then rx.ScanInfo1 = .GetScanInfoRX(1, areaDict)
                    If .ScanCount > 1 Then rx.ScanInfo2 = .GetScanInfoRX(2, areaDict)
                    If .ScanCount > 2 Then rx.ScanInfo3 = .GetScanInfoRX(3, areaDict)
                    If .ScanCount > 3 Then rx.ScanInfo4 = .GetScanInfoRX(4, areaDict)
                    If .ScanCount > 4 Then rx.ScanInfo5 = .GetScanInfoRX(5, areaDict)
                End With
            End If
            ' Customer data comes from the scan result as a deep copy, not from the ticket record.
            rx.CustomerData = resultRX.CustomerData.DeepCopy
        End If
        Return rx
    End Function

    ''' <summary>
    ''' Evaluates one scan locally and replaces the Scan payload with the outcome. insertScanRecord
    ''' decides whether anything is stored: a final result goes through RegisterScan, and an
    ''' OKPleaseCommit result is parked in ScanDataToCommit for CommitLocalScan or CancelLocalScan.
    ''' With insertScanRecord False the same checks run and the same reply is built, but nothing is
    ''' stored, which DoLocalTicketInfo relies on.
    ''' </summary>
    Public Sub DoLocalScan(trO As Transaction,
                           curAC As ClientSession.AreaChange,
                           allACIDs() As Integer,
                           insertScanRecord As Boolean,
                           relayDomainID As Integer,
                           checkForSourceArea As Boolean,
                           instanceName As String,
                           tickets As List(Of LocalTicketInfo),
                           verifiedBySignature As Boolean,
                           overridePersonalizationRequirements As Boolean,
                           overrideGreenPassRequirements As Boolean) _
        Implements ILocalStore.DoLocalScan
        ' Renew resets the reused working record from the Scan payload and the session's area
        ' change data; personalization and green pass inputs start unset because they are supplied
        ' later through CommitLocalScan.
        _curScanData.Renew(trO.findFirstPayloadType(Of TransDef.ScanTX),
                           curAC,
                           allACIDs,
                           trO.Header.terminalNr,
                           relayDomainID,
                           instanceName,
                           "",
                           ePersonalizationStatus.unset,
                           eGreenPassStatus.unset,
                           "")
        ' The first permission becomes the scanned ticket. For a multi-event ticket the first
        ' permission whose event is active replaces it, and if none is active the first permission
        ' stays.
        _curScanData.PermissionList = tickets
        If _curScanData.PermissionList.Count > 0 Then
            _curScanData.TicketData = _curScanData.PermissionList(0)
        End If
        If _curScanData.TicketData.MultiEventFlag Then
            For Each lti In _curScanData.PermissionList
                If lti.EventIsActive Then
                    _curScanData.TicketData = lti
                    Exit For
                End If
            Next
        End If

        ' For a shared medium, the Scan payload carries only the sharedMedium flag. The
        ' per-person results go out as SharedMediumElementRX payloads, and nothing is
        ' registered or locked here.
        If _curScanData.IsSharedMedium Then
            'Shared Medium Scan. Pass ScanRX with SharedMedium bit set in ScanFlags
            Dim sr As New ScanRX
            sr.scanFlags = eScanFlags.sharedMedium
            trO.changePayLoad(eTransType.Scan, sr)
            ' Each permission of the same event is evaluated separately in
            ' prepareSharedMediumScan; CommitSharedMediumScan later evaluates these elements again
            ' before recording them.
            For Each el In prepareSharedMediumScan(_curScanData, checkForSourceArea)
                trO.addPayLoad(eTransType.sharedMediumScanElement, el)
            Next
        Else
            'Regular Scan
            If relayDomainID > 0 Then
                ' We are in relay mode. Multiple threads may relay the same ticket.
                ' Therefore we have to lock the ticket before every scan.
                GetTicketLock(_curScanData)
            End If
            ' GetTicketLock is called before the Try. A Scan_inbetween_please_repeat throw
            ' therefore leaves the other thread's lock in place. Once the lock is held, the
            ' Finally releases it on every outcome.
            Try
                ' Fills _curScanData.ScanResult through the ordered checks; the two override flags
                ' reach it unchanged.
                getScanResult(_curScanData, checkForSourceArea, overridePersonalizationRequirements, overrideGreenPassRequirements)
                If _curScanData.ScanResult = eScanResult.OKPleaseCommit Then
                    ' The local ScanData result can never be OKPleaseCommit. OKPleaseCommit occurs
                    ' if the server has to evaluate the scan because of reasons like: 
                    '  a) Terminal was offline for too long => Anything could be in, the server has to check
                    '  b) The dynamic data in the server ticketdata may be missing, too.
                    '  c) Communication can fail to the server after the scan
                    '  So we need to store if needed and respond as the local result would be, but reflect the possibility of 
                    '  a communication failure
                    Dim tt As LocalTicketInfo.TicketTerminal = _curScanData.TicketData.GetTicketTerminal(trO.Header.terminalNr)
                    ' Example: ScanCommitTimeout_s 8 gives the client 8000 ms, and
                    ' ScanAlreadyPending drops the parked entry once it is older than 8 + 5 = 13
                    ' seconds.
                    _curScanData.CommitmentTimeout_ms = ScanCommitTimeout_s * 1000
                    ' The check and the add happen under the map's lock, which every reader of the
                    ' map takes, so two scans cannot both pass or write it at once.
                    SyncLock ScanDataToCommit
                        ' Counting-mode tickets are not blocked by an earlier pending
                        ' confirmation. For other tickets any pending entry with the same
                        ' ServerTicketID, from any terminal, rejects this scan.
                        If _curScanData.TicketData.IsCountingModeTicket = False AndAlso ScanAlreadyPending(tt) Then
                            Throw New EVACException(EVACException.eErrorCode.Scan_inbetween_please_repeat)
                        End If
                        If insertScanRecord Then
                            ' A DeepCopy is stored because the next scan renews _curScanData; an
                            ' existing entry under the same key is overwritten.
                            ScanDataToCommit(tt) = _curScanData.DeepCopy
                            ' Set on the working record after the copy was stored, so the parked
                            ' entry does not receive this value.
                            _curScanData.ServerScanID = _curScanData.TicketData.ServerTicketID
                            Log("Added Ticket " & _curScanData.TicketData.ServerTicketID & " to ScanDataToCommit")
                        End If
                    End SyncLock
                Else
                    If _curScanData.ScanResult = eScanResult.NOKBarcodeNotFound Then
                        ' A signature-verified barcode that matched no ticket data is reported
                        ' as NOKNotValidForEvent.
                        If verifiedBySignature Then
                            _curScanData.ScanResult = eScanResult.NOKNotValidForEvent
                        End If
                    End If
                    ' Final results are recorded at once; with insertScanRecord False they are
                    ' only reported.
                    If insertScanRecord Then
                        RegisterScan(_curScanData, 0, instanceName, "", ePersonalizationStatus.unset, eGreenPassStatus.unset, "")
                    End If
                End If
                ' Built from the working record in both branches, after an OKPleaseCommit was
                ' parked or a final result recorded.
                Dim sr As ScanRX = _curScanData.ToScanRX(overridePersonalizationRequirements, overrideGreenPassRequirements)
                trO.changePayLoad(eTransType.Scan, sr)
            Finally
                ' Uses the same relayDomainID condition under which the lock was taken, so only
                ' relay scans release a lock.
                If relayDomainID > 0 Then
                    RemoveTicketLock(_curScanData)
                End If
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Purges stale pending entries and then reports whether any remaining entry belongs to the
    ''' same ServerTicketID. The terminal part of the key is not compared, so a scan pending on
    ''' another terminal counts. SyncLock is re-entrant on the same thread, so DoLocalScan can call
    ''' this while it already holds the same lock.
    ''' </summary>
    Private Function ScanAlreadyPending(tt As LocalTicketInfo.TicketTerminal) As Boolean
        SyncLock ScanDataToCommit
            'Delete timed-out ScanData and return, if Scan Pending is flagged
            For i = 0 To ScanDataToCommit.Count - 1
                Dim dt = ScanDataToCommit.Values(i).CreationDateUTC
                ' Example: with ScanCommitTimeout_s 10, an entry created at 12:00:00 is removed by
                ' any check made after 12:00:15.
                If dt.AddSeconds(_ScanCommitTimeout_s + 5) < DateTime.UtcNow Then
                    ToDelete.Enqueue(ScanDataToCommit.Keys(i))
                End If
            Next
            While ToDelete.Count > 0
                ScanDataToCommit.Remove(ToDelete.Dequeue)
            End While
            For Each sd In ScanDataToCommit.Values
                If sd.TicketData.ServerTicketID = tt.ServerTicketID Then
                    Return True
                End If
            Next
            Return False
        End SyncLock
    End Function

    ''' <summary>
    ''' Completes a parked confirmation under the map's lock, so a concurrent cancel or purge of the
    ''' same key waits until RegisterScan has run and the entry is gone. A key purged by
    ''' ScanAlreadyPending as stale ends in Pending_Scan_not_Found just like a key that was never
    ''' stored.
    ''' </summary>
    Public Sub CommitLocalScan(tt As LocalTicketInfo.TicketTerminal, instanceName As String, personalizationBC As String, personalizationResult As TransDef.ePersonalizationStatus, greenPassResult As eGreenPassStatus, greenPassData As String) Implements ILocalStore.CommitLocalScan
        SyncLock ScanDataToCommit
            ' An unknown key throws Pending_Scan_not_Found here, while CancelLocalScan ignores
            ' unknown keys.
            If ScanDataToCommit.ContainsKey(tt) Then
                Log("Found Ticket " & tt.ServerTicketID & " in ScanDataToCommit")
                Dim sd As LocalScanData = ScanDataToCommit(tt)
                sd.ScanResult = eScanResult.OK
                ' The confirmed scan is recorded as OK, together with the personalization and
                ' green pass data gathered during confirmation.
                RegisterScan(sd, 0, instanceName, personalizationBC, personalizationResult, greenPassResult, greenPassData)
                ' Removed only after RegisterScan returns; if recording throws, the entry stays
                ' parked and can still be committed, cancelled or purged.
                ScanDataToCommit.Remove(tt)
            Else
                Log("Didn't find Ticket " & tt.ServerTicketID & " in ScanDataToCommit")
                Throw New EVACException(EVACException.eErrorCode.Pending_Scan_not_Found)
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Records a parked confirmation as not entered and removes it. Unknown keys are ignored, so a
    ''' cancel after a commit, after a purge or a second cancel changes nothing.
    ''' </summary>
    Public Sub CancelLocalScan(tt As LocalTicketInfo.TicketTerminal, reason As eCancelScanReason, instanceName As String) Implements ILocalStore.CancelLocalScan
        SyncLock ScanDataToCommit
            If ScanDataToCommit.ContainsKey(tt) Then
                Dim sd As LocalScanData = ScanDataToCommit(tt)
                ' Any reason other than Manually and UpgradeScanNotOK is recorded as
                ' NOKNotEnteredClientTimeout.
                Select Case reason
                    Case eCancelScanReason.Manually
                        sd.ScanResult = eScanResult.NOKNotEnteredCanceled
                    Case eCancelScanReason.UpgradeScanNotOK
                        sd.ScanResult = eScanResult.NOKUpgradeScanFailed
                    Case Else
                        sd.ScanResult = eScanResult.NOKNotEnteredClientTimeout
                End Select
                ' A cancelled scan is recorded without personalization or green pass data.
                RegisterScan(sd, 0, instanceName, "", ePersonalizationStatus.unset, eGreenPassStatus.unset, "")
                ScanDataToCommit.Remove(tt)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs a chain of checks in which each step acts only while the result is still NotSet. The
    ''' first failing check decides the result and later ones are skipped, so reordering the
    ''' steps changes which result is reported. Area2 is checked against the area 2 fields
    ''' and Area1 against the area 1 fields.
    ''' </summary>
    Private Sub getScanResult(scanData As LocalScanData, checkForSourceArea As Boolean, overridePersonalizationRequirements As Boolean, overrideGreenPassRequirements As Boolean)

        ' First, if the ticket data is missing, we try to get it. This only happens if a downloaded event is
        ' activated de facto by another terminal before the next sync and this terminal
        ' performs a scan for that event of to-be-downloaded tickets before a sync was made.
        ' We use the AreaChangeID encoded in the barcode, not the one from the relations file!
        If scanData.TicketData Is Nothing OrElse scanData.TicketData.LocalTicketID = 0 Then
            Dim ti As LocalTicketInfo = Nothing
            ' In relay mode the lookup passes area change 0 together with the relay domain ID
            ' instead of walking the session's area changes.
            If scanData.RelayDomainID > 0 Then
                ti = GetFirstTicketInfoByBarcode(scanData.EncNonce, scanData.Barcode, 0, scanData.RelayDomainID)
            Else
                ' Otherwise the session's other area changes are tried in array order, and the
                ' first one that knows the barcode stops the search.
                For Each acid In scanData.AllAreaChangeIDs
                    If acid <> scanData.AreaChange.AreachangeID Then ' This has already been checked above, skip
                        ti = GetFirstTicketInfoByBarcode(scanData.EncNonce, scanData.Barcode, acid, 0)
                        If ti IsNot Nothing Then Exit For
                    End If
                Next
            End If
            ' A ticket found under another area change is reported as NOKWrongAreachange. No
            ' hit at all gives NOKBarcodeNotFound, which DoLocalScan may turn into the
            ' verified variant.
            If ti IsNot Nothing Then
                ' The found ticket replaces TicketData so the reply can describe it; since the
                ' result is now set, every later check in this method is skipped.
                scanData.ScanResult = eScanResult.NOKWrongAreachange
                scanData.TicketData = ti
            Else
                scanData.ScanResult = eScanResult.NOKBarcodeNotFound
            End If
        End If
        '
        ' Then, if we are in an upgrade event and the scan is not an upgrade scan, there is no need
        ' to go ahead ... we reject.
        '
        If scanData.ScanResult = eScanResult.NotSet Then
            ' This check and the next are mutually exclusive: an upgrade event rejects scans
            ' without the UpgradeScan bit, and a regular event rejects scans that carry it.
            If scanData.TicketData.IsUpgradeEvent AndAlso (scanData.ScanAction And eScanAction.UpgradeScan) = 0 Then
                scanData.ScanResult = eScanResult.NOKUpgradeEvent
            End If
        End If
        If scanData.ScanResult = eScanResult.NotSet Then
            If scanData.TicketData.IsUpgradeEvent = False AndAlso (scanData.ScanAction And eScanAction.UpgradeScan) > 0 Then
                scanData.ScanResult = eScanResult.NOKNoUpgradeEvent
            End If
        End If

        '
        ' Then, if the ticket is invalid, we report that. This happens if the ticket data was cancelled,
        ' removed from the DB or tampered with.
        '
        If scanData.ScanResult = eScanResult.NotSet AndAlso (scanData.TicketData.Flags And eTicketFlags.Cancelled) = eTicketFlags.Cancelled Then
            If (scanData.TicketData.Flags And eTicketFlags.UpgradeTicketToBeRemoved) = eTicketFlags.UpgradeTicketToBeRemoved Then
                scanData.ScanResult = eScanResult.NOKCancelled
            ElseIf (scanData.TicketData.Flags And eTicketFlags.EventDeleted) = eTicketFlags.EventDeleted Then
                scanData.ScanResult = eScanResult.NOKCancelled
            ElseIf (scanData.TicketData.Flags And eTicketFlags.Cancelled) = eTicketFlags.Cancelled Then
                scanData.ScanResult = eScanResult.NOKCancelled
            Else
                scanData.ScanResult = eScanResult.NOKCancelled
            End If
        End If
        '
        ' Then, if the local event is de facto not active, we also return.
        ' EventIsActive already checks the Schedule but we need to distinguish between active and inactive
        ' here to be able to give out a meaningful result.
        '
        If scanData.ScanResult = eScanResult.NotSet Then
            ' The activation window is copied into the reply only when both bounds are set, so the
            ' client can show when the event becomes usable; with either bound unset, ValidFromUTC
            ' and ValidToUTC stay unchanged.
            If scanData.TicketData.EventIsActive = False Then
                scanData.ScanResult = eScanResult.NOKEventNotActivated
                If scanData.TicketData.EventActiveFromUTC > DEFAULTNULLDATE AndAlso scanData.TicketData.EventActiveUntilUTC > DEFAULTNULLDATE Then
                    scanData.ValidFromUTC = scanData.TicketData.EventActiveFromUTC
                    scanData.ValidToUTC = scanData.TicketData.EventActiveUntilUTC
                End If
            End If
        End If
        '
        ' Then we check if it would be a denied direction.
        ' This must happen before the other checks because otherwise the terminal direction setting would be
        ' subordinated to everything else.
        '
        If scanData.ScanResult = eScanResult.NotSet Then
            If scanData.CheckRulesFor = LocalScanData.eScanDirection.Area2 AndAlso (scanData.TicketData.Flags And eTicketFlags.RuleBlockedAccessToArea2) = eTicketFlags.RuleBlockedAccessToArea2 Then
                scanData.ScanResult = eScanResult.NOKWrongEntrance
            ElseIf scanData.CheckRulesFor = LocalScanData.eScanDirection.Area1 AndAlso (scanData.TicketData.Flags And eTicketFlags.RuleBlockedAccessToArea1) = eTicketFlags.RuleBlockedAccessToArea1 Then
                scanData.ScanResult = eScanResult.NOKWrongEntrance
            End If
        End If
        '
        '   We then determine the terminal direction
        '
        If scanData.ScanResult = eScanResult.NotSet AndAlso (scanData.TicketData.Flags And eTicketFlags.RuleOnlyPermitsOneWay) = eTicketFlags.RuleOnlyPermitsOneWay Then
            ' With RuleOnlyHitsWhenAreasReverted only Area1 passes this step; without it
            ' only Area2 passes.
            If (scanData.TicketData.Flags And eTicketFlags.RuleOnlyHitsWhenAreasReverted) = eTicketFlags.RuleOnlyHitsWhenAreasReverted Then
                ' A -> B ; A = area1, B = area2
                If scanData.CheckRulesFor = LocalScanData.eScanDirection.Area2 Then
                    ' Checking for area to area2
                    scanData.ScanResult = eScanResult.NOKWrongEntrance
                End If
            Else
                ' A <- B ; A = area1, B = area2
                If scanData.CheckRulesFor = LocalScanData.eScanDirection.Area1 Then
                    ' Checking for area to area1
                    scanData.ScanResult = eScanResult.NOKWrongEntrance
                End If
            End If
        End If
        '
        ' Then, if we know the area the terminal is running in, perform a quick check for that one.
        ' We know that area if a scan has been performed.
        ' Otherwise, we cannot be sure the client has every scan from this ticket.
        '
        If scanData.ScanResult = eScanResult.NotSet AndAlso scanData.TicketData.curAreaID = scanData.WantedTargetAreaID Then
            ' Example: a ticket whose curAreaID equals the wanted target and whose Area1 rule
            ' forbids multiple entries gets NOKAlreadyInTargetArea, and ValidFromUTC carries its
            ' last Area1 entry so the reply shows when it came in.
            Select Case scanData.CheckRulesFor
                Case LocalScanData.eScanDirection.Area1
                    If Not (scanData.TicketData.MultipleEntriesArea1) Then
                        scanData.ScanResult = eScanResult.NOKAlreadyInTargetArea
                        scanData.ValidFromUTC = scanData.TicketData.LastEntryArea1UTC
                    End If
                Case LocalScanData.eScanDirection.Area2
                    If Not (scanData.TicketData.MultipleEntriesArea2) Then
                        scanData.ScanResult = eScanResult.NOKAlreadyInTargetArea
                        scanData.ValidFromUTC = scanData.TicketData.LastEntryArea2UTC
                    End If
            End Select
        End If
        '
        '   If we don't know by the last entry area, then check by the tracking switch
        '
        If scanData.ScanResult = eScanResult.NotSet AndAlso checkForSourceArea AndAlso (scanData.TicketData.Flags And eTicketFlags.RuleIsFromAnySourceArea) = 0 AndAlso scanData.TicketData.curAreaID <> 0 Then
            ' To pass we need to either be in that source area, or do not know the current area (we will check when we work it off)
            If scanData.TicketData.curAreaID <> scanData.WantedSourceAreaID Then
                ' We don't know for sure the terminal is in the right area (with absolute certainty). We have to try!
                ' First of all, there is the special case we are already in the targetArea:
                If scanData.TicketData.curAreaID = scanData.WantedTargetAreaID Then
                    ' When curAreaID equals the target, the step above has already rejected every
                    ' ticket that forbids multiple entries, so this case only reaches tickets that
                    ' allow them.
                    Select Case scanData.CheckRulesFor
                        Case LocalScanData.eScanDirection.Area1
                            If Not (scanData.TicketData.MultipleEntriesArea1) Then
                                scanData.ScanResult = eScanResult.NOKNotBeenInSourceArea
                            End If
                        Case LocalScanData.eScanDirection.Area2
                            If Not (scanData.TicketData.MultipleEntriesArea2) Then
                                scanData.ScanResult = eScanResult.NOKNotBeenInSourceArea
                            End If
                    End Select
                Else
                    ' Example: wanted source area 3, wanted target area 5 and a ticket last
                    ' recorded in area 7 give NOKNotBeenInSourceArea. A ticket with curAreaID 0, a
                    ' call with checkForSourceArea False or a RuleIsFromAnySourceArea ticket skips
                    ' this step.
                    scanData.ScanResult = eScanResult.NOKNotBeenInSourceArea
                End If
            End If
        End If
        '
        ' Check if there have been too many scans already in this interval. The scan history has been already checked and updated during retrieval
        ' from the DB. However it should be rechecked here, because we can have multiple scans in one session
        ' (Either because of retries when encountering exceptions or because there is more than one ticket pass to be considered).
        ' So we check for recent scans in this session
        '
        If scanData.ScanResult = eScanResult.NotSet Then
            ' Only the scan history of the direction being checked is consulted, together with
            ' that area's last entry time.
            Select Case scanData.CheckRulesFor
                Case LocalScanData.eScanDirection.Area1
                    If scanData.TicketData.ScanHistoryArea1.ScanWouldExceedMaxScansPerInterval(scanData.TicketData.LastEntryArea1UTC) Then
                        scanData.ScanResult = eScanResult.NOKTooManyIntervalEntries
                    End If
                Case LocalScanData.eScanDirection.Area2
                    If scanData.TicketData.ScanHistoryArea2.ScanWouldExceedMaxScansPerInterval(scanData.TicketData.LastEntryArea2UTC) Then
                        scanData.ScanResult = eScanResult.NOKTooManyIntervalEntries
                    End If
            End Select
        End If

        '
        ' Then, if the pass is locally known to be empty, we return that.
        '
        If scanData.ScanResult = eScanResult.NotSet Then
            Select Case scanData.CheckRulesFor
                Case LocalScanData.eScanDirection.Area1
                    ' A maximum of 0 means no total limit. Example: MaxTotalScansArea1 3 with
                    ' EntriesInArea1 3 is rejected, while 2 entries pass.
                    If scanData.TicketData.MaxTotalScansArea1 > 0 AndAlso scanData.TicketData.EntriesInArea1 >= scanData.TicketData.MaxTotalScansArea1 Then
                        scanData.ScanResult = eScanResult.NOKTooManyTotalEntries
                    End If
                Case LocalScanData.eScanDirection.Area2
                    If scanData.TicketData.MaxTotalScansArea2 > 0 AndAlso scanData.TicketData.EntriesInArea2 >= scanData.TicketData.MaxTotalScansArea2 Then
                        scanData.ScanResult = eScanResult.NOKTooManyTotalEntries
                    End If
            End Select
        End If
        '
        '   Then, if the ticket is already expired, report that.
        '
        If scanData.ScanResult = eScanResult.NotSet Then
            Select Case scanData.CheckRulesFor
                Case LocalScanData.eScanDirection.Area1
                    ' Minutes count from the first entry into the checked area, and only when that
                    ' first entry is set. Example: first entry 10:00 UTC with 90 minutes gives
                    ' NOKValidityExpired from 11:30 UTC on, with ValidToUTC 11:30; at 11:29 the
                    ' scan goes on to the next check.
                    If scanData.TicketData.ValidAfterFirstScanArea1_min > 0 AndAlso scanData.TicketData.FirstEntryArea1UTC > DEFAULTNULLDATE Then
                        If DateTime.UtcNow.Subtract(scanData.TicketData.FirstEntryArea1UTC).TotalMinutes >= scanData.TicketData.ValidAfterFirstScanArea1_min Then
                            scanData.ScanResult = eScanResult.NOKValidityExpired
                            scanData.ValidToUTC = scanData.TicketData.FirstEntryArea1UTC.AddMinutes(scanData.TicketData.ValidAfterFirstScanArea1_min)
                        End If
                    End If
                Case LocalScanData.eScanDirection.Area2
                    If scanData.TicketData.ValidAfterFirstScanArea2_min > 0 AndAlso scanData.TicketData.FirstEntryArea2UTC > DEFAULTNULLDATE Then
                        If DateTime.UtcNow.Subtract(scanData.TicketData.FirstEntryArea2UTC).TotalMinutes >= scanData.TicketData.ValidAfterFirstScanArea2_min Then
                            scanData.ScanResult = eScanResult.NOKValidityExpired
                            scanData.ValidToUTC = scanData.TicketData.FirstEntryArea2UTC.AddMinutes(scanData.TicketData.ValidAfterFirstScanArea2_min)
                        End If
                    End If
            End Select
        End If
        If scanData.ScanResult = eScanResult.NotSet Then
            Select Case scanData.CheckRulesFor
                Case LocalScanData.eScanDirection.Area1
                    ' Same rule in days, reached only when the minute rule did not reject.
                    ' TotalDays is fractional: with a first entry on day 0 at 12:00 and a limit of
                    ' 2 days, scans from day 2 at 12:00 on are rejected and that moment becomes
                    ' ValidToUTC.
                    If scanData.TicketData.ValidAfterFirstScanArea1_days > 0 AndAlso scanData.TicketData.FirstEntryArea1UTC > DEFAULTNULLDATE Then
                        If DateTime.UtcNow.Subtract(scanData.TicketData.FirstEntryArea1UTC).TotalDays >= scanData.TicketData.ValidAfterFirstScanArea1_days Then
                            scanData.ScanResult = eScanResult.NOKValidityExpired
                            scanData.ValidToUTC = scanData.TicketData.FirstEntryArea1UTC.AddDays(scanData.TicketData.ValidAfterFirstScanArea1_days)
                        End If
                    End If
                Case LocalScanData.eScanDirection.Area2
                    If scanData.TicketData.ValidAfterFirstScanArea2_days > 0 AndAlso scanData.TicketData.FirstEntryArea2UTC > DEFAULTNULLDATE Then
                        If DateTime.UtcNow.Subtract(scanData.TicketData.FirstEntryArea2UTC).TotalDays >= scanData.TicketData.ValidAfterFirstScanArea2_days Then
                            scanData.ScanResult = eScanResult.NOKValidityExpired
                            scanData.ValidToUTC = scanData.TicketData.FirstEntryArea2UTC.AddDays(scanData.TicketData.ValidAfterFirstScanArea2_days)
                        End If
                    End If
            End Select
        End If
        '
        ' If the scan date is invalid, check if we can tell locally.
        ' There's still possibility that we can learn that from ranges we got (later, not now)
        '

        If scanData.ScanResult = eScanResult.NotSet Then
            Select Case scanData.CheckRulesFor
                Case LocalScanData.eScanDirection.Area1
                    ' And binds tighter than Or, so this reads (start set and still in the future)
                    ' or (end set and already past); unset bounds never reject. Example: a
                    ' ValidFromArea1UTC one hour ahead gives NOKRuleIntervalMissmatch with
                    ' ValidFromUTC set to it, while ValidToUTC is set only if the end has passed
                    ' as well.
                    If validDate(scanData.TicketData.ValidFromArea1UTC) And scanData.TicketData.ValidFromArea1UTC > DateTime.UtcNow Or
                        validDate(scanData.TicketData.ValidUntilArea1UTC) And scanData.TicketData.ValidUntilArea1UTC < DateTime.UtcNow Then
                        scanData.ScanResult = eScanResult.NOKRuleIntervalMissmatch
                        If validDate(scanData.TicketData.ValidFromArea1UTC) AndAlso scanData.TicketData.ValidFromArea1UTC > DateTime.UtcNow Then
                            scanData.ValidFromUTC = scanData.TicketData.ValidFromArea1UTC
                        End If
                        If validDate(scanData.TicketData.ValidUntilArea1UTC) AndAlso scanData.TicketData.ValidUntilArea1UTC < DateTime.UtcNow Then
                            scanData.ValidToUTC = scanData.TicketData.ValidUntilArea1UTC
                        End If
                    End If
                Case LocalScanData.eScanDirection.Area2
                    ' Area2 counterpart; only the bound that was actually violated is copied into
                    ' the reply.
                    If validDate(scanData.TicketData.ValidFromArea2UTC) And scanData.TicketData.ValidFromArea2UTC > DateTime.UtcNow Or
                        validDate(scanData.TicketData.ValidUntilArea2UTC) And scanData.TicketData.ValidUntilArea2UTC < DateTime.UtcNow Then
                        scanData.ScanResult = eScanResult.NOKRuleIntervalMissmatch
                        If validDate(scanData.TicketData.ValidFromArea2UTC) AndAlso scanData.TicketData.ValidFromArea2UTC > DateTime.UtcNow Then
                            scanData.ValidFromUTC = scanData.TicketData.ValidFromArea2UTC
                        End If
                        If validDate(scanData.TicketData.ValidUntilArea2UTC) AndAlso scanData.TicketData.ValidUntilArea2UTC < DateTime.UtcNow Then
                            scanData.ValidToUTC = scanData.TicketData.ValidUntilArea2UTC
                        End If
                    End If
            End Select
        End If
        ' Then we check the TimeOfDayInterval restrictions . If we are within these, we can tell that locally, too!!
        If scanData.ScanResult = eScanResult.NotSet Then
            Select Case scanData.CheckRulesFor
                Case LocalScanData.eScanDirection.Area1
                    ' IntValue 0 means no time-of-day restriction. Only the clock times of
                    ' TimeFrom and TimeUntil count and are compared with local DateTime.Now, while
                    ' the reported bounds are converted to UTC.
                    If scanData.TicketData.ValidInTimeOfDayIntervalArea1.IntValue > 0 Then
                        Dim inInterval As Boolean = False
                        Dim tFrom As DateTime = scanData.TicketData.ValidInTimeOfDayIntervalArea1.TimeFrom
                        Dim tUntil As DateTime = scanData.TicketData.ValidInTimeOfDayIntervalArea1.TimeUntil
                        Dim wraps As Boolean = False
                        ' Example: for 09:00 to 17:00, a scan at 12:00 passes the first test and
                        ' is inside. For the overnight window 22:00 to 06:00, only times between
                        ' 06:00 and 22:00 set wraps, so 23:00 and 05:00 are inside and 12:00 is
                        ' not. With TimeFrom equal to TimeUntil neither branch below sets
                        ' inInterval, and the scan is rejected.
                        If (tFrom.TimeOfDay <= DateTime.Now.TimeOfDay AndAlso tUntil.TimeOfDay > DateTime.Now.TimeOfDay) OrElse
                            (tFrom.TimeOfDay >= DateTime.Now.TimeOfDay AndAlso tUntil.TimeOfDay < DateTime.Now.TimeOfDay) Then
                            wraps = True
                        End If
                        If tFrom.TimeOfDay < tUntil.TimeOfDay Then
                            If wraps Then inInterval = True
                        End If
                        If tFrom.TimeOfDay > tUntil.TimeOfDay AndAlso wraps = False Then
                            inInterval = True
                        End If
                        If Not (inInterval) Then
                            scanData.ValidFromUTC = tFrom.ToUniversalTime
                            scanData.ValidToUTC = tUntil.ToUniversalTime
                            scanData.ScanResult = eScanResult.NOKRuleIntervalMissmatch
                        End If
                    End If
                Case LocalScanData.eScanDirection.Area2
                    ' Area2 counterpart of the same window test.
                    If scanData.TicketData.ValidInTimeOfDayIntervalArea2.IntValue > 0 Then
                        Dim inInterval As Boolean = False
                        Dim tFrom As DateTime = scanData.TicketData.ValidInTimeOfDayIntervalArea2.TimeFrom
                        Dim tUntil As DateTime = scanData.TicketData.ValidInTimeOfDayIntervalArea2.TimeUntil
                        Dim wraps As Boolean = False
                        If (tFrom.TimeOfDay <= DateTime.Now.TimeOfDay AndAlso tUntil.TimeOfDay > DateTime.Now.TimeOfDay) OrElse
                            (tFrom.TimeOfDay >= DateTime.Now.TimeOfDay AndAlso tUntil.TimeOfDay < DateTime.Now.TimeOfDay) Then
                            wraps = True
                        End If
                        If tFrom.TimeOfDay < tUntil.TimeOfDay Then
                            If wraps Then inInterval = True
                        End If
                        If tFrom.TimeOfDay > tUntil.TimeOfDay AndAlso wraps = False Then
                            inInterval = True
                        End If
                        If Not (inInterval) Then
                            scanData.ValidFromUTC = tFrom.ToUniversalTime
                            scanData.ValidToUTC = tUntil.ToUniversalTime
                            scanData.ScanResult = eScanResult.NOKRuleIntervalMissmatch
                        End If
                    End If
            End Select
        End If

        ' Only proceed if the scan is OK, then check the permission requirements
        If scanData.ScanResult = eScanResult.NotSet Then
            ' Runs only for scans that passed every rule check, so an upgrade mismatch is reported
            ' only when nothing else failed.
            CheckUpgradeTicketScan(scanData)
        End If
        ' Check if the scan is OK so far. If yes, set it to Ok.
        ' We can tell this scan result immediatelly because we did all checks locally.
        If scanData.ScanResult = eScanResult.NotSet Then
            ' ScanAction is compared for equality here, not as a bit mask, so CommitmentNecessary
            ' combined with other bits takes the Else branch.
            If scanData.ScanAction = eScanAction.CommitmentNecessary Then
                'Non-committing scans can never be Pending or OK. We just test if they would work
                scanData.ScanResult = eScanResult.OKPleaseCommit
                ' CommitmentTimeout_ms is set together with every OKPleaseCommit this method
                ' produces, so the client always learns how long the confirmation may take.
                scanData.CommitmentTimeout_ms = _ScanCommitTimeout_s * 1000
            Else
                ' The scan passed every local check.
                scanData.ScanResult = eScanResult.OK
            End If
        End If

        ' DemandConfirmation turns a passing result into OKPleaseCommit, so the scan is recorded
        ' only after CommitLocalScan.
        If TransDef.scanIsOK(scanData.ScanResult) AndAlso scanData.TicketData.DemandConfirmation Then
            ' From here on, the confirmation rules only turn a passing result into OKPleaseCommit;
            ' none of them rejects a scan.
            scanData.ScanResult = eScanResult.OKPleaseCommit
            scanData.CommitmentTimeout_ms = _ScanCommitTimeout_s * 1000
        End If
        ' Personalization requirement handling
        '
        If overridePersonalizationRequirements = False AndAlso
            TransDef.scanIsOK(scanData.ScanResult) AndAlso
            (scanData.TicketData.PersonalizationSettings And ePersonalizationSettings.PersonalizationChecksEnabled) = ePersonalizationSettings.PersonalizationChecksEnabled Then
            ' The scan stays OK in two cases: the ticket is personalized on site without
            ' OnSitePersonalizationMandatoryWhenAlreadyPersonalized, or it is pre-personalized
            ' without OnSitePersonalizationMandatoryWhenPrePersonalized. Every other case becomes
            ' OKPleaseCommit.
            If (scanData.TicketData.PersonalizationStatus And ePersonalizationStatus.OnSitePersonalized) = 0 OrElse
                (scanData.TicketData.PersonalizationSettings And ePersonalizationSettings.OnSitePersonalizationMandatoryWhenAlreadyPersonalized) = ePersonalizationSettings.OnSitePersonalizationMandatoryWhenAlreadyPersonalized Then
                ' Example: checks enabled, a ticket only pre-personalized and
                ' OnSitePersonalizationMandatoryWhenPrePersonalized off. The outer test holds
                ' because OnSitePersonalized is missing, the inner one fails, and the scan keeps
                ' its result.
                If (scanData.TicketData.PersonalizationStatus And ePersonalizationStatus.PrePersonalized) = 0 OrElse
                    (scanData.TicketData.PersonalizationSettings And ePersonalizationSettings.OnSitePersonalizationMandatoryWhenPrePersonalized) = ePersonalizationSettings.OnSitePersonalizationMandatoryWhenPrePersonalized Then
                    scanData.ScanResult = eScanResult.OKPleaseCommit
                    scanData.CommitmentTimeout_ms = _ScanCommitTimeout_s * 1000
                End If

            End If
        End If
        ' Green Pass requirement handling
        '
        If overrideGreenPassRequirements = False AndAlso
            TransDef.scanIsOK(scanData.ScanResult) AndAlso
            (scanData.TicketData.GreenPassSettings And eGreenPassSettings.GreenPass_Required) = eGreenPassSettings.GreenPass_Required Then
            ' With GreenPass_Required, only a ticket already green-passed on site and without
            ' ConfirmScan keeps its result. overrideGreenPassRequirements True skips this step, as
            ' prepareSharedMediumScan and CommitSharedMediumScan do.
            If (scanData.TicketData.GreenPassStatus And eGreenPassStatus.OnSiteGreenPassed) = 0 OrElse
                (scanData.TicketData.GreenPassSettings And eGreenPassSettings.ConfirmScan) = eGreenPassSettings.ConfirmScan Then
                scanData.ScanResult = eScanResult.OKPleaseCommit
                scanData.CommitmentTimeout_ms = _ScanCommitTimeout_s * 1000
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks the presented upgrade ticket against the scanned ticket and acts only on upgrade
    ''' scans of upgrade events. The upgrade barcode is looked up in the current area change, and
    ''' only the first hit is used. Its UpgradeServerEventID must name the scanned ticket's server
    ''' event, which is checked first; with DemandSamePL the price levels must match as well.
    ''' </summary>
    Private Sub CheckUpgradeTicketScan(scanData As LocalScanData)
        If (scanData.ScanAction And eScanAction.UpgradeScan) = eScanAction.UpgradeScan AndAlso scanData.TicketData.IsUpgradeEvent Then
            ' We have to check if the upgrade ticket is valid for this ticket
            Dim tix As List(Of LocalTicketInfo) = GetTicketInfoByBarcode(scanData.EncNonce, scanData.UpgradeTicketBarcode, scanData.AreaChange.AreachangeID)
            Dim uts As New LocalTicketInfo
            ' An unknown upgrade barcode ends the scan with an exception instead of a NOK result.
            If tix.Count = 0 Then
                ' This case only guards against inconsistent test data
                Throw New ApplicationException("Received upgrade scan with unknown upgrade barcode")
            End If
            uts = tix(0)
            If uts.UpgradeServerEventID <> scanData.TicketData.ServerEventID Then
                scanData.ScanResult = eScanResult.NOKUpgradeEventDoesntMatch
            Else
                If uts.DemandSamePL AndAlso uts.PriceLevel <> scanData.TicketData.PriceLevel Then
                    scanData.ScanResult = eScanResult.NOKUpgradePLDoesntMatch
                End If
            End If
        End If
    End Sub

    ' Old Version. Will be removed when old version withdrawn.
    '
    Private Sub insertScanList(scanDataList As List(Of LocalScanData), instanceName As String)
        ' Each scan is recorded in list order with no personalization or green pass data; if
        ' RegisterScan throws, the loop stops and later scans are not passed on.
        For Each scanData As LocalScanData In scanDataList
            RegisterScan(scanData, 0, instanceName, "", ePersonalizationStatus.unset, eGreenPassStatus.unset, "")
        Next
    End Sub

    ' Prepare Shared Medium scan
    '
    Private Function prepareSharedMediumScan(scanData As LocalScanData, checkForSourceArea As Boolean) As List(Of SharedMediumElementRX)
        ' Builds one element per permission that belongs to the same local event as the selected
        ' ticket; permissions of other events on the medium are left out. Each copy is evaluated
        ' on its own with both overrides True, so personalization and green pass rules are not
        ' applied to the elements.
        Dim rv As New List(Of SharedMediumElementRX)
        For Each ltiX As LocalTicketInfo In scanData.PermissionList
            If ltiX.LocalEventID = scanData.TicketData.LocalEventID Then
                Dim scanData_X As LocalScanData = scanData.CreateSharedMediumCopy(ltiX)
                getScanResult(scanData_X, checkForSourceArea, True, True)
                rv.Add(scanData_X.ToSharedMediumElementRX)
            End If
        Next
        Return rv
    End Function

    ' Commit Shared Medium - Allows Multiple Tickets to enter with one ticket scan
    '
    Public Sub CommitSharedMediumScan(trO As Transaction, curAreaChange As ClientSession.AreaChange, allAreaChangeIDs() As Integer, checkSourceArea As Boolean, instanceName As String) Implements ILocalStore.CommitSharedMediumScan
        ' Each element is evaluated again against the ticket data loaded by its ServerTicketID in
        ' the current area change and must match the transmitted result, scan text and flags. Any
        ' difference throws SharedMediumScan_Result_differs with both sides listed. Recording
        ' happens only after the loop, so one failing element means no element of the request is
        ' recorded.
        Dim elementsTX As List(Of SharedMediumElementTX) = trO.getAll(Of SharedMediumElementTX)
        Dim scanList As New List(Of LocalScanData)
        For Each element As SharedMediumElementTX In elementsTX

            ' Only elements reported as OK or OKPleaseCommit may be committed; anything
            ' else means the transmitted and local ticket models differ.
            If element.SharedMediumElementRX.result <> eScanResult.OK AndAlso element.SharedMediumElementRX.result <> eScanResult.OKPleaseCommit Then
                Throw New EVACException(EVACException.eErrorCode.SharedMediumScan_cannot_commit_NOK_scans)
            End If
            Dim elementScanTX = element.SharedMediumElementRX.GetScanTX()
            Dim scanData As New LocalScanData(elementScanTX, curAreaChange, allAreaChangeIDs, trO.Header.terminalNr, instanceName, "", ePersonalizationStatus.unset, eGreenPassStatus.unset, "")
            scanData.TicketData = GetTicketInfoByServerTicketIDAndAreaChangeID(elementScanTX.EncNonce, element.SharedMediumElementRX.ServerTicketID, curAreaChange.AreachangeID)
            ' Both overrides are True, as in prepareSharedMediumScan, so both evaluations apply
            ' the same rules and a difference comes from changed ticket data or a different time.
            getScanResult(scanData, checkSourceArea, True, True)
            Dim localScanRX = scanData.ToScanRX(False, False)
            ' Scan texts are compared in their deserialized form on both sides.
            If localScanRX.result <> element.SharedMediumElementRX.result Or
               SerDes.deSerStr(localScanRX.scanText) <> SerDes.deSerStr(element.SharedMediumElementRX.scanText) Or
               localScanRX.scanFlags <> element.SharedMediumElementRX.scanFlags Then
                Dim sb As New StringBuilder
                sb.Append("MultiPermission Commitment failure: " & vbCrLf)
                sb.Append("ServerTicketID " & element.SharedMediumElementRX.ServerTicketID & ", AreaChangeID " & curAreaChange.AreachangeID & ", LocalTicketID " & scanData.TicketData.LocalTicketID & ", LocalEventID " & scanData.TicketData.LocalEventID & vbCrLf)
                sb.Append(element.SharedMediumElementRX.result.ToString & " transmitted, " & localScanRX.result.ToString & " locally" & vbCrLf)
                sb.Append(SerDes.deSerStr(element.SharedMediumElementRX.scanText) & " transmitted, " & SerDes.deSerStr(localScanRX.scanText) & " locally" & vbCrLf)
                sb.Append(CType(element.SharedMediumElementRX.scanFlags, Integer).ToString & " transmitted, " & CType(localScanRX.scanFlags, Integer).ToString & " locally" & vbCrLf)
                Throw New EVACException(EVACException.eErrorCode.SharedMediumScan_Result_differs, sb.ToString)
            End If
            ' The transmitted element is marked OK in place once it matches.
            element.SharedMediumElementRX.result = eScanResult.OK
            scanList.Add(scanData)
        Next
        insertScanList(scanList, instanceName)
        Dim commitRX As New SharedMediumCommitRX
        ' Example: three matching elements give CommitedPersons 3; a request without elements
        ' records nothing and reports 0.
        commitRX.CommitedPersons = scanList.Count
        trO.changePayLoad(eTransType.sharedMediumScan, commitRX)
    End Sub
    ''' <summary>
    ''' A DateTime of Nothing, which is DateTime.MinValue, and any date up to DEFAULTNULLDATE count
    ''' as unset.
    ''' </summary>
    Private Function validDate(inpDateUTC As DateTime) As Boolean
        If inpDateUTC = Nothing Then
            Return False
        ElseIf inpDateUTC <= DEFAULTNULLDATE Then
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Raises the priority flag before requesting Scanning ownership. A Scanning request may take
    ''' over a context that another thread handed to Scanning in WaitIfScanIsRunning. Non-empty
    ''' additional data is passed through Util.Ep6 before it is returned.
    ''' </summary>
    Public Function GetAdditionalEventDataByServerEventID(serverEventID As Integer) As AdditionalBinaryData Implements ILocalStore.GetAdditionalEventDataByServerEventID
        PrepareForPriorityDBAction()
        RequestOwnership(eDBContextOwner.Scanning)
        Try
            Dim rv As New AdditionalBinaryData
            Dim ev As TransDef.ClientSyncDLEventRX = GetEventByServerEventId(serverEventID)
            rv.AdditionalData = ev.AdditionalData
            rv.OwnerPublicKey = ev.OwnerPublicKey
            If rv.AdditionalData IsNot Nothing AndAlso rv.AdditionalData.Length > 0 Then
                rv.AdditionalData = Util.Ep6(rv.AdditionalData)
            End If
            Return rv
        Finally
            GiveBackOwnership(eDBContextOwner.Scanning)
        End Try
    End Function
    Public Sub MarkScansAsUploaded(tx As List(Of TransDef.ClientSyncULScanTX), rx As TransDef.ClientSyncULRX) Implements ILocalStore.MarkScansAsUploaded
        ' Guard entries are written before the uploads are marked, so a download processed
        ' afterwards finds them in ShouldOverwriteAreaID and ShouldWriteSyncDownload; both steps
        ' run under the same Synchronization ownership.
        RequestOwnership(eDBContextOwner.Synchronization)
        Try
            RegisterScanUpload(tx)
            MarkScansAsUploadedInternal(tx, rx)
        Finally
            GiveBackOwnership(eDBContextOwner.Synchronization)
        End Try

    End Sub
    '
    ' This is to tell wether a ticket has been added by MarkScansAsUploaded. If yes, then there is a local entry in the database and we
    ' set the UploadFromClient flag, which will prevent from the area being reset by syncDL.
    '

    Private ReadOnly Property CacheGuardDict As Dictionary(Of Integer, Dictionary(Of GuardKey, TicketInfoEntry))
        Get
            If _useSharedCaches Then Return _SharedCacheGuardDict
            Return _PrivateCacheGuardDict
        End Get
    End Property
    ''' <summary>
    ''' Outer key is the ServerTicketID, inner key the ticket and area change pair. The outer
    ''' dictionary object is the lock taken by writers and by cleanup.
    ''' </summary>
    Private Shared _SharedCacheGuardDict As New Dictionary(Of Integer, Dictionary(Of GuardKey, TicketInfoEntry))
    Private _PrivateCacheGuardDict As Dictionary(Of Integer, Dictionary(Of GuardKey, TicketInfoEntry))
    ''' <summary>
    ''' A Structure, so the two fields are compared by value when the key is looked up in a
    ''' Dictionary.
    ''' </summary>
    Private Structure GuardKey
        Public ServerTicketID As Integer
        Public AreaChangeID As Integer
        Public Overrides Function ToString() As String
            Return ServerTicketID & "|" & AreaChangeID
        End Function
    End Structure
    ''' <summary>
    ''' EntryDateUTC records when the guard was written, not when the scan happened; CleanUpDict
    ''' ages entries by it.
    ''' </summary>
    Private Class TicketInfoEntry
        Public EntryDateUTC As DateTime
        Public LTI As LocalTicketInfo
    End Class
    ''' <summary>
    ''' Holds one upload together with its key and the ticket data read before the lock is taken.
    ''' </summary>
    Private Class ToStore
        Public key As GuardKey
        Public scan As TransDef.ClientSyncULScanTX
        Public lti As LocalTicketInfo
    End Class

    ''' <summary>
    ''' Guard entries are created only for OK uploads with both IDs set and a scan date
    ''' within the last minute. Ticket data is read before the lock is taken, so the DB read
    ''' does not hold CacheGuardDict.
    ''' </summary>
    Private Sub RegisterScanUpload(tx As List(Of TransDef.ClientSyncULScanTX))
        ' Put valid scan uploads in a To-Store list where the LocalTicketData is asserted
        Dim storeList As New List(Of ToStore)
        For Each scan As TransDef.ClientSyncULScanTX In tx
            ' Example: a scan dated 12:00:30 UTC uploaded at 12:01:20 gets a guard, while the same
            ' scan uploaded at 12:01:40 does not.
            If scan.ScanDateUTC.AddMinutes(1) > DateTime.UtcNow Then
                If scan.ServerTicketID > 0 AndAlso scan.AreaChangeID > 0 AndAlso scan.result = eScanResult.OK Then
                    ' Read with encNonce 0 outside the lock; if the lookup yields Nothing,
                    ' ShouldOverwriteAreaID and ShouldWriteSyncDownload treat the entry as no
                    ' guard.
                    Dim lti = GetTicketInfoByServerTicketIDAndAreaChangeID(0, scan.ServerTicketID, scan.AreaChangeID)
                    Dim k As New GuardKey
                    k.ServerTicketID = scan.ServerTicketID
                    k.AreaChangeID = scan.AreaChangeID
                    storeList.Add(New ToStore With {.key = k, .scan = scan, .lti = lti})
                End If
            End If
        Next
        If storeList.Count > 0 Then
            SyncLock CacheGuardDict
                For Each ts In storeList
                    If CacheGuardDict.ContainsKey(ts.scan.ServerTicketID) = False Then
                        CacheGuardDict.Add(ts.scan.ServerTicketID, New Dictionary(Of GuardKey, TicketInfoEntry))
                    End If
                    ' A later upload for the same key replaces the entry and restarts its
                    ' one-minute age.
                    CacheGuardDict(ts.scan.ServerTicketID)(ts.key) = New TicketInfoEntry With {.EntryDateUTC = DateTime.UtcNow,
                                                                                                .LTI = ts.lti}
                Next
            End SyncLock
        End If
    End Sub
    Private _lastCleanupUTC As DateTime = DateTime.UtcNow
    ''' <summary>
    ''' Drops all guards of a ticket together, and only once every entry for it is at least a minute
    ''' old. Example: entries written at 12:00:10 and 12:00:50 keep the ticket until 12:01:50. Runs
    ''' at most once a minute, called from the download checks.
    ''' </summary>
    Private Sub CleanUpDict()
        ' Count is read before the lock; the lock is taken only when a cleanup is due.
        If CacheGuardDict.Count > 0 Then
            ' Remove the scan upload guard entries which are older than 60 seconds.
            ' Only cleanup the dict at most once per minute
            If _lastCleanupUTC.AddMinutes(1) < DateTime.UtcNow Then
                SyncLock CacheGuardDict
                    Dim cleanupTickets As New List(Of Integer)
                    For Each kvpPerSTI As KeyValuePair(Of Integer, Dictionary(Of GuardKey, TicketInfoEntry)) In CacheGuardDict
                        ' Check one particular ServerTicketID 
                        Dim hasYoungValues As Boolean = False
                        For Each kvpPerAC As KeyValuePair(Of GuardKey, TicketInfoEntry) In kvpPerSTI.Value
                            If kvpPerAC.Value.EntryDateUTC.AddMinutes(1) > DateTime.UtcNow Then
                                ' Found an area update which is not older than 60 seconds - keep looking for more
                                hasYoungValues = True
                            End If
                        Next
                        If hasYoungValues = False Then
                            ' If there are no young values in the dict, the TicketData can be deleted
                            cleanupTickets.Add(kvpPerSTI.Key)
                        End If
                    Next
                    For Each sti As Integer In cleanupTickets
                        CacheGuardDict.Remove(sti)
                    Next
                    ' The timestamp moves only when a cleanup ran, so an empty dictionary never
                    ' postpones the next cleanup.
                    _lastCleanupUTC = DateTime.UtcNow
                End SyncLock
            End If
        End If
    End Sub
    ''' <summary>
    ''' True while the guard dictionary holds an entry for the ticket; entries older than a minute
    ''' still count until CleanUpDict removes them.
    ''' </summary>
    Protected Function WasScannedRecently(serverTicketID As Integer, areaChangeID As Integer) As Boolean
        If CacheGuardDict.ContainsKey(serverTicketID) Then Return True
        Return False
    End Function
    ''' <summary>
    ''' Returns the area ID to keep instead of the downloaded one, or 0 to accept the download. The
    ''' local area wins only when a guard exists for this ticket and area change, the two areas
    ''' differ, and the local latest entry, the later of its two area timestamps, is newer at 10 ms
    ''' resolution than the downloaded one.
    ''' </summary>
    Protected Function ShouldOverwriteAreaID(srx As TransDef.ClientSyncDLTicketRX_164) As Integer
        CleanUpDict()
        Dim lti As LocalTicketInfo = Nothing
        SyncLock CacheGuardDict
            If CacheGuardDict.ContainsKey(srx.TicketID) = False Then Return 0
            Dim gk As New GuardKey
            gk.ServerTicketID = srx.TicketID
            gk.AreaChangeID = srx.AreaChangeID
            If CacheGuardDict(srx.TicketID).ContainsKey(gk) = False Then Return 0
            lti = CacheGuardDict(srx.TicketID)(gk).LTI
        End SyncLock
        If lti Is Nothing Then Return 0
        If srx.CurAreaID = lti.curAreaID Then Return 0
        ' Now we have to find out which one is younger by comparing the latest entry date (considering both areas)
        Dim stiAreaLast As Long = Math.Max(srx.LastEntryArea1UTC.Ticks, srx.LastEntryArea2UTC.Ticks)
        Dim ltiAreaLast As Long = Math.Max(lti.LastEntryArea1UTC.Ticks, lti.LastEntryArea2UTC.Ticks)
        ' Example: a downloaded latest entry of 12:00:00.004 and a local one of 12:00:00.020 round
        ' to .000 and .020, so the local area is kept; with a local 12:00:00.004 both round alike
        ' and 0 is returned.
        If To10msAccuracy(stiAreaLast) < To10msAccuracy(ltiAreaLast) Then
            Return lti.curAreaID
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Decides whether a downloaded ticket should be written. Without a usable guard entry it
    ''' returns True. With one it compares the download against the ticket data captured at upload
    ''' time and writes only when something differs, so a download that merely repeats the
    ''' just-uploaded state is skipped. An equal sync element ID means no write, whatever else
    ''' differs.
    ''' </summary>
    Protected Function ShouldWriteSyncDownload(srx As TransDef.ClientSyncDLTicketRX_164) As Boolean
        CleanUpDict()
        Dim lti As LocalTicketInfo = Nothing
        SyncLock CacheGuardDict
            If CacheGuardDict.ContainsKey(srx.TicketID) = False Then Return True
            Dim gk As New GuardKey
            gk.ServerTicketID = srx.TicketID
            gk.AreaChangeID = srx.AreaChangeID
            If CacheGuardDict(srx.TicketID).ContainsKey(gk) = False Then Return True
            lti = CacheGuardDict(srx.TicketID)(gk).LTI
        End SyncLock
        If lti Is Nothing Then Return True
        ' Both sides are clamped in place so that unset dates, whatever early value they carry,
        ' compare equal; this changes srx and the guarded ticket data.
        If srx.AllowedFromArea1UTC <= DEFAULTNULLDATE Then srx.AllowedFromArea1UTC = DEFAULTNULLDATE
        If srx.AllowedUntilArea1UTC <= DEFAULTNULLDATE Then srx.AllowedUntilArea1UTC = DEFAULTNULLDATE
        If srx.FirstEntryArea1UTC <= DEFAULTNULLDATE Then srx.FirstEntryArea1UTC = DEFAULTNULLDATE
        If srx.LastEntryArea1UTC <= DEFAULTNULLDATE Then srx.LastEntryArea1UTC = DEFAULTNULLDATE
        If lti.ValidFromArea1UTC <= DEFAULTNULLDATE Then lti.ValidFromArea1UTC = DEFAULTNULLDATE
        If lti.ValidUntilArea1UTC <= DEFAULTNULLDATE Then lti.ValidUntilArea1UTC = DEFAULTNULLDATE
        If lti.FirstEntryArea1UTC <= DEFAULTNULLDATE Then lti.FirstEntryArea1UTC = DEFAULTNULLDATE
        If lti.LastEntryArea1UTC <= DEFAULTNULLDATE Then lti.LastEntryArea1UTC = DEFAULTNULLDATE
        If srx.AllowedFromArea2UTC <= DEFAULTNULLDATE Then srx.AllowedFromArea2UTC = DEFAULTNULLDATE
        If srx.AllowedUntilArea2UTC <= DEFAULTNULLDATE Then srx.AllowedUntilArea2UTC = DEFAULTNULLDATE
        If srx.FirstEntryArea2UTC <= DEFAULTNULLDATE Then srx.FirstEntryArea2UTC = DEFAULTNULLDATE
        If srx.LastEntryArea2UTC <= DEFAULTNULLDATE Then srx.LastEntryArea2UTC = DEFAULTNULLDATE
        If lti.ValidFromArea2UTC <= DEFAULTNULLDATE Then lti.ValidFromArea2UTC = DEFAULTNULLDATE
        If lti.ValidUntilArea2UTC <= DEFAULTNULLDATE Then lti.ValidUntilArea2UTC = DEFAULTNULLDATE
        If lti.FirstEntryArea2UTC <= DEFAULTNULLDATE Then lti.FirstEntryArea2UTC = DEFAULTNULLDATE
        If lti.LastEntryArea2UTC <= DEFAULTNULLDATE Then lti.LastEntryArea2UTC = DEFAULTNULLDATE

        '
        ' Now we compare all the fields.
        ' Every field or range of the download model is inside srx whilst the LocalTicketInfo class in this library
        ' holds the fields being saved into the DB.
        ' In error messages, the srx field is always first listed (left side of comparison) and the LocalTicketInfo field is always listed
        ' first after a comma.
        '
        ' If the element ID is the same, don't save (selective sync)
        If srx.ElementID = lti.SyncElementID Then
            Return False
        End If

        ' Look for General changes (First Check)
        If To10msAccuracy(srx.TicketUpdateDateUTC) <> To10msAccuracy(lti.ServerTicketUpdateDateUTC) Then
            Return True
        ElseIf srx.EntriesInArea1 > lti.EntriesInArea1 OrElse
                srx.EntriesInArea2 > lti.EntriesInArea2 OrElse
                To10msAccuracy(srx.LastEntryArea1UTC) > To10msAccuracy(lti.LastEntryArea1UTC) OrElse
                To10msAccuracy(srx.LastEntryArea2UTC) > To10msAccuracy(lti.LastEntryArea2UTC) OrElse
                srx.Flags <> (lti.Flags And Not eTicketFlags.UploadedFromClient) Then
            Return True
        End If
        ' Look for Area Specific changes (Second Check)
        If srx.AllowedFromArea1UTC <> lti.ValidFromArea1UTC OrElse
           srx.AllowedUntilArea1UTC <> lti.ValidUntilArea1UTC OrElse
           srx.MaxTotalScansArea1 <> lti.MaxTotalScansArea1 OrElse
           srx.ValidAfterFirstScanArea1_min <> lti.ValidAfterFirstScanArea1_min_asInDB OrElse
           srx.ValidInTimeOfDayIntervalArea1.IntValue <> lti.ValidInTimeOfDayIntervalArea1.IntValue OrElse
           srx.ScanHistoryArea1.IntervalLength <> lti.ScanHistoryArea1.IntervalLength OrElse
           srx.ScanHistoryArea1.MaxScansPerInterval <> lti.ScanHistoryArea1.MaxScansPerInterval OrElse
           (srx.ScanHistoryArea1.IntervalLength > 0 AndAlso
            srx.ScanHistoryArea1.ScanIntervalUnit <> lti.ScanHistoryArea1.ScanIntervalUnit) OrElse
           srx.AllowedFromArea2UTC <> lti.ValidFromArea2UTC OrElse
           srx.AllowedUntilArea2UTC <> lti.ValidUntilArea2UTC OrElse
           srx.MaxTotalScansArea2 <> lti.MaxTotalScansArea2 OrElse
           srx.ValidAfterFirstScanArea2_min <> lti.ValidAfterFirstScanArea2_min_asInDB OrElse
           srx.ValidInTimeOfDayIntervalArea2.IntValue <> lti.ValidInTimeOfDayIntervalArea2.IntValue OrElse
           srx.ScanHistoryArea2.IntervalLength <> lti.ScanHistoryArea2.IntervalLength OrElse
           srx.ScanHistoryArea2.MaxScansPerInterval <> lti.ScanHistoryArea2.MaxScansPerInterval OrElse
            (
                srx.ScanHistoryArea2.IntervalLength > 0 AndAlso
                srx.ScanHistoryArea2.ScanIntervalUnit <> lti.ScanHistoryArea2.ScanIntervalUnit
            ) Then

            Return True
        End If

        ' Look for Personalization changes (Third Check)
        If srx.NOKImageMediaID <> lti.NOKImageMediaID OrElse
            srx.NOKSoundMediaID <> lti.NOKSoundMediaID OrElse
            srx.NOKSpecialRGB <> lti.NOKSpecialRGB OrElse
            srx.OKImageMediaID <> lti.OKImageMediaID OrElse
            srx.OKSoundMediaID <> lti.OKSoundMediaID OrElse
            srx.OKSpecialRGB <> lti.OKSpecialRGB Then
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Rounds to the nearest 10 ms, since 100000 ticks of 100 ns are 10 ms. Math.Round uses
    ''' banker's rounding, so an exact half step goes to the even neighbour. Example: 1234567 ticks
    ''' are 12.34567 steps, round to 12 and come back as 1200000 ticks.
    ''' </summary>
    Protected Function To10msAccuracy(inpDate As DateTime) As DateTime
        Return New DateTime(CLng(Math.Round(inpDate.Ticks / 100000)) * 10 * 10000)
    End Function
    ''' <summary>
    ''' Same rounding for raw tick counts, as used on the Math.Max results in ShouldOverwriteAreaID.
    ''' </summary>
    Protected Function To10msAccuracy(inpDate As Long) As Long
        Return CLng(Math.Round(inpDate / 100000)) * 10 * 10000
    End Function
    ''
    ''' Implementation of client sync (data download)
    ''
    Public Function SyncIdling_DeleteUnusedTickets() As Integer Implements ILocalStore.SyncIdling_DeleteUnusedTickets
        ' Returns how many event IDs were passed to DeleteTickets, or 0 when shutdown has begun or
        ' no list comes back; the IDs are fetched before the shutdown test.
        Dim ids As List(Of Integer) = GetEventIDsToDelete()
        If Shutdown OrElse ids Is Nothing Then Return 0
        DeleteTickets(ids)
        Return ids.Count
    End Function

    ''' <summary>
    ''' Keyed by local event ID; several local events can share one server event ID, which
    ''' GetEventByServerEventId resolves. Reads and writes of its contents lock the dictionary
    ''' object.
    ''' </summary>
    Private ReadOnly Property EventCache As Dictionary(Of Integer, TransDef.ClientSyncDLEventRX)
        Get
            If _useSharedCaches Then Return _SharedEventCache
            Return _PrivateEventCache
        End Get
    End Property
    Private Shared ReadOnly _SharedEventCache As New Dictionary(Of Integer, TransDef.ClientSyncDLEventRX)
    Private ReadOnly _PrivateEventCache As Dictionary(Of Integer, TransDef.ClientSyncDLEventRX)
    ''' <summary>
    ''' Replaces the contents rather than the dictionary, so the object used as lock stays the same
    ''' for every caller. The update stamp written here is what RefreshEventCacheIfNeeded compares
    ''' with the change stamp.
    ''' </summary>
    Private Sub SetEventCache(newDict As Dictionary(Of Integer, TransDef.ClientSyncDLEventRX))
        SyncLock EventCache
            EventCache.Clear()
            For Each kvp As KeyValuePair(Of Integer, TransDef.ClientSyncDLEventRX) In newDict
                EventCache.Add(kvp.Key, kvp.Value)
            Next
            If _useSharedCaches Then
                _SharedEventCacheUpdateDateUTC = DateTime.UtcNow
            Else
                _PrivateEventCacheUpdateDateUTC = DateTime.UtcNow
            End If
        End SyncLock
    End Sub
    ''' <summary>
    ''' Set after the first load; in shared mode one instance's load counts for all.
    ''' </summary>
    Private Property EventCacheInitialized As Boolean
        Get
            If _useSharedCaches Then Return _SharedEventCacheInitialized
            Return _PrivateEventCacheInitialized
        End Get
        Set(value As Boolean)
            If _useSharedCaches Then
                _SharedEventCacheInitialized = value
            Else
                _PrivateEventCacheInitialized = value
            End If
        End Set
    End Property
    Private Shared _SharedEventCacheInitialized As Boolean = False
    Private _PrivateEventCacheInitialized As Boolean = False
    ''
    ''' Return the list of Additional Data mapped by ServerEventID
    ' 
    Public Function GetAdditionalEventDataList(domainID As Integer) As Dictionary(Of Integer, AdditionalBinaryData) Implements ILocalStore.GetAdditionalEventDataList
        ' Collects the additional data of active, non-upgrade events of the domain, 0 meaning all
        ' domains, that carry a public key or additional data. Values are walked in reverse and an
        ' existing key is never replaced, so per ServerEventID the entry met first in that reverse
        ' order wins. The key is copied with ToArray; the data goes through Util.Ep6 for all
        ' domains and Util.Ep5 for a single domain.
        RequestOwnership(eDBContextOwner.Scanning)
        Try
            InitEventCacheIfNeeded()
            Dim rv As New Dictionary(Of Integer, AdditionalBinaryData)
            ' First we make sure, that we're not trying to read the cache while manipulating it...
            SyncLock EventCache
                ' Then we build a dict with all the additional data.
                ' This will override the values of previous versions of the event.
                For Each ev As TransDef.ClientSyncDLEventRX In EventCache.Values.Reverse()
                    If domainID = 0 OrElse ev.DomainID = domainID Then
                        If ev.ActiveFlag Then
                            If ev.IsUpgradeEvent = False Then
                                If ev.OwnerPublicKeyLength > 0 OrElse ev.AdditionalDataLength > 0 Then
                                    If Not (rv.ContainsKey(ev.ServerEventID)) Then
                                        Dim aed As New AdditionalBinaryData
                                        If ev.OwnerPublicKeyLength > 0 Then
                                            aed.OwnerPublicKey = ev.OwnerPublicKey.ToArray
                                        End If
                                        If ev.AdditionalDataLength > 0 Then
                                            If domainID = 0 Then
                                                aed.AdditionalData = Util.Ep6(ev.AdditionalData)
                                            Else
                                                aed.AdditionalData = Util.Ep5(ev.AdditionalData)

                                            End If
                                        End If
                                        rv.Add(ev.ServerEventID, aed)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End SyncLock
            Return rv
        Finally
            GiveBackOwnership(eDBContextOwner.Scanning)
        End Try
    End Function
    ''' <summary>
    ''' Loads the cache on first use and then answers from memory only, without the change-stamp
    ''' refresh; an unknown ID yields a newly constructed event.
    ''' </summary>
    Protected Function GetEventByLocalEventID(localEventId As Integer) As TransDef.ClientSyncDLEventRX
        InitEventCacheIfNeeded()
        SyncLock EventCache
            If EventCache.ContainsKey(localEventId) Then
                Return EventCache(localEventId)
            End If
            Return New TransDef.ClientSyncDLEventRX(1)
        End SyncLock
    End Function

    Protected Function GetEventByServerEventId(serverEventId As Integer) As TransDef.ClientSyncDLEventRX
        ' If the Data isn't initialized or the shared cache is empty,
        ' it did not get initialized because it is the only process running.
        ' so we just read the cache with the latest data from file.
        If EventCacheInitialized = False OrElse EventCache.Count = 0 Then
            InitEventCache()
        End If
        ' Among local events sharing the server event ID, the one with the highest
        ' MinSyncElementID wins. Example: versions with MinSyncElementID 5 and 9 return the 9 one.
        ' The search starts at -1, so a single version with 0 is still found; no match returns the
        ' newly constructed event.
        Dim rv As New TransDef.ClientSyncDLEventRX(1)
        Dim curMinSync As Integer = -1
        SyncLock EventCache
            For Each ev As TransDef.ClientSyncDLEventRX In EventCache.Values
                If ev.ServerEventID = serverEventId AndAlso ev.MinSyncElementID > curMinSync Then
                    rv = ev
                    curMinSync = ev.MinSyncElementID
                End If
            Next
        End SyncLock
        Return rv
    End Function

    ''' <summary>
    ''' Same list as GetSyncedEventList, taken under Synchronization ownership, which a caller
    ''' already holding it receives again at once.
    ''' </summary>
    Public Function GetEventListForSyncing(domainID As Integer) As List(Of TransDef.ClientSyncDLEventRX)
        RequestOwnership(eDBContextOwner.Synchronization)
        Try
            Return GetEventList_Internal(domainID)
        Finally
            GiveBackOwnership(eDBContextOwner.Synchronization)
        End Try
    End Function

    ''' <summary>
    ''' Same list under the Other context, whose requests always go through the ownership claim.
    ''' </summary>
    Public Function GetSyncedEventList(domainID As Integer) As List(Of TransDef.ClientSyncDLEventRX) Implements ILocalStore.GetSyncedEventList
        RequestOwnership(eDBContextOwner.Other)
        Try
            Return GetEventList_Internal(domainID)
        Finally
            GiveBackOwnership(eDBContextOwner.Other)
        End Try
    End Function
    ''' <summary>
    ''' Loads the cache if needed, reloads it when the event list changed after the last load, and
    ''' returns a new list built with ToList, so callers can change the list without changing the
    ''' cache. domainID 0 returns every event.
    ''' </summary>
    Private Function GetEventList_Internal(domainID As Integer) As List(Of TransDef.ClientSyncDLEventRX)
        InitEventCacheIfNeeded()
        RefreshEventCacheIfNeeded()
        SyncLock EventCache
            If domainID = 0 Then
                Return EventCache.Values.ToList
            Else
                Dim rv As New List(Of TransDef.ClientSyncDLEventRX)
                For Each ev As TransDef.ClientSyncDLEventRX In EventCache.Values.ToList
                    If ev.DomainID = domainID Then
                        rv.Add(ev)
                    End If
                Next
                Return rv
            End If
        End SyncLock
    End Function
    ''' <summary>
    ''' Local IDs of events active by flag or schedule across all domains; no ownership is
    ''' requested.
    ''' </summary>
    Public Function GetCurrentActiveLocalEventIDs() As List(Of Integer)
        Dim rv As New List(Of Integer)
        For Each ev As TransDef.ClientSyncDLEventRX In GetEventList_Internal(0)
            If ev.ActiveByFlagOrSchedule Then
                rv.Add(ev.LocalEventID)
            End If
        Next
        Return rv
    End Function

    ''' <summary>
    ''' The database read runs while the cache lock is held, so readers wait for the reload instead
    ''' of seeing the cache between Clear and refill.
    ''' </summary>
    Protected Sub RefreshEventCacheFromDB()
        SyncLock EventCache
            SetEventCache(GetEventListFromDB)
        End SyncLock
    End Sub
    Protected Sub InitEventCacheIfNeeded()
        If EventCacheInitialized = False Then InitEventCache()
    End Sub
    ''' <summary>
    ''' A reload happens only when SetEventList stamped a change after the last cache load. In
    ''' shared mode both stamps are Shared, so a change written through one instance reloads the
    ''' cache for all.
    ''' </summary>
    Private Sub RefreshEventCacheIfNeeded()
        ' Check if the event list changed after the event cache was updated
        If _useSharedCaches Then
            If _SharedEventListChangeUTC > _SharedEventCacheUpdateDateUTC Then
                RefreshEventCacheFromDB()
            End If
        Else
            If _PrivateEventListChangeUTC > _PrivateEventCacheUpdateDateUTC Then
                RefreshEventCacheFromDB()
            End If
        End If
    End Sub
    ''' <summary>
    ''' The flag is set after the load, so a load that throws leaves the cache marked uninitialized
    ''' and the next call tries again.
    ''' </summary>
    Private Sub InitEventCache()
        RefreshEventCacheFromDB()
        EventCacheInitialized = True
    End Sub
    ''' <summary>
    ''' Last event list hash per domain, held in memory only.
    ''' </summary>
    Private ReadOnly Property EventListDict As Dictionary(Of Integer, String)
        Get
            If _useSharedCaches Then Return _SharedEventListDict
            Return _PrivateEventListDict
        End Get
    End Property
    Private Shared ReadOnly _SharedEventListDict As New Dictionary(Of Integer, String)
    Private ReadOnly _PrivateEventListDict As Dictionary(Of Integer, String)
    ''' <summary>
    ''' An unknown domain reads as an empty string. SetEventList compares only non-empty hashes with
    ''' it, so a missing entry never skips a write.
    ''' </summary>
    Public Property StoredEventListHash(domainID As Integer) As String Implements ILocalStore.StoredEventListHash
        Get
            If EventListDict.ContainsKey(domainID) Then Return EventListDict(domainID)
            Return ""
        End Get
        Set(value As String)
            EventListDict(domainID) = value
        End Set
    End Property

    ''' <summary>
    ''' The change stamp starts at construction time and the cache stamp far in the past, so the
    ''' cache counts as stale until its first load.
    ''' </summary>
    Private Shared _SharedEventListChangeUTC As DateTime = DateTime.UtcNow
    Private _PrivateEventListChangeUTC As DateTime = DateTime.UtcNow
    Private Shared _SharedEventCacheUpdateDateUTC As DateTime = New DateTime(2000, 1, 1)
    Private _PrivateEventCacheUpdateDateUTC As DateTime = New DateTime(2000, 1, 1)

    ''' <summary>
    ''' Returns False without writing when a non-empty hash equals the stored one. Otherwise an
    ''' empty or missing list calls Refresh with TicketdataOnly and a non-empty list is written with
    ''' its hash. The change stamp is set before the reload, so the reload's own stamp is later and
    ''' RefreshEventCacheIfNeeded does not reload a second time; the entry statistics are told last.
    ''' </summary>
    Public Function SetEventList(eventlist As List(Of TransDef.ClientSyncDLEventRX), domainID As Integer, Optional eventListHash As String = "") As Boolean Implements ILocalStore.SetEventList
        RequestOwnership(eDBContextOwner.Synchronization)
        Try
            If eventListHash <> "" Then
                If StoredEventListHash(domainID) = eventListHash Then
                    ' Returning inside the Try still runs the Finally, so ownership is given back
                    ' on this path too.
                    Return False
                End If
            End If
            If eventlist Is Nothing OrElse eventlist.Count = 0 Then
                Refresh(domainID, eRefreshLevel.TicketdataOnly)
            Else
                WriteEventListToDB(eventlist, domainID, eventListHash)
            End If
            If _useSharedCaches Then
                _SharedEventListChangeUTC = DateTime.UtcNow
            Else
                _PrivateEventListChangeUTC = DateTime.UtcNow
            End If
            RefreshEventCacheFromDB()
            _EntryStatsCache.EventListChanged()
        Finally
            GiveBackOwnership(eDBContextOwner.Synchronization)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sorts both lists in place by ServerEventID and compares them element by element, so callers
    ''' get their lists back reordered. Two Nothing lists or two empty lists are equal, exactly one
    ''' Nothing list is not, and lists of different length are not.
    ''' </summary>
    Private Shared Function EventListsAreEqual(list1 As List(Of TransDef.ClientSyncDLEventRX), list2 As List(Of TransDef.ClientSyncDLEventRX)) As Boolean
        If list1 Is Nothing Xor list2 Is Nothing Then
            Return False
        End If
        If list1 Is Nothing And list2 Is Nothing Then
            Return True
        End If
        If list1.Count = 0 AndAlso list2.Count = 0 Then
            Return True
        End If
        If list1.Count <> list2.Count Then
            Return False
        End If
        list1.Sort(Function(l1, l2) l1.ServerEventID.CompareTo(l2.ServerEventID))
        list2.Sort(Function(l1, l2) l1.ServerEventID.CompareTo(l2.ServerEventID))
        For i = 0 To (list1.Count - 1)
            Dim le1 As TransDef.ClientSyncDLEventRX = list1(i)
            Dim le2 As TransDef.ClientSyncDLEventRX = list2(i)
            ' Dates before DEFAULTNULLDATE become Nothing on both sides so that differing unset
            ' values compare equal; the normalized values are written back into the lists.
            If le1.ActiveFromUTC < DEFAULTNULLDATE Then le1.ActiveFromUTC = Nothing
            If le1.ActiveUntilUTC < DEFAULTNULLDATE Then le1.ActiveUntilUTC = Nothing
            If le1.EventDateUTC < DEFAULTNULLDATE Then le1.EventDateUTC = Nothing
            If le2.ActiveFromUTC < DEFAULTNULLDATE Then le2.ActiveFromUTC = Nothing
            If le2.ActiveUntilUTC < DEFAULTNULLDATE Then le2.ActiveUntilUTC = Nothing
            If le2.EventDateUTC < DEFAULTNULLDATE Then le2.EventDateUTC = Nothing
            list1(i) = le1
            list2(i) = le2
            If list1(i).ServerEventID <> list2(i).ServerEventID Then Return False
            If list1(i).ActiveFlag <> list2(i).ActiveFlag Then Return False
            If list1(i).MinSyncElementID <> list2(i).MinSyncElementID Then Return False
            If list1(i).IsUpgradeEvent <> list2(i).IsUpgradeEvent Then Return False
            If list1(i).UpgradeServerEventID <> list2(i).UpgradeServerEventID Then Return False
            If list1(i).ActiveFromUTC <> list2(i).ActiveFromUTC Then Return False
            If list1(i).ActiveUntilUTC <> list2(i).ActiveUntilUTC Then Return False
            If SerDes.deSerStr(list1(i).EventUUID) <> SerDes.deSerStr(list2(i).EventUUID) Then Return False
            If list1(i).EventDateUTC <> list2(i).EventDateUTC Then Return False
            If SerDes.deSerStr(list1(i).EventTitle) <> SerDes.deSerStr(list2(i).EventTitle) Then Return False
            If list1(i).OwnerPublicKeyLength <> list2(i).OwnerPublicKeyLength Then Return False
            If list1(i).AdditionalDataLength <> list2(i).AdditionalDataLength Then Return False
            ' Whether key and data are Nothing must match first, because Enumerable.SequenceEqual
            ' throws ArgumentNullException on a Nothing argument.
            If (list1(i).OwnerPublicKey Is Nothing) <> (list2(i).OwnerPublicKey Is Nothing) Then Return False
            If (list1(i).AdditionalData Is Nothing) <> (list2(i).AdditionalData Is Nothing) Then Return False
            If list1(i).OwnerPublicKey IsNot Nothing Then
                If Not (Enumerable.SequenceEqual(list1(i).OwnerPublicKey, list2(i).OwnerPublicKey)) Then Return False
            End If
            If list1(i).AdditionalData IsNot Nothing Then
                If Not (Enumerable.SequenceEqual(list1(i).AdditionalData, list2(i).AdditionalData)) Then Return False
            End If
            If list1(i).TwoFactorKeyIdentifier <> list2(i).TwoFactorKeyIdentifier Then Return False
        Next
        Return True
    End Function
    ''' <summary>
    ''' True when an event of any domain carries the identifier; the event list is loaded and
    ''' refreshed as needed, without an ownership request.
    ''' </summary>
    Public Function TwoFactorKeyMatch(tfkIdentifier As Integer) As Boolean Implements ILocalStore.TwoFactorKeyMatch
        For Each ev As TransDef.ClientSyncDLEventRX In GetEventList_Internal(0)
            If ev.TwoFactorKeyIdentifier = tfkIdentifier Then
                Return True
            End If
        Next
        Return False
    End Function

    ''
    '' Implementation of client statistics caching ...
    ''
    Private _EntryStatsCache As EntryStatsCache
    ''' <summary>
    ''' While False, every access through the EntryStatsCache property throws, which
    ''' RegisterScanInEntryCache and GetCurrentEntries both reach.
    ''' </summary>
    Public Property EnableEntryStatsCache As Boolean = False Implements ILocalStore.EnableEntryStatsCache
    Public Sub ClearEntryStatsCacheAfterRelogon() Implements ILocalStore.ClearEntryStatsCacheAfterRelogon
        _EntryStatsCache.ClearEntryStatsCache()
    End Sub
    Protected Sub ClearEntryStatsCacheAfterDBRefresh()
        _EntryStatsCache.ClearEntryStatsCache()
    End Sub

    Protected ReadOnly Property EntryStatsCache(areaChangeID As Integer) As EntryStatsCacheElement
        Get
            If EnableEntryStatsCache Then
                Return _EntryStatsCache.GetEntryStatsCacheForAreaChangeID(areaChangeID)
            Else
                Throw New ApplicationException("Entry stats cache not initialized")
            End If
        End Get
    End Property
    ''' <summary>
    ''' Remembers the last move applied to the entry statistics so that CancelLastScanInEntryCache
    ''' can undo exactly one step; _LastAreaChangeID 0 means there is nothing to undo.
    ''' </summary>
    Private _LastAreaChangeID As Integer
    Private _LastLocalEventID As Integer
    Private _LastServerTicketID As Integer
    Private _LastTargetAreaID As Integer
    Private _LastSourceAreaID As Integer
    ''' <summary>
    ''' Moves the ticket from source to target area in the statistics of that area change, remembers
    ''' the move for a possible undo and returns the figures for the target area. The local event ID
    ''' comes from the version of the server event with the highest MinSyncElementID.
    ''' </summary>
    Public Function RegisterScanInEntryCache(areaChangeID As Integer, serverEventID As Integer, serverTicketID As Integer, sourceAreaID As Integer, targetAreaID As Integer, visibility As TransDef.eEntryStatsVisibility) As CurrentEntries Implements ILocalStore.RegisterScanInEntryCache
        Dim localEventID As Integer = GetEventByServerEventId(serverEventID).LocalEventID
        EntryStatsCache(areaChangeID).TicketAreaUpdatedByScan(localEventID, serverTicketID, sourceAreaID, targetAreaID)
        _LastAreaChangeID = areaChangeID
        _LastLocalEventID = localEventID
        _LastServerTicketID = serverTicketID
        _LastSourceAreaID = sourceAreaID
        _LastTargetAreaID = targetAreaID
        Return GetCurrentEntries_Internal(areaChangeID, targetAreaID, visibility)
    End Function
    ''' <summary>
    ''' Undoes the last registered move by applying it again with source and target swapped, then
    ''' forgets it, so a second cancel does nothing. Example: a move from area 2 to area 5 is undone
    ''' as a move from 5 to 2.
    ''' </summary>
    Public Sub CancelLastScanInEntryCache() Implements ILocalStore.CancelLastScanInEntryCache
        If _LastAreaChangeID <> 0 Then
            EntryStatsCache(_LastAreaChangeID).TicketAreaUpdatedByScan(_LastLocalEventID, _LastServerTicketID, _LastTargetAreaID, _LastSourceAreaID)
        End If
        _LastAreaChangeID = 0
        _LastLocalEventID = 0
        _LastServerTicketID = 0
        _LastTargetAreaID = 0
        _LastSourceAreaID = 0
    End Sub
    ''' <summary>
    ''' Without a statistics element the result reports CouldNotGetData and ZeroOfZero. With zero
    ''' total tickets only ZeroOfZero is set and Allowance stays unset. Otherwise Percentage is 100
    ''' times ticketsInArea over totalTickets, rounded by CInt: 1 of 3 gives 33 and 2 of 3 gives 67.
    ''' PercentageOnly leaves out the two counts.
    ''' </summary>
    Private Function GetCurrentEntries_Internal(areaChangeID As Integer, targetAreaID As Integer, visibility As TransDef.eEntryStatsVisibility) As CurrentEntries
        Dim rv As New CurrentEntries
        Dim eec As EntryStatsCacheElement = EntryStatsCache(areaChangeID)
        If eec Is Nothing Then
            rv.CouldNotGetData = True
            rv.ZeroOfZero = True
            rv.Allowance = visibility
            Return rv
        End If
        Dim totalTickets As Integer = eec.GetTotalTickets()
        Dim ticketsInArea As Integer = eec.GetTicketsInArea(targetAreaID)

        If totalTickets = 0 Then
            rv.ZeroOfZero = True
            Return rv
        End If

        rv.Allowance = visibility
        rv.Percentage = If(totalTickets = 0, 100, CInt(100 * ticketsInArea / totalTickets))
        If visibility <> TransDef.eEntryStatsVisibility.PercentageOnly Then
            rv.TotalTickets = totalTickets
            rv.TicketsInArea = ticketsInArea
        End If
        Return rv
    End Function
    ''' <summary>
    ''' An informational request makes a single attempt with maxWaits 0 and reports CouldNotGetData
    ''' instead of waiting for a busy owner; other requests wait for Other ownership.
    ''' </summary>
    Public Function GetCurrentEntries(areaChangeID As Integer, targetAreaID As Integer, forInfoOnly As Boolean, visibility As TransDef.eEntryStatsVisibility) As CurrentEntries Implements ILocalStore.GetCurrentEntries
        ' None returns Nothing, not an empty result.
        If visibility = TransDef.eEntryStatsVisibility.None Then
            Return Nothing
        End If
        If forInfoOnly Then
            If TryRequestOwnership(eDBContextOwner.Other, 0) = False Then
                Return New CurrentEntries With {.CouldNotGetData = True, .ZeroOfZero = True}
            End If
        Else
            RequestOwnership(eDBContextOwner.Other)
        End If
        Try
            Return GetCurrentEntries_Internal(areaChangeID, targetAreaID, visibility)
        Finally
            GiveBackOwnership(eDBContextOwner.Other)
        End Try
    End Function

    ''' <summary>
    ''' A barcode with a leading or trailing space has every space, inner ones too, replaced by
    ''' _SpaceChar; any other barcode is returned unchanged. Example: ' AB C' becomes '°AB°C'.
    ''' </summary>
    Protected Function PrepBC(BC As String) As String
        If String.IsNullOrEmpty(BC) Then Return BC
        If BC.StartsWith(" ") OrElse BC.EndsWith(" ") Then
            Return BC.Replace(" ", _SpaceChar)
        End If
        Return BC
    End Function
    ''' <summary>
    ''' Reverse of PrepBC: spaces are restored only when the value begins or ends with _SpaceChar,
    ''' so '°AB°C' comes back as ' AB C' while 'AB°C' is returned as stored.
    ''' </summary>
    Protected Function GetBC(BC As String) As String
        If String.IsNullOrEmpty(BC) Then Return BC
        If BC.StartsWith(_SpaceChar) OrElse BC.EndsWith(_SpaceChar) Then
            Return BC.Replace(_SpaceChar, " ")
        End If
        Return BC
    End Function
    ''' <summary>
    ''' Character that PrepBC writes instead of spaces and GetBC turns back into spaces.
    ''' </summary>
    Protected Shared ReadOnly _SpaceChar As String = "°"


    ''' <summary>
    ''' The same Refresh call that SetEventList makes for an empty list, under Synchronization
    ''' ownership.
    ''' </summary>
    Public Sub DeleteAllTicketData(domainID As Integer) Implements ILocalStore.DeleteAllTicketData
        RequestOwnership(eDBContextOwner.Synchronization)
        Try
            Refresh(domainID, eRefreshLevel.TicketdataOnly)
        Finally
            GiveBackOwnership(eDBContextOwner.Synchronization)
        End Try
    End Sub
    ''' <summary>
    ''' Raised by PrepareForPriorityDBAction and cleared by PriorityDBActionFinished or
    ''' ShutdownAndWait; while it is set, WaitIfScanIsRunning makes other contexts step aside.
    ''' </summary>
    Public ReadOnly Property PriorityDBActionOngoing As Boolean
        Get
            Return _PriorityDBActionOngoing
        End Get
    End Property
    Private _PriorityDBActionOngoing As Boolean
    ''' <summary>
    ''' Lets a priority action run in the middle of another context's work. The caller's ownership
    ''' is handed to Scanning, the caller polls every 100 ms until the priority flag drops or
    ''' shutdown begins, and then requests its own context again. The caller must hold owner on
    ''' entry; during shutdown that final request fails and the caller returns without ownership.
    ''' </summary>
    Protected Sub WaitIfScanIsRunning(owner As eDBContextOwner, debugInfo As String)
        If _PriorityDBActionOngoing Then
            TransferOwnershipToScanning(owner)
            While _PriorityDBActionOngoing And Not (_shutDown)
                Threading.Thread.Sleep(100)
            End While
            RequestOwnership(owner)
        End If
    End Sub
    ''' <summary>
    ''' Only raises the flag; contexts that reach WaitIfScanIsRunning afterwards step aside until
    ''' PriorityDBActionFinished.
    ''' </summary>
    Public Sub PrepareForPriorityDBAction() Implements ILocalStore.PrepareForPriorityDBAction
        _PriorityDBActionOngoing = True
    End Sub
    ''' <summary>
    ''' EndScanTransaction runs before the flag drops, so waiting contexts resume only after it
    ''' returns; if it throws, the flag stays raised.
    ''' </summary>
    Public Sub PriorityDBActionFinished(commit As Boolean) Implements ILocalStore.PriorityDBActionFinished
        EndScanTransaction(commit)
        _PriorityDBActionOngoing = False
    End Sub
    '
    ' ----- My ownership management - works like a lock
    '
    Protected ReadOnly Property CurOwner As eDBContextOwner
        Get
            ' Current ownership value; here it names the previous owner in the forced-takeover
            ' warning.
            Return _CurOwnership
        End Get
    End Property
    ''' <summary>
    ''' Allows up to 10000 rounds, about 1000 s at the 100 ms System sleep, unless _MAXSPINS is
    ''' reached first; the callback fires every 20 rounds, about every 2 s.
    ''' </summary>
    Protected Sub RequestOwnershipForShutdown(Optional shutDownInProgressCallback As ClientSession.ShutDownInProgressCallback = Nothing)
        TryRequestOwnership(eDBContextOwner.System, 10000, shutDownInProgressCallback)
    End Sub
    ''' <summary>
    ''' Int32.MaxValue makes the round limit unreachable, so only shutdown or _MAXSPINS ends the
    ''' wait for a busy owner.
    ''' </summary>
    Protected Sub RequestOwnership(context As eDBContextOwner)
        TryRequestOwnership(context, Int32.MaxValue)
    End Sub
    ''' <summary>
    ''' Claims ownership with CompareExchange, which succeeds only while the value is 0.
    ''' Synchronization and System requests return at once when their own context already holds it,
    ''' so they may nest; Scanning and Other requests always go through the claim and do not nest.
    ''' Returns False when shutdown has begun for any context but System, or after more than
    ''' maxWaits failed rounds; reaching _MAXSPINS logs a warning and returns True.
    ''' </summary>
    Protected Function TryRequestOwnership(context As eDBContextOwner, maxWaits As Integer, Optional shutDownInProgressCallback As ClientSession.ShutDownInProgressCallback = Nothing) As Boolean

        If context <> eDBContextOwner.Scanning Then
            If _CurOwnership = context Then
                If context <> eDBContextOwner.Other Then
                    Return True
                End If
            End If
        End If

        Dim spins As Integer = 0

        While Interlocked.CompareExchange(_CurOwnership, context, 0) <> 0
            If _shutDown AndAlso context <> eDBContextOwner.System Then
                Return False
            End If
            If context = eDBContextOwner.Scanning Then
                ' Scanning may take over a context that has already been handed over to scanning
                If Interlocked.CompareExchange(_CurOwnership, context, eDBContextOwner.Scanning) = eDBContextOwner.Scanning Then
                    Return True
                End If
            End If
            spins += 1
            ' Tested before the maxWaits limit, so when both are reached in the same round the
            ' request returns True.
            If spins = _MAXSPINS Then
                Log("WARNING: Max Ownership request time exceeded, forcing ownership takeover from " & CurOwner.ToString & " to " & context.ToString & " after waiting " & spins & " rounds")
                Exit While
            End If
            If spins > maxWaits Then Return False
            ' With the 100 ms sleep, 20 rounds mean the callback fires about every 2 seconds.
            If spins Mod 20 = 0 Then
                If shutDownInProgressCallback IsNot Nothing Then
                    shutDownInProgressCallback.Invoke()
                End If
            End If
            ' Scanning and Other poll every 5 ms, every other context every 100 ms.
            If context = eDBContextOwner.Scanning Then
                Threading.Thread.Sleep(5)
            ElseIf context = eDBContextOwner.Other Then
                Threading.Thread.Sleep(5)
            Else
                Threading.Thread.Sleep(100)
            End If
        End While
        Return True
    End Function
    ''' <summary>
    ''' Hands the caller's context to Scanning in one atomic exchange, so that a Scanning request
    ''' can take it over while the caller waits in WaitIfScanIsRunning.
    ''' </summary>
    Protected Sub TransferOwnershipToScanning(context As eDBContextOwner)
        Dim exVal As Integer = System.Threading.Interlocked.Exchange(_CurOwnership, eDBContextOwner.Scanning)
        Try
            If exVal <> context Then
                Throw New ApplicationException("T" & TerminalNo & ": CONTEXT MISMATCH! Gave back " & context.ToString & " to scanning while current context was " & CType(exVal, eDBContextOwner).ToString)
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Resets the owner to Unset in one atomic exchange, whatever context held it at that moment.
    ''' </summary>
    Protected Sub GiveBackOwnership(context As eDBContextOwner)
        Dim exVal As Integer = System.Threading.Interlocked.Exchange(_CurOwnership, eDBContextOwner.Unset)
        Try
            If exVal <> context Then
                Throw New ApplicationException("T" & TerminalNo & ": CONTEXT MISMATCH! Gave back " & context.ToString & " to unset while current context was " & CType(exVal, eDBContextOwner).ToString)
            End If

        Catch ex As Exception

        End Try
    End Sub

End Class
