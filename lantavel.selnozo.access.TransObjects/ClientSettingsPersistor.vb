' Loads PersistableClientSettings from an XML file at construction and writes it back on request,
' using one XmlSerializer and a lock so reads and writes on an instance don't overlap. A missing
' file is first created with defaults and then read back. Content that cannot be read falls back
' to defaults in memory without rewriting the file.
Imports System.IO
Imports System.Xml.Serialization
Public Class ClientSettingsPersistor
    Private _clientSettings As PersistableClientSettings
    Private _serializer As New XmlSerializer(GetType(PersistableClientSettings))
    Private ReadOnly _fileLock As New Object
    Public Property FilePath As String

    Public Sub New(ByVal filepath As String)
        Me.FilePath = filepath
        ReadData()
    End Sub

    Public Sub WriteData()
        SyncLock _fileLock
            ' FileMode.Create truncates an existing file, so each write replaces the whole
            ' document.
            Using outStream = New FileStream(FilePath, FileMode.Create)
                _serializer.Serialize(outStream, _clientSettings)
            End Using
        End SyncLock
    End Sub
    Private Sub ReadData()
        SyncLock _fileLock
            If (Not (File.Exists(FilePath))) Then
                _clientSettings = New PersistableClientSettings
                ' SyncLock is reentrant on the same thread, so calling WriteData while holding
                ' _fileLock does not deadlock.
                WriteData()
            End If
            Using inStream = New FileStream(FilePath, FileMode.Open)
                Try
                    _clientSettings = CType(_serializer.Deserialize(inStream), PersistableClientSettings)
                Catch ex As Exception
                    'cannot read file, fall back to default settings
                    _clientSettings = New PersistableClientSettings
                End Try
            End Using
        End SyncLock
    End Sub

End Class
