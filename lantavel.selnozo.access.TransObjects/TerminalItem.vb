''' <summary>
''' Holds one terminal's database row together with further per-terminal values such as lock status,
''' logon times, client key and which configuration source applies. The second constructor sets the
''' inherited Id and Nr plus the domain, default area change and rights; the parameterless one
''' leaves them at their defaults. Domainid and OVDomainID share _domainID, and OVUpdateDate is kept
''' in the inherited UpdateDateUTC. ReLogonNeeded compares two timestamps whose setters turn a zero
''' value into a UTC-kind zero.
''' </summary>
<Serializable()>
Public Class TerminalItem
    Inherits DBDomainItem

    ''' <summary>
    ''' DefaultConfig is the first member and so has the value 0, which is what ConfigPresent
    ''' reports on a new item until it is set.
    ''' </summary>
    Public Enum TerminalConfigStatus
        DefaultConfig
        TerminalConfig
        DomainConfig
    End Enum

    Private _TerminalConfigID                  As Int32

    Public Property TerminalConfigID As Integer
        Get
            Return Me._TerminalConfigID
        End Get
        Set(value As Integer)
            Me._TerminalConfigID = Value
        End Set
    End Property


    Private _domainID As Int32
    Private _areaChangeID As Int32
    Private _rights As Int32
    ''' <summary>
    ''' Starts as an empty list, so Areachanges is not Nothing on a new item unless a caller assigns
    ''' Nothing.
    ''' </summary>
    Private _AreachangeList As New List(Of AreaChangeItem)
    Private _name As String
    Private _reinit As Boolean
    Private _oldTerminalNr As Int32

    ' temp variables
    Private _IsLocked As Boolean
    Private _Info As String
    Private _ReLogonTrigger_UTC             As DateTime
    Private _LastLogon_UTC                  As DateTime
    Private _ClientKey                      As String
    Private _GotDistinctTerminalSettings    As Boolean
    Private _LastDBRebuildUTC               As DateTime
    Private _FullResyncTriggerUTC           As DateTime
    Private _AllowMultipleClients           As Boolean
    Private _ConfigPresentTranslation       As String
    Private _ConfigPresent                  As TerminalConfigStatus

    Public Property IsLocked As Boolean
        Get
            Return Me._IsLocked
        End Get
        Set(value As Boolean)
            Me._IsLocked = Value
        End Set
    End Property

    Public Property Info As String
        Get
            Return Me._Info
        End Get
        Set(value As String)
            Me._Info = Value
        End Set
    End Property

    Public Property ReLogonTriggerUTC As DateTime
        Get
            Return Me._ReLogonTrigger_UTC
        End Get
        Set(value As DateTime)
            ' A zero-ticks value is stored as a UTC-kind zero; other values keep the kind they
            ' arrive with.
            Me._ReLogonTrigger_UTC = If(value.Ticks = 0 , new DateTime(0, DateTimeKind.Utc ), value)
        End Set
    End Property

    Public Property LastLogonUTC As DateTime
        Get
            Return Me._LastLogon_UTC
        End Get
        Set(value As DateTime)
            ' Same zero-ticks handling as ReLogonTriggerUTC, so an unset logon time compares as
            ' the earliest possible instant.
            Me._LastLogon_UTC = If(value.Ticks = 0 , new DateTime(0, DateTimeKind.Utc ), value)
        End Set
    End Property

    Public Property ClientKey As String
        Get
            Return Me._ClientKey
        End Get
        Set(value As String)
            Me._ClientKey = Value
        End Set
    End Property

    Sub New()
    End Sub

    ''' <summary>
    ''' Id and Nr are inherited properties set through their setters. The other three values go
    ''' straight into the fields behind Domainid, DefaultAreachangeID and Rights.
    ''' </summary>
    Sub New(terminalID As Int32, terminalNr As Int32, domainID As Int32, areaChangeID As Int32, rights As Int32)
        Me.Id = terminalID
        Me.Nr = terminalNr

        Me._domainID = domainID
        Me._areaChangeID = areaChangeID
        Me._rights = rights
    End Sub

    Public Property Domainid() As Int32
        Get
            Return _domainID
        End Get
        Set(ByVal value As Int32)
            _domainID = value
        End Set
    End Property

    Public Property DefaultAreachangeID() As Int32
        Get
            Return _areaChangeID
        End Get
        Set(ByVal value As Int32)
            _areaChangeID = value
        End Set
    End Property

    Public Property Rights() As Int32
        Get
            Return _rights
        End Get
        Set(ByVal value As Int32)
            _rights = value
        End Set
    End Property

    Public Property Areachanges() As List(Of AreaChangeItem)
        Get
            Return _AreachangeList
        End Get
        Set(ByVal value As List(Of AreaChangeItem))
            _AreachangeList = value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the name as stored, so an item whose Name was never set yields Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _name
    End Function

    ''' <summary>
    ''' Uses _domainID, the same field as Domainid, so the two always agree.
    ''' </summary>
    Public Overrides Property OVDomainID As Integer
        Get
            Return Me._domainID
        End Get
        Set(ByVal value As Integer)
            _domainID = value
        End Set
    End Property


    Public Overrides Property OVUpdateDate() As DateTime ' mapping to _UpdateDateUTC
        Get
            Return Me.UpdateDateUTC
        End Get
        Set(ByVal value As DateTime)
            ' A zero-ticks value is replaced by a UTC-kind zero; anything else is stored as given.
            If (value.Ticks = 0) Then
                Me.UpdateDateUTC = New DateTime(0, DateTimeKind.Utc)
            Else
                Me.UpdateDateUTC = value
            End If
        End Set
    End Property


    Public Property OldTerminalNr As Integer
        Get
            Return Me._oldTerminalNr
        End Get
        Set(value As Integer)
            Me._oldTerminalNr = Value
        End Set
    End Property


    ''' <summary>
    ''' True when the re-logon trigger is later than the last logon; DateTime comparison looks only
    ''' at ticks, not at kind. Example: last logon at 10:00 with a trigger at 10:05 gives True, and
    ''' after a new logon at 10:06 it gives False. With both unset at zero ticks the result is
    ''' False.
    ''' </summary>
    Public ReadOnly Property ReLogonNeeded() As Boolean
        Get
            Return ReLogonTriggerUTC > LastLogonUTC
        End Get
    End Property

    Public Property GotDistinctTerminalSettings As Boolean
        Get
            Return Me._GotDistinctTerminalSettings
        End Get
        Set(value As Boolean)
            Me._GotDistinctTerminalSettings = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the logon times, this setter and the one for FullResyncTriggerUTC store the value
    ''' with whatever kind it has.
    ''' </summary>
    Public Property LastDBRebuildUTC As DateTime
        Get
            Return Me._LastDBRebuildUTC
        End Get
        Set(value As DateTime)
            Me._LastDBRebuildUTC = Value
        End Set
    End Property

    Public Property FullResyncTriggerUTC As DateTime
        Get
            Return Me._FullResyncTriggerUTC
        End Get
        Set(value As DateTime)
            Me._FullResyncTriggerUTC = Value
        End Set
    End Property

    Public Property AllowMultipleClients As Boolean
        Get
            Return _AllowMultipleClients
        End Get
        Set(value As Boolean)
            Me._AllowMultipleClients = Value
        End Set
    End Property

    Public Property ConfigPresentTranslation As String
        Get
            Return _ConfigPresentTranslation
        End Get
        Set(value As String)
            Me._ConfigPresentTranslation = Value
        End Set
    End Property

    Public Property ConfigPresent As TerminalConfigStatus
        Get
            Return Me._ConfigPresent
        End Get
        Set(value As TerminalConfigStatus)
            Me._ConfigPresent = Value
        End Set
    End Property

End Class
