' Holds a user record and its role as a serializable DBDomainItem. Last login and last password
' change are each kept as a local value and a separate UTC value. The UTC properties fall back to
' converting the local value when no UTC value was set, and setting one also refreshes the local
' copy. OVDomainID and OVUpdateDate are overrides that map onto this class's own domain ID and its
' update date pair. UserRoleItem carries a role name and a rights value and is reachable through
' UserRole.
<System.Serializable()>
Partial Public Class UserItem
    Inherits DBDomainItem

    ''' <summary>
    ''' Shared by DomainID and the OVDomainID override, so setting either one changes both.
    ''' </summary>
    Private _domainID As Integer = 0
    Private _name As String = ""
    Private _passHash As String = ""
    Private _passHashSalt As String = ""
    Private _rights As Integer = 0
    Private _blocked As Boolean = False
    Private _changePW As Boolean = False
    Private _failedcount As Integer = 0
    ''' <summary>
    ''' Starts as an empty list, but the VenueList setter stores whatever it is given, Nothing
    ''' included.
    ''' </summary>
    Private _venueList As New List(Of VenueItem)
    Private _hashVersion As Integer = 0
    ''' <summary>
    ''' Local-time update date; OVUpdateDate converts it to UTC when no UTC value has been set.
    ''' </summary>
    Private _UpdateDate As Date
    Private _LastLogin As Date

    Public Property UpdateDate As Date
        Get
            Return _UpdateDate
        End Get
        Set(value As Date)
            _UpdateDate = value
        End Set
    End Property

    Public Property LastLogin As Date
        Get
            Return _LastLogin
        End Get
        Set(value As Date)
            _LastLogin = value
        End Set
    End Property

    ''' <summary>
    ''' Kept separately from _LastLogin; zero ticks here means no UTC value has been set.
    ''' </summary>
    Private _LastLogin_UTC As Date

    ''' <summary>
    ''' Returns the stored UTC value unless it has zero ticks while LastLogin is set, in which case
    ''' LastLogin is converted. For example, with only LastLogin 14:00 Local set on a machine at
    ''' +02:00, the getter returns 12:00 UTC.
    ''' </summary>
    Public Property LastLoginUTC As Date
        Get
            If _LastLogin_UTC.Ticks = 0 AndAlso
               LastLogin.Ticks > 0 Then
                Return LastLogin.ToUniversalTime()
            Else
                Return _LastLogin_UTC
            End If
        End Get
        Set(value As Date)
            ' Zero ticks is stored as a UTC-kind zero and clears LastLogin. Any other value is
            ' stored with its Kind unchanged, and LastLogin becomes its ToLocalTime, which treats
            ' an Unspecified value as UTC.
            If value.Ticks = 0 Then
                _LastLogin_UTC = New Date(0L, DateTimeKind.Utc)
            Else
                _LastLogin_UTC = value
            End If

            If value.Ticks = 0 Then
                LastLogin = Nothing
            Else
                LastLogin = value.ToLocalTime
            End If
        End Set
    End Property

    ''' <summary>
    ''' Nothing for a Date is zero ticks, so this returns an empty string when LastLoginUTC was set
    ''' to zero or neither login value was ever set. Otherwise it returns the local time in the
    ''' culture's general pattern followed by the offset in zzz form, for example +02:00.
    ''' </summary>
    Public ReadOnly Property LastLoginStringWithTZ As String
        Get
            If LastLoginUTC = Nothing Then
                Return ""
            Else
                Return LastLoginUTC.ToLocalTime().ToString("G") & " " & LastLoginUTC.ToLocalTime().ToString("zzz")
            End If
        End Get
    End Property

    Private _UserRoleID As Integer

    Public Property UserRoleID As Integer
        Get
            Return _UserRoleID
        End Get
        Set(value As Integer)
            _UserRoleID = value
        End Set
    End Property

    Private _PasswordExpiry_days As Integer

    Public Property PasswordExpiry_days As Integer
        Get
            Return _PasswordExpiry_days
        End Get
        Set(value As Integer)
            _PasswordExpiry_days = value
        End Set
    End Property

    Private _LastPasswordChange As Date

    Public Property LastPasswordChange As Date
        Get
            Return _LastPasswordChange
        End Get
        Set(value As Date)
            _LastPasswordChange = value
        End Set
    End Property

    Private _LastPasswordChange_UTC As Date

    ''' <summary>
    ''' Same pattern as LastLoginUTC: it falls back to converting LastPasswordChange when only the
    ''' local value is set. The setter keeps both values in step and clears the local one on zero
    ''' ticks.
    ''' </summary>
    Public Property LastPasswordChangeUTC As Date
        Get
            If _LastPasswordChange_UTC.Ticks = 0 AndAlso
               LastPasswordChange.Ticks > 0 Then
                Return LastPasswordChange.ToUniversalTime()
            Else
                Return _LastPasswordChange_UTC
            End If
        End Get
        Set(value As Date)
            If value.Ticks = 0 Then
                _LastPasswordChange_UTC = New Date(0L, DateTimeKind.Utc)
            Else
                _LastPasswordChange_UTC = value
            End If

            If value.Ticks = 0 Then
                LastPasswordChange = Nothing
            Else
                LastPasswordChange = value.ToLocalTime
            End If
        End Set
    End Property


    Public Property DomainID() As Integer
        Get
            Return _domainID
        End Get
        Set(ByVal Value As Integer)
            _domainID = Value
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property

    Public Property PassHash() As String
        Get
            Return _passHash
        End Get
        Set(ByVal Value As String)
            _passHash = Value
        End Set
    End Property

    Public Property PassHashSalt() As String
        Get
            Return _passHashSalt
        End Get
        Set(ByVal Value As String)
            _passHashSalt = Value
        End Set
    End Property

    Public Property Rights() As Integer
        Get
            Return _rights
        End Get
        Set(ByVal Value As Integer)
            _rights = Value
        End Set
    End Property

    Public Property Blocked() As Boolean
        Get
            Return _blocked
        End Get
        Set(ByVal Value As Boolean)
            _blocked = Value
        End Set
    End Property

    Public Property FailedCount() As Integer
        Get
            Return _failedcount
        End Get
        Set(ByVal Value As Integer)
            _failedcount = Value
        End Set
    End Property

    Public Property ChangePW() As Boolean
        Get
            Return _changePW
        End Get
        Set(ByVal Value As Boolean)
            _changePW = Value
        End Set
    End Property

    Public Property VenueList() As List(Of VenueItem)
        Get
            Return _venueList
        End Get
        Set(ByVal value As List(Of VenueItem))
            _venueList = value
        End Set
    End Property

    Public Property HashVersion() As Integer
        Get
            Return _hashVersion
        End Get
        Set(ByVal Value As Integer)
            _hashVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the login name, which defaults to an empty string rather than Nothing.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return _name
    End Function

    Public Overrides Property OVDomainID As Integer
        Get
            Return _domainID
        End Get
        Set(value As Integer)
            _domainID = value
        End Set
    End Property

    ''' <summary>
    ''' Mirrors LastLoginUTC for UpdateDate and UpdateDateUTC; a zero-tick value stores a UTC-kind
    ''' zero and clears UpdateDate.
    ''' </summary>
    Public Overrides Property OVUpdateDate As Date
        Get
            If UpdateDateUTC.Ticks = 0 AndAlso
               UpdateDate.Ticks > 0 Then
                Return UpdateDate.ToUniversalTime()
            Else
                Return UpdateDateUTC
            End If
        End Get
        Set(value As Date)
            If value.Ticks = 0 Then
                UpdateDateUTC = New Date(0L, DateTimeKind.Utc)
                UpdateDate = Nothing
            Else
                UpdateDateUTC = value
                UpdateDate = value.ToLocalTime
            End If
        End Set
    End Property

    Private _UserRole As UserRoleItem

    Public Property UserRole As UserRoleItem
        Get
            Return _UserRole
        End Get
        Set(value As UserRoleItem)
            _UserRole = value
        End Set
    End Property

    Private _FirstName As String

    Public Property FirstName As String
        Get
            Return _FirstName
        End Get
        Set(value As String)
            _FirstName = value
        End Set
    End Property

    Private _LastName As String

    Public Property LastName As String
        Get
            Return _LastName
        End Get
        Set(value As String)
            _LastName = value
        End Set
    End Property

    Private _EMail As String

    Public Property EMail As String
        Get
            Return _EMail
        End Get
        Set(value As String)
            _EMail = value
        End Set
    End Property

    Private _Language As TransDef.eLanguage

    Public Property Language As TransDef.eLanguage
        Get
            Return _Language
        End Get
        Set(value As TransDef.eLanguage)
            _Language = value
        End Set
    End Property

    Private _ClientSupportsEmailFields As Boolean

    Public Property ClientSupportsEmailFields As Boolean
        Get
            Return _ClientSupportsEmailFields
        End Get
        Set(value As Boolean)
            _ClientSupportsEmailFields = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the full name only when both FirstName and LastName are non-empty; FirstName "Ann" with
    ''' an empty LastName falls back to Name.
    ''' </summary>
    Public ReadOnly Property NameForMail As String
        Get
            If String.IsNullOrEmpty(FirstName) OrElse String.IsNullOrEmpty(LastName) Then
                Return Name
            Else
                Return FirstName & " " & LastName
            End If
        End Get
    End Property

