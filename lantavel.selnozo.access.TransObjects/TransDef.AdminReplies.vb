' Defines the serializable messages that clients and server exchange for reports, tickets, scans,
' real-time counts, block lists, statistics and login, in pairs named TX and RX. Most are plain
' public fields, and many lists are created empty with the instance. DateTime properties on these
' messages turn an unset value (zero ticks) into a zero-tick UTC value; the login structures store
' dates as OLE Automation doubles instead. Structures with MarshalAs ByValArray fields keep names,
' keys and tokens in fixed-length inline byte buffers, and their properties convert through SerDes
' or ASCII. CustomerData uses one buffer either for a plain first name or for a two-factor
' payload, and EncryptionVersion decides which.
Partial Public Class TransDef

    <Serializable()>
    Public Class ReportRX
        Public reportDS As DataSet
        ''' <summary>
        ''' Local-time twin of ServerTimeUTC: the ServerTimeUTC setter overwrites it, and the getter
        ''' falls back to it when no UTC value was ever stored.
        ''' </summary>
        Public serverTime As DateTime
        Private _ServerTime_UTC As DateTime
        ''' <summary>
        ''' The getter checks whether the UTC field still has zero ticks while serverTime was set;
        ''' if so, it returns serverTime through ToUniversalTime, so a reply filled only through the
        ''' public field still yields UTC. The setter keeps both fields in step: for 12:00 UTC on a
        ''' host at UTC+1 it stores 12:00 in the UTC field and 13:00 local in serverTime.
        ''' </summary>
        Property ServerTimeUTC As DateTime
            Get
                If _ServerTime_UTC.Ticks = 0 AndAlso serverTime.Ticks > 0 Then
                    Return serverTime.ToUniversalTime()
                End If
                Return _ServerTime_UTC
            End Get
            Set(value As DateTime)
                ' Zero ticks of any Kind become zero ticks with Kind Utc, so an unset date always
                ' reads back as UTC; any other value is kept exactly as passed, Kind included,
                ' with no conversion.
                _ServerTime_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
                ' A zero-tick input resets serverTime to the default DateTime. ToLocalTime treats
                ' Kind Unspecified as UTC and leaves Kind Local unchanged, so serverTime ends up
                ' local whatever Kind was supplied.
                Me.serverTime = If(value.Ticks = 0, Nothing, value.ToLocalTime)
            End Set
        End Property


        Public FiscalReport As Boolean
        Public AccessControlInstallationFiscalCode As String
        Public AccessControlVendorFiscalCode As String
    End Class

    <Serializable()>
    Public Class ServerInfoRX
        Public version As String
        Public IsFiscalSystem As Boolean

        Public AccessControlInstallationFiscalCode As String
        Public AccessControlVendorFiscalCode As String
        Public AccessControlVendorName As String
        Public AccessControlFiscalName As String
    End Class

    <Serializable()>
    Public Class TSConnectionInfoRX
        <Serializable()>
        Public Structure TSConnInfo
            Public shortname As String
            Public connState As eTSConnectionState
            Public Sub New(shortName As String, connState As eTSConnectionState)
                Me.shortname = shortName
                Me.connState = connState
            End Sub
        End Structure

        Public tsConnInfoList As New List(Of TSConnInfo)
    End Class

    <Serializable()>
    Public Class ScanListRX
        ''' <summary>
        ''' Not initialized, unlike most list fields here, so it is Nothing until the sender assigns
        ''' a list.
        ''' </summary>
        Public result As List(Of ScanItem)
        Public barcodeExists As Boolean
    End Class

    <Serializable()>
    Public Structure TicketListTX
        Public EventID As Integer
        Public TSID As Integer

        Public TSEventID As Integer

        Public venueShortCode As String

        Public eventNo As Integer

        Public IncludeArchivedEvents As Boolean
        Public IncludeFirstEntries As Boolean

        Private _DeltaTimestamp_UTC As DateTime
        Property DeltaTimestampUTC As DateTime
            Get
                Return _DeltaTimestamp_UTC
            End Get
            Set(value As DateTime)
                ' Same zero-tick rule as ServerTimeUTC. A default TicketListTX still holds zero
                ' ticks with Kind Unspecified, because the normalization runs only on assignment.
                _DeltaTimestamp_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Public DomainID As Integer
    End Structure

    <Serializable()>
    Public Class TicketListRX
        ''' <summary>
        ''' Not initialized, so a receiver has to handle Nothing as well as an empty list.
        ''' </summary>
        Public result As List(Of TicketItem)
        Private _NewTimestamp_UTC As DateTime
        Property NewTimestampUTC As DateTime
            Get
                Return _NewTimestamp_UTC
            End Get
            Set(value As DateTime)
                _NewTimestamp_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

    End Class

    <Serializable()>
    Public Class VenueListRX
        Public result As New List(Of VenueItem)
    End Class

    <Serializable()>
    Public Class RealTimeEDRX
        <Serializable()>
        <System.Diagnostics.DebuggerDisplay("{ToString}")>
        Public Structure nPoint
            Public x As Integer
            Public y As Integer

            Public Overrides Function ToString() As String
                Return "{X=" & x & ", Y=" & y & "}"
            End Function
        End Structure

        ''' <summary>
        ''' Both arrays start as Nothing, and nothing in this class ties their lengths together.
        ''' </summary>
        Public absPoints, relPoints As nPoint()
        Public CurrentlyInsideArea As Integer
    End Class

    <Serializable()>
    Public Structure RealTimeMultiAreaEDTX
        ''' <summary>
        ''' An array inside a Structure is a reference, so a copied request shares the same array
        ''' elements with the original.
        ''' </summary>
        Public EventIDs() As Integer

        Private _DateFrom_UTC As DateTime
        ''' <summary>
        ''' Nothing here requires DateFromUTC to come before DateToUTC. Both accept any value, and
        ''' only zero ticks are normalized.
        ''' </summary>
        Property DateFromUTC As DateTime
            Get
                Return _DateFrom_UTC
            End Get
            Set(value As DateTime)
                _DateFrom_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Private _DateTo_UTC As DateTime
        Property DateToUTC As DateTime
            Get
                Return _DateTo_UTC
            End Get
            Set(value As DateTime)
                _DateTo_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Public AreaIDs() As Integer
        Public CountMultipleEntries As Boolean
        Public StartWithZero As Boolean
    End Structure

    <Serializable()>
    Public Class RealTimeMultiAreaEDRX
        ''' <summary>
        ''' One RealTimeEDRX per Integer key. The dictionary starts empty; Add with a repeated key
        ''' throws ArgumentException, while the indexer overwrites the entry.
        ''' </summary>
        Public ResultSet As New Dictionary(Of Integer, RealTimeEDRX)
    End Class

    <Serializable()>
    Public Structure ScanIntervalRX
        Private _FirstScan_UTC As DateTime
        Property FirstScanUTC As DateTime
            Get
                Return _FirstScan_UTC
            End Get
            Set(value As DateTime)
                _FirstScan_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Private _LastScan_UTC As DateTime
        Property LastScanUTC As DateTime
            Get
                Return _LastScan_UTC
            End Get
            Set(value As DateTime)
                _LastScan_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property
    End Structure

    <Serializable()>
    Public Structure RealTimeEventBaseDataTX
        Public EventIDs() As Integer

        Private _DateFrom_UTC As DateTime
        Property DateFromUTC As DateTime
            Get
                Return _DateFrom_UTC
            End Get
            Set(value As DateTime)
                _DateFrom_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Private _DateTo_UTC As DateTime
        Property DateToUTC As DateTime
            Get
                Return _DateTo_UTC
            End Get
            Set(value As DateTime)
                _DateTo_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Public StartWithZero As Boolean
    End Structure

    <Serializable()>
    Public Class RealTimeEventBaseDataRX
        <Serializable()>
        Public Structure ResultCount
            Public Count As Integer
            Public Result As eScanResult
            Public wantedSourceAreaID As Integer
            Public wantedTargetAreaID As Integer
            Public resultSourceAreaID As Integer
            Public resultTargetAreaID As Integer
        End Structure

        Public Accredited As Integer
        Public Accredited_eTickets As Integer
        Public CurrentlyInside As Integer
        Public HaveBeenInside As Integer
        Public HaveBeenInside_eTickets As Integer
        Public ResultCountList As New List(Of ResultCount)

    End Class

    <Serializable()>
    Public Class ScanExceptionListRX
        Public result As New List(Of ScanExceptionItem)
    End Class

    <Serializable()>
    Public Class ScanExceptionMassImportTX
        Public ScanExceptions As New List(Of ScanExceptionItem)
    End Class

    <Serializable()>
    Public Class ScanExceptionMassDeleteTX
        Public TargetDomainID As Integer
        ''' <summary>
        ''' Only Integer IDs travel here; TargetDomainID is sent once for the whole batch.
        ''' </summary>
        Public ScanExceptions As New List(Of Integer)
    End Class

    <Serializable()>
    Public Class CancellationReasonMappingListRX
        Public result As New List(Of CancellationReasonMappingItem)
    End Class

    <Serializable()>
    Public Class FeedbackRuleListRX
        ''' <summary>
        ''' Created with the instance, so result is non-null until a caller replaces it.
        ''' </summary>
        Public result As New FeedbackRuleSet
    End Class

    <Serializable()>
    Public Class FeedbackRuleInsUpdTX
        Public TargetDomainID As Integer
        Public FeedbackRuleSetItem As FeedbackRuleSet
    End Class

    <Serializable()>
    Public Class TSTicketParameterListRX
        ''' <summary>
        ''' Not initialized, unlike the lists inside TSTicketParameters, so result is Nothing until
        ''' assigned.
        ''' </summary>
        Public result As TSTicketParameters
    End Class

    <Serializable()>
    Public Class TSTicketParameters
        ''' <summary>
        ''' Six independent lists, each created empty; nothing here keeps their lengths in step.
        ''' </summary>
        Public SeatInfo As New List(Of String)
        Public AreaText As New List(Of String)
        Public Entry As New List(Of String)
        Public Row As New List(Of String)
        Public Seat As New List(Of String)
        Public ClientNo As New List(Of Integer)
    End Class

    <Serializable()>
    Public Class TSTicketSearchTX
        Public ActiveEventsOnly As Boolean
        Public SeatInfo As String
        Public AreaText As String
        Public Entry As String
        Public Row As String
        Public Seat As String
        Public OrderID As String
        Public Barcode As String
        Public ClientNo As Integer
        Public Seal As String
        Public SealingCard As String
        Public Increment As Integer

        Private _PrintDateFrom_UTC As DateTime
        Property PrintDateFromUTC As DateTime
            Get
                Return _PrintDateFrom_UTC
            End Get
            Set(value As DateTime)
                ' Same rule as the other UTC setters: zero ticks become UTC-kind zero ticks, and
                ' other values keep their Kind.
                _PrintDateFrom_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Private _PrintDateTo_UTC As DateTime
        Property PrintDateToUTC As DateTime
            Get
                Return _PrintDateTo_UTC
            End Get
            Set(value As DateTime)
                _PrintDateTo_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Public FirstName As String
        Public LastName As String
    End Class

    <Serializable()>
    Public Class TSTicketSearchRX
        Public result As New List(Of TicketItem)
    End Class

    <Serializable()>
    Public Class AutoScanScheduleListRX
        Public AutoScanSchedules As New List(Of AutoScanScheduleItem)
    End Class

    <Serializable()>
    Public Class AutoScanScheduleInsUpdTX
        Public AutoScanSchedule As AutoScanScheduleItem
    End Class

    <Serializable()>
    Public Class AutoReportListRX
        Public AutoReports As New List(Of AutoReportItem)
    End Class

    <Serializable()>
    Public Class AutoReportInsUpdTX
        Public AutoReport As AutoReportItem
    End Class

    <Serializable()>
    Public Class TerminalConfigListRX
        Public TerminalConfigs As New List(Of TerminalConfigItem)
        Public UsedEncryptionVersion As Integer
    End Class

    <Serializable()>
    Public Class TerminalConfigInsUpdTX
        Public TerminalConfig As TerminalConfigItem
        Private UsedEncryptionVersion As Integer
    End Class

    <Serializable()>
    Public Class userRoleListRX
        Public result As New List(Of UserRoleItem)
    End Class

    <Serializable()>
    Public Class MediaListRX
        Public result As New List(Of MediaItem)
    End Class

    <Serializable()>
    Public Class BlockListItemGetByIDTX
        Public targetDomainID As Integer
        Public BlockListID As Integer
    End Class

    <Serializable()>
    Public Class BlockListItemGetByIDRX
        Public result As BlockListEntryItem
    End Class

    <Serializable()>
    Public Class BlockListEntryListTX
        Public targetDomainID As Integer
    End Class

    <Serializable()>
    Public Class BlockListEntryListRX
        Public result As New List(Of BlockListEntryItem)
    End Class

    <Serializable()>
    Public Class BlockListEntryInsUpdTX
        Public BlockListEntryItems As New List(Of BlockListEntryItem)
    End Class

    <Serializable()>
    Public Class BlockListEntryInsUpdRX
        Public NumberInsUpd As Integer
    End Class

    <Serializable()>
    Public Class BlockListEntryDeleteTX
        Public BlockItemIDs As New List(Of Integer)
        Public TargetDomainID As Integer
    End Class

    <Serializable()>
    Public Class BlockListEntryDeleteRX
        Public NumberDeleted As Integer
    End Class

    <Serializable()>
    Public Class GetServerPublicKeyRX
        Public result As Byte()
        Public Bitmap() As Byte
    End Class

    ''' <summary>
    ''' Marked Obsolete without the error flag, so code that uses it still builds but is reported
    ''' with a warning.
    ''' </summary>
    <Serializable(), Obsolete>
    Public Class SignDataRX
        Public Signature As Byte()
    End Class

    <Serializable>
    Public Class GetTerminalStatisticsTX
        Public TargetDomainID As Integer
        ''' <summary>
        ''' A public field rather than a normalizing property, so a zero-tick value keeps whatever
        ''' Kind it was given.
        ''' </summary>
        Public UpdateTimestampUTC As DateTime
        ''' <summary>
        ''' The initializer runs on every construction, so a new request carries -1 until a sender
        ''' assigns another value.
        ''' </summary>
        Public ClientSendsUTC As Integer = -1
    End Class

    <Serializable>
    Public Class GetTerminalStatisticsRX
        Public Result As New List(Of TerminalStatistic)
        Public NewUpdateTimestampUTC As DateTime
        Public ServerSendsUTC As Integer
    End Class

    <Serializable>
    Public Class SetTerminalStatisticsTX
        Public Statistics As New List(Of TerminalStatistic)
    End Class

    <Serializable>
    Public Class SetTerminalStatisticsRX
        Public dummy As Integer
    End Class

    <Serializable()>
    Public Class AddGetTogetherUserTX
        Public EMailAddress As String
        Public FirstName As String
        Public LastName As String
        Public CompanyName As String
        Public Language As eLanguage
        Public AccessWebBaseURL As String
    End Class

    <Serializable()>
    Public Class AddGetTogetherUserRX
        Public Dummy As Integer
    End Class

    ''' <summary>
    ''' Friend, so only code in this assembly can build or read headers. Each ByValArray field is
    ''' laid out inline at its SizeConst length when the structure is marshaled, and an assigned
    ''' array shorter than that makes Marshal.StructureToPtr throw ArgumentException; raw buffers
    ''' therefore need the declared size.
    ''' </summary>
    Friend Structure HeaderData
        Public Direction As eDirection
        Public ClientKey1 As Integer
        Public ClientKey2 As Integer
        Public Flags As eHeaderFlags

        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=32)>
        Public RelayNodeName() As Byte '32

        Public TerminalNr As Integer
        Public Language As eLanguage
        Public TransType As eTransType

        Public ClientKind As eClientKind
        Public Number As Integer
        Public UserID As Integer
        Public DomainID As Integer
        Public OverallTSConnectionState As eOverallTSConnectionState

        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=202)>
        Public UserName_122() As Byte '202
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=202)>
        Public PassWord_122() As Byte '202
        Public ClientVersion As Integer

        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=17)>
        Public ClientIPAddress() As Byte '17
        Public GeoLocation As GeoLocation

        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=32)>
        Private _ServerNodeName() As Byte
        Public Property ServerNodeName As String
            Get
                Return SerDes.deSerStr(_ServerNodeName)
            End Get
            Set(value As String)
                ' Null or empty input is ignored rather than clearing the buffer, so the previous
                ' name stays in place.
                If Not String.IsNullOrEmpty(value) Then
                    ' Truncation counts characters, not encoded bytes, and happens before
                    ' SerDes.serStr is called.
                    If value.Length > SCON_RELAYNAME_LENGTH Then value = value.Substring(0, SCON_RELAYNAME_LENGTH)
                    Me._ServerNodeName = SerDes.serStr(value, SCON_RELAYNAME_LENGTH) '32
                End If
            End Set
        End Property

    End Structure


    ''' <summary>
    ''' EncryptionVersion decides how FirstOrFullName_Internal is read. At 3 it holds a
    ''' TwoFactorCustomerData payload exposed through FullName, and FirstName returns Nothing; at
    ''' any other value it holds a serialized first name.
    ''' </summary>
    Public Structure CustomerData

        Public EncryptionVersion As Integer

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=100)>
        Private FirstOrFullName_Internal() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=100)>
        Private LastName_Internal() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=24)>
        Private Initials_Internal() As Byte '24

        Property Initials As String
            Get
                Return SerDes.deSerStr(Initials_Internal)
            End Get
            Set(value As String)
                Initials_Internal = SerDes.serStr(value, SCON_INITIALS_LENGTH)
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing unless EncryptionVersion is 3 and the buffer exists. The payload object
        ''' is rebuilt from the raw bytes on every read.
        ''' </summary>
        Property FullName As ClientSyncDLTicketRX_164.TwoFactorCustomerData
            Get
                If EncryptionVersion = 3 Then
                    If FirstOrFullName_Internal IsNot Nothing Then
                        Return New TransDef.ClientSyncDLTicketRX_164.TwoFactorCustomerData(FirstOrFullName_Internal)
                    End If
                End If
                Return Nothing
            End Get
            Set(value As ClientSyncDLTicketRX_164.TwoFactorCustomerData)
                ' The version is set before the buffer is allocated and filled. If the copy then
                ' throws (value Nothing, or PayloadBytes longer than 100 bytes), the instance is
                ' left at version 3 with a zeroed 100-byte buffer.
                EncryptionVersion = 3
                ' An upper bound of 99 allocates 100 bytes, which matches SizeConst. A 40-byte
                ' payload fills indices 0 to 39 and leaves 40 to 99 zero.
                ReDim FirstOrFullName_Internal(99)
                Array.Copy(value.PayloadBytes, FirstOrFullName_Internal, value.PayloadBytes.Length)
            End Set
        End Property

        ''' <summary>
        ''' The getter depends on EncryptionVersion but the setter does not touch it. After setting
        ''' FirstName on a version-3 instance, this getter still returns Nothing, and FullName
        ''' decodes the new bytes as a payload.
        ''' </summary>
        Property FirstName As String
            Get
                If Me.EncryptionVersion = 3 Then
                    Return Nothing
                Else
                    Return SerDes.deSerStr(FirstOrFullName_Internal)
                End If
            End Get
            Set(value As String)
                ' Serialized with a limit of 98 into a field declared as 100 bytes; LastName uses
                ' the same limit.
                FirstOrFullName_Internal = SerDes.serStr(value, 98)
            End Set
        End Property

        Property LastName As String
            Get
                Return SerDes.deSerStr(LastName_Internal)
            End Get
            Set(value As String)
                LastName_Internal = SerDes.serStr(value, 98)
            End Set
        End Property


        ReadOnly Property ContainsData As Boolean
            Get
                ' True when any of the three strings is non-empty. Because FirstName reads as
                ' Nothing at version 3, an instance holding only a FullName payload, with empty
                ' Initials and LastName, reports False.
                Return If(String.IsNullOrEmpty(Initials) AndAlso String.IsNullOrEmpty(FirstName) AndAlso String.IsNullOrEmpty(LastName), False, True)
            End Get
        End Property

        ''' <summary>
        ''' Builds a new structure field by field. Initials and LastName are read and re-serialized
        ''' through their setters. FirstOrFullName_Internal is assigned directly, so the copy shares
        ''' that array with the original: writes to its elements show in both until the FullName
        ''' setter reallocates it.
        ''' </summary>
        Function DeepCopy() As CustomerData
            Dim result As New CustomerData
            result.Initials = Me.Initials
            result.FirstOrFullName_Internal = Me.FirstOrFullName_Internal
            result.LastName = Me.LastName
            ' Assigned last, but the setters used above do not read EncryptionVersion, so the
            ' order does not change the result.
            result.EncryptionVersion = Me.EncryptionVersion
            Return result
        End Function
    End Structure


    Public Structure GetCaptchaKeyRX
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=64)>
        Private _CaptchaKey() As Byte

        Property CaptchaKey As String
            Get
                Return SerDes.deSerStr(_CaptchaKey)
            End Get
            Set(value As String)
                ' The key lives in a 64-byte inline buffer, converted through SerDes with
                ' SCON_CAPTCHAKEY_LENGTH; CheckCaptchaKeyTX uses the identical layout.
                Me._CaptchaKey = SerDes.serStr(value, SCON_CAPTCHAKEY_LENGTH)
            End Set
        End Property
    End Structure

    Public Structure CheckCaptchaKeyTX
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=64)>
        Private _CaptchaKey() As Byte

        Property CaptchaKey As String
            Get
                Return SerDes.deSerStr(_CaptchaKey)
            End Get
            Set(value As String)
                Me._CaptchaKey = SerDes.serStr(value, SCON_CAPTCHAKEY_LENGTH)
            End Set
        End Property
    End Structure

    Public Structure CheckCaptchaKeyRX
        Private _Result As Integer
        Property Result As Boolean
            Get
                Return _Result <> 0
            End Get
            Set(value As Boolean)
                ' CInt(True) is -1 in Visual Basic, so a true result is written as -1. The getter
                ' treats any non-zero value, such as 1 from another sender, as True.
                _Result = CInt(value)
            End Set
        End Property
    End Structure

    ''' <summary>
    ''' The token travels as ASCII in a 1024-byte inline buffer with its byte count in
    ''' AuthTokenLength; only the first AuthTokenLength bytes are meaningful.
    ''' </summary>
    Public Structure AuthTokenTX
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1024)>
        Private SerializedAuthToken As Byte()
        Private AuthTokenLength As Integer

        Property AuthToken As String
            Get
                ' A zero length or a missing buffer yields an empty string rather than Nothing.
                If AuthTokenLength = 0 OrElse SerializedAuthToken Is Nothing OrElse SerializedAuthToken.Length = 0 Then
                    Return ""
                Else
                    ' Declared with upper bound AuthTokenLength - 1, so a length of 3 gives
                    ' exactly 3 bytes, indices 0 to 2.
                    Dim bytes(AuthTokenLength - 1) As Byte
                    Array.Copy(SerializedAuthToken, 0, bytes, 0, AuthTokenLength)
                    Return System.Text.Encoding.ASCII.GetString(bytes, 0, bytes.Length)
                End If
            End Get
            Set(value As String)
                ' Null or empty input leaves the existing token and length unchanged, so this
                ' setter never clears a stored token.
                If Not String.IsNullOrEmpty(value) Then
                    ' ASCII encoding turns each non-ASCII character into '?', so such a token does
                    ' not read back as written.
                    Dim btByte() As Byte = System.Text.Encoding.ASCII.GetBytes(value)
                    AuthTokenLength = btByte.Length
                    ' Always reallocates all 1024 bytes. A token longer than that makes Array.Copy
                    ' throw ArgumentException after AuthTokenLength has already been updated.
                    ReDim SerializedAuthToken(1023)
                    Array.Copy(btByte, 0, SerializedAuthToken, 0, AuthTokenLength)
                End If
            End Set
        End Property


    End Structure

    ''' <summary>
    ''' A class that carries the same three interface values as AuthTokenRX. The Friend _RW fields
    ''' let code in this assembly fill it, and the interface exposes the values read-only.
    ''' </summary>
    Public Class AuthToken
        Implements ClientSession.IAuthTokenWithEvacInfo

        Friend PlainAuthToken_RW As String

        Public Sub New()

        End Sub

        ''' <summary>
        ''' The only public way to change a value; UserName and TerminalNo can be set only from
        ''' inside the assembly.
        ''' </summary>
        Sub SetPlainAuthToken(token As String)
            PlainAuthToken_RW = token
        End Sub

        ReadOnly Property PlainAuthToken As String Implements ClientSession.IAuthTokenWithEvacInfo.PlainAuthToken
            Get
                Return PlainAuthToken_RW
            End Get
        End Property

        Friend Username_RW As String
        ReadOnly Property UserName As String Implements ClientSession.IAuthTokenWithEvacInfo.UserName
            Get
                Return Username_RW
            End Get
        End Property


        Friend TerminalNo_RW As Integer
        ReadOnly Property TerminalNo As Integer Implements ClientSession.IAuthTokenWithEvacInfo.TerminalNo
            Get
                Return TerminalNo_RW
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Fixed-layout counterpart of AuthToken. It serializes the token exactly as AuthTokenTX does
    ''' and adds a user name, a terminal number and a 64-bit terminal key.
    ''' </summary>
    Public Structure AuthTokenRX
        Implements ClientSession.IAuthTokenWithEvacInfo


        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1024)>
        Private SerializedAuthToken As Byte()
        Private AuthTokenLength As Integer

        Property AuthToken As String
            Get
                If AuthTokenLength = 0 OrElse SerializedAuthToken Is Nothing OrElse SerializedAuthToken.Length = 0 Then
                    Return ""
                Else
                    Dim bytes(AuthTokenLength - 1) As Byte
                    Array.Copy(SerializedAuthToken, 0, bytes, 0, AuthTokenLength)
                    Return System.Text.Encoding.ASCII.GetString(bytes, 0, bytes.Length)
                End If
            End Get
            Set(value As String)
                If Not String.IsNullOrEmpty(value) Then
                    Dim btByte() As Byte = System.Text.Encoding.ASCII.GetBytes(value)
                    AuthTokenLength = btByte.Length
                    ReDim SerializedAuthToken(1023)
                    Array.Copy(btByte, 0, SerializedAuthToken, 0, AuthTokenLength)
                End If
            End Set
        End Property

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=202)>
        Private UserName_122() As Byte '202

        ''' <summary>
        ''' Null or empty input is ignored, and a buffer that was never set reads as an empty
        ''' string. Names pass through SerDes with a limit of 200 into the 202-byte field.
        ''' </summary>
        Property UserName As String Implements ClientSession.IAuthTokenWithEvacInfo.UserName
            Get
                If UserName_122 Is Nothing OrElse UserName_122.Length = 0 Then
                    Return ""
                Else
                    Return SerDes.deSerStr(UserName_122)
                End If
            End Get
            Set(value As String)
                If Not String.IsNullOrEmpty(value) Then
                    UserName_122 = SerDes.serStr(value, 200)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns an empty string, not Nothing, when no token is stored, because it reads through
        ''' AuthToken.
        ''' </summary>
        ReadOnly Property PlainAuthToken As String Implements ClientSession.IAuthTokenWithEvacInfo.PlainAuthToken
            Get
                Return AuthToken
            End Get
        End Property


        Public TerminalNo As Integer

        ''' <summary>
        ''' A field cannot implement an interface property in Visual Basic, so this private explicit
        ''' member mirrors the public TerminalNo field.
        ''' </summary>
        Private ReadOnly Property IAuthTokenWithEvacInfo_TerminalNo As Integer Implements ClientSession.IAuthTokenWithEvacInfo.TerminalNo
            Get
                Return TerminalNo
            End Get
        End Property

        Private ClientKey1 As Integer
        Private ClientKey2 As Integer
        ''' <summary>
        ''' The key exists only as ClientKey1 and ClientKey2. Each access packs or unpacks it
        ''' through a new LongToIntAndBack, with ClientKey1 going to LeftInt and ClientKey2 to
        ''' RightInt.
        ''' </summary>
        Property TerminalKey As Long
            Get
                Dim c As New LongToIntAndBack
                c.LeftInt = ClientKey1
                c.RightInt = ClientKey2
                Return c.LongValue
            End Get
            Set(value As Long)
                Dim c As New LongToIntAndBack
                c.LongValue = value
                ClientKey1 = c.LeftInt
                ClientKey2 = c.RightInt
            End Set
        End Property

    End Structure

    ''' <summary>
    ''' Login request in fixed layout: Integer flags, inline byte buffers, and dates held as OLE
    ''' Automation doubles behind DateTime properties.
    ''' </summary>
    Public Structure loginTX

        Public forceUserTerminalDomainCheck As Integer
        Public RespondWithNewMedia As Integer
        Private _MediaUpdateDate_OA As Double

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=52)>
        Public EventUUID() As Byte '52

        Public SoftLogon As Integer

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)>
        Public LastDomainData() As Byte '16
        Public RespondAuthToken As Integer

        Public ClientOSType As eClientOSType
        Private _ConfigValidityExpiryUTC_OE As Double

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=252)>
        Public ClientOSDetails() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=252)>
        Public DeviceID() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=252)>
        Public DeviceInfo() As Byte

        ''' <summary>
        ''' ToOADate ignores Kind, so a Local value is stored without conversion to UTC. FromOADate
        ''' returns Kind Unspecified, rounded to whole milliseconds. An unset field holds 0, which
        ''' reads back as the OLE Automation epoch rather than DateTime.MinValue; ToOADate also
        ''' writes DateTime.MinValue as 0, so it comes back as that epoch too.
        ''' </summary>
        Property MediaUpdateDateUTC As DateTime
            Get
                Return DateTime.FromOADate(_MediaUpdateDate_OA)
            End Get
            Set(value As DateTime)
                _MediaUpdateDate_OA = value.ToOADate
            End Set
        End Property


        ''' <summary>
        ''' Same OLE Automation conversion as MediaUpdateDateUTC, with the same Kind, rounding and
        ''' epoch behaviour.
        ''' </summary>
        Property ConfigValidityExpiryUTC As DateTime
            Get
                Return DateTime.FromOADate(_ConfigValidityExpiryUTC_OE)
            End Get
            Set(value As DateTime)
                _ConfigValidityExpiryUTC_OE = value.ToOADate
            End Set
        End Property


        Private _AwaitDomainSync As Integer
        ''' <summary>
        ''' A Boolean stored as Integer: CInt writes True as -1, and any non-zero value reads as
        ''' True. RespondGreenPassKeys uses the same encoding.
        ''' </summary>
        Property AwaitDomainSync As Boolean
            Get
                Return _AwaitDomainSync <> 0
            End Get
            Set(value As Boolean)
                _AwaitDomainSync = CInt(value)
            End Set
        End Property

        Private _RespondGreenPassKeys As Integer
        Property RespondGreenPassKeys As Boolean
            Get
                Return _RespondGreenPassKeys <> 0
            End Get
            Set(value As Boolean)
                _RespondGreenPassKeys = CInt(value)
            End Set
        End Property

    End Structure

    Partial Public Structure LoginRX

        ''' <summary>
        ''' Reply fields in fixed layout. Buffers such as domainName and the area names are exposed
        ''' here as raw bytes, with no string conversion.
        ''' </summary>
        Public userID As Integer
        Public domainID As Integer
        Public area1ID As Integer
        Public area2ID As Integer
        Public TerminalID As Integer
        Public UserDomainMismatchesTerminalDomain As Integer
        Public ServerUTCOffset As ServerTimeUTCOffset

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=12)>
        Public ffu() As Byte '12

        Public userRechte As Integer
        Public TargetAreaID As Integer
        Private _serverTimeUTC_OA As Double

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=102)>
        Public domainName() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=42)>
        Public area1Name_122() As Byte '42

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=42)>
        Public area2Name_122() As Byte '42

        Public MaxActiveEvents As Integer
        Public HasAcceptedAGBVersion As Integer

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=102)>
        Public ParentNodeURL() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)>
        Public SystemGUID() As Byte

        Public EntrsStatsVisibility As eEntryStatsVisibility

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=20)>
        Public WelcomeMessage() As Byte

        Public Language As eLanguage

        Private _NextEventStartsAtUTC_OA As Double

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=512)>
        Private _ClientUpdateURL() As Byte '512

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=4096)>
        Private _PersonalizationBarcodeEncryptionKey() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=512)>
        Private _PersonalizationBarcodeEncryptionKeyID() As Byte


        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=4096)>
        Private _ServerIdentifierPublicKey() As Byte


        ''' <summary>
        ''' Goes through an OLE Automation double like the loginTX dates, so despite the UTC name
        ''' the value comes back with Kind Unspecified and millisecond precision.
        ''' </summary>
        Property serverTimeUTC As DateTime
            Get
                Return DateTime.FromOADate(_serverTimeUTC_OA)
            End Get
            Set(value As DateTime)
                _serverTimeUTC_OA = value.ToOADate
            End Set
        End Property

        ''' <summary>
        ''' Same conversion as serverTimeUTC; an unset field reads as the OLE Automation epoch, not
        ''' DateTime.MinValue.
        ''' </summary>
        Property NextEventStartsAtUTC As DateTime
            Get
                Return DateTime.FromOADate(_NextEventStartsAtUTC_OA)
            End Get
            Set(value As DateTime)
                _NextEventStartsAtUTC_OA = value.ToOADate
            End Set
        End Property


    End Structure

End Class
