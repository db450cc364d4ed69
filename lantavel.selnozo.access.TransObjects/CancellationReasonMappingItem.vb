''' <summary>
''' Holds, per domain, a cancellation reason text tied to a TSID together with the text to show for
''' it. Its domain id and update time are routed onto its own fields.
''' </summary>
<Serializable()>
Public Class CancellationReasonMappingItem
    Inherits DBDomainItem

    Private _DomainID As Integer
    Private _TSID As Integer
    Private _TSCancellationReason As String
    Private _DisplayReason As String
    ''' <summary>
    ''' Separate from the base UpdateDateUTC. OVUpdateDate reads and writes this field, so the
    ''' inherited UpdateDateUTC stays untouched by it.
    ''' </summary>
    Private _UpdateDate As Date

    Public Property UpdateDate() As Date
        Get
            Return Me._UpdateDate
        End Get
        Set(value As Date)
            Me._UpdateDate = value
        End Set
    End Property

    Public Property DomainID() As Integer
        Get
            Return Me._DomainID
        End Get
        Set(ByVal Value As Integer)
            Me._DomainID = Value
        End Set
    End Property
    Public Property TSID() As Integer
        Get
            Return Me._TSID
        End Get
        Set(ByVal Value As Integer)
            Me._TSID = Value
        End Set
    End Property
    Public Property TSCancellationReason() As String
        Get
            Return Me._TSCancellationReason
        End Get
        Set(value As String)
            Me._TSCancellationReason = value
        End Set
    End Property
    Public Property DisplayReason() As String
        Get
            Return Me._DisplayReason
        End Get
        Set(value As String)
            Me._DisplayReason = value
        End Set
    End Property
    ''' <summary>
    ''' Shares _DomainID with DomainID; setting one changes the other.
    ''' </summary>
    Public Overrides Property OVDomainID As Integer
        Get
            Return Me._DomainID
        End Get
        Set(value As Integer)
            Me._DomainID = value
        End Set
    End Property

    ''' <summary>
    ''' Equals to UpdateDate
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property OVUpdateDate() As Date
        Get
            Return Me.UpdateDate
        End Get
        Set(value As Date)
            Me.UpdateDate = value
        End Set
    End Property
End Class