End Class

<Serializable()>
Partial Public Class UserRoleItem
    Inherits DBDomainItem

    ''' <summary>
    ''' Shown by ToString, which returns Nothing until RoleName is set.
    ''' </summary>
    Private _RoleName As String

    Public Property RoleName As String
        Get
            Return _RoleName
        End Get
        Set(value As String)
            _RoleName = value
        End Set
    End Property

    Private _UserRights As Integer

    Public Property UserRights As Integer
        Get
            Return _UserRights
        End Get
        Set(value As Integer)
            _UserRights = value
        End Set
    End Property

    Public Sub New()

    End Sub

    Public Overrides Function ToString() As String
        Return RoleName
    End Function

    ''' <summary>
    ''' Unlike UserItem, the role keeps its domain ID in a field of its own, read and written only
    ''' by OVDomainID.
    ''' </summary>
    Private _OVDomainID As Integer

    Public Overrides Property OVDomainID As Integer
        Get
            Return _OVDomainID
        End Get
        Set(value As Integer)
            _OVDomainID = value
        End Set
    End Property

    ''' <summary>
    ''' Passes straight through to UpdateDateUTC with no local copy and no Ticks check, unlike the
    ''' UserItem and VenueItem overrides.
    ''' </summary>
    Public Overrides Property OVUpdateDate As Date
        Get
            Return UpdateDateUTC
        End Get
        Set(value As Date)
            UpdateDateUTC = value
        End Set
    End Property
End Class
