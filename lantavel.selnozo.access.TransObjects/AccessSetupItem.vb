''' <summary>
''' Serializable setup entry with a name and a domain number. ToString shows the name, and the two
''' overridden members use their own fields instead of sharing DomainID.
''' </summary>
<Serializable()> Public Class AccessSetupItem
    Inherits DBDomainItem

    Private _DomainID As Integer
    Private _Name As String

    Public Sub New()

    End Sub

    Public Property DomainID() As Integer
        Get
            Return _DomainID
        End Get
        Set(value As Integer)
            _DomainID = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' OVDomainID and OVUpdateDate have separate backing fields. Setting OVDomainID, as
    ''' ModelProvider.Save does for any DBDomainItem, therefore leaves DomainID unchanged.
    ''' </summary>
    Private _OVDomainID As Integer
    Public Overrides Property OVDomainID() As Integer
        Get
            Return _OVDomainID
        End Get
        Set(value As Integer)
            _OVDomainID = value
        End Set
    End Property

    Private _OVUpdateDate As DateTime
    Public Overrides Property OVUpdateDate() As DateTime
        Get
            Return _OVUpdateDate
        End Get
        Set(value As DateTime)
            _OVUpdateDate = value
        End Set
    End Property
End Class
