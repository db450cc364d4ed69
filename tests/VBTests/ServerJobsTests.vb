Imports System.IO
Imports System.Threading
Imports AccessServerStub
Imports lantavel.selnozo.access.TransObjects
Imports SELNOZO.Access.LocalDB_Standard
Imports Xunit

''' <summary>
''' The session's jobs through ClientSession against the server stand-in (stubs/Server), which each
''' test starts on a free loopback port with a copy of its sample data.
''' </summary>
Public Class ServerJobsTests
    Inherits ServerTestBase

    ''' <summary>Opens the local store as the app does after a logon; sync starts with it.</summary>
    Private Shared Function OpenStore(session As ClientSession) As LocalDB_SQLite
        Dim settings As ClientSettings = session.ClientSettings
        Dim store As New LocalDB_SQLite(session.LogonResult.domainID, settings.UserCredentials.TerminalNo, settings.LocalDBPath, settings.LogDelegate,
                                        New Guid(session.LogonResult.SystemGUID).ToString(), settings.EntryStatusVisibility <> 0, settings.MediaPath, 174080)
        session.InitDB(Nothing, store, False)
        Return store
    End Function

    Private Shared Sub WaitFor(condition As Func(Of Boolean), what As String)
        Dim deadline As DateTime = DateTime.UtcNow.AddSeconds(60)
        While Not condition()
            If DateTime.UtcNow > deadline Then Assert.Fail("Timed out waiting for " & what)
            Thread.Sleep(100)
        End While
    End Sub

    <Fact>
    Public Sub ServerLogin_TakesUserAndTerminalConfig_RefusesWrongPassword()
        Dim session As ClientSession = Logon("gate", "secret", 1)

        Assert.False(session.LocallyLoggedOn)
        Assert.Equal(1, session.DomainID)
        Assert.Equal(ClientSession.eSyncMode.auto, session.ClientSettings.SynchronizationMode)
        Assert.Equal(1, session.CurrentAreaChangeID)
        Assert.Equal("Arena", session.CurTargetAreaName)

        Dim ex As EVACException = Assert.Throws(Of EVACException)(Sub() Logon("gate", "wrong", 1))
        Assert.Equal(EVACException.eErrorCode.Username_or_password_incorrect, ex.errorCode)
        ex = Assert.Throws(Of EVACException)(Sub() Logon("expired", "expired1", 1))
        Assert.Equal(EVACException.eErrorCode.Password_Expired, ex.errorCode)
    End Sub

    <Fact>
    Public Sub ServerScan_OnlineTicketChecks_AskedAndPendingUntilCommitted()
        Dim session As ClientSession = Logon("gate", "secret", 1)

        Dim confirm As ClientSession.ScanResult = session.CheckID("1000000008")
        Assert.True(confirm.DiscountConfirmationNeeded)
        Assert.Equal("pending", _server.State.FindScan(confirm.ServerScanID).State)
        session.CommitTurnstileScan(confirm, "", TransDef.ePersonalizationStatus.unset)
        Assert.Equal(2, _server.State.Tickets(110).CurAreaId)

        Dim greenPass As ClientSession.ScanResult = session.CheckID("1000000010")
        Assert.True(greenPass.GreenPassNeeded)
        Assert.True(greenPass.GreenPassSettings.HasFlag(HealthCheck.eGreenPassSettings.IsEUDGCAllowed))
        Assert.Equal(72, greenPass.GreenPassDetails.PCRTestAge)
        Dim perso As ClientSession.ScanResult = session.CheckID("1000000011")
        Assert.True(perso.PersonalizationNeeded)
        Assert.False(perso.GreenPassNeeded)
        Assert.False(session.CheckID("1000000001").PersonalizationNeeded)
    End Sub

    <Fact>
    Public Sub ServerScan_OnlineOK_ThenDoubleScan()
        Dim session As ClientSession = Logon("gate", "secret", 1)

        Dim first As ClientSession.ScanResult = session.CheckID("1000000001")
        Dim second As ClientSession.ScanResult = session.CheckID("1000000001")

        Assert.Equal(TransDef.eScanResult.OK, first.Result)
        Assert.Equal(100, first.ServerTicketID)
        Assert.Equal(TransDef.eScanResult.NOKDoubleScan, second.Result)
        Assert.Equal(2, _server.State.Scans.Count)
        Assert.Equal(2, _server.State.Tickets(100).CurAreaId)
    End Sub

    <Fact>
    Public Sub ServerSync_DownloadsEventsAndTicketsIntoLocalStore()
        Dim session As ClientSession = Logon("gate", "secret", 1)
        Dim store As LocalDB_SQLite = OpenStore(session)

        WaitFor(Function() store.GetTicketData(0, "1000000009", 2).Count = 1, "the last ticket page")

        Assert.Equal(2, session.GetSyncedEventList().Count)
        Assert.Equal(100, store.GetTicketData(0, "1000000001", 1)(0).ServerTicketID)
        Assert.Equal(3, store.GetTicketData(0, "2000000001", 1).Count)
        Assert.Empty(store.GetTicketData(0, "1000000001", 2))
    End Sub

    <Fact>
    Public Sub ServerOffline_ScanTakenLocally_UploadedWhenBack()
        Dim session As ClientSession = Logon("gate", "secret", 1)
        Dim store As LocalDB_SQLite = OpenStore(session)
        WaitFor(Function() store.GetTicketData(0, "1000000009", 2).Count = 1, "the ticket download")

        _server.Stop()
        WaitFor(Function() (session.ConnectionState And ClientSession.eConnectionFlags.primaryConnectionIsFastEnoughForOnlineScanning) = 0, "the session to go offline")
        Dim offline As ClientSession.ScanResult = session.CheckID("1000000002")
        Assert.True(offline.WasLocalScan)
        Assert.Equal(TransDef.eScanResult.OK, offline.Result)
        Assert.Empty(_server.State.Scans)

        _server.Start(_server.Port)
        WaitFor(Function() _server.State.Scans.Count = 1, "the upload")
        Dim uploaded As ScanRecord = _server.State.Scans(0)
        Assert.Equal("upload", uploaded.Source)
        Assert.Equal(101, uploaded.TicketId)
        Assert.Equal(2, _server.State.Tickets(101).CurAreaId)
    End Sub

End Class
