''' <summary>
''' Contracts between the access library and its host application, with no implementation here.
''' IAccessLogin starts a login either from stored logon data or from explicit credentials, and
''' reports which stored items exist as eStoredLogonDataFlags bits. ILocalStore is the local
''' database surface: ticket and event download inserts, scan registration and commit or cancel,
''' entry-statistics caching, upload bookkeeping and shutdown. Its scan calls carry a Transaction,
''' the current ClientSession.AreaChange and the list of area-change IDs, so one implementation must
''' keep that state consistent across calls. IPublicKeyProvider and IShutdownAble are small
''' single-purpose contracts used alongside it.
''' </summary>
Public Interface IAccessLogin
    Overloads Sub Login(tryClientUpdate As Boolean)
    ''' <summary>
    ''' Bit set: each named member is a distinct power of two, so values can be combined with Or and
    ''' tested with And.
    ''' </summary>
    Enum eStoredLogonDataFlags
        none = 0


        Username = 1
        Password = 2
        TerminalNo = 4
        URL = 8

        ''' <summary>
        ''' All = 1 Or 2 Or 4 Or 8 = 15; a new stored item needs its own power of two and must also
        ''' be ORed in here for All to cover it.
        ''' </summary>
        All = Username Or Password Or TerminalNo Or URL
    End Enum
    Function HasLoginDataFlag(flag As eStoredLogonDataFlags) As Boolean

    Function GetDefaultSymbologies() As List(Of SymbologyInfo)
    Sub DeletePersistedCredentials()

    ''' <summary>
    ''' Overload taking explicit credentials; password is optional and defaults to Nothing, so it
    ''' can be left out of the call.
    ''' </summary>
    Overloads Sub Login(tryClientUpdate As Boolean, username As String, terminalNo As Integer, url As String, Optional password As String = Nothing)

End Interface

