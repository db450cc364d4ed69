' Carries one ticket as a serializable DBItem, together with its order, customer, Mdt, printing,
' sealing, subscription, personalization and GreenPass data. Nearly every member is a plain
' property over a private field, so values pass through unchanged. The exceptions are the UTC date
' setters, which turn a zero-tick value into a zero DateTime of UTC kind, and SealCreationDateUTC,
' which keeps a local mirror and falls back to it when only the local value is set.
' BirthDate_ISO8601 converts between a date string and BirthDate. Shared helpers classify a ticket
' by status, e-ticket flags and first entry time without changing it, and OVUpdateDate maps the
' base update date onto UpdateDateUTC.
Imports lantavel.selnozo.access.TransObjects.HealthCheck

''' <summary>
''' Enthaelt ein Ticket inkl. aller abhaengingen Daten (Preis, Besteller, Kunden, Drucker)
''' </summary>
<Serializable> _
Partial Public Class TicketItem
    Inherits DBItem

    Private _LastScans As Byte()

    ''' <summary>
    ''' Identifiers and classification of the ticket itself; each field below is exposed through a
    ''' same-named property that stores and returns the value as given.
    ''' </summary>
    Private _TSRowID As String
    Private _OrderID As String
    Private _EventID As Integer
    Private _BC As String
    Private _CatNr As Integer
    Private _CatName As String
    Private _DscNr As Integer
    Private _DscName As String
    Private _SeatInfo As String
    Private _AreaText As String
    Private _AreaID As String
    Private _EntryText As String
    Private _Row As String
    Private _Seat As String
    Private _Status As String
    Private _Currency As String
    Private _Price As Double
    Private _PSF As Double
    ''' <summary>
    ''' The four date fields in this group hold UTC values, and their setters replace a zero-tick
    ''' input with a zero DateTime of UTC kind so that an unset date always has the same Kind.
    ''' </summary>
    Private _CDate_UTC As Date
    Private _CReason As String
    Private _RDate_UTC As Date
    Private _BDate_UTC As Date
    Private _PDate_UTC As Date

    Private _CustID As String 'Die eigentliche interne Kunden-ID, die der Kunde zum Login gebrauch, z.B. E-Mail

    'Interne Kundennr
    Private _CustNr As String

    ''' <summary>
    ''' Customer contact and identity fields, separate from the Mdt block below, which has its own
    ''' name, number and address parts.
    ''' </summary>
    Private _Salutation As String
    Private _Title As String
    Private _Company As String
    Private _FirstName As String
    Private _MidName As String
    Private _LastName As String
    Private _Address As String
    Private _Address2 As String
    Private _CC As String
    Private _ZIP As String
    Private _Town As String
    Private _IDCard As String
    Private _Gender As String
    Private _Nationality As String

    Private _MdtName As String
    Private _MdtNr As Integer
    Private _MdtAddress As String
    Private _MdtCC As String
    Private _MdtZIP As String
    Private _MdtTown As String

    Private _MOP As String
    Private _MOD As String

    ''' <summary>
    ''' PrintAtHomeFlag and MobileTicketFlag are the two inputs of IsETicket; TicketPrinterType is
    ''' stored as a raw integer with no range check.
    ''' </summary>
    Private _ticketPrinterType As Integer
    Private _PrintAtHomeFlag As Boolean
    Private _MobileTicketFlag As Boolean

    Private _TSID As Integer

    ''' <summary>
    ''' Der aufgedruckte Barcode bzw. der zu scannende Code
    ''' </summary>
    Private _FancardBarcode As String
    ''' <summary>
    ''' Der dahinterstehende Order-Barcode
    ''' </summary>
    Private _OrderBarcode As String
    Private _PrintAtHomeCode As String
    Private _RFID As String
    Private _PrintedID As String
    Private _SalesChannel As String
    ''' <summary>
    ''' Backing field of ReprintOrReseatBaseBarcode; the field and property names differ, so search
    ''' for both when tracing its use.
    ''' </summary>
    Private _IsReprintOrReseatOfBarcode As String
    Private _ReseatInSameEventFlag As Boolean

    Private _eventName As String

    Private _fancardUpdateStatus As Integer

    ''' <summary>
    ''' If the ticket is valid
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            ' Validity comes from TransDef.TicketStatusIsValid applied to the raw Status string;
            ' the shared IsValidTicket below uses its own list of status codes, so changing one
            ' rule does not change the other.
            Return TransDef.TicketStatusIsValid(Status)
        End Get
    End Property

    Private _SealingSmartcardCode As String
    Private _SealingSmartcardAutoIncrementNo As String
    Private _Seal As String

    ''' <summary>
    ''' The seal creation time is kept twice, once as local time and once as UTC;
    ''' SealCreationDateUTC keeps both in step when it is set.
    ''' </summary>
    Private _SealCreationDate As Date
    Private _SealCreationDate_UTC As Date
    ''' <summary>
    ''' Setting this local value directly does not update the UTC field; SealCreationDateUTC only
    ''' reads it as a fallback while the UTC field is still zero.
    ''' </summary>
    Public Property SealCreationDate() As Date
        Get
            Return _SealCreationDate
        End Get
        Set(ByVal value As Date)
            _SealCreationDate = value
        End Set
    End Property

    ''' <summary>
    ''' OVoucher seal creation date in UTC
    ''' </summary>
    Public Property SealCreationDateUTC() As Date
        Get
            ' Fallback for objects where only the local time was filled in: with the UTC field at
            ' zero ticks and a non-zero local value, the UTC value is computed on the fly, e.g. a
            ' local time in a zone one hour ahead of UTC comes back one hour earlier.
            If _SealCreationDate_UTC.Ticks = 0 AndAlso SealCreationDate.Ticks > 0 Then
                Return SealCreationDate.ToUniversalTime()
            Else
                ' Also reached when both values are zero, so an unset seal date reads as zero
                ' ticks.
                Return _SealCreationDate_UTC
            End If
        End Get
        Set(ByVal value As Date)
            ' A zero input is stored with UTC kind, so an unset value compares and serializes the
            ' same whatever Kind the caller passed in.
            If value.Ticks = 0 Then
                _SealCreationDate_UTC = New DateTime(0, DateTimeKind.Utc)
            Else
                _SealCreationDate_UTC = value
            End If
            ' Keeps the local mirror in step: a zero input clears it to a default Date, and any
            ' other input is converted to local time; the getter then returns the stored UTC value
            ' rather than re-deriving it.
            Me.SealCreationDate = If(value.Ticks <> 0, value.ToLocalTime(), New Date)
        End Set
    End Property
    Private _SalesType As String
    Private _SeatingGroupID As String
    Private _SubscriptionFlag As Boolean
    Private _SubscriptionOrganizerFiscalCode As String
    Private _PackageCode As String
    Private _PackageAutoIncrementNo As String
    Private _SubscriptionEventCount As Integer
    Private _ReturningSmartcardCode As String
    Private _ReturningSmartcardAutoIncrementNo As String
    Private _ReturnSeal As String
    Private _SupportingMediumIdentifier As String
    Private _FirstInitializationTicket As Boolean
    Private _OriginalTicketID As Integer
    ''' <summary>
    ''' Read by IsEnteredTicket, which treats the default value as not entered.
    ''' </summary>
    Private _FirstEntry_UTC As DateTime
    Private _ReprintCounter As Integer
    Private _OriginalCancellationText As String
    Private _OwnerPublicKey As Byte()
    Private _AdditionalData As Byte()
    Private _EncryptionVersion As Integer
    Private _Initials As String
    Private _FreeSeasonTicket As Boolean
    Private _DigitalTicket As Boolean
    ''' <summary>
    ''' Unlike the seal creation date, the return seal date has no local mirror, and its setter
    ''' stores the value as given without zero normalization.
    ''' </summary>
    Private _ReturnSealCreationDateUTC As DateTime
    Private _TicketsystemFiscalCode As String
    Private _PersonalizationSettings As TransDef.ePersonalizationSettings
    Private _PersonalizationStatus As TransDef.ePersonalizationStatus
    Private _FiscalStatus As String
    ''' <summary>
    ''' Date only, with no time-zone handling; it can be set directly or through BirthDate_ISO8601.
    ''' </summary>
    Private _BirthDate As Date
    Private _BirthTown As String
    ''' <summary>
    ''' The HealthCheck import lets the GreenPass types be named here and below without their
    ''' namespace prefix.
    ''' </summary>
    Private _GreenPassSettings As HealthCheck.eGreenPassSettings
    Private _GreenPassStatus As HealthCheck.eGreenPassStatus
    Private _GreenPassDetails As GreenPassDetails


    ''' <summary>
    ''' Name kept as spelled; the property below exposes it under the same spelling.
    ''' </summary>
    Private _PriceLevelIdentifer As String
    Private _PriceLevelCapacity As Integer


    Public Property TSRowID() As String
        Get
            Return _TSRowID
        End Get
        Set(ByVal value As String)
            _TSRowID = value
        End Set
    End Property

    Public Property OrderID() As String
        Get
            Return _OrderID
        End Get
        Set(ByVal value As String)
            _OrderID = value
        End Set
    End Property

    Public Property EventID() As Integer
        Get
            Return _EventID
        End Get
        Set(ByVal value As Integer)
            _EventID = value
        End Set
    End Property

    Public Property BC() As String
        Get
            Return _BC
        End Get
        Set(ByVal value As String)
            _BC = value
        End Set
    End Property

    Public Property CatNr() As Integer
        Get
            Return _CatNr
        End Get
        Set(ByVal value As Integer)
            _CatNr = value
        End Set
    End Property

    Public Property CatName() As String
        Get
            Return _CatName
        End Get
        Set(ByVal value As String)
            _CatName = value
        End Set
    End Property

    Public Property DscNr() As Integer
        Get
            Return _DscNr
        End Get
        Set(ByVal value As Integer)
            _DscNr = value
        End Set
    End Property

    Public Property DscName() As String
        Get
            Return _DscName
        End Get
        Set(ByVal value As String)
            _DscName = value
        End Set
    End Property

    Public Property SeatInfo() As String
        Get
            Return _SeatInfo
        End Get
        Set(ByVal value As String)
            _SeatInfo = value
        End Set
    End Property

    Public Property AreaText() As String
        Get
            Return _AreaText
        End Get
        Set(ByVal value As String)
            _AreaText = value
        End Set
    End Property

    Public Property AreaID() As String
        Get
            Return _AreaID
        End Get
        Set(ByVal value As String)
            _AreaID = value
        End Set
    End Property

    Public Property EntryText() As String
        Get
            Return _EntryText
        End Get
        Set(ByVal value As String)
            _EntryText = value
        End Set
    End Property

    Public Property Row() As String
        Get
            Return _Row
        End Get
        Set(ByVal value As String)
            _Row = value
        End Set
    End Property

    Public Property Seat() As String
        Get
            Return _Seat
        End Get
        Set(ByVal value As String)
            _Seat = value
        End Set
    End Property

    ''' <summary>
    ''' Free-form status code; IsValid and IsValidTicket interpret it, and IsValidTicket compares it
    ''' in upper case, so the stored letter case does not matter there.
    ''' </summary>
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property

    Public Property Currency() As String
        Get
            Return _Currency
        End Get
        Set(ByVal value As String)
            _Currency = value
        End Set
    End Property

    ''' <summary>
    ''' Price and PSF are Doubles, so sums of several tickets can carry binary rounding error in the
    ''' last digits.
    ''' </summary>
    Public Property Price() As Double
        Get
            Return _Price
        End Get
        Set(ByVal value As Double)
            _Price = value
        End Set
    End Property

    ''' <summary>
    ''' Extra Ticket Charge
    ''' </summary>
    Public Property PSF() As Double
        Get
            Return _PSF
        End Get
        Set(ByVal value As Double)
            _PSF = value
        End Set
    End Property

    ''' <summary>
    ''' Stores UTC as given; the getter does no conversion, so the caller must pass a UTC value.
    ''' </summary>
    Public Property CDateUTC() As Date
        Get
            Return _CDate_UTC
        End Get
        Set(ByVal value As Date) 'in utc
            ' A zero-tick input becomes DateTime(0) of UTC kind; any other value keeps the Kind it
            ' arrived with.
            If (value.Ticks = 0) Then
                _CDate_UTC = New DateTime(0, DateTimeKind.Utc)
            Else
                _CDate_UTC = value
            End If
        End Set
    End Property

    Public Property CReason() As String
        Get
            Return _CReason
        End Get
        Set(ByVal value As String)
            _CReason = value
        End Set
    End Property

    ''' <summary>
    ''' Same zero normalization as CDateUTC; a non-zero value is stored unchanged.
    ''' </summary>
    Public Property RDateUTC() As Date
        Get
            Return _RDate_UTC
        End Get
        Set(ByVal value As Date) 'in utc
            If (value.Ticks = 0) Then
                _RDate_UTC = New DateTime(0, DateTimeKind.Utc)
            Else
                _RDate_UTC = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Same zero normalization as CDateUTC; a non-zero value is stored unchanged.
    ''' </summary>
    Public Property BDateUTC() As Date
        Get
            Return _BDate_UTC
        End Get
        Set(ByVal value As Date) 'in utc
            If (value.Ticks = 0) Then
                _BDate_UTC = New DateTime(0, DateTimeKind.Utc)
            Else
                _BDate_UTC = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same zero normalization as CDateUTC; a non-zero value is stored unchanged.
    ''' </summary>
    Public Property PDateUTC() As Date
        Get
            Return _PDate_UTC
        End Get
        Set(ByVal value As Date) 'in utc
            If (value.Ticks = 0) Then
                _PDate_UTC = New DateTime(0, DateTimeKind.Utc)
            Else
                _PDate_UTC = value
            End If
        End Set
    End Property

    Public Property CustID() As String
        Get
            Return _CustID
        End Get
        Set(ByVal value As String)
            _CustID = value
        End Set
    End Property

    Public Property CustNr() As String
        Get
            Return _CustNr
        End Get
        Set(ByVal value As String)
            _CustNr = value
        End Set
    End Property

    Public Property Salutation() As String
        Get
            Return _Salutation
        End Get
        Set(ByVal value As String)
            _Salutation = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property

    Public Property Company() As String
        Get
            Return _Company
        End Get
        Set(ByVal value As String)
            _Company = value
        End Set
    End Property

    Public Property FirstName() As String
        Get
            Return _FirstName
        End Get
        Set(ByVal value As String)
            _FirstName = value
        End Set
    End Property

    Public Property MidName() As String
        Get
            Return _MidName
        End Get
        Set(ByVal value As String)
            _MidName = value
        End Set
    End Property

    Public Property LastName() As String
        Get
            Return _LastName
        End Get
        Set(ByVal value As String)
            _LastName = value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return _Address
        End Get
        Set(ByVal value As String)
            _Address = value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return _Address2
        End Get
        Set(ByVal value As String)
            _Address2 = value
        End Set
    End Property

    Public Property CC() As String
        Get
            Return _CC
        End Get
        Set(ByVal value As String)
            _CC = value
        End Set
    End Property

    Public Property ZIP() As String
        Get
            Return _ZIP
        End Get
        Set(ByVal value As String)
            _ZIP = value
        End Set
    End Property

    Public Property Town() As String
        Get
            Return _Town
        End Get
        Set(ByVal value As String)
            _Town = value
        End Set
    End Property

    Public Property IDCard() As String
        Get
            Return _IDCard
        End Get
        Set(ByVal value As String)
            _IDCard = value
        End Set
    End Property

    Public Property Gender() As String
        Get
            Return _Gender
        End Get
        Set(ByVal value As String)
            _Gender = value
        End Set
    End Property

    Public Property Nationality() As String
        Get
            Return _Nationality
        End Get
        Set(ByVal value As String)
            _Nationality = value
        End Set
    End Property

    Public Property MdtName() As String
        Get
            Return _MdtName
        End Get
        Set(ByVal value As String)
            _MdtName = value
        End Set
    End Property

    Public Property MdtNr() As Integer
        Get
            Return _MdtNr
        End Get
        Set(ByVal value As Integer)
            _MdtNr = value
        End Set
    End Property

    Public Property MdtAddress() As String
        Get
            Return _MdtAddress
        End Get
        Set(ByVal value As String)
            _MdtAddress = value
        End Set
    End Property

    Public Property MdtCC() As String
        Get
            Return _MdtCC
        End Get
        Set(ByVal value As String)
            _MdtCC = value
        End Set
    End Property

    Public Property MdtZIP() As String
        Get
            Return _MdtZIP
        End Get
        Set(ByVal value As String)
            _MdtZIP = value
        End Set
    End Property

    Public Property MdtTown() As String
        Get
            Return _MdtTown
        End Get
        Set(ByVal value As String)
            _MdtTown = value
        End Set
    End Property

    Public Property MOP() As String
        Get
            Return _MOP
        End Get
        Set(ByVal value As String)
            _MOP = value
        End Set
    End Property

    ''' <summary>
    ''' Brackets are needed because MOD is a Visual Basic keyword (the Mod operator); callers use
    ''' the escaped name in Visual Basic.
    ''' </summary>
    Public Property [MOD]() As String
        Get
            Return _MOD
        End Get
        Set(ByVal value As String)
            _MOD = value
        End Set
    End Property

    Public Property TicketPrinterType() As Integer
        Get
            Return _ticketPrinterType
        End Get
        Set(ByVal value As Integer)
            _ticketPrinterType = value
        End Set
    End Property

    Public Property PrintAtHomeFlag() As Boolean
        Get
            Return _PrintAtHomeFlag
        End Get
        Set(ByVal value As Boolean)
            _PrintAtHomeFlag = value
        End Set
    End Property

    Public Property MobileTicketFlag() As Boolean
        Get
            Return _MobileTicketFlag
        End Get
        Set(ByVal value As Boolean)
            _MobileTicketFlag = value
        End Set
    End Property

    ''' <summary>
    ''' TicketSystemID (Only the Reader should be responsible for setting this ID)
    ''' </summary>
    Public Property TSID() As Integer
        Get
            Return _TSID
        End Get
        Set(ByVal value As Integer)
            _TSID = value
        End Set
    End Property

    Public Property FancardBarcode() As String
        Get
            Return _FancardBarcode
        End Get
        Set(ByVal value As String)
            _FancardBarcode = value
        End Set
    End Property

    Public Property OrderBarcode() As String
        Get
            Return _OrderBarcode
        End Get
        Set(ByVal value As String)
            _OrderBarcode = value
        End Set
    End Property

    Public Property PrintAtHomeCode() As String
        Get
            Return _PrintAtHomeCode
        End Get
        Set(ByVal value As String)
            _PrintAtHomeCode = value
        End Set
    End Property

    Public Property RFID() As String
        Get
            Return _RFID
        End Get
        Set(ByVal value As String)
            _RFID = value
        End Set
    End Property

    Public Property PrintedID() As String
        Get
            Return _PrintedID
        End Get
        Set(ByVal value As String)
            _PrintedID = value
        End Set
    End Property

    Public Property SalesChannel() As String
        Get
            Return _SalesChannel
        End Get
        Set(ByVal value As String)
            _SalesChannel = value
        End Set
    End Property

    ''' <summary>
    ''' Backed by _IsReprintOrReseatOfBarcode and holds a barcode string, not a Boolean, despite the
    ''' field name.
    ''' </summary>
    Public Property ReprintOrReseatBaseBarcode() As String
        Get
            Return _IsReprintOrReseatOfBarcode
        End Get
        Set(ByVal value As String)
            _IsReprintOrReseatOfBarcode = value
        End Set
    End Property

    Public Property ReseatInSameEventFlag() As Boolean
        Get
            Return _ReseatInSameEventFlag
        End Get
        Set(ByVal value As Boolean)
            _ReseatInSameEventFlag = value
        End Set
    End Property

    Public Property EventName() As String
        Get
            Return _eventName
        End Get
        Set(ByVal value As String)
            _eventName = value
        End Set
    End Property


    Public Property FanCardUpdateStatus() As Integer
        Get
            Return _fancardUpdateStatus
        End Get
        Set(ByVal value As Integer)
            _fancardUpdateStatus = value
        End Set
    End Property

    Public Property SealingSmartcardCode() As String
        Get
            Return _SealingSmartcardCode
        End Get
        Set(ByVal value As String)
            _SealingSmartcardCode = value
        End Set
    End Property

    Public Property SealingSmartcardAutoIncrementNo() As String
        Get
            Return _SealingSmartcardAutoIncrementNo
        End Get
        Set(ByVal value As String)
            _SealingSmartcardAutoIncrementNo = value
        End Set
    End Property

    Public Property Seal() As String
        Get
            Return _Seal
        End Get
        Set(ByVal value As String)
            _Seal = value
        End Set
    End Property

    Public Property SalesType() As String
        Get
            Return _SalesType
        End Get
        Set(ByVal value As String)
            _SalesType = value
        End Set
    End Property
    Public Property SeatingGroupID() As String
        Get
            Return _SeatingGroupID
        End Get
        Set(ByVal value As String)
            _SeatingGroupID = value
        End Set
    End Property
    Public Property SubscriptionFlag() As Boolean
        Get
            Return _SubscriptionFlag
        End Get
        Set(ByVal value As Boolean)
            _SubscriptionFlag = value
        End Set
    End Property
    Public Property SubscriptionOrganizerFiscalCode() As String
        Get
            Return _SubscriptionOrganizerFiscalCode
        End Get
        Set(ByVal value As String)
            _SubscriptionOrganizerFiscalCode = value
        End Set
    End Property

    Public Property PackageCode() As String
        Get
            Return _PackageCode
        End Get
        Set(ByVal value As String)
            _PackageCode = value
        End Set
    End Property
    Public Property PackageAutoIncrementNo() As String
        Get
            Return _PackageAutoIncrementNo
        End Get
        Set(ByVal value As String)
            _PackageAutoIncrementNo = value
        End Set
    End Property
    Public Property SubscriptionEventCount() As Integer
        Get
            Return _SubscriptionEventCount
        End Get
        Set(ByVal value As Integer)
            _SubscriptionEventCount = value
        End Set
    End Property
    Public Property ReturningSmartcardCode() As String
        Get
            Return _ReturningSmartcardCode
        End Get
        Set(ByVal value As String)
            _ReturningSmartcardCode = value
        End Set
    End Property

    Public Property ReturningSmartcardAutoIncrementNo() As String
        Get
            Return _ReturningSmartcardAutoIncrementNo
        End Get
        Set(ByVal value As String)
            _ReturningSmartcardAutoIncrementNo = value
        End Set
    End Property

    Public Property ReturnSeal() As String
        Get
            Return _ReturnSeal
        End Get
        Set(ByVal value As String)
            _ReturnSeal = value
        End Set
    End Property

    Public Property SupportingMediumIdentifier() As String
        Get
            Return _SupportingMediumIdentifier
        End Get
        Set(ByVal value As String)
            _SupportingMediumIdentifier = value
        End Set
    End Property

    Public Property FirstInitializationTicket() As Boolean
        Get
            Return _FirstInitializationTicket
        End Get
        Set(ByVal value As Boolean)
            _FirstInitializationTicket = value
        End Set
    End Property

    Public Property OriginalTicketID() As Integer
        Get
            Return _OriginalTicketID
        End Get
        Set(ByVal value As Integer)
            _OriginalTicketID = value
        End Set
    End Property

    ''' <summary>
    ''' Same zero normalization as the other UTC setters; IsEnteredTicket decides from the year of
    ''' this value.
    ''' </summary>
    Public Property FirstEntryUTC() As DateTime
        Get
            Return _FirstEntry_UTC
        End Get
        Set(ByVal Value As DateTime)
            If (Value.Ticks = 0) Then
                _FirstEntry_UTC = New DateTime(0, DateTimeKind.Utc)
            Else
                _FirstEntry_UTC = Value
            End If
        End Set
    End Property

    Public Property ReprintCounter() As Integer
        Get
            Return _ReprintCounter
        End Get
        Set(ByVal value As Integer)
            _ReprintCounter = value
        End Set
    End Property


    Public Property OriginalCancellationText() As String
        Get
            Return _OriginalCancellationText
        End Get
        Set(ByVal value As String)
            _OriginalCancellationText = value
        End Set
    End Property

    ''' <summary>
    ''' Only UpdateDateUTC is kept, with no local mirror and no fallback on read, unlike TSItem,
    ''' which also maintains a local UpdateDate.
    ''' </summary>
    Public Overrides Property OVUpdateDate() As Date
        Get
            Return Me.UpdateDateUTC
        End Get
        Set(ByVal value As Date)
            ' A zero input is stored as DateTime(0) of UTC kind, matching the other UTC dates on
            ' the ticket.
            If value.Ticks = 0 Then
                Me.UpdateDateUTC = New DateTime(0, DateTimeKind.Utc)
            Else
                Me.UpdateDateUTC = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' The array is returned and stored by reference, so a caller that changes its bytes changes
    ''' the key held by this ticket.
    ''' </summary>
    Public Property OwnerPublicKey() As Byte()
        Get
            Return _OwnerPublicKey
        End Get
        Set(ByVal value As Byte())
            _OwnerPublicKey = value
        End Set
    End Property

    ''' <summary>
    ''' Same reference semantics as OwnerPublicKey: the array is shared with the caller, not
    ''' duplicated.
    ''' </summary>
    Public Property AdditionalData() As Byte()
        Get
            Return _AdditionalData
        End Get
        Set(ByVal value As Byte())
            _AdditionalData = value
        End Set
    End Property
    Public Property EncryptionVersion() As Integer
        Get
            Return _EncryptionVersion
        End Get
        Set(ByVal value As Integer)
            _EncryptionVersion = value
        End Set
    End Property
    Public Property Initials() As String
        Get
            Return _Initials
        End Get
        Set(ByVal value As String)
            _Initials = value
        End Set
    End Property

    Public Property FreeSeasonTicket() As Boolean
        Get
            Return _FreeSeasonTicket
        End Get
        Set(ByVal value As Boolean)
            _FreeSeasonTicket = value
        End Set
    End Property

    Public Property DigitalTicket() As Boolean
        Get
            Return _DigitalTicket
        End Get
        Set(ByVal value As Boolean)
            _DigitalTicket = value
        End Set
    End Property

    ''' <summary>
    ''' Return Seal creation date in UTC
    ''' </summary>
    Public Property ReturnSealCreationDateUTC() As DateTime
        Get
            Return _ReturnSealCreationDateUTC
        End Get
        Set(ByVal Value As DateTime)
            _ReturnSealCreationDateUTC = Value
        End Set
    End Property

    Public Property TicketsystemFiscalCode() As String
        Get
            Return _TicketsystemFiscalCode
        End Get
        Set(ByVal value As String)
            _TicketsystemFiscalCode = value
        End Set
    End Property

    ''' <summary>
    ''' contains the principal rules for the internal personalization process
    ''' </summary>
    <Obsolete()>
    Public Property PersonalizationSettings() As TransDef.ePersonalizationSettings
        Get
            Return _PersonalizationSettings
        End Get
        Set(value As TransDef.ePersonalizationSettings)
            _PersonalizationSettings = value
        End Set
    End Property

    ''' <summary>
    ''' contains some informations about the ticket internal personalization status
    ''' </summary>
    Public Property PersonalizationStatus() As TransDef.ePersonalizationStatus
        Get
            Return _PersonalizationStatus
        End Get
        Set(value As TransDef.ePersonalizationStatus)
            _PersonalizationStatus = value
        End Set
    End Property


    ''' <summary>
    ''' contains the ticket Fiscal Status
    ''' </summary>
    Public Property FiscalStatus() As String
        Get
            Return _FiscalStatus
        End Get
        Set(value As String)
            _FiscalStatus = value
        End Set
    End Property

    ''' <summary>
    ''' contains the ticket linked BirthDate
    ''' </summary>
    Public Property BirthDate() As Date
        Get
            Return _BirthDate
        End Get
        Set(value As Date)
            _BirthDate = value
        End Set
    End Property

    ''' <summary>
    ''' contains the ticket linked BirthTown
    ''' </summary>
    Public Property BirthTown() As String
        Get
            Return _BirthTown
        End Get
        Set(value As String)
            _BirthTown = value
        End Set
    End Property

    ''' <summary>
    ''' contains the principal rules for the internal GreenPass Status
    ''' </summary>
    <Obsolete()>
    Public Property GreenPassSettings() As eGreenPassSettings
        Get
            Return _GreenPassSettings
        End Get
        Set(value As eGreenPassSettings)
            _GreenPassSettings = value
        End Set
    End Property

    ''' <summary>
    ''' contains Green Pass status
    ''' </summary>
    Public Property GreenPassStatus() As eGreenPassStatus
        Get
            Return _GreenPassStatus
        End Get
        Set(value As eGreenPassStatus)
            _GreenPassStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Marked obsolete like PersonalizationSettings and GreenPassSettings; the field is still
    ''' present and can still be set and read.
    ''' </summary>
    <Obsolete()>
    Public Property GreenPassDetails() As GreenPassDetails
        Get
            Return _GreenPassDetails
        End Get
        Set(value As GreenPassDetails)
            _GreenPassDetails = value
        End Set
    End Property

    ''' <summary>
    ''' String view of BirthDate used for exchange in a year-month-day form.
    ''' </summary>
    Public Property BirthDate_ISO8601() As String
        Get
            ' An unset BirthDate has zero ticks, so it formats as the minimum date string rather
            ' than an empty one.
            Return BirthDate.ToString("yyyy-MM-dd")
        End Get
        Set(Value As String)
            ' Any parse failure is caught and ignored, so an unparsable string leaves BirthDate at
            ' its previous value rather than raising an error.
            Try
                ' Null or empty input clears BirthDate to the default Date, which the getter then
                ' formats as the minimum date.
                If String.IsNullOrEmpty(Value) Then
                    BirthDate = Nothing
                Else
                    ' A 10-character input is taken as a date-only yyyy-MM-dd value and given a
                    ' midnight time part, so "yyyy-MM-dd" becomes "yyyy-MM-ddT00:00:00"; inputs of
                    ' any other length go to the parser unchanged.
                    If Value.Length = 10 Then
                        Value &= "T00:00:00"
                    End If
                    ' Date.Parse uses the current culture's rules, and a time-zone suffix in the
                    ' input can shift the resulting local date.
                    BirthDate = Date.Parse(Value)
                End If
            Catch ex As Exception
            End Try

        End Set
    End Property


    ''' <summary>
    ''' The ticket and its Status must not be null, because Status.ToUpper is called before any
    ''' check.
    ''' </summary>
    Public Shared Function IsValidTicket(ByVal ticket As TicketItem) As Boolean

        ' Upper-casing makes the match case-insensitive, so "c" is treated like "C".
        Select Case ticket.Status.ToUpper
            ' Only these three codes count as invalid; every other code, including an empty
            ' string, makes the ticket valid here, independent of TransDef.TicketStatusIsValid
            ' used by IsValid.
            Case "0", "C", "S"
                Return False
            Case Else
                Return True
        End Select

    End Function

    Public Shared Function IsETicket(ByVal ticket As TicketItem) As Boolean

        ' True when either flag is set, e.g. a mobile ticket with PrintAtHomeFlag off still counts
        ' as an e-ticket; both off means a printed ticket.
        Return ticket.PrintAtHomeFlag OrElse ticket.MobileTicketFlag

    End Function

    ''' <summary>
    ''' The ticket must not be null.
    ''' </summary>
    Public Shared Function IsEnteredTicket(ByVal ticket As TicketItem) As Boolean
        ' Counts a ticket as entered only when the first entry year is after 2001; an unset value
        ' has zero ticks and year 1, so it returns False, and so does any timestamp from 2001 or
        ' earlier.
        Return ticket.FirstEntryUTC.Year > 2001
    End Function

    Public Property PriceLevelIdentifer() As String
        Get
            Return _PriceLevelIdentifer
        End Get
        Set(ByVal value As String)
            _PriceLevelIdentifer = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no check against any other ticket data.
    ''' </summary>
    Public Property PriceLevelCapacity() As Integer
        Get
            Return _PriceLevelCapacity
        End Get
        Set(ByVal value As Integer)
            _PriceLevelCapacity = value
        End Set
    End Property
End Class
