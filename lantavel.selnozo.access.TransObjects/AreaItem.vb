''' <summary>
''' Serializable area record for one domain, holding internal and display names, a capacity, an
''' initial-source flag and a flag about counting multiple entries toward capacity. ToString gives
''' the display name.
''' </summary>
<Serializable()> Public Class AreaItem
    Inherits DBDomainItem

    Private _domainID As Integer
    Private _areaName As String
    Private _initialSourceArea As Boolean
    Private _displayName As String

    Public Sub New()

    End Sub


    Public Property DomainID() As Integer
        Get
            Return _domainID
        End Get
        Set(value As Integer)
            _domainID = value
        End Set
    End Property


    Public Property AreaName() As String
        Get
            Return _areaName
        End Get
        Set(value As String)
            _areaName = value
        End Set
    End Property

    Public Property InitialSourceArea() As Boolean
        Get
            Return _initialSourceArea
        End Get
        Set(value As Boolean)
            _initialSourceArea = value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return _displayName
        End Get
        Set(value As String)
            _displayName = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return _displayName
    End Function

    Private _Capacity As Integer
    Public Property Capacity() As Integer
        Get
            Return _Capacity
        End Get
        Set(value As Integer)
            _Capacity = value
        End Set
    End Property

    ''' <summary>
    ''' Shares _domainID with DomainID, so setting either property changes both.
    ''' </summary>
    Public Overrides Property OVDomainID() As Integer
        Get
            Return _domainID
        End Get
        Set(value As Integer)
            _domainID = value
        End Set
    End Property

    ''' <summary>
    ''' Reads straight from the inherited UTC date; unlike AreaChangeItem, there is no separate
    ''' local-time field to fall back on.
    ''' </summary>
    Public Overrides Property OVUpdateDate() As System.DateTime
        Get
            Return UpdateDateUTC
        End Get
        Set(value As DateTime)
            ' A zero-tick value is replaced by a zero date of UTC kind. Any other value is stored
            ' with whatever Kind it carries, without conversion.
            If (value.Ticks = 0) Then
                UpdateDateUTC = New DateTime(0, DateTimeKind.Utc)
                Return
            End If

            UpdateDateUTC = value
        End Set
    End Property

    Public Property CountMultipleEntriesTowardsCapacity() As Boolean
End Class
