' Gives each derived test its own temporary directory, a copy of data.json from the test output
' folder, and an AccessServer on a free port. Changes the server writes therefore never reach the
' shipped file or other tests. Logon creates sessions that share this server, each with its own
' home folder. Dispose shuts every session down before stopping the server and removing the
' directory.
Imports System.IO
Imports AccessServerStub
Imports lantavel.selnozo.access.TransObjects

''' <summary>
''' Starts the server stand-in (stubs/Server) on a free loopback port with a copy of its sample data for
''' each test, and logs ClientSessions on to it.
''' </summary>
Public MustInherit Class ServerTestBase
    Implements IDisposable

    Protected ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "srvtest-" & Guid.NewGuid().ToString("N"))
    Protected ReadOnly _server As AccessServer
    ''' <summary>
    ''' Kept so Dispose can shut every session down; its count also numbers the home folders.
    ''' </summary>
    Private ReadOnly _sessions As New List(Of ClientSession)

    Protected Sub New()
        Directory.CreateDirectory(_dir)
        File.Copy(Path.Combine(AppContext.BaseDirectory, "data.json"), Path.Combine(_dir, "data.json"))
        _server = New AccessServer(Path.Combine(_dir, "data.json"))
        _server.Start(AccessServer.FreePort())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each s In _sessions
            s.Shutdown()
        Next
        _server.Stop()
        Try
            Directory.Delete(_dir, True)
        Catch ex As Exception
        End Try
    End Sub

    Protected Function Logon(user As String, password As String, terminal As Integer, Optional kind As TransDef.eClientKind = TransDef.eClientKind.AccessApp) As ClientSession
        ' Numbered from the count before Add, so the first logon uses client-0 and the second
        ' client-1.
        Dim home As String = Path.Combine(_dir, "client-" & _sessions.Count)
        Directory.CreateDirectory(home)
        Dim session As New ClientSession(TransDef.eLanguage.en, False, New List(Of String))
        ' Added before Logon, so a session whose logon throws is still shut down in Dispose.
        _sessions.Add(session)
        session.InitOrReInitSession(New ClientSettings With {
            .ServerUri = New Uri(_server.ServiceUrl),
            .UserCredentials = New ClientSession.UserCredential(user, password, terminal),
            .ClientKind = kind,
            .ClientOSType = TransDef.eClientOSType.Android,
            .ClientKey = 4711,
            .Timeout_ms = 20000,
            .ConnectionCheckTimeout_ms = 3000,
            .PersistorFilePath = Path.Combine(home, "LogonData.config"),
            .MediaPath = Path.Combine(home, "Media"),
            .LocalDBPath = Path.Combine(home, "LocalDB.sqlite")})
        session.Logon(False, Nothing, Nothing, False)
        Return session
    End Function
End Class
