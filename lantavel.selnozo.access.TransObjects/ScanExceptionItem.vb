Imports System.Xml.Serialization

<Serializable()>
Partial Public Class ScanExceptionItem
    Inherits DBDomainItem

    ''' <summary>
    ''' Id of the Domain
    ''' </summary>
    Private _domainid As Integer

    ''' <summary>
    ''' The active
    ''' </summary>
    Private _active As Boolean

    ''' <summary>
    ''' The barcode
    ''' </summary>
    Private _barcode As String

    ''' <summary>
    ''' The scanresult
    ''' </summary>
    Private _scanresult As TransDef.eScanResult

    ''' <summary>
    ''' The scantext
    ''' </summary>
    Private _scantext As String

    ''' <summary>
    ''' The activeonlyonce
    ''' </summary>
    Private _activeonlyonce As Boolean

    ''' <summary>
    ''' The info
    ''' </summary>
    Private _info As String

    ''' <summary>
    ''' The lastapplied
    ''' </summary>
    Private _lastAppliedUserID As Integer

    ''' <summary>
    ''' Holds EventID
    ''' </summary>
    Private _eventID As Integer

    ''' <summary>
    ''' Holds SeatInfo
    ''' </summary>
    Private _seatInfo As String

    ''' <summary>
    ''' Holds AreaText
    ''' </summary>
    Private _areaText As String

    ''' <summary>
    ''' Holds Row
    ''' </summary>
    Private _row As String

    ''' <summary>
    ''' Holds Seat
    ''' </summary>
    Private _seat As String

    ''' <summary>
    ''' Holds Entry
    ''' </summary>
    Private _entry As String

    ''' <summary>
    ''' Gibt oder setzt alle Events zu denen diese Rule gilt.
    ''' </summary>
    ''' <value>
    '''   Alle Events zu denen diese Rule gilt.
    ''' </value>
    Public Property EventID() As Integer
        Get
            Return _eventID
        End Get
        Set(value As Integer)
            _eventID = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt oder setzt den SeatInfo-String (ev. ein zusammeengesetzter Reihe, Seat, Entry-String) der bei als Kriterium gilt.
    ''' </summary>
    ''' <value>
    '''   Der SeatInfo-String der als Kriterium gilt.
    ''' </value>
    Public Property SeatInfo() As String
        Get
            Return _seatInfo
        End Get
        Set(value As String)
            _seatInfo = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt oder setzt den AreaText-String (der als Kriterium gilt.
    ''' </summary>
    ''' <value>
    '''   Der AreaText-String der als Kriterium gilt.
    ''' </value>
    Public Property AreaText() As String
        Get
            Return _areaText
        End Get
        Set(value As String)
            _areaText = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt oder setzt den Row-String (der als Kriterium gilt.
    ''' </summary>
    ''' <value>
    '''   Der Row-String der als Kriterium gilt.
    ''' </value>
    Public Property Row() As String
        Get
            Return _row
        End Get
        Set(value As String)
            _row = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt oder setzt den Seat-String (der als Kriterium gilt.
    ''' </summary>
    ''' <value>
    '''   Der Seat-String der als Kriterium gilt.
    ''' </value>
    Public Property Seat() As String
        Get
            Return _seat
        End Get
        Set(value As String)
            _seat = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt oder setzt den Entry-String (der als Kriterium gilt.
    ''' </summary>
    ''' <value>
    '''   Der Entry-String der als Kriterium gilt.
    ''' </value>
    Public Property Entry() As String
        Get
            Return _entry
        End Get
        Set(value As String)
            _entry = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt oder setzt Id of the Domain.
    ''' </summary>
    ''' <value>
    ''' Id of the Domain.
    ''' </value>
    Public Property DomainID() As Integer
        Get
            Return _domainid
        End Get
        Set(value As Integer)
            _domainid = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether this <see cref="ScanExceptionItem" /> is active.
    ''' </summary>
    ''' <value>
    '''   <c>true</c> if active; otherwise, <c>false</c>.
    ''' </value>
    Public Property Active() As Boolean
        Get
            Return _active
        End Get
        Set(value As Boolean)
            _active = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the barcode.
    ''' </summary>
    ''' <value>
    ''' The barcode.
    ''' </value>
    Public Property Barcode() As String
        Get
            Return _barcode
        End Get
        Set(value As String)
            _barcode = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the scanresult.
    ''' </summary>
    ''' <value>
    ''' The scanresult.
    ''' </value>
    Public Property ScanResult() As TransDef.eScanResult
        Get
            Return _scanresult
        End Get
        Set(value As TransDef.eScanResult)
            _scanresult = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the scantext.
    ''' </summary>
    ''' <value>
    ''' The scantext.
    ''' </value>
    Public Property ScanText() As String
        Get
            Return _scantext
        End Get
        Set(value As String)
            _scantext = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets a value indicating whether [active only once].
    ''' </summary>
    ''' <value>
    '''   <c>true</c> if [active only once]; otherwise, <c>false</c>.
    ''' </value>
    Public Property ActiveOnlyOnce() As Boolean
        Get
            Return _activeonlyonce
        End Get
        Set(value As Boolean)
            _activeonlyonce = value
        End Set
    End Property

    ''' <summary>
    ''' last usage
    ''' </summary>
    ''' <value>
    ''' The last applied utc.
    ''' </value>
    Public Property LastAppliedUTC() As DateTime
        Get
            Return _LastApplied_UTC
        End Get
        Set(value As DateTime)
            ' A zero-tick value is stored with Kind Utc, so an unset date stays marked as UTC.
            ' Any other value is kept with the Kind the caller passed.
            Me._LastApplied_UTC = If(value.Ticks = (0), New DateTime(0, DateTimeKind.Utc), value)
        End Set
    End Property

    ''' <summary>
    ''' String of the last usage
    ''' </summary>
    ''' <value>The last applied utc string</value>
    Public ReadOnly Property LastAppliedStringWithTZ() As String
        Get
            ' DateTime equality ignores Kind, so the zero Utc value written by the setter
            ' matches here. A never-applied exception gives "".
            If Me.LastAppliedUTC = New DateTime Then
                Return ""
            End If
            ' The result is the culture's "G" local date and time plus the offset, for example
            ' "+01:00". ToLocalTime treats an Unspecified value as UTC.
            Return Me.LastAppliedUTC.ToLocalTime().ToString("G") &
                   " " & Me.LastAppliedUTC.ToLocalTime().ToString("zzz")
        End Get
    End Property
    '''<Summary>Last usage in UTC</Summary>
    Private _LastApplied_UTC As DateTime

    ''' <summary>
    ''' Gets or sets the info.
    ''' </summary>
    ''' <value>
    ''' The info.
    ''' </value>
    Public Property Info() As String
        Get
            Return _info
        End Get
        Set(value As String)
            _info = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the last applied user identifier.
    ''' </summary>
    ''' <value>
    ''' The last applied user identifier.
    ''' </value>
    Public Property LastAppliedUserID() As Integer
        Get
            Return _lastAppliedUserID
        End Get
        Set(value As Integer)
            _lastAppliedUserID = value
        End Set
    End Property

    ''' <summary>
    ''' Must be called when a scanexception has been applied.
    ''' </summary>
    ''' <returns>The ScanExceptionItem that should be saved.</returns>
    Function Applied() As ScanExceptionItem
        ' The changes below are made on the object returned by Deepcopy, and that object is
        ' returned. Callers must save the returned item.
        Dim se As ScanExceptionItem = FatSerDes.Deepcopy(Of ScanExceptionItem)(Me)
        ' A one-time exception is switched off as soon as it has been applied once. A reusable
        ' one stays active.
        If se.ActiveOnlyOnce Then se.Active = False
        ' Only Active and LastAppliedUTC are changed here. LastAppliedUserID keeps whatever
        ' value it had.
        se.LastAppliedUTC = DateTime.UtcNow
        Return se
    End Function

    ''' <summary>
    ''' The domain id of the transobject
    ''' </summary>
    ''' <value>
    ''' The domain id of the transobject
    ''' </value>
    Public Overrides Property OVDomainID() As Integer
        Get
            ' OVDomainID and DomainID share _domainid, so setting either one changes both.
            Return _domainid
        End Get
        Set(value As Integer)
            _domainid = value
        End Set
    End Property

    ''' <summary>
    ''' Updatedate of the Transobject
    ''' </summary>
    ''' <value>
    ''' Updatedate of the Transobject
    ''' </value>
    Public Overrides Property OVUpdateDate() As DateTime
        Get
            Return UpdateDateUTC
        End Get
        Set(value As DateTime)
            ' Zero ticks is normalized to Kind Utc. Any other value is stored exactly as
            ' passed.
            If value.Ticks = 0 Then
                Me.UpdateDateUTC = New DateTime(0, DateTimeKind.Utc)
            Else
                UpdateDateUTC = value
            End If
        End Set
    End Property
End Class
