' Runs the SQLite-backed local store in a fresh temporary directory per test, always through the
' ILocalStore interface. Sync loads one event and the given tickets, and ScanOffline pushes one
' barcode through the scan steps in their required order. Each test then checks what the store
' reports: stored tickets, scan results, the upload queue, online write-back or additional data.
' Test tickets are built to match what the helpers rely on: area change 7, event 100 and current
' area 1.
Imports System.IO
Imports lantavel.selnozo.access.TransObjects
Imports lantavel.selnozo.access.TransObjects.TransDef
Imports SELNOZO.Access.LocalDB_Standard
Imports Xunit

''' <summary>
''' The local store (004) on a real SQLite file, driven through ILocalStore the way ClientSession
''' and Synchronization drive it.
''' </summary>
Public Class LocalDBTests
    Implements IDisposable

    Private Const Terminal As Integer = 5
    ''' <summary>
    ''' xUnit builds a new instance per test, so each test gets its own directory and database.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "localdb-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _db As LocalDB_SQLite
    Private ReadOnly _store As ILocalStore
    ''' <summary>
    ''' Every synthetic ticket carries AreaChangeID 7, and all lookups pass this change's id, so
    ''' GetTicketData finds them.
    ''' </summary>
    Private ReadOnly _ac As New ClientSession.AreaChange With {.AreachangeID = 7, .SourceAreaID = 1, .TargetAreaID = 2}

    Public Sub New()
        Directory.CreateDirectory(_dir)
        _db = New LocalDB_SQLite(1, Terminal, Path.Combine(_dir, "LocalDB"), Nothing, "system-guid", False, _dir, 0)
        _store = _db
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The store is shut down first so it has stopped using its files before the directory is
        ' deleted.
        _store.ShutdownAndWait()
        Directory.Delete(_dir, True)
    End Sub

    Private Shared Function SyncedEvent(minSyncElementID As Integer, title As String) As ClientSyncDLEventRX
        Dim ev As New ClientSyncDLEventRX(1)
        ' Matches the EventID of every SyncedTicket, which is how GetTicketData reports
        ' ServerEventID 100.
        ev.ServerEventID = 100
        ev.ActiveFlag = 1
        ev.MinSyncElementID = minSyncElementID
        ev.EventUUID = SerDes.serStr("ev-100", 50)
        ev.EventTitle = SerDes.serStr(title, 202)
        Return ev
    End Function

    Private Shared Function SyncedTicket(id As Integer, barcode As String) As ClientSyncDLTicketRX_164
        Dim t As New ClientSyncDLTicketRX_164
        t.ElementID = id
        t.TicketID = id
        t.AreaChangeID = 7
        t.EventID = 100
        ' Area 1 is the scan's source area, so a fresh ticket may move into area 2 once.
        t.CurAreaID = 1
        t.barcode_142 = SerDes.serStr(barcode, 100)
        t.Scantext = SerDes.serStr("Adult " & id, 50)
        t.ScanHistoryArea1 = New ClientSyncDLTicketRX_164.ScansPerInterval(0, 0, New Byte(99) {}, 0)
        t.ScanHistoryArea2 = New ClientSyncDLTicketRX_164.ScansPerInterval(0, 0, New Byte(99) {}, 0)
        Return t
    End Function

    ''' <summary>Event list, then tickets, as Synchronization stores a download.</summary>
    Private Sub Sync(ParamArray tickets() As ClientSyncDLTicketRX_164)
        _store.SetEventList(New List(Of ClientSyncDLEventRX) From {SyncedEvent(1, "Open Air")}, 0, "hash-1")
        ' The 42 passed here is what GetLastSyncID returns afterwards.
        _store.InsertTickets(tickets.ToList(), 42)
    End Sub

    ''' <summary>One offline scan from area 1 into area 2, as ClientSession.CheckID runs it.</summary>
    Private Function ScanOffline(barcode As String) As ScanRX
        Dim tx As New ScanTX
        tx.Barcode_142 = SerDes.serStr(barcode, 100)
        tx.sourceAreaID = 1
        tx.targetAreaID = 2
        Dim trO As New Transaction(eTransType.scan, tx)
        trO.Header.terminalNr = Terminal
        ' The steps run as prepare, start the transaction, look up, then scan; the Finally makes
        ' PriorityDBActionFinished run even when the lookup or the scan throws.
        _store.PrepareForPriorityDBAction()
        _store.StartScanTransaction()
        Try
            ' The ticket rows found here are what DoLocalScan judges; an unknown barcode ends as
            ' NOKBarcodeNotFound.
            Dim tickets As List(Of LocalTicketInfo) = _store.GetTicketData(0, barcode, _ac.AreachangeID)
            _store.DoLocalScan(trO, _ac, {_ac.AreachangeID}, True, 0, True, "", tickets, False, False, False)
        Finally
            _store.PriorityDBActionFinished(True)
        End Try
        Return trO.findFirstPayloadType(Of ScanRX)()
    End Function

    <Fact>
    Public Sub SyncedEventsAndTicketsAreStoredAndReadBack()
        Sync(SyncedTicket(501, "BC-501"), SyncedTicket(502, "BC-502"))

        Dim events = _store.GetSyncedEventList(0)
        Assert.Single(events)
        Assert.Equal("Open Air", SerDes.deSerStr(events(0).EventTitle))
        Assert.False(_store.TicketDbIsEmpty())
        Assert.Equal(42, _store.GetLastSyncID())
        Dim ti As LocalTicketInfo = Assert.Single(_store.GetTicketData(0, "BC-502", 7))
        Assert.Equal(502, ti.ServerTicketID)
        Assert.Equal(100, ti.ServerEventID)
        Assert.Equal("Adult 502", ti.scanText)
        Assert.Equal(1, ti.curAreaID)
    End Sub

    <Fact>
    Public Sub ValidTicketIsOKOfflineAndItsSecondScanIsRefused()
        Sync(SyncedTicket(501, "BC-501"))

        Dim first As ScanRX = ScanOffline("BC-501")
        Assert.Equal(eScanResult.OK, first.result)
        Assert.Equal(501, first.ServerTicketID)
        ' The OK scan moved the ticket from area 1 to area 2, so repeating it is refused as
        ' already in the target area.
        Assert.Equal(2, Assert.Single(_store.GetTicketData(0, "BC-501", 7)).curAreaID)

        Assert.Equal(eScanResult.NOKAlreadyInTargetArea, ScanOffline("BC-501").result)
    End Sub

    <Fact>
    Public Sub UnknownBarcodeIsNotFound()
        Sync(SyncedTicket(501, "BC-501"))

        Assert.Equal(eScanResult.NOKBarcodeNotFound, ScanOffline("NO-SUCH-CODE").result)
    End Sub

    <Fact>
    Public Sub TicketOutsideItsValidityWindowIsRefused()
        Dim expired As ClientSyncDLTicketRX_164 = SyncedTicket(501, "BC-501")
        expired.AllowedFromArea2UTC = DateTime.UtcNow.AddDays(-3)
        ' The area 2 window closed a day ago, so entry is refused by rule and the reply's
        ' until-time lies in the past.
        expired.AllowedUntilArea2UTC = DateTime.UtcNow.AddDays(-1)
        Sync(expired)

        Dim rx As ScanRX = ScanOffline("BC-501")
        Assert.Equal(eScanResult.NOKRuleIntervalMissmatch, rx.result)
        Assert.True(rx.DTUntilUTC_OrLocalTime < DateTime.UtcNow)
    End Sub

    <Fact>
    Public Sub OfflineScansAreHandedOutForUploadAndMarkedUploaded()
        Sync(SyncedTicket(501, "BC-501"))
        ScanOffline("BC-501")
        ' Refused scans are queued for upload too, so two pending scans come back in scan order.
        ScanOffline("NO-SUCH-CODE")

        Dim pending As List(Of ClientSyncULScanTX) = _store.GetTopXLocalScans(500, 0)
        Assert.Equal(2, pending.Count)
        Assert.Equal(501, pending(0).ServerTicketID)
        Assert.Equal(eScanResult.OK, pending(0).result)
        Assert.Equal("NO-SUCH-CODE", SerDes.deSerStr(pending(1).Barcode_142))

        ' Acknowledging up to the last pending scan's localScanID marks both as uploaded, leaving
        ' the queue empty.
        _store.MarkScansAsUploaded(pending, New ClientSyncULRX With {.uploadSucceededUntilLocalScanID = pending(1).localScanID})
        Assert.Empty(_store.GetTopXLocalScans(500, 0))
    End Sub

    <Fact>
    Public Sub OnlineExitWriteBackStampsAreaOne()
        Dim inside As ClientSyncDLTicketRX_164 = SyncedTicket(501, "BC-501")
        inside.CurAreaID = 2
        Sync(inside)
        ' A ticket inside area 2 leaves for area 1, with the server's OK reply already given.
        Dim tx As New ScanTX With {.sourceAreaID = 2, .targetAreaID = 1}
        Dim rx As New ScanRX With {.result = eScanResult.OK}

        _store.PrepareForPriorityDBAction()
        _store.StartScanTransaction()
        Dim ti As LocalTicketInfo = _store.GetTicketData(0, "BC-501", 7)(0)
        ' Writing back moves the ticket to area 1, stamps its area 1 entry with the current time
        ' and leaves area 2's entry at DateTime.MinValue.
        _store.RegisterOnlineScan(Terminal, _ac, tx, ti, rx, ePersonalizationStatus.unset, HealthCheck.eGreenPassStatus.unset)
        _store.PriorityDBActionFinished(True)

        Dim after As LocalTicketInfo = Assert.Single(_store.GetTicketData(0, "BC-501", 7))
        Assert.Equal(1, after.curAreaID)
        Assert.True(after.LastEntryArea1UTC > DateTime.UtcNow.AddMinutes(-1))
        Assert.Equal(DateTime.MinValue, after.LastEntryArea2UTC)
    End Sub

    <Fact>
    Public Sub FileBackedAdditionalDataIsRewrittenOnUpdate()
        Dim t As ClientSyncDLTicketRX_164 = SyncedTicket(501, "BC-501")
        t.Flags = eTicketFlags.ContainsAdditionalData
        Sync(t)
        ' Switched on after the sync, so only the additional-data inserts below use file storage.
        _db.UseFileSystemForAdditionalData = True

        _store.InsertAdditionalData(New List(Of AdditionalTicketDataRX) From {AdditionalData(501, 1)})
        ' The second insert for the same ticket replaces the first, so the read-back holds 200
        ' bytes of value 2.
        _store.InsertAdditionalData(New List(Of AdditionalTicketDataRX) From {AdditionalData(501, 2)})

        Dim ti As LocalTicketInfo = Assert.Single(_store.GetTicketData(0, "BC-501", 7))
        Assert.Equal(AdditionalData(501, 2).AdditionalData, ti.AdditionalData)
    End Sub

    ''' <summary>
    ''' Builds a 200-byte block filled with one value, with its length field set to match.
    ''' </summary>
    Private Shared Function AdditionalData(serverTicketID As Integer, fill As Byte) As AdditionalTicketDataRX
        Dim data(199) As Byte
        For i = 0 To data.Length - 1
            data(i) = fill
        Next
        Return New AdditionalTicketDataRX With {.ServerTicketID = serverTicketID, .AdditionalDataLength = data.Length, .AdditionalData = data}
    End Function

End Class
