''' <summary>
''' Serializable move between two areas of a domain, carrying display names, a target area and a
''' switch-direction flag. The constructor reads a TransDef.AreachangeRX and toRX builds one,
''' passing the display names through SerDes and the flag as 1 or 0. Reversed yields the opposite
''' move, and the OV members map the base class's domain and UTC date onto this item's fields.
''' </summary>
<Serializable()> Public Class AreaChangeItem
    Inherits DBDomainItem

    Private _domainID As Integer
    Private _area1ID As Integer
    Private _area2ID As Integer
    Private _switchDirection As Boolean
    Private _updateDate As DateTime
    Private _area1DisplayName As String
    Private _area2DisplayName As String
    Private _isDefaultAreaChange As Boolean

    Public Property TargetAreaID As Integer

    Public Sub New()

    End Sub


    ''' <summary>
    ''' Only a SwitchDirection of exactly 1 becomes True; 0, 2 or any other value gives False.
    ''' UpdateDate and IsDefaultAreaChange are not read from RX and keep their defaults.
    ''' </summary>
    Public Sub New(RX As TransDef.AreachangeRX)
        Me.Id = RX.AreaChangeID

        Me.Id = RX.AreaChangeID
        Me.Area1DisplayName = SerDes.deSerStr(RX.Area1DisplayName)
        Me.Area2DisplayName = SerDes.deSerStr(RX.Area2DisplayName)
        Me.Area1ID = RX.Area1ID
        Me.Area2ID = RX.Area2ID
        Me._domainID = RX.DomainID
        Me._switchDirection = RX.SwitchDirection = 1
        Me.TargetAreaID = RX.TargetAreaID

    End Sub


    ''' <summary>
    ''' IsDefaultAreaChange comes from comparing Id with terminalDefaultAreaChangeID, not from the
    ''' stored flag. VB converts True to -1, so Id 7 with argument 7 writes -1 and with argument 8
    ''' writes 0, while SwitchDirection is written as 1 or 0.
    ''' </summary>
    Public Function toRX(ByVal terminalDefaultAreaChangeID As Integer) As TransDef.AreachangeRX
        Dim RX As New TransDef.AreachangeRX
        RX.AreaChangeID = Id
        RX.Area1DisplayName = SerDes.serStr(Me.Area1DisplayName, 40)
        RX.Area2DisplayName = SerDes.serStr(Me.Area2DisplayName, 40)
        RX.Area1ID = Me.Area1ID
        RX.Area2ID = Me.Area2ID
        RX.DomainID = Me.DomainID
        RX.SwitchDirection = If(Me.SwitchDirection, 1, 0)
        RX.IsDefaultAreaChange = CType(Me.Id = terminalDefaultAreaChangeID, Integer)
        RX.TargetAreaID = TargetAreaID
        Return RX
    End Function

    Public Property DomainID() As Integer
        Get
            Return _domainID
        End Get
        Set(value As Integer)
            _domainID = value
        End Set
    End Property

    Public Property Area1ID() As Integer
        Get
            Return _area1ID
        End Get
        Set(value As Integer)
            _area1ID = value
        End Set
    End Property

    Public Property Area2ID() As Integer
        Get
            Return _area2ID
        End Get
        Set(value As Integer)
            _area2ID = value
        End Set
    End Property

    Public Property SwitchDirection() As Boolean
        Get
            Return _switchDirection
        End Get
        Set(value As Boolean)
            _switchDirection = value
        End Set
    End Property

    <Obsolete()>
    Public Property UpdateDate() As DateTime
        Get
            Return _updateDate
        End Get
        Set(value As DateTime)
            _updateDate = value
        End Set
    End Property

    Public Property Area1DisplayName() As String
        Get
            Return _area1DisplayName
        End Get
        Set(value As String)
            _area1DisplayName = value
        End Set
    End Property

    Public Property Area2DisplayName() As String
        Get
            Return _area2DisplayName
        End Get
        Set(value As String)
            _area2DisplayName = value
        End Set
    End Property

    <Obsolete()>
    Public Property IsDefaultAreaChange() As Boolean
        Get
            Return _isDefaultAreaChange
        End Get
        Set(value As Boolean)
            _isDefaultAreaChange = value
        End Set
    End Property

    Public ReadOnly Property DisplayText() As String
        Get
            Return _area1DisplayName & " -> " & _area2DisplayName
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return DisplayText
    End Function

    ''' <summary>
    ''' Swaps the area IDs and display names and keeps Id and TargetAreaID. DomainID and
    ''' SwitchDirection are not copied, so the copy has 0 and False.
    ''' </summary>
    Public Function Reversed() As AreaChangeItem
        Dim ReversedItem As New AreaChangeItem
        ReversedItem.Area1ID = Me.Area2ID
        ReversedItem.Area2ID = Me.Area1ID
        ReversedItem.Area1DisplayName = Me.Area2DisplayName
        ReversedItem.Area2DisplayName = Me.Area1DisplayName
        ReversedItem.Id = Me.Id
        ReversedItem.TargetAreaID = Me.TargetAreaID
        Return ReversedItem
    End Function

    ''' <summary>
    ''' Uses the same field as DomainID, so stamping OVDomainID changes DomainID too.
    ''' </summary>
    Public Overrides Property OVDomainID() As Integer
        Get
            Return _domainID
        End Get
        Set(value As Integer)
            _domainID = value
        End Set
    End Property

    Public Overrides Property OVUpdateDate() As System.DateTime
        Get
            ' If the inherited UTC date is unset but the local-time field has a value, that value
            ' is converted to UTC and returned instead.
            If (UpdateDateUTC.Ticks = 0 AndAlso _updateDate.Ticks > 0) Then
                Return _updateDate.ToUniversalTime()
            End If

            Return UpdateDateUTC
        End Get
        Set(value As DateTime)
            ' A zero-tick value clears both fields and gives the UTC date UTC kind. Any other
            ' value is kept as the UTC date, and its local-time conversion goes to the local
            ' field; for example, 12:00 UTC becomes 14:00 in a UTC+2 zone.
            If (value.Ticks = 0) Then
                UpdateDateUTC = New DateTime(0, DateTimeKind.Utc)
                _updateDate = Nothing

                Return
            End If

            UpdateDateUTC = value
            _updateDate = value.ToLocalTime()
        End Set
    End Property
End Class
