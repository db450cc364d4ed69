''' <summary>
''' A Blocklistentry contains at least one of the following attributes 
''' <para>Barcode", "SealCode", "SmartCardID")</para> 
''' </summary>
''' <remarks>Mapped to database table "T_Blocklist"</remarks>
<Serializable()> _
Public Class BlockListEntryItem
    Inherits DBDomainItem
    ''' <summary>
    ''' An entry may leave some identifiers unset; the *Empty properties report which of Barcode,
    ''' Seal, SmartCardID and ProgressiveNumber actually carry a value.
    ''' </summary>
    Private _domainID As Integer
    Private _eventID As Integer
    Private _insertUserID As Integer
    Private _barcode As String
    Private _seal As String
    Private _smartCardID As String
    Private _progressiveNumber As String
    Private _status As eStatus
    Private _scanText As String
    Private _Flags As eBlocklistFlags

    Public Sub New()
        MyBase.New()
    End Sub
    Public Property DomainID() As Integer
        Get
            Return Me._domainID
        End Get
        Set(ByVal Value As Integer)
            Me._domainID = Value
        End Set
    End Property
    ''' <summary>
    ''' Blocklistentry is related to this eventId
    ''' </summary>
    Public Property EventID() As Integer
        Get
            Return Me._eventID
        End Get
        Set(ByVal Value As Integer)
            Me._eventID = Value
        End Set
    End Property
    ''' <summary>
    ''' ID of User which created this entry
    ''' </summary>
    Public Property InsertUserID() As Integer
        Get
            Return Me._insertUserID
        End Get
        Set(ByVal Value As Integer)
            Me._insertUserID = Value
        End Set
    End Property
    ''' <summary>
    ''' Barcode Attribute for Blocklist
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Barcode() As String
        Get
            Return Me._barcode
        End Get
        Set(ByVal Value As String)
            Me._barcode = Value
        End Set
    End Property
    ''' <summary>
    ''' True if current <see cref="BlockListEntryItem" /> has no Barcode defined
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property BarcodeEmpty() As Boolean
        Get
            ' Whitespace-only values count as empty, not just Nothing or "". This one reads
            ' through the property and the others read the field, which gives the same result
            ' because the getters return the field unchanged.
            Return String.IsNullOrEmpty(Me.Barcode) OrElse String.IsNullOrWhiteSpace(Me.Barcode)
        End Get
    End Property
    ''' <summary>
    ''' SealCode Attribute for Blocklist
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Seal() As String
        Get
            Return Me._seal
        End Get
        Set(ByVal Value As String)
            Me._seal = Value
        End Set
    End Property
    ''' <summary>
    ''' True if current <see cref="BlockListEntryItem" /> has no SealCode defined
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SealEmpty() As Boolean
        Get
            Return String.IsNullOrEmpty(Me._seal) OrElse String.IsNullOrWhiteSpace(Me._seal)
        End Get
    End Property
    ''' <summary>
    ''' <para>SmartCardID To bind a card to a ticket you have to store the number in 974#ICCSN of the chip (can be found printed on the back of a SmartCardID),aligned 
    ''' <example>
    ''' Seal: 204A1800
    ''' Material: SCMF-004 14443A/MF ISO
    ''' ICCSN: 50 
    ''' 54 49 54 41 4E 00 18 04 02 00 02 28 
    ''' Return: 50 
    ''' 54 49 54 41 4E 00 18 04 02 00 02 28 
    ''' Side: BACK
    ''' </example>
    ''' </para>
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SmartCardID() As String
        Get
            Return Me._smartCardID
        End Get
        Set(ByVal Value As String)
            Me._smartCardID = Value
        End Set
    End Property
    ''' <summary>
    ''' True if current <see cref="BlockListEntryItem" /> has no SmartCardID defined
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property SmartCardIDEmpty() As Boolean
        Get
            Return String.IsNullOrEmpty(Me._smartCardID) OrElse String.IsNullOrWhiteSpace(Me._smartCardID)
        End Get
    End Property
    Public Property ProgressiveNumber() As String
        Get
            Return Me._progressiveNumber
        End Get
        Set(ByVal Value As String)
            Me._progressiveNumber = Value
        End Set
    End Property
    Public ReadOnly Property ProgressiveNumberEmpty() As Boolean
        Get
            ' Same emptiness rule as the other identifiers: Nothing, "" or whitespace only.
            Return String.IsNullOrEmpty(Me._progressiveNumber) OrElse String.IsNullOrWhiteSpace(Me._progressiveNumber)
        End Get
    End Property

    Public Property Status() As eStatus
        Get
            Return Me._status
        End Get
        Set(ByVal Value As eStatus)
            Me._status = Value
        End Set
    End Property
    Public Property ScanText() As String
        Get
            Return Me._scanText
        End Get
        Set(ByVal Value As String)
            Me._scanText = Value
        End Set
    End Property
#Region "IVirtualDomainItem Imp"

    ''' <summary>
    ''' Shares _domainID with DomainID, so setting either property changes both.
    ''' </summary>
    Public Overrides Property OVDomainID As Integer
        Get
            Return Me._domainID
        End Get
        Set(value As Integer)
            Me._domainID = value
        End Set
    End Property

    ''' <summary>
    ''' Equals to UpdateDateUTC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>In lantavel.cMSSQL.BlocklistEntryItem_Save(...) a NULL value will be set to DateTime.MinValue</remarks>
    Public Overrides Property OVUpdateDate As Date
        Get
            Return Me.UpdateDateUTC
        End Get
        Set(value As Date)
            ' A zero-tick value is stored with Kind Utc in the inherited UpdateDateUTC.
            Me.UpdateDateUTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
        End Set
    End Property
#End Region
    Public Property Flags As eBlocklistFlags
        Get
            Return Me._Flags
        End Get
        Set(value As eBlocklistFlags)
            Me._Flags = value
        End Set
    End Property

    ''' <summary>
    ''' active (1) and automaticallyCreatedByCapo3 (2) are separate bits and can be combined; unset
    ''' (0) means neither is set.
    ''' </summary>
    Public Enum eBlocklistFlags As Integer
        unset = 0
        active = 1
        automaticallyCreatedByCapo3 = 2
    End Enum

    ''' <summary>
    ''' A new entry starts as unset (0) until Status is assigned.
    ''' </summary>
    Public Enum eStatus As Integer
        unset = 0
        GenericBlockList = 1
        Stolen = 2
        Daspo = 3
    End Enum
End Class
