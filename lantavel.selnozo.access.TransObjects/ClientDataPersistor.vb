' Keeps the last successful online logon on disk as XML, so that a later logon can be answered
' locally from the saved data. SaveLogonData replaces the in-memory record and writes it out.
' DoLocalLogon reloads the file, checks the credential hash, and replays the stored login,
' area-change and domain-area payloads into a transaction. The file path is set before each read.
' Reads and writes share one lock object.
Imports System.IO
Imports System.Xml.Serialization

Public Class ClientDataPersistor

    ''' <summary>
    ''' Serialized record that is written as the whole file; any field may be Nothing after a failed
    ''' or partial load.
    ''' </summary>
    Public Class LogonData
        Public CredentialHash As String
        Public LogonRX As TransDef.LoginRX
        Public AreaChanges() As TransDef.AreachangeRX
        Public Areas() As TransDef.DomainAreaRX
        Public TerminalConfig As TransDef.TerminalConfigRX
    End Class

    Private _curLogonData As LogonData
    ''' <summary>
    ''' Built once for LogonData and reused by both read and write.
    ''' </summary>
    Private _serializer As New XmlSerializer(GetType(ClientDataPersistor.LogonData))
    Private ReadOnly _fileLock As Object = New Object
    Private _FilePath As String

    ''' <summary>
    ''' A Nothing or empty path falls back to LogonData.config beside the executing assembly.
    ''' </summary>
    Public Property FilePath As String
        Get
            If String.IsNullOrEmpty(_FilePath) Then
                Return (Path.Combine(ClientUpdater.appPath, "LogonData.config"))
            Else
                Return (_FilePath)
            End If
        End Get
        Set(value As String)
            _FilePath = value
        End Set
    End Property

    Friend Sub New(filePath As String)
        MyBase.New()
        Me.FilePath = filePath
        read()
    End Sub

    Friend Sub ReNew(filePath As String)
        Me.FilePath = filePath
        read()
    End Sub

    Private Sub read()
        SyncLock _fileLock
            ' A missing file is first created from an empty record, so FileMode.Open below cannot
            ' fail for lack of a file; the nested SyncLock in write is re-entered by the same
            ' thread.
            If Not File.Exists(FilePath) Then
                _curLogonData = New LogonData
                write()
            End If
            Using filePtr As New FileStream(FilePath, FileMode.Open)
                Call New StreamReader(filePtr).ReadToEnd()
                ' The full read moved the stream to its end, so the position is reset before
                ' deserializing.
                filePtr.Position = 0
                Try
                    _curLogonData = CType(_serializer.Deserialize(filePtr), LogonData)
                Catch ex As Exception
                    _curLogonData = New LogonData
                End Try
            End Using
        End SyncLock
    End Sub

    Private Sub write()
        SyncLock _fileLock
            Using fStream As New FileStream(FilePath, FileMode.Create)
                _serializer.Serialize(fStream, _curLogonData)
            End Using
        End SyncLock
    End Sub

    Friend Sub SaveLogonData(credentials As ClientSession.UserCredential, logonRX As TransDef.LoginRX, areaChanges As List(Of TransDef.AreachangeRX), areas As List(Of TransDef.DomainAreaRX))
        ' TerminalConfig is left Nothing here; both lists must be non-null for ToArray.
        _curLogonData = New LogonData() With {.CredentialHash = credentials.CredentialHash, .LogonRX = logonRX, .AreaChanges = areaChanges.ToArray(), .Areas = areas.ToArray()}
        write()
    End Sub

    Friend Sub DoLocalLogon(ByVal TrO As Transaction, credentials As ClientSession.UserCredential)
        read()
        ' Local logon succeeds only with a stored, non-empty hash equal to the caller's.
        If String.IsNullOrEmpty(_curLogonData.CredentialHash) OrElse (_curLogonData.CredentialHash <> credentials.CredentialHash) Then
            Throw New EVACException(EVACException.eErrorCode.CL_communication_error_LocalLogin_unsuccesful)
        End If
        ' The stored reply gets the current UTC time instead of the time saved with it.
        _curLogonData.LogonRX.serverTimeUTC = DateTime.UtcNow
        ' The login payload goes first, followed by every area change and then every domain area,
        ' in their saved order.
        TrO.changePayLoad(TransDef.eTransType.login, _curLogonData.LogonRX)
        If _curLogonData.AreaChanges IsNot Nothing Then
            For Each ar As TransDef.AreachangeRX In _curLogonData.AreaChanges
                TrO.addPayLoad(TransDef.eTransType.areaChange, ar)
            Next

        End If
        If _curLogonData.Areas IsNot Nothing Then
            For Each da As TransDef.DomainAreaRX In _curLogonData.Areas
                TrO.addPayLoad(TransDef.eTransType.domainAreaListElement, da)
            Next
        End If
    End Sub

    Friend ReadOnly Property wholeFile As String
        Get
            ' Reads the raw file text outside the lock.
            Using reader As New StreamReader(FilePath)
                Return (reader.ReadToEnd)
            End Using
        End Get
    End Property
End Class
