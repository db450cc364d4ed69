''' <summary>
''' A domain-scoped media file with a name, type, original file name and extra info; its content is
''' held in Blob, capped at MAXFILELENGTH bytes. ToRX packs it into TransDef.MediaRX as a fixed-size
''' buffer with a length prefix. Unlike the rule items, OVUpdateDate keeps its own field and stores
''' values as given.
''' </summary>
<Serializable()> _
Public Class MediaItem
    Inherits DBDomainItem
    Private _OVDomainID As Integer
    Public Overrides Property OVDomainID As Integer
        Get
            Return _OVDomainID
        End Get
        Set(value As Integer)
            _OVDomainID = value
        End Set
    End Property
    Private _OVUpdateDate As Date
    Public Overrides Property OVUpdateDate As Date
        Get
            Return _OVUpdateDate
        End Get
        Set(value As Date)
            _OVUpdateDate = value
        End Set
    End Property
    Public Property MediaName As String
    Public Property MediaType As TransDef.eMediaType
    Public Property OriginalFileName As String
    Public Property AdditionalInfo As String
    Private _blob As Byte()
    Public Const MAXFILELENGTH As Integer = 64 * 1024
    Public Property Blob As Byte()
        Get
            Return _blob
        End Get
        Set(value As Byte())
            ' The cap of 65,536 bytes is inclusive: a blob of exactly that length is accepted, and
            ' one byte more throws ApplicationException.
            If value.Length > MAXFILELENGTH Then
                Throw New ApplicationException("Media item maximum file length exceeded.")
            End If
            _blob = value
        End Set
    End Property

    Public Function ToRX() As TransDef.MediaRX
        Dim retVal As New TransDef.MediaRX
        With retVal
            .UpdateDateUTC = OVUpdateDate
            .MediaType = Me.MediaType
            .MediaID = Me.Id
            ' 65,540 bytes is 4 for the length prefix plus MAXFILELENGTH, so every MediaBuffer has
            ' the same size. Example: a 1,000-byte blob puts 1000 in bytes 0 to 3 (BitConverter
            ' order) and the content in bytes 4 to 1003, with zeros after; MediaBufferLength is
            ' 1000.
            Dim mediaBuf(65540 - 1) As Byte
            Array.Copy(BitConverter.GetBytes(Me.Blob.Length), mediaBuf, 4)
            Array.Copy(Me.Blob, 0, mediaBuf, 4, Math.Min(MediaItem.MAXFILELENGTH, Me.Blob.Length))
            .MediaBuffer = mediaBuf
            .MediaBufferLength = Me.Blob.Length
        End With
        Return retVal
    End Function
End Class
