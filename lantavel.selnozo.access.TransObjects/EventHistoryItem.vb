''' <summary>
''' Records one action taken on an event within a domain, with the user, action text, info text and
''' insert time. The insert time is kept twice, as an obsolete local value and as UTC. InsertDateUTC
''' writes both and falls back to the local one when only that was filled. OVUpdateDate uses its own
''' field here, with no zero-tick normalization.
''' </summary>
<Serializable> Public Class EventHistoryItem

    Inherits DBItem

    Private _eventID As Integer
    Property EventID() As Integer
        Get
            Return _eventID
        End Get
        Set(ByVal value As Integer)
            _eventID = value
        End Set
    End Property

    Private _domainID As Integer
    Property DomainID() As Integer
        Get
            Return _domainID
        End Get
        Set(ByVal value As Integer)
            _domainID = value
        End Set
    End Property

    Private _userName As String
    Property UserName() As String
        Get
            Return _userName
        End Get
        Set(ByVal value As String)
            _userName = value
        End Set
    End Property

    Private _insertDate As Date
    <Obsolete>
    Public Property InsertDate() As Date
        Get
            Return _insertDate
        End Get
        Set(ByVal value As Date)
            _insertDate = value
        End Set
    End Property

    Private _InsertDate_UTC As Date
    Public Property InsertDateUTC() As Date
        Get
            ' When only the obsolete InsertDate holds a value, it is converted to UTC, with an
            ' Unspecified Kind counting as local. Once a UTC value exists, InsertDate is ignored
            ' here.
            If _InsertDate_UTC.Ticks = 0 AndAlso _insertDate.Ticks > 0 Then
                Return _insertDate.ToUniversalTime
            Else
                Return _InsertDate_UTC
            End If
        End Get
        Set(ByVal value As Date)
            ' Zero ticks become a UTC-kind minimum date and also clear the local copy. Otherwise
            ' the local copy is value.ToLocalTime, which treats an Unspecified value as UTC.
            _InsertDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
            _insertDate = If(value.Ticks <> 0, value.ToLocalTime, New Date())
        End Set
    End Property


    Private _action As String

    Property Action() As String
        Get
            Return _action
        End Get
        Set(ByVal value As String)
            _action = value
        End Set
    End Property


    Private _infoText As String
    Property InfoText() As String
        Get
            Return _infoText
        End Get
        Set(ByVal value As String)
            _infoText = value
        End Set
    End Property

    Private _OVUpdateDate As DateTime
    Public Overrides Property OVUpdateDate As Date
        Get
            Return _OVUpdateDate
        End Get
        Set(value As Date)
            _OVUpdateDate = value
        End Set
    End Property
End Class