Public Interface ILocalStore
    Sub PrepareShutdown()
    Sub ShutdownAndWait(Optional shutDownInProgressCallback As ClientSession.ShutDownInProgressCallback = Nothing)

    Property EnableEntryStatsCache As Boolean
    Sub ClearEntryStatsCacheAfterRelogon()

    ''' <summary>
    ''' Takes both the source and the target area, so one call can describe a move from one area
    ''' into another; it returns the resulting CurrentEntries.
    ''' </summary>
    Function RegisterScanInEntryCache(areaChangeID As Integer, serverEventID As Integer, serverTicketID As Integer, sourceAreaID As Integer, targetAreaID As Integer, visibility As TransDef.eEntryStatsVisibility) As CurrentEntries
    Function GetCurrentEntries(areaChangeID As Integer, targetAreaID As Integer, forInfoOnly As Boolean, visibilty As TransDef.eEntryStatsVisibility) As CurrentEntries
    Sub CancelLastScanInEntryCache()

    Sub SetInitialTicketInsertBatchCount(initialBatchCount As Integer)
    ''' <summary>
    ''' The two InsertTickets overloads differ only in the element type of the list, so the compiler
    ''' picks one from the list type the caller holds.
    ''' </summary>
    Function InsertTickets(fullList As List(Of TransDef.ClientSyncDLTicketRX), newID As Integer) As Integer
    Function InsertTickets(fullList As List(Of TransDef.ClientSyncDLTicketRX_164), newSyncElementID As Integer) As Integer
    Function InsertAdditionalData(adRXList As List(Of TransDef.AdditionalTicketDataRX)) As Integer
    Sub MarkScansAsUploaded(tx As List(Of TransDef.ClientSyncULScanTX), rx As TransDef.ClientSyncULRX)
    Function SyncIdling_DeleteUnusedTickets() As Integer
    Function GetSyncStats() As SyncStats

    Function TicketDbIsEmpty() As Boolean
    Function GetLastSyncID() As Integer
    Sub DeleteAllTicketData(domainID As Integer)

    Function SetEventList(eventlist As List(Of TransDef.ClientSyncDLEventRX), domainID As Integer, Optional eventListHash As String = "") As Boolean
    ''' <summary>
    ''' Default property indexed by domain ID, so a caller can write store(domainID) to read or set
    ''' the stored hash for that domain.
    ''' </summary>
    Default Property StoredEventListHash(ByVal domainID As Integer) As String

    Function TwoFactorKeyMatch(tfkIdentifier As Integer) As Boolean
    Function GetSyncedEventList(domainID As Integer) As List(Of TransDef.ClientSyncDLEventRX)
    ''' <summary>
    ''' Declared together with StartScanTransaction and PriorityDBActionFinished; the Boolean passed
    ''' to PriorityDBActionFinished selects whether the work done in between is committed.
    ''' </summary>
    Sub PrepareForPriorityDBAction()
    Sub StartScanTransaction()
    Sub PriorityDBActionFinished(commitTransaction As Boolean)
    Sub SetScanDuration(terminalNo As Integer, scanID As Integer, scanDuration_ms As Integer)

    Function RegisterScan(scanData As LocalScanData, sessionID As Integer, instanceName As String, personalizationBC As String, personalizationResult As TransDef.ePersonalizationStatus, greenPassResult As HealthCheck.eGreenPassStatus, greenPassData As String) As Integer
    Sub RegisterOnlineScan(terminalNo As Integer, currentAC As ClientSession.AreaChange, tx As TransDef.ScanTX, ti As LocalTicketInfo, rx As TransDef.ScanRX, personalizationResult As TransDef.ePersonalizationStatus, greenPassResult As HealthCheck.eGreenPassStatus)
    Function GetScanStatistics() As ScanStatistics
    ''' <summary>
    ''' The suffix marks the unit as seconds.
    ''' </summary>
    Property ScanCommitTimeout_s As Integer

    Function GetTicketData(encNonce As Integer, barcode As String, areaChangeId As Integer) As List(Of LocalTicketInfo)
    Function GetFirstTicketInfoByBarcode(encNonce As Integer, barcode As String, areaChangeID As Integer, domainID As Integer) As LocalTicketInfo
    Function GetTicketInfoByLocalTicketID(encNonce As Integer, localTicketID As Integer) As LocalTicketInfo
    Sub DoLocalScan(trO As Transaction, curAC As ClientSession.AreaChange, allACIDs() As Integer, insertScanRecord As Boolean, relayDomainID As Integer, checkForSourceArea As Boolean, instanceName As String, tickets As List(Of LocalTicketInfo), verifiedBySignature As Boolean, overridePersonalizationRequirements As Boolean, overrideGreenPassRequirements As Boolean)
    Sub CommitLocalScan(tt As LocalTicketInfo.TicketTerminal, instanceName As String, personalizationBC As String, personalizationResult As TransDef.ePersonalizationStatus, greenPassResult As HealthCheck.eGreenPassStatus, greenPassData As String)
    Sub CancelLocalScan(tt As LocalTicketInfo.TicketTerminal, reason As TransDef.eCancelScanReason, instanceName As String)

    Sub CommitSharedMediumScan(trO As Transaction, curAreaChange As ClientSession.AreaChange, allAreaChangeIDs() As Integer, checkSourceArea As Boolean, instanceName As String)

    Sub DoLocalTicketInfo(trO As Transaction, curAC As ClientSession.AreaChange, allACIDs() As Integer, relayDomainID As Integer, checkForSourceArea As Boolean, instanceName As String, tickets As List(Of LocalTicketInfo), verifiedBySignature As Boolean, areaDict As Dictionary(Of Integer, String), overridePersonalizationRequirements As Boolean, overrideGreenPassRequirements As Boolean)

    Function GetTopXLocalScans(topX As Integer, Optional sessionID As Integer = 0) As List(Of TransDef.ClientSyncULScanTX)

    Function GetAdditionalEventDataByServerEventID(serverEventID As Integer) As AdditionalBinaryData
    Function GetAdditionalEventDataList(domainID As Integer) As Dictionary(Of Integer, AdditionalBinaryData)
End Interface
''' <summary>
''' Same input as PersonalizationHelper.CheckPhoneNumberSignature, but without a key parameter, so
''' an implementation has to supply the public key itself.
''' </summary>
Public Interface IPublicKeyProvider
    Function CheckPhoneNumberSignature(personalDataBC As PersonalData) As Boolean
End Interface

Public Interface IShutdownAble
    ''' <summary>
    ''' The parameter is a wait time in seconds, per its suffix.
    ''' </summary>
    Sub ShutdownNow(waiting_s As Integer)
    Sub Startshutdown()
    ReadOnly Property ShutdownFinished As Boolean
End Interface
