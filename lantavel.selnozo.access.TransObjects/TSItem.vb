''' <summary>
''' Enthaelt die Informationen ueber ein Ticketsystem
''' </summary>
<Serializable()> _
Partial Public Class TSItem
    Inherits DBItem

    ''' <summary>
    ''' Local-time copy of the base UpdateDateUTC. OVUpdateDate writes both and falls back to
    ''' this one when the UTC date is zero.
    ''' </summary>
    Private _UpdateDate As Date

    Private _ProtocolType As eProtocolType
    ''' <summary>
    ''' An unset ProtocolType defaults to HTTP_POST, the enum's zero value.
    ''' </summary>
    Public Enum eProtocolType
        HTTP_POST = 0
        WCF_SOAP = 1
    End Enum

    Private _name As String

    Private _shortname As String

    Private _conntype As String

    Private _ip As String
    Private _port As Integer
    Private _terminalkey As String
    Private _connstring As String
    Private _timeoutms As Integer

    Private _targetsystem As String

    ''' <summary>
    ''' Flags (Booleans)as Byte eingepackt (Max. 255)
    ''' </summary>
    Private _flags As TSFlags

    ''' <summary>
    ''' UpdateDate
    ''' </summary>
    Public Property UpdateDate As Date
        Get
            Return _UpdateDate
        End Get
        Set(ByVal value As Date)
            _UpdateDate = value
        End Set
    End Property

    'ProtocolType
    Public Property ProtocolType As eProtocolType
        Get
            Return _ProtocolType
        End Get
        Set(ByVal value As eProtocolType)
            _ProtocolType = value
        End Set
    End Property

    ''' <summary>
    ''' Ticketsystemname
    ''' </summary>
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' Kurze name des TS
    ''' Wird bei allen neuen Events an die API uebergeben um Events zuzuordnen
    ''' Wird in der Config Datei verwendet
    ''' Sollte entweder die System ID oder der Shortname sein
    ''' </summary>
    Public Property ShortName() As String
        Get
            Return _shortname
        End Get
        Set(ByVal value As String)
            _shortname = value
        End Set
    End Property

    ''' <summary>
    ''' Verbindungsart zum Ticketsystem in printer und async unterteilt
    ''' Printer = Per Text ohne Request Response Matching
    ''' Async = Via TCP mit Request Response Matching
    ''' </summary>
    Public Property ConnType() As String
        Get
            Return _conntype
        End Get
        Set(ByVal value As String)
            _conntype = value
        End Set
    End Property

    ''' <summary>
    ''' IP Adresse
    ''' </summary>
    Public Property IP() As String
        Get
            Return _ip
        End Get
        Set(ByVal value As String)
            _ip = value
        End Set
    End Property

    Public Property Port() As Integer
        Get
            Return _port
        End Get
        Set(ByVal value As Integer)
            _port = value
        End Set
    End Property

    ''' <summary>
    ''' Terminal Key
    ''' </summary>
    Public Property TerminalKey() As String
        Get
            Return _terminalkey
        End Get
        Set(ByVal value As String)
            _terminalkey = value
        End Set
    End Property

    ''' <summary>
    ''' Verbindungsstring
    ''' </summary>
    Public Property ConnString() As String
        Get
            Return _connstring
        End Get
        Set(ByVal value As String)
            _connstring = value
        End Set
    End Property

    ''' <summary>
    ''' Timeout in MS
    ''' </summary>
    Public Property TimeoutMS() As Integer
        Get
            Return _timeoutms
        End Get
        Set(ByVal value As Integer)
            _timeoutms = value
        End Set
    End Property

    ''' <summary>
    ''' Name des Zielsystems, nur Ticketsystempezifische Informationen
    ''' </summary>
    Public Property TargetSystem() As String
        Get
            Return _targetsystem
        End Get
        Set(ByVal value As String)
            _targetsystem = value
        End Set
    End Property

    ''' <summary>
    ''' Flags (Booleans)as Byte eingepackt (Max. 255)
    ''' </summary>
    Public Property Flags() As TSFlags
        Get
            Return _flags
        End Get
        Set(ByVal value As TSFlags)
            _flags = value
        End Set
    End Property

    ''' <summary>
    ''' Prueft ob ein Flag gesetzt ist
    ''' </summary>
    Public Function CheckFlags(ByVal flags As TSFlags) As Boolean
        ' True only when every bit of the argument is also set. With stored flags 3 (bits 1
        ' and 2), CheckFlags(1) is True but CheckFlags(5) is False because bit 4 is missing.
        ' An argument of zero always gives True.
        Return (_flags And flags) = flags
    End Function

    Private _TDChunksize As Integer
    ''' <summary>
    ''' TicketData Chunksize
    ''' </summary>
    Public Property TDChunksize As Integer
        Get
            Return _TDChunksize
        End Get
        Set(ByVal value As Integer)
            _TDChunksize = value
        End Set
    End Property


    Public Overrides Function ToString() As String
        ' Returns Nothing while Name is unset.
        Return Name
    End Function

    Public ReadOnly Property AllowAdvancedSettings() As Boolean
        Get
            ' Reads the stored connection type on every call, so it follows ConnType changes
            ' at once.
            Return CheckAdvancedSettings(_conntype)
        End Get
    End Property

    ''' <summary>
    ''' Prueft ob coneng /  connctype Specific Einstllungen
    ''' </summary>
    Public Shared Function CheckAdvancedSettings(ByVal conntype As String) As Boolean
        Select Case conntype
            ' Only the exact conntype "evaxML30" enables advanced settings. Nothing, an empty
            ' string or any other value returns False.
            Case "evaxML30" : Return True
        End Select
        Return False
    End Function

    Public Overrides Property OVUpdateDate As Date
        Get
            ' While UpdateDateUTC is zero, a nonzero local UpdateDate is converted and
            ' returned instead. ToUniversalTime treats an Unspecified Kind as local time.
            If Me.UpdateDateUTC.Ticks = 0 Then
                If Me.UpdateDate.Ticks > 0 Then
                    Return Me.UpdateDate.ToUniversalTime
                End If
            End If
            Return Me.UpdateDateUTC
        End Get
        Set(ByVal value As Date)
            ' Keeps both dates in step: zero clears both, with Utc Kind on the UTC one.
            If (value.Ticks = 0) Then
                Me.UpdateDateUTC = New DateTime(0, DateTimeKind.Utc)
                Me.UpdateDate = New Date
            Else
                Me.UpdateDateUTC = value
                ' ToLocalTime treats an Unspecified Kind as UTC, so the value passed in must
                ' be UTC.
                Me.UpdateDate = value.ToLocalTime
            End If
        End Set
    End Property
End Class
