' Declares the abstract contract of the local store: the enums its callers pass in, the ownership
' word with its spin cap, and the MustOverride members each concrete storage supplies. Members
' with Implements clauses satisfy ILocalStore at this level. A call made through the interface
' therefore runs whichever override the concrete storage provides, and the subclasses need no
' Implements clause of their own.
Option Explicit On

Imports lantavel.selnozo.access.TransObjects
Imports lantavel.selnozo.access.TransObjects.HealthCheck
Imports lantavel.selnozo.access.TransObjects.TransDef

''' <summary>
''' Declarations of LocalDB_Base that the storage classes fill in: the owner contexts, the
''' parameter names, the refresh levels and the members each storage overrides.
''' </summary>
Partial Public MustInherit Class LocalDB_Base

    ''' <summary>
    ''' Who holds the DB. Unset must stay 0: a free slot is taken by swapping 0 for the context.
    ''' </summary>
    Public Enum eDBContextOwner
        Unset = 0
        ''' <summary>
        ''' Implicit numbering gives System 1, Scanning 2, Synchronization 3 and Other 4. These
        ''' integers are what _CurOwnership holds, so inserting or reordering members changes the
        ''' stored values.
        ''' </summary>
        System
        Scanning
        Synchronization
        Other
    End Enum

    ''' <summary>
    ''' Rows of the parameter table are keyed by the member name, so renaming one orphans its value.
    ''' </summary>
    Public Enum eDBParameter
        ''' <summary>
        ''' Values run 0 to 4 in declaration order. Both IntParameter and StringParameter accept
        ''' every member, and nothing here ties a member to one of the two types.
        ''' </summary>
        LastSyncID
        LastTerminalNo
        DatabaseVersion
        LastSystemGUID
        MediaPath
    End Enum

    ''' <summary>
    ''' Refresh takes one of these together with a domainID; what each level does is left to the
    ''' override.
    ''' </summary>
    Public Enum eRefreshLevel
        TicketdataOnly
        TicketAndScanData
        WipeDBFile
    End Enum

    ''' <summary>
    ''' Holds the current eDBContextOwner as Integer, so Interlocked can swap it.
    ''' </summary>
    Protected _CurOwnership As Integer = eDBContextOwner.Unset

    ''' <summary>
    ''' The cap on ownership wait rounds.
    ''' </summary>
    Protected Const _MAXSPINS As Integer = 1000

    ''' <summary>
    ''' Plain auto-property; it reads 0 until set.
    ''' </summary>
    Public Property TerminalNo As Integer

    Protected MustOverride Sub Log(message As String)
    Protected MustOverride Sub Log(ex As Exception)

    Public MustOverride Sub SetInitialTicketInsertBatchCount(initialBatchCount As Integer) Implements ILocalStore.SetInitialTicketInsertBatchCount
    Protected MustOverride Sub DeInitializeCommandsAndClose()
    Public MustOverride Sub Refresh(domainID As Integer, refreshLevel As eRefreshLevel)

    Public MustOverride Function TicketDbIsEmpty() As Boolean Implements ILocalStore.TicketDbIsEmpty
    Public MustOverride Function GetLastSyncID() As Integer Implements ILocalStore.GetLastSyncID
    Protected MustOverride Function GetEventListFromDB() As Dictionary(Of Integer, ClientSyncDLEventRX)
    Protected MustOverride Sub WriteEventListToDB(eventList As List(Of ClientSyncDLEventRX), domainID As Integer, Optional eventListHash As String = "")

    ''' <summary>
    ''' Default makes store(eDBParameter.LastSyncID) shorthand for IntParameter; StringParameter has
    ''' to be named explicitly.
    ''' </summary>
    Default Public MustOverride Property IntParameter(parameter As eDBParameter) As Integer
    Public MustOverride Property StringParameter(parameter As eDBParameter) As String

    Public MustOverride Function GetScanStatistics() As ScanStatistics Implements ILocalStore.GetScanStatistics
    ''' <summary>
    ''' CheckID in ClientSession calls the store's StartScanTransaction right after
    ''' PrepareForPriorityDBAction, both for a local scan and before an online scan's write-back.
    ''' The matching EndScanTransaction is Protected, so only code inside the class hierarchy can
    ''' commit or roll back.
    ''' </summary>
    Public MustOverride Sub StartScanTransaction() Implements ILocalStore.StartScanTransaction
    Protected MustOverride Sub EndScanTransaction(commit As Boolean)

    Protected MustOverride Function GetTicketInfoByBarcode(encNonce As Integer, barcode As String, areachangeID As Integer) As List(Of LocalTicketInfo)
    ''' <summary>
    ''' A Protected member may still implement an interface member in VB, so outside code reaches
    ''' this lookup only through ILocalStore.
    ''' </summary>
    Protected MustOverride Function GetFirstTicketInfoByBarcode(encNonce As Integer, barcode As String, areaChangeID As Integer, domainID As Integer) As LocalTicketInfo Implements ILocalStore.GetFirstTicketInfoByBarcode
    Protected MustOverride Function GetTicketInfoByLocalTicketID(encNonce As Integer, localTicketID As Integer) As LocalTicketInfo Implements ILocalStore.GetTicketInfoByLocalTicketID
    Protected MustOverride Function GetTicketInfoByServerTicketIDAndAreaChangeID(encNonce As Integer, serverTicketID As Integer, areaChangeID As Integer) As LocalTicketInfo

    Public MustOverride Function RegisterScan(scanData As LocalScanData, sessionID As Integer, instanceName As String, personalDataBC As String, personalizationResult As ePersonalizationStatus, greenPassResult As eGreenPassStatus, greenPassData As String) As Integer Implements ILocalStore.RegisterScan
    Public MustOverride Sub SetScanDuration(terminalNo As Integer, scanID As Integer, scanDuration_ms As Integer) Implements ILocalStore.SetScanDuration
    Public MustOverride Sub RegisterOnlineScan(terminalNo As Integer, currentAC As ClientSession.AreaChange, tx As ScanTX, ti As LocalTicketInfo, rx As ScanRX, personalizationResult As ePersonalizationStatus, greenPassResult As eGreenPassStatus) Implements ILocalStore.RegisterOnlineScan
    Public MustOverride Function GetSyncStats() As SyncStats Implements ILocalStore.GetSyncStats

    ''' <summary>
    ''' The two overloads differ only in the element type of the list, and each implements its own
    ''' ILocalStore.InsertTickets overload.
    ''' </summary>
    Public MustOverride Overloads Function InsertTickets(fullList As List(Of ClientSyncDLTicketRX), newID As Integer) As Integer Implements ILocalStore.InsertTickets
    Public MustOverride Overloads Function InsertTickets(fullList As List(Of ClientSyncDLTicketRX_164), newSyncElementID As Integer) As Integer Implements ILocalStore.InsertTickets
    Public MustOverride Function InsertAdditionalData(adRXList As List(Of AdditionalTicketDataRX)) As Integer Implements ILocalStore.InsertAdditionalData

    ''' <summary>
    ''' The returned List(Of ClientSyncULScanTX) has the type MarkScansAsUploadedInternal takes as
    ''' tx, beside the server's ClientSyncULRX; sessionID is 0 when omitted.
    ''' </summary>
    Public MustOverride Function GetTopXLocalScans(topX As Integer, Optional sessionID As Integer = 0) As List(Of ClientSyncULScanTX) Implements ILocalStore.GetTopXLocalScans
    Public MustOverride Sub MarkScansAsUploadedInternal(tx As List(Of ClientSyncULScanTX), rx As ClientSyncULRX)
    ''' <summary>
    ''' Returns event IDs as a list of the same type DeleteTickets takes.
    ''' </summary>
    Protected MustOverride Function GetEventIDsToDelete() As List(Of Integer)
    Protected MustOverride Sub DeleteTickets(eventIDList As List(Of Integer))

    Public MustOverride Function GetTicketCountPerEventInAreaChange(areaChangeID As Integer, localEventID As Integer) As Dictionary(Of Integer, Integer)

End Class
