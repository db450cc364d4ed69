''' <summary>
''' Links a domain, held in DomainID, to an entry identified by TSID, and carries that link's logon
''' data, TSFlags bits, automatic event and update settings, key buffers and Evac values. Identity
''' and logon members are public fields; the rest are backing-field properties. OVDomainID and
''' OVUpdateDate expose DomainID and the base UpdateDateUTC through the base class's overridable
''' members. CheckFlags is the one bit test, SupportsFreeSeasonTickets reads a single bit through
''' it, and DeepCopy copies each field and property of this class into a new instance.
''' </summary>
<Serializable> Public Class DomainTSLinkItem
    Inherits DBDomainItem


    Public DomainID As Integer
    Public TSID As Integer
    Public LogonName As String
    Public LogonPass As String
    ''' <summary>
    ''' Bits tested by CheckFlags; combine several with Or.
    ''' </summary>
    Public Flags As TSFlags
    Public TDChunkSize As Integer
    Public TSItem_ClientOnly As TSItem

#Region "TS_AdvEventProperty"

    Private _AutoEventInsert As Boolean
    Public Property AutoEventInsert() As Boolean
        Get
            Return _AutoEventInsert
        End Get
        Set(ByVal Value As Boolean)
            _AutoEventInsert = Value
        End Set
    End Property

    Private _AutoEventUpdate As Boolean
    Public Property AutoEventUpdate() As Boolean
        Get
            Return _AutoEventUpdate
        End Get
        Set(ByVal Value As Boolean)
            _AutoEventUpdate = Value
        End Set
    End Property

    Private _AutoEventDeactivation As Boolean
    Public Property AutoEventDeactivation() As Boolean
        Get
            Return _AutoEventDeactivation
        End Get
        Set(ByVal Value As Boolean)
            _AutoEventDeactivation = Value
        End Set
    End Property

    Private _AutoEventVenueCode As String
    Public Property AutoEventVenueCode() As String
        Get
            Return _AutoEventVenueCode
        End Get
        Set(ByVal Value As String)
            _AutoEventVenueCode = Value
        End Set
    End Property
    Private _AutoEventUpdateInterval_s As Integer
    Public Property AutoEventUpdateInterval_s() As Integer
        Get
            Return _AutoEventUpdateInterval_s
        End Get
        Set(ByVal Value As Integer)
            _AutoEventUpdateInterval_s = Value
        End Set
    End Property

    Private _TicketDataUpdateInterval_s As Integer
    Public Property TicketDataUpdateInterval_s() As Integer
        Get
            Return _TicketDataUpdateInterval_s
        End Get
        Set(ByVal Value As Integer)
            _TicketDataUpdateInterval_s = Value
        End Set
    End Property


    Private _GetFixedSeatData As Boolean
    Public Property GetFixedSeatData() As Boolean
        Get
            Return _GetFixedSeatData
        End Get
        Set(ByVal Value As Boolean)
            _GetFixedSeatData = Value
        End Set
    End Property

    Private _PassEncryptionVersion As Integer
    Public Property PassEncryptionVersion() As Integer
        Get
            Return _PassEncryptionVersion
        End Get
        Set(ByVal Value As Integer)
            _PassEncryptionVersion = Value
        End Set
    End Property

    Private _LoginPassIV As String
    Public Property LoginPassIV() As String
        Get
            Return _LoginPassIV
        End Get
        Set(ByVal Value As String)
            _LoginPassIV = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored array itself and the setter keeps the caller's array. Writing
    ''' into either therefore changes this item's key bytes, and only DeepCopy clones them.
    ''' </summary>
    Private _DS_PK As Byte()
    Property DS_PK() As Byte()
        Get
            Return _DS_PK
        End Get
        Set(value As Byte())
            _DS_PK = value
        End Set
    End Property

    ''' <summary>
    ''' Shares its array with callers in the same way as DS_PK.
    ''' </summary>
    Private _DS_AK As Byte()
    Property DS_AK() As Byte()
        Get
            Return _DS_AK
        End Get
        Set(value As Byte())
            _DS_AK = value
        End Set
    End Property


    Private _EvacWFKey As String
    Public Property EvacWFKey() As String
        Get
            Return _EvacWFKey
        End Get
        Set(ByVal Value As String)
            _EvacWFKey = Value
        End Set
    End Property

    Private _EvacWFPIN As String
    Public Property EvacWFPIN() As String
        Get
            Return _EvacWFPIN
        End Get
        Set(ByVal Value As String)
            _EvacWFPIN = Value
        End Set
    End Property

    ReadOnly Property SupportsFreeSeasonTickets As Boolean
        Get
            Return CheckFlags(TSFlags.EnableFreeSeasonTickets)
        End Get
    End Property

    ''' <summary>
    ''' The parameter shadows the Flags field, hence Me.Flags. The result is True only when every
    ''' bit of the argument is set. With bits 1 and 4 stored, an argument of 4 gives 5 And 4 = 4, so
    ''' True, while 6 gives 4, which is not 6, so False. An argument with no bits is always True.
    ''' </summary>
    Function CheckFlags(ByVal Flags As TSFlags) As Boolean
        Return (Me.Flags And Flags) = Flags
    End Function

#End Region 'TS_AdvEventProperty

    ''' <summary>
    ''' Maps the base class's overridable domain id onto the public DomainID field, so reads and
    ''' writes through either name hit the same value.
    ''' </summary>
    Overrides Property OVDomainID As Integer
        Set(value As Integer)
            DomainID = value
        End Set
        Get
            Return DomainID
        End Get
    End Property

    ''' <summary>
    ''' Same zero-tick rule as DomainItem.OVUpdateDate. Zero becomes the minimum UTC-kind date;
    ''' other values go into UpdateDateUTC with their Kind unchanged.
    ''' </summary>
    Overrides Property OVUpdateDate As Date
        Get
            Return UpdateDateUTC
        End Get
        Set(value As Date)
            UpdateDateUTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
        End Set
    End Property

    ''' <summary>
    ''' DS_PK and DS_AK are cloned with ToArray so the copy does not share key bytes; a key never
    ''' set stays Nothing. TSItem_ClientOnly is assigned as is.
    ''' </summary>
    Function DeepCopy() As DomainTSLinkItem
        ' UpdateDateUTC is assigned directly, so the copy keeps the source value without the
        ' OVUpdateDate normalization. OVDomainID follows from DomainID.
        Return New DomainTSLinkItem With {
            .DomainID = DomainID,
            .TSID = TSID,
            .LogonName = LogonName,
            .LogonPass = LogonPass,
            .Flags = Flags,
            .TDChunkSize = TDChunkSize,
            .TSItem_ClientOnly = TSItem_ClientOnly,
            .AutoEventDeactivation = AutoEventDeactivation,
            .AutoEventInsert = AutoEventInsert,
            .AutoEventUpdate = AutoEventUpdate,
            .AutoEventUpdateInterval_s = AutoEventUpdateInterval_s,
            .AutoEventVenueCode = AutoEventVenueCode,
            .TicketDataUpdateInterval_s = TicketDataUpdateInterval_s,
            .GetFixedSeatData = GetFixedSeatData,
            .PassEncryptionVersion = PassEncryptionVersion,
            .LoginPassIV = LoginPassIV,
            .Id = Id,
            .Nr = Nr,
            .UpdateDateUTC = UpdateDateUTC,
            .DS_PK = DS_PK?.ToArray(),
            .DS_AK = DS_AK?.ToArray(),
            .EvacWFKey = EvacWFKey,
            .EvacWFPIN = EvacWFPIN
        }
    End Function


End Class
