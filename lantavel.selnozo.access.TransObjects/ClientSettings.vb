' Holds one client's connection and device configuration as a property bag. Nearly every member is
' a backing field with a getter and setter that store values exactly as given, without validation.
' Only a few members contain logic: MediaPath falls back to WorkingPath, RunningOnSecondaryNode
' ignores writes while BlockNodeSwitch is set, SetClientVersion packs four version parts into one
' integer, and PasswordsMatch checks a password against the stored credentials. TakeoverValues
' copies another instance's configuration into this one, duplicating credentials through DeepCopy
' and sharing delegate and interface references.
Imports lantavel.selnozo.access.TransObjects.TransDef

Public Class ClientSettings
    ''' <summary>
    ''' Contract for a pluggable transport that receives a Transaction and the server address as a
    ''' string. This class only stores an implementation in UseAlternativeTLS and never calls
    ''' Communicate itself.
    ''' </summary>
    Public Interface IUseAlternativeCommunication
        Sub Communicate(TrO As Transaction, serverAddress As String)
    End Interface

    ''' <summary>
    ''' Beyond the base call, construction only runs the field initializers. VB runs them right
    ''' after MyBase.New, so every new instance starts with its own UserCredential object and
    ''' PersistLogonData set to True. All other fields start at their type defaults: False, 0,
    ''' Nothing, or the first enum member.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    Private _UseLessDetailedSyncUpdates As Boolean
    Public Property UseLessDetailedSyncUpdates As Boolean
        Get
            Return _UseLessDetailedSyncUpdates
        End Get
        Set(value As Boolean)
            _UseLessDetailedSyncUpdates = value
        End Set
    End Property
    ''' <summary>
    ''' Defaults to Nothing. TakeoverValues copies the reference, so two settings instances can end
    ''' up pointing at the same implementation object.
    ''' </summary>
    Private _useAlternativeTLS As IUseAlternativeCommunication
    Public Property UseAlternativeTLS As IUseAlternativeCommunication
        Get
            Return _useAlternativeTLS
        End Get
        Set(value As IUseAlternativeCommunication)
            _useAlternativeTLS = value
        End Set
    End Property
    ''' <summary>
    ''' The Obsolete attribute is applied to the enum, its field and its property, so the compiler
    ''' warns at each use site. TakeoverValues does not copy Platform, so a receiving instance keeps
    ''' its own value.
    ''' </summary>
    <Obsolete>
    Public Enum ePlatform
        Win32
        WinCE
        PocketPC
    End Enum
    <Obsolete>
    Private _Platform As ePlatform
    <Obsolete>
    Public Property Platform As ePlatform
        Get
            Return _Platform
        End Get
        Set(value As ePlatform)
            _Platform = value
        End Set
    End Property
    Private _ClientOSType As eClientOSType
    Public Property ClientOSType As eClientOSType
        Get
            Return _ClientOSType
        End Get
        Set(value As eClientOSType)
            _ClientOSType = value
        End Set
    End Property
    Private _OSDetails As String
    Public Property OSDetails As String
        Get
            Return _OSDetails
        End Get
        Set(value As String)
            _OSDetails = value
        End Set
    End Property

    Private _DeviceID As String
    Public Property DeviceID As String
        Get
            Return _DeviceID
        End Get
        Set(value As String)
            _DeviceID = value
        End Set
    End Property
    Private _DeviceInfo As String
    Public Property DeviceInfo As String
        Get
            Return _DeviceInfo
        End Get
        Set(value As String)
            _DeviceInfo = value
        End Set
    End Property
    ''' <summary>
    ''' Initialised eagerly so that UserCredentials is non-null unless a caller assigns Nothing.
    ''' Both TakeoverValues and PasswordsMatch dereference this object without a null check and
    ''' would throw a NullReferenceException on Nothing.
    ''' </summary>
    Private _Credentials As ClientSession.UserCredential = New ClientSession.UserCredential
    Public Property UserCredentials() As ClientSession.UserCredential
        Get
            Return _Credentials
        End Get
        Set(Value As ClientSession.UserCredential)
            _Credentials = Value
        End Set
    End Property

    Private _language As eLanguage
    Public Property Language() As eLanguage
        Get
            Return _language
        End Get
        Set(Value As eLanguage)
            _language = Value
        End Set
    End Property
    ''' <summary>
    ''' Both timeout properties default to 0 and accept any Integer, including negative values. How
    ''' those values are interpreted is left entirely to the code that reads them.
    ''' </summary>
    Private _timeout_ms As Integer
    Public Property Timeout_ms() As Integer
        Get
            Return _timeout_ms
        End Get
        Set(Value As Integer)
            _timeout_ms = Value
        End Set
    End Property
    Private _ConnectionCheckTimeout_ms As Integer
    Public Property ConnectionCheckTimeout_ms() As Integer
        Get
            Return _ConnectionCheckTimeout_ms
        End Get
        Set(Value As Integer)
            _ConnectionCheckTimeout_ms = Value
        End Set
    End Property
    Private _serverUri As Uri
    Public Property ServerUri() As Uri
        Get
            Return _serverUri
        End Get
        Set(Value As Uri)
            _serverUri = Value
        End Set
    End Property
    Private _clientKind As eClientKind
    Public Property ClientKind() As eClientKind
        Get
            Return _clientKind
        End Get
        Set(Value As eClientKind)
            _clientKind = Value
        End Set
    End Property
    Private _localDBPath As String

    ''' <summary>
    ''' Local path for database persistence
    ''' </summary>
    Public Property LocalDBPath() As String
        Get
            Return _localDBPath
        End Get
        Set(Value As String)
            _localDBPath = Value
        End Set
    End Property

    Private _syncMode As ClientSession.eSyncMode
    Public Property SynchronizationMode() As ClientSession.eSyncMode
        Get
            Return _syncMode
        End Get
        Set(Value As ClientSession.eSyncMode)
            _syncMode = Value
        End Set
    End Property

    Private _SyncInterval_s As Integer
    Public Property SyncInterval_s() As Integer
        Get
            Return _SyncInterval_s
        End Get
        Set(Value As Integer)
            _SyncInterval_s = Value
        End Set
    End Property

    ''' <summary>
    ''' The underlying values are info = 0 and scan = 1. A fresh instance therefore reports info as
    ''' PreferredScanAction until it is set.
    ''' </summary>
    Public Enum PrefScanAction
        info
        scan
    End Enum

    Private _preferredScanAction As PrefScanAction
    Public Property PreferredScanAction() As PrefScanAction
        Get
            Return _preferredScanAction
        End Get
        Set(Value As PrefScanAction)
            _preferredScanAction = Value
        End Set
    End Property

    Private _showScanHistory As Boolean
    Public Property ShowScanHistory() As Boolean
        Get
            Return _showScanHistory
        End Get
        Set(Value As Boolean)
            _showScanHistory = Value
        End Set
    End Property
    Private _standardMessageDelegate As ClientSession.messageDelegate
    Public Property StandardMessageDelegate() As ClientSession.messageDelegate
        Get
            Return _standardMessageDelegate
        End Get
        Set(Value As ClientSession.messageDelegate)
            _standardMessageDelegate = Value
        End Set
    End Property
    Private _logDelegate As ClientSession.LogDelegate
    Public Property LogDelegate As ClientSession.LogDelegate
        Get
            Return _logDelegate
        End Get
        Set(value As ClientSession.LogDelegate)
            _logDelegate = value
        End Set
    End Property

    Private _PersistorFilePath As String
    Public Property PersistorFilePath As String
        Get
            Return _PersistorFilePath
        End Get
        Set(value As String)
            _PersistorFilePath = value
        End Set
    End Property
    ''' <summary>
    ''' This is the only Boolean in the class that defaults to True. Every other flag starts as
    ''' False.
    ''' </summary>
    Private _PersistLogonData As Boolean = True
    Public Property PersistLogonData As Boolean
        Get
            Return _PersistLogonData
        End Get
        Set(value As Boolean)
            _PersistLogonData = value
        End Set
    End Property

    Private _MainExecutableName As String
    Public Property MainExecutableName As String
        Get
            Return _MainExecutableName
        End Get
        Set(value As String)
            _MainExecutableName = value
        End Set
    End Property
    Private _WorkingPath As String
    Public Property WorkingPath As String
        Get
            Return _WorkingPath
        End Get
        Set(value As String)
            _WorkingPath = value
        End Set
    End Property
    Private _UpdaterPath As String
    Public Property UpdaterPath As String
        Get
            Return _UpdaterPath
        End Get
        Set(value As String)
            _UpdaterPath = value
        End Set
    End Property
    Private _UpdaterFileName As String
    Public Property UpdaterFileName As String
        Get
            Return _UpdaterFileName
        End Get
        Set(value As String)
            _UpdaterFileName = value
        End Set
    End Property

    Private _forceUserTerminalDomainCheck As Boolean
    Public Property ForceUserTerminalDomainCheck As Boolean
        Get
            Return _forceUserTerminalDomainCheck
        End Get
        Set(value As Boolean)
            _forceUserTerminalDomainCheck = value
        End Set
    End Property

    Private _pre155Compatibility As Boolean
    Public Property Pre155Compatibility As Boolean
        Get
            Return _pre155Compatibility
        End Get
        Set(value As Boolean)
            _pre155Compatibility = value
        End Set
    End Property

    Private _UseDefaultProxy As Boolean
    Public Property UseDefaultProxy As Boolean
        Get
            Return _UseDefaultProxy
        End Get
        Set(value As Boolean)
            _UseDefaultProxy = value
        End Set
    End Property
    Private _MediaPath As String
    Public Property MediaPath As String
        Get
            ' String.IsNullOrEmpty treats both Nothing and "" as unset, and in either case the
            ' current WorkingPath is returned. If both fields are unset the getter returns
            ' WorkingPath's own value, which may be Nothing. Because the fallback is computed on
            ' each read, later changes to WorkingPath show through until MediaPath is explicitly
            ' given a non-empty value.
            If Not String.IsNullOrEmpty(_MediaPath) Then
                Return _MediaPath
            Else
                Return _WorkingPath
            End If
        End Get
        Set(value As String)
            _MediaPath = value
        End Set
    End Property
    Private _ClientKey As Long
    Public Property ClientKey As Long
        Get
            Return _ClientKey
        End Get
        Set(value As Long)
            _ClientKey = value
        End Set
    End Property
    Private _FallbackURI As Uri
    Public Property FallbackURI As Uri
        Get
            Return _FallbackURI
        End Get
        Set(value As Uri)
            _FallbackURI = value
        End Set
    End Property

    Private _relogonDelegate As ClientCom_Base.RelogonDelegate
    ''' <summary>
    ''' The Friend delegate properties and CapacityCheckSettings can only be assigned from inside
    ''' this assembly. TakeoverValues copies CapacityCheckSettings but not InternalRelogonDelegate
    ''' or InternalUpdateDelegate, so those two must be wired separately on each instance.
    ''' </summary>
    Friend Property InternalRelogonDelegate As ClientCom_Base.RelogonDelegate
        Get
            Return _relogonDelegate
        End Get
        Set(value As ClientCom_Base.RelogonDelegate)
            _relogonDelegate = value
        End Set
    End Property

    Private _UpdateDelegate As System.Action
    Friend Property InternalUpdateDelegate As System.Action
        Get
            Return _UpdateDelegate
        End Get
        Set(value As System.Action)
            _UpdateDelegate = value
        End Set
    End Property

    Private _capacityCheckSettings As ClientCom_Base.CapacityCheckSettings
    Friend Property CapacityCheckSettings As ClientCom_Base.CapacityCheckSettings
        Get
            Return _capacityCheckSettings
        End Get
        Set(value As ClientCom_Base.CapacityCheckSettings)
            _capacityCheckSettings = value
        End Set
    End Property
    Private _ConnectionMode As ClientCom_Base.eConnectionMode
    ''' <summary>
    ''' TakeoverValues does not copy ConnectionMode, so an instance filled through it keeps whatever
    ''' mode it already had.
    ''' </summary>
    Public Property ConnectionMode As ClientCom_Base.eConnectionMode
        Get
            Return _ConnectionMode
        End Get
        Set(value As ClientCom_Base.eConnectionMode)
            _ConnectionMode = value
        End Set
    End Property

    'NarrowBand Recency
    Friend BlockNodeSwitch As Boolean = False
    ''' <summary>
    ''' Writes to this field go only through the setter below, which is gated by the BlockNodeSwitch
    ''' field declared just above. TakeoverValues copies neither the field nor BlockNodeSwitch.
    ''' </summary>
    Private _RunningOnSecondaryNode As Boolean
    ''' <summary>
    ''' DO NOT CALL THIS METHOD BEFORE READING THE DOC IN client.RunningOnSecondaryNode - OTHERWISE CONNECTION PROBLEMS WILL POP UP
    ''' </summary>
    Friend Property RunningOnSecondaryNode As Boolean
        Get
            Return _RunningOnSecondaryNode
        End Get
        Set(value As Boolean)
            ' While BlockNodeSwitch is True, the assignment is dropped silently, without an
            ' exception. A caller that reads the property back after setting it will still see the
            ' previous value.
            If Not BlockNodeSwitch Then _RunningOnSecondaryNode = value
        End Set
    End Property

    Private _UseSecondaryConnectionForAdminTransactions As Boolean
    Public Property UseSecondaryConnectionForAdminTransactions As Boolean
        Get
            Return _UseSecondaryConnectionForAdminTransactions
        End Get
        Set(value As Boolean)
            _UseSecondaryConnectionForAdminTransactions = value
        End Set
    End Property

    Private _ScanMode As eScanMode
    Public Property ScanMode As eScanMode
        Get
            Return _ScanMode
        End Get
        Set(value As eScanMode)
            _ScanMode = value
        End Set
    End Property
    Private _EntryStatusVisibility As eEntryStatsVisibility
    Public Property EntryStatusVisibility As eEntryStatsVisibility
        Get
            Return _EntryStatusVisibility
        End Get
        Set(value As eEntryStatsVisibility)
            _EntryStatusVisibility = value
        End Set
    End Property
    Private _UseAuthToken As Boolean
    Public Property UseAuthToken As Boolean
        Get
            Return _UseAuthToken
        End Get
        Set(value As Boolean)
            _UseAuthToken = value
        End Set
    End Property
    ''' <summary>
    ''' The setter stores any Integer as given and skips the per-element range check that
    ''' SetClientVersion performs. A value assigned here is expected to already be in the packed
    ''' form that SetClientVersion produces.
    ''' </summary>
    Private _ClientVersion As Integer
    Public Property ClientVersion As Integer
        Get
            Return _ClientVersion
        End Get
        Set(value As Integer)
            _ClientVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Each element occupies two decimal digits, with major1 in the highest position. For example,
    ''' 1, 5, 5, 3 gives 3 + 100*5 + 10000*5 + 1000000*1 = 1050503. As long as each part stays
    ''' within 0 to 99, comparing packed values as integers orders versions the same way as
    ''' comparing them part by part.
    ''' </summary>
    Public Sub SetClientVersion(major1 As Integer, major2 As Integer, minor As Integer, patchlevel As Integer)
        If major1 > 99 OrElse major2 > 99 OrElse minor > 99 OrElse patchlevel > 99 Then Throw New ArgumentException("Can't set client version with an element>99")
        _ClientVersion = patchlevel + 100 * minor + 10000 * major2 + 1000000 * major1
    End Sub
    Private _ScanCommitTimeout_s As Integer
    ''' <summary>
    ''' Timeout_s during which the transaction must be committed (incl. validation code generation); otherwise, an error will be triggered. Defaults to 0 == no timeout enforced.
    ''' </summary>
    Public Property ScanCommitTimeout_s As Integer
        Get
            Return _ScanCommitTimeout_s
        End Get
        Set(value As Integer)
            _ScanCommitTimeout_s = value
        End Set
    End Property
    Private _AuthTokenPublicKey As String
    ''' <summary>
    ''' pre-set key for authentication (public part to access private key counterpart on server-side)
    ''' </summary>
    Public Property AuthTokenPublicKey As String
        Get
            Return _AuthTokenPublicKey
        End Get
        Set(value As String)
            _AuthTokenPublicKey = value
        End Set
    End Property

    Private _ResendPasswordBaseLink As String
    ''' <summary>
    ''' pre-set base link for additional device attribute "password resend". Will be appended with username.
    ''' </summary>
    Public Property ResendPasswordBaseLink As String
        Get
            Return _ResendPasswordBaseLink
        End Get
        Set(value As String)
            _ResendPasswordBaseLink = value
        End Set
    End Property
    Private _Email As String
    Public Property Email As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property

    Private _TranslationFilePath As String
    Public Property TranslationFilePath As String
        Get
            Return _TranslationFilePath
        End Get
        Set(value As String)
            _TranslationFilePath = value
        End Set
    End Property

    Private _EventUUID As String
    Public Property EventUUID As String
        Get
            Return _EventUUID
        End Get
        Set(value As String)
            _EventUUID = value
        End Set
    End Property
    Private _TerminalConfigFlags As eTerminalConfigFlags
    Public Property TerminalConfigFlags As eTerminalConfigFlags
        Get
            Return _TerminalConfigFlags
        End Get
        Set(value As eTerminalConfigFlags)
            _TerminalConfigFlags = value
        End Set
    End Property
    Private _MinimizeMemoryUsage As Boolean
    Public Property MinimizeMemoryUsage As Boolean
        Get
            Return _MinimizeMemoryUsage
        End Get
        Set(value As Boolean)
            _MinimizeMemoryUsage = value
        End Set
    End Property

    ''' <summary>
    ''' Copies configuration from another instance into this one, overwriting the current values.
    ''' Most values are assigned through the public setters, so value types are copied and reference
    ''' types such as delegates and the UseAlternativeTLS implementation end up shared between the
    ''' two instances. Members left untouched include Platform, ConnectionMode, the two internal
    ''' delegates, RunningOnSecondaryNode and BlockNodeSwitch.
    ''' </summary>
    Friend Sub TakeoverValues(settings As ClientSettings)
        Me.ClientKind = settings.ClientKind
        Me.Language = settings.Language
        Me.LocalDBPath = settings.LocalDBPath
        Me.ServerUri = settings.ServerUri
        Me.SynchronizationMode = settings.SynchronizationMode
        Me.SyncInterval_s = settings.SyncInterval_s
        Me.Timeout_ms = settings.Timeout_ms
        Me.PreferredScanAction = settings.PreferredScanAction
        Me.ShowScanHistory = settings.ShowScanHistory
        Me.StandardMessageDelegate = settings.StandardMessageDelegate
        Me.PersistorFilePath = settings.PersistorFilePath
        Me.PersistLogonData = settings.PersistLogonData
        Me.LogDelegate = settings.LogDelegate
        Me.ConnectionCheckTimeout_ms = settings.ConnectionCheckTimeout_ms
        Me.MainExecutableName = settings.MainExecutableName
        Me.UpdaterFileName = settings.UpdaterFileName
        Me.UpdaterPath = settings.UpdaterPath
        Me.ForceUserTerminalDomainCheck = settings.ForceUserTerminalDomainCheck
        Me.Pre155Compatibility = settings.Pre155Compatibility
        Me.WorkingPath = settings.WorkingPath
        ' Reading settings.MediaPath goes through its getter's fallback. If the source has no
        ' MediaPath of its own, this stores the source's WorkingPath as a fixed value. For
        ' example, a source with _MediaPath = "" and WorkingPath = "W" leaves this instance with
        ' _MediaPath = "W". Later changes to this instance's WorkingPath then no longer affect its
        ' MediaPath.
        Me.MediaPath = settings.MediaPath
        Me.ClientKey = settings.ClientKey
        Me.FallbackURI = settings.FallbackURI
        Me.LogDelegate = settings.LogDelegate
        Me.CapacityCheckSettings = settings.CapacityCheckSettings
        Me.UseSecondaryConnectionForAdminTransactions = settings.UseSecondaryConnectionForAdminTransactions
        Me.ScanMode = settings.ScanMode
        Me.EntryStatusVisibility = settings.EntryStatusVisibility
        Me.UseAuthToken = settings.UseAuthToken
        ' Credentials are taken through DeepCopy rather than by reference assignment. This call
        ' throws if the source's UserCredentials was set to Nothing.
        Me.UserCredentials = settings.UserCredentials.DeepCopy
        Me.ClientVersion = settings.ClientVersion
        Me.ClientOSType = settings.ClientOSType
        Me.OSDetails = settings.OSDetails
        Me.DeviceID = settings.DeviceID
        Me.DeviceInfo = settings.DeviceInfo
        ' The alternative transport object is shared by reference. Any state it holds is therefore
        ' common to both settings instances.
        Me.UseAlternativeTLS = settings.UseAlternativeTLS
        Me.ScanCommitTimeout_s = settings.ScanCommitTimeout_s
        Me.UseLessDetailedSyncUpdates = settings.UseLessDetailedSyncUpdates
        Me.ResendPasswordBaseLink = settings.ResendPasswordBaseLink
        Me.Email = settings.Email
        Me.TranslationFilePath = settings.TranslationFilePath
        Me.AuthTokenPublicKey = settings.AuthTokenPublicKey
        Me.EventUUID = settings.EventUUID
        Me.TerminalConfigFlags = settings.TerminalConfigFlags
        Me.MinimizeMemoryUsage = settings.MinimizeMemoryUsage
    End Sub

    ''' <summary>
    ''' Compares the argument with the stored password using VB's string = operator. The comparison
    ''' follows the project's Option Compare setting, and a Nothing password compares equal to an
    ''' empty string. The method throws if UserCredentials has been set to Nothing.
    ''' </summary>
    Public Function PasswordsMatch(password As String) As Boolean
        If Me.UserCredentials.Password = password Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
