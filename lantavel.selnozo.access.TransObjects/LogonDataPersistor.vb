' Keeps a copy of the last successful server logon (credential hash, logon response, area changes
' and areas) in an XML file, so that a later logon can be answered locally. SaveLogonData replaces
' the in-memory copy and serializes it. DoLocalLogon reads the file again, checks the credential
' hash and copies the stored responses into a transaction. Reading, writing and deleting the file
' share one lock object, and FilePath falls back to the application path plus the fixed file name
' when it is empty.
Imports System.IO
Imports System.Xml.Serialization
Public Class LogonDataPersistor
    Private Const _LOGONDATAFILENAME As String = "LogonData.config"

    Private _curLogonData As LogonData

    Public Class LogonData
        Public CredentialHash As String
        Public LogonRX As TransDef.LoginRX
        Public AreaChanges() As TransDef.AreachangeRX
        Public Areas() As TransDef.DomainAreaRX
    End Class

    Private _serializer As New XmlSerializer(GetType(LogonData))
    Private ReadOnly _fileLock As New Object

    Private _FilePath As String
    Public Property FilePath() As String
        Get
            If String.IsNullOrEmpty(_FilePath) Then
                Return Path.Combine(ClientUpdater.appPath, _LOGONDATAFILENAME)
            End If
            Return _FilePath
        End Get
        Set(ByVal value As String)
            _FilePath = value
        End Set
    End Property

    Friend Sub New(filePath As String)
        Me.FilePath = filePath
    End Sub
    ''' <summary>
    ''' Unlike the constructor, this reads the file at once, so a missing file is created holding an
    ''' empty record.
    ''' </summary>
    Friend Sub ReNew(filePath As String)
        Me.FilePath = filePath
        read()
    End Sub

    ' check und read
    Private Sub read()
        SyncLock _fileLock
            If Not File.Exists(FilePath) Then
                ' An empty record is written first so the Open below always finds a file; write
                ' takes the same lock again, which SyncLock allows on the same thread.
                _curLogonData = New LogonData
                write()
            End If
            ' eigener Stream (keine Lock lt. Debugger)!
            Using logonFile As New FileStream(FilePath, FileMode.Open)
                Call New StreamReader(logonFile).ReadToEnd()
                ' The full read leaves the stream at its end, so it is rewound and the
                ' deserializer starts at the first byte.
                logonFile.Position = 0
                Try
                    ' If the XML does not deserialize, _curLogonData is reset to an empty
                    ' LogonData, which rejects local logon.
                    _curLogonData = DirectCast(_serializer.Deserialize(logonFile), LogonData)
                Catch ex As Exception
                    _curLogonData = New LogonData
                End Try
            End Using
        End SyncLock
    End Sub
    Private Sub write()
        SyncLock _fileLock
            ' eigener Stream (keine Lock lt. Debugger)!
            Using origFile As New FileStream(FilePath, FileMode.Create)
                _serializer.Serialize(origFile, _curLogonData)
            End Using
        End SyncLock
    End Sub

    Friend Sub DeleteLogonData()
        SyncLock _fileLock
            If File.Exists(FilePath) Then
                File.Delete(FilePath)
            End If
        End SyncLock
    End Sub

    Friend Sub SaveLogonData(credentials As ClientSession.UserCredential, logonRX As TransDef.LoginRX, areaChanges As List(Of TransDef.AreachangeRX), areas As List(Of TransDef.DomainAreaRX))
        ' Both lists are converted with ToArray, so neither may be Nothing.
        _curLogonData = New LogonData() With {
            .CredentialHash = credentials.CredentialHash,
            .LogonRX = logonRX,
            .AreaChanges = areaChanges.ToArray,
            .Areas = areas.ToArray
        }
        write()
    End Sub

    Friend Sub DoLocalLogon(TrO As Transaction, credentials As ClientSession.UserCredential)
        read()
        ' An empty stored hash rejects every logon, even one whose own hash is also empty.
        If String.IsNullOrEmpty(_curLogonData.CredentialHash) OrElse _curLogonData.CredentialHash <> credentials.CredentialHash Then
            Throw New EVACException(EVACException.eErrorCode.CL_communication_error_LocalLogin_unsuccesful)
        End If
        ' Only the in-memory copy changes; the file keeps the stored value.
        _curLogonData.LogonRX.serverTimeUTC = DateTime.UtcNow   ' serverzeit nachführen
        TrO.changePayLoad(TransDef.eTransType.login, _curLogonData.LogonRX)
        ' The arrays may be absent from the XML, so each is checked before its elements are
        ' appended, one payload per element.
        If _curLogonData.AreaChanges IsNot Nothing Then
            For Each acRX In _curLogonData.AreaChanges
                TrO.addPayLoad(TransDef.eTransType.areaChange, acRX)
            Next
        End If
        If _curLogonData.Areas IsNot Nothing Then
            For Each daRX In _curLogonData.Areas
                TrO.addPayLoad(TransDef.eTransType.domainAreaListElement, daRX)
            Next
        End If
    End Sub

    ' only for test!!
    Friend ReadOnly Property wholeFile As String
        Get
            ' Reads the file without taking the lock.
            Dim toRet As String
            Using sr As New StreamReader(FilePath)
                toRet = sr.ReadToEnd()
            End Using
            Return toRet
        End Get
    End Property


End Class
