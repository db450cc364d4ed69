' Holds one domain's settings as a serializable record on top of DBItem: names, rule set,
' language, last login, SMTP and check-in credentials, bit flags and green-pass data. Most members
' are plain backing-field properties. The few with logic turn zero-tick dates into a UTC-kind
' value, build a display string and a mail readiness check, or keep green-pass objects as byte
' buffers that are converted on every get and set. DeepCopy rebuilds an instance through the
' property setters, so those conversions run again on the copy.
Imports lantavel.selnozo.access.TransObjects.HealthCheck

<Serializable> Public Class DomainItem
    Inherits DBItem
    Private _name As String

    Private _standardRuleSetID As Integer
    Private _standardRuleSetName As String
    Private _DomainCode As String
    Private _LastUserLogin_UTC As Date
    Private _AutoEventArchiving As Boolean


    Property LastUserLoginUTC() As Date
        Get
            Return _LastUserLogin_UTC
        End Get
        Set(ByVal value As Date)
            ' A zero-tick value is replaced by the minimum date tagged DateTimeKind.Utc. Any other
            ' value is stored unchanged, Kind included, so callers must pass a UTC time
            ' themselves.
            _LastUserLogin_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
        End Set
    End Property
    ReadOnly Property LastUserLoginStringWithTZ As String
        Get
            ' Date equality compares ticks only, so both the zero date stored above and a field
            ' never assigned give an empty string. Otherwise ToLocalTime runs first: an
            ' Unspecified Kind is treated as UTC and a Local one is left alone. The result is
            ' printed with the culture's general date-time pattern plus the local offset, so on a
            ' machine at UTC+02:00 the text ends in " +02:00".
            Return If(LastUserLoginUTC = New Date(), "", LastUserLoginUTC.ToLocalTime.ToString("G") & " " & LastUserLoginUTC.ToLocalTime.ToString("zzz"))
        End Get
    End Property

    Property AutoEventArchiving() As Boolean
        Get
            Return _AutoEventArchiving
        End Get
        Set(ByVal value As Boolean)
            _AutoEventArchiving = value
        End Set
    End Property

    Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property


    Property StandardRuleSetID() As Integer
        Get
            Return _standardRuleSetID
        End Get
        Set(ByVal value As Integer)
            _standardRuleSetID = value
        End Set

    End Property

    Property StandardRuleSetName() As String
        Get
            Return _standardRuleSetName
        End Get
        Set(ByVal Value As String)
            _standardRuleSetName = value
        End Set
    End Property

    Property DomainCode() As String
        Get
            Return _DomainCode
        End Get
        Set(ByVal value As String)
            _DomainCode = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing here keeps this field in step with the TicketDirectDomain bit of eDomainFlags. Each
    ''' is read and written on its own, and DeepCopy carries over only the flag.
    ''' </summary>
    <Obsolete>
    Private _TicketDirectDomain As Boolean
    <Obsolete>
    Property TicketDirectDomain() As Boolean
        Get
            Return _TicketDirectDomain
        End Get
        Set(value As Boolean)
            _TicketDirectDomain = value
        End Set
    End Property


    ''' <summary>
    ''' Starts at -1 on every new instance until a caller assigns it; this class gives the value no
    ''' meaning of its own.
    ''' </summary>
    Private _MaxActiveEvents As Integer = -1
    Property MaxActiveEvents() As Integer
        Get
            Return _MaxActiveEvents
        End Get
        Set(value As Integer)
            _MaxActiveEvents = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing while Name has never been set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Writes through to the base UpdateDateUTC using the same zero-tick rule as LastUserLoginUTC.
    ''' The getter returns UpdateDateUTC as stored.
    ''' </summary>
    Public Overrides Property OVUpdateDate As Date
        Get
            Return UpdateDateUTC
        End Get
        Set(value As Date)
            UpdateDateUTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
        End Set
    End Property

    Private _Language As TransDef.eLanguage = TransDef.eLanguage.en
    Public Property Language() As TransDef.eLanguage
        Get
            Return _Language
        End Get
        Set(value As TransDef.eLanguage)
            _Language = value
        End Set
    End Property
    Private _PublicName As String

    Public Property PublicName() As String
        Get
            Return _PublicName
        End Get
        Set(value As String)
            _PublicName = value
        End Set
    End Property

    Private _SMTP_Server As String

    Public Property SMTP_Server() As String
        Get
            Return _SMTP_Server
        End Get
        Set(value As String)
            _SMTP_Server = value
        End Set
    End Property
    Private _SMTP_FROM As String

    Public Property SMTP_FROM() As String
        Get
            Return _SMTP_FROM
        End Get
        Set(value As String)
            _SMTP_FROM = value
        End Set
    End Property
    Private _SMTP_Sender As String

    Public Property SMTP_Sender() As String
        Get
            Return _SMTP_Sender
        End Get
        Set(value As String)
            _SMTP_Sender = value
        End Set
    End Property
    Private _SMTP_User As String

    Public Property SMTP_User() As String
        Get
            Return _SMTP_User
        End Get
        Set(value As String)
            _SMTP_User = value
        End Set
    End Property


    Private _SMTP_Pass As String

    Public Property SMTP_Pass() As String
        Get
            Return _SMTP_Pass
        End Get
        Set(value As String)
            _SMTP_Pass = value
        End Set
    End Property
    Private _ClientSupportsEMailFields As Boolean

    Public Property ClientSupportsEMailFields() As Boolean
        Get
            Return _ClientSupportsEMailFields
        End Get
        Set(value As Boolean)
            _ClientSupportsEMailFields = value
        End Set
    End Property

    ''' <summary>
    ''' True only when SMTP_FROM, SMTP_Sender and SMTP_Server are all non-null and non-empty.
    ''' SMTP_User and SMTP_Pass are not checked, and a value made only of spaces counts as set.
    ''' Example: server and sender filled but SMTP_FROM empty gives False.
    ''' </summary>
    ReadOnly Property AllMandatoryMailFieldsSet() As Boolean
        Get
            Return Not (String.IsNullOrEmpty(SMTP_FROM) OrElse String.IsNullOrEmpty(SMTP_Sender) OrElse String.IsNullOrEmpty(SMTP_Server))
        End Get
    End Property

    Private _CheckIn_OrganizerID As String
    Public Property CheckIn_OrganizerID() As String
        Get
            Return _CheckIn_OrganizerID
        End Get
        Set(ByVal value As String)
            _CheckIn_OrganizerID = value
        End Set
    End Property

    Private _CheckIn_OrganizerToken As String
    Public Property CheckIn_OrganizerToken() As String
        Get
            Return _CheckIn_OrganizerToken
        End Get
        Set(ByVal value As String)
            _CheckIn_OrganizerToken = value
        End Set
    End Property

    Private _PersonalizationFlags As TransDef.ePersonalizationSettings
    Public Property PersonalizationFlags() As TransDef.ePersonalizationSettings
        Get
            Return _PersonalizationFlags
        End Get
        Set(ByVal value As TransDef.ePersonalizationSettings)
            _PersonalizationFlags = value
        End Set
    End Property

    ''' <summary>
    ''' The values are distinct bits (1 and 2), so DomainFlags can hold both at once as 3. Test a
    ''' single bit with And rather than with equality.
    ''' </summary>
    Enum eDomainFlags
        none = 0
        TicketDirectDomain = 1
        RestrictUserRightsToAdvanced = 2
    End Enum


    Private _DomainFlags As eDomainFlags
    Public Property DomainFlags As eDomainFlags
        Get
            Return _DomainFlags
        End Get
        Set(value As eDomainFlags)
            _DomainFlags = value
        End Set
    End Property


    Private _StreamingAPIKey As String
    Public Property StreamingAPIKey() As String
        Get
            Return _StreamingAPIKey
        End Get
        Set(ByVal value As String)
            _StreamingAPIKey = value
        End Set
    End Property

    Private _GreenPassFlags As eGreenPassSettings
    Property GreenPassFlags As eGreenPassSettings
        Get
            Return _GreenPassFlags
        End Get
        Set(ByVal value As eGreenPassSettings)
            _GreenPassFlags = value
        End Set
    End Property

    ''' <summary>
    ''' Only the serialized bytes are kept. The getter calls HealthCheck.GreenPassDetails.FromBuffer
    ''' on each read, qualified because inside this class the bare name GreenPassDetails resolves to
    ''' this property. The setter stores value.ToBlob, or Nothing when given Nothing.
    ''' </summary>
    Private _GreenPassDetails As Byte()
    Property GreenPassDetails As GreenPassDetails
        Get
            Return HealthCheck.GreenPassDetails.FromBuffer(_GreenPassDetails)
        End Get
        Set(value As GreenPassDetails)
            If value Is Nothing Then
                _GreenPassDetails = Nothing
            Else
                _GreenPassDetails = value.ToBlob
            End If
        End Set
    End Property

    ''' <summary>
    ''' A Nothing or zero-length buffer reads back as Nothing. Any other buffer is turned into a new
    ''' GreenPassRules on each read, and the setter stores Serialize output or Nothing.
    ''' </summary>
    Private _GreenPassRules As Byte()
    Property GreenPassRules As GreenPassRules
        Get
            If _GreenPassRules Is Nothing OrElse _GreenPassRules.Length = 0 Then
                Return Nothing
            Else
                Return New GreenPassRules(_GreenPassRules)
            End If
        End Get
        Set(value As GreenPassRules)
            If value Is Nothing Then
                _GreenPassRules = Nothing
            Else
                _GreenPassRules = value.Serialize()
            End If
        End Set
    End Property

    Private _SMTP_FallbackIsSet As Boolean
    Property SMTP_FallbackIsSet As Boolean
        Get
            Return _SMTP_FallbackIsSet
        End Get
        Set(value As Boolean)
            _SMTP_FallbackIsSet = value
        End Set
    End Property

    ''' <summary>
    ''' Every value passes through its property setter, so the green-pass objects are rebuilt from
    ''' their buffers and serialized again, and LastUserLoginUTC gets the zero-tick rule again.
    ''' Initializers run in the order written, so the final UpdateDateUTC assignment replaces what
    ''' the OVUpdateDate setter stored just before. The obsolete TicketDirectDomain is not copied
    ''' and is False on the result.
    ''' </summary>
    Function DeepCopy() As DomainItem
        Return New DomainItem With {
            .AutoEventArchiving = AutoEventArchiving,
            .CheckIn_OrganizerID = CheckIn_OrganizerID,
            .CheckIn_OrganizerToken = CheckIn_OrganizerToken,
            .ClientSupportsEMailFields = ClientSupportsEMailFields,
            .DomainCode = DomainCode,
            .DomainFlags = DomainFlags,
            .GreenPassDetails = GreenPassDetails,
            .GreenPassFlags = GreenPassFlags,
            .GreenPassRules = GreenPassRules,
            .Id = Id,
            .Language = Language,
            .LastUserLoginUTC = LastUserLoginUTC,
            .MaxActiveEvents = MaxActiveEvents,
            .Name = Name,
            .Nr = Nr,
            .OVUpdateDate = OVUpdateDate,
            .PersonalizationFlags = PersonalizationFlags,
            .PublicName = PublicName,
            .SMTP_FROM = SMTP_FROM,
            .SMTP_Pass = SMTP_Pass,
            .SMTP_Sender = SMTP_Sender,
            .SMTP_Server = SMTP_Server,
            .SMTP_User = SMTP_User,
            .StandardRuleSetID = StandardRuleSetID,
            .StandardRuleSetName = StandardRuleSetName,
            .StreamingAPIKey = StreamingAPIKey,
            .SMTP_FallbackIsSet = SMTP_FallbackIsSet,
            .UpdateDateUTC = UpdateDateUTC
        }
    End Function

End Class
