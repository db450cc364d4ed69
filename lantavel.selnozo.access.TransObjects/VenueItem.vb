' Holds a venue as a serializable DBDomainItem. It is either filled property by property after the
' empty constructor, or built from an EventItem's venue name, venue code, TSID and TSShortName
' together with a domain ID. OVDomainID and DomainID share one field, and OVUpdateDate converts
' between the local UpdateDate and UpdateDateUTC.
<System.Serializable()>
Partial Public Class VenueItem
    Inherits DBDomainItem

    Private _domainID As Integer
    Private _tsID As Integer
    Private _venueCode As String
    Private _name As String
    Private _tsShortname As String
    Private _UpdateDate As Date

    Public Property UpdateDate As Date
        Get
            Return _UpdateDate
        End Get
        Set(value As Date)
            _UpdateDate = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves the string fields Nothing and the IDs zero, for callers that set the properties one
    ''' by one.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' eventItem must not be Nothing, since its members are read directly.
    ''' </summary>
    Sub New(ByVal domainID As Integer, ByVal eventItem As EventItem)
        _name = eventItem.VenueName
        _venueCode = eventItem.VenueCode
        _tsID = eventItem.TSID
        _tsShortname = eventItem.TSShortName
        _domainID = domainID
    End Sub

    Public Property DomainID() As Integer
        Get
            Return _domainID
        End Get
        Set(ByVal Value As Integer)
            _domainID = Value
        End Set
    End Property

    Public Property TSID() As Integer
        Get
            Return _tsID
        End Get
        Set(ByVal Value As Integer)
            _tsID = Value
        End Set
    End Property

    Public Property VenueCode() As String
        Get
            Return _venueCode
        End Get
        Set(ByVal Value As String)
            _venueCode = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property TSShortName() As String
        Get
            Return _tsShortname
        End Get
        Set(ByVal Value As String)
            _tsShortname = Value
        End Set
    End Property

    Public Overrides Property OVDomainID As Integer
        Get
            Return _domainID
        End Get
        Set(value As Integer)
            _domainID = value
        End Set
    End Property

    ''' <summary>
    ''' Returns UpdateDateUTC unless it has zero ticks while UpdateDate is set. In that case
    ''' UpdateDate is converted, so a local 14:00 at +02:00 comes back as 12:00 UTC.
    ''' </summary>
    Public Overrides Property OVUpdateDate As Date
        Get
            If UpdateDateUTC.Ticks = 0 AndAlso
               UpdateDate.Ticks > 0 Then
                Return UpdateDate.ToUniversalTime()
            Else
                Return UpdateDateUTC
            End If
        End Get
        Set(value As Date)
            ' A zero-tick value stores a UTC-kind zero and clears UpdateDate; otherwise UpdateDate
            ' gets the value's ToLocalTime, with Unspecified read as UTC.
            If value.Ticks = 0 Then
                UpdateDateUTC = New Date(0L, DateTimeKind.Utc)
                UpdateDate = Nothing
            Else
                UpdateDateUTC = value
                UpdateDate = value.ToLocalTime
            End If
        End Set
    End Property
End Class
