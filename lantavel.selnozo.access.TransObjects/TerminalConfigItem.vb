''' <summary>
''' Holds one terminal configuration of a domain as plain properties and turns it into the
''' TransDef.TerminalConfigRX and TransDef.SymbologySettingRX records. toTerminalConfigRX flattens
''' the scalar settings into one record, passing each string through SerDes.serStr and taking the
''' counting barcode from the caller. getEnabledSymbologies converts the nested symbology list
''' separately. DeepCopy builds a copy whose symbology list holds fresh SymbologySettingItem copies,
''' so edits to one item's list leave the other's alone. DomainID and OVDomainID share one field,
''' and OVUpdateDate lives in the inherited UpdateDateUTC, with a zero value turned into a UTC-kind
''' zero.
''' </summary>
<Serializable>
Public Class TerminalConfigItem
    Inherits DBDomainItem

    Private _DoubleScanWarningTimeout_s        As Integer
    Private _Name                              As String
    Private _DomainDefault                     As Boolean
    ''' <summary>
    ''' Has no initializer and DeepCopy does not copy it, so it stays Nothing until a caller assigns
    ''' a list.
    ''' </summary>
    Private _AssignedTerminals                 As List(Of Integer)
    ''' <summary>
    ''' Starts as an empty list, so DeepCopy and getEnabledSymbologies can enumerate a new item
    ''' without a null check. The setter can still replace it with Nothing.
    ''' </summary>
    Private _SymbologySettings                 As New List(Of SymbologySettingItem)
    ''' <summary>
    ''' Backing field of both DomainID and OVDomainID, so writing either property changes what the
    ''' other returns.
    ''' </summary>
    Private _DomainID                          As Integer
    ''' <summary>
    ''' DeepCopy copies this value, but toTerminalConfigRX does not send it.
    ''' </summary>
    Private _TerminalID                        As Integer
    Private _Language                          As TransDef.eLanguage
    Private _AutoLogin                         As Boolean
    Private _SyncInterval_s                    As Integer
    Private _SyncMode                          As ClientSession.eSyncMode
    Private _AreaSwitchable                    As Boolean
    Private _AreaSwitchablePerDoubleclick      As Boolean
    Private _AcousticResponse                  As Boolean
    Private _VisibleFeedbackBoost              As Boolean
    Private _DoubleScanTrapTime_s              As Integer
    Private _DisableAllOtherSymbologies        As Boolean
    Private _ConnectionCheckerTimeout_s        As Integer
    Private _LockTerminalMagic                 As String
    Private _SwitchAreasMagic                  As String
    Private _IdleRGB                           As Integer
    Private _HIDModeAsDefault                  As Boolean
    Private _DisableHIDSwitch                  As Boolean
    Private _FlickerDuration_ms                As Integer
    Private _UseMobilePrinter                  As Boolean
    ''' <summary>
    ''' toTerminalConfigRX sends this value under the name ScanCommitTimeout_s.
    ''' </summary>
    Private _Turnstile_CommitTimeout_s         As Integer
    ''' <summary>
    ''' DeepCopy copies this value, but the record built by toTerminalConfigRX does not include it.
    ''' </summary>
    Private _Turnstile_AllowConnectWithoutCredentials As Boolean
    Private _Turnstile_WaitForCommit           As Boolean
    Private _Turnstile_ConfigString            As String
    Private _AreasReverted                     As Boolean
    Private _ScanEngine                        As TransDef.eScanEngine
    ''' <summary>
    ''' DeepCopy copies this value, but toTerminalConfigRX does not send it.
    ''' </summary>
    Private _WelcomeMessage                    As String
    Private _AutoLogonUser                     As String
    Private _AutoLogonPass                     As String
    Private _UsedEncryptionVersion             As Int32
    Private _DatabasePath                      As String

    Private _EntryStatsVisibility              As TransDef.eEntryStatsVisibility
    Private _ScanMode                          As TransDef.eScanMode
    Private _InfoModeAllowance                 As TransDef.eInfoModeAllowance
    Private _ResultFadeout_s                   As Integer
    ''' <summary>
    ''' toTerminalConfigRX sends this value as SettingPIN, passing the integer through unchanged.
    ''' </summary>
    Private _SettingsPIN                       As Integer

    ''' <summary>
    ''' Treated as a bit set by HasFlag, so several flags can be set at once.
    ''' </summary>
    Private _Flags                             As TransDef.eTerminalConfigFlags

    ''' <summary>
    ''' Builds the record only from the scalar settings, and the counting barcode comes solely from
    ''' the argument, not from this item. The record leaves out the symbology list,
    ''' AssignedTerminals, DomainID, TerminalID, WelcomeMessage,
    ''' Turnstile_AllowConnectWithoutCredentials and CountingModeEventID. Three values change name
    ''' on the way: Turnstile_WaitForCommit becomes WaitForCommit, Turnstile_CommitTimeout_s becomes
    ''' ScanCommitTimeout_s and SettingsPIN becomes SettingPIN.
    ''' </summary>
    Public Function toTerminalConfigRX(countingModeBarcode As String) As TransDef.TerminalConfigRX
        ' VisibleFeedbackBoost is sent as the integer 1 or 0, not as a Boolean. Every string
        ' passes through SerDes.serStr with its own length: 100 for LockTerminalMagic,
        ' SwitchAreasMagic, Name and Turnstile_ConfigString, 200 for AutoLogonUser and
        ' AutoLogonPass, and 256 for DatabasePath. AutoLogonPass, DatabasePath and
        ' ConnectionCheckerTimeout_s are read from their backing fields. The properties return
        ' those fields unchanged, so the values match.
        Return New TransDef.TerminalConfigRX With {
            .VisibleFeedbackBoost = If(VisibleFeedbackBoost, 1, 0),
            .AcousticResponse = AcousticResponse,
            .AreaSwitchable = AreaSwitchable,
            .AreaSwitchablePerDoubleclick = AreaSwitchablePerDoubleclick,
            .AutoLogin = AutoLogin,
            .DisableAllOtherSymbologies = DisableAllOtherSymbologies,
            .DoubleScanTrapTime_s = DoubleScanTrapTime_s,
            .Language = Language,
            .SyncInterval_s = SyncInterval_s,
            .Syncmode = SyncMode,
            .LockTerminalMagic = SerDes.serStr(LockTerminalMagic, 100),
            .SwitchAreasMagic = SerDes.serStr(SwitchAreasMagic, 100),
            .AutoLogonUser = SerDes.serStr(AutoLogonUser, 200),
            .AutoLogonPass = SerDes.serStr(_AutoLogonPass, 200),
            .UsedEncryptionVersion = UsedEncryptionVersion,
            .DatabasePath = SerDes.serStr(_DatabasePath, 256),
            .ConnectionCheckerTimeout_s = _ConnectionCheckerTimeout_s,
            .IdleRGB = IdleRGB,
            .HIDModeAsDefault = HIDModeAsDefault,
            .DisableHIDSwitch = DisableHIDSwitch,
            .FlickerDuration_ms = FlickerDuration_ms,
            .UseMobilePrinter = UseMobilePrinter,
            .EntryStatsVisibility = EntryStatsVisibility,
            .ScanMode = ScanMode,
            .ScanEngine = ScanEngine,
            .DoubleScanWarningTimeout_s = DoubleScanWarningTimeout_s,
            .Name = SerDes.serStr(Name, 100),
            .DomainDefault = DomainDefault,
            .InfoModeAllowance = InfoModeAllowance,
            .AreasReverted = AreasReverted,
            .WaitForCommit = Turnstile_WaitForCommit,
            .TurnstileConfigString = SerDes.serStr(Turnstile_ConfigString, 100),
            .ResultFadeout_s = ResultFadeout_s,
            .ScanCommitTimeout_s = Turnstile_CommitTimeout_s,
            .SettingPIN = SettingsPIN,
            .Flags = Flags,
            .CountingBarcode = countingModeBarcode
        }
    End Function

    ''' <summary>
    ''' Builds a new item by setting each property in turn, and rebuilds the symbology list entry by
    ''' entry. AssignedTerminals is not copied, so the copy's AssignedTerminals stays Nothing.
    ''' </summary>
    Public Function DeepCopy() As TerminalConfigItem
        Dim newTCI As New TerminalConfigItem
        ' These go through the property setters, so the update date passes through the
        ' OVUpdateDate zero-ticks handling into UpdateDateUTC.
        newTCI.Id = Id
        ' OVDomainID and the DomainID assignment below write the same field, so the second write
        ' only repeats the same value.
        newTCI.OVDomainID = OVDomainID
        newTCI.OVUpdateDate = OVUpdateDate

        newTCI.DomainID = DomainID
        newTCI.TerminalID = TerminalID
        newTCI.VisibleFeedbackBoost = VisibleFeedbackBoost
        newTCI.AcousticResponse = AcousticResponse
        newTCI.AreaSwitchable = AreaSwitchable
        newTCI.AreaSwitchablePerDoubleclick = AreaSwitchablePerDoubleclick
        newTCI.AutoLogin = AutoLogin
        newTCI.DisableAllOtherSymbologies = DisableAllOtherSymbologies
        newTCI.DoubleScanTrapTime_s = DoubleScanTrapTime_s
        newTCI.Language = Language
        newTCI.SyncInterval_s = SyncInterval_s
        newTCI.SyncMode = SyncMode
        newTCI.LockTerminalMagic = LockTerminalMagic
        newTCI.SwitchAreasMagic = SwitchAreasMagic
        newTCI.AutoLogonUser = AutoLogonUser
        newTCI.AutoLogonPass = AutoLogonPass
        newTCI.UsedEncryptionVersion = UsedEncryptionVersion
        newTCI.DatabasePath = _DatabasePath
        newTCI.ConnectionCheckerTimeout_s = _ConnectionCheckerTimeout_s

        ' A fresh list keeps the copy apart: adding or removing entries on one item does not
        ' change the other's list.
        newTCI.SymbologySettings = New List(Of SymbologySettingItem)

        ' Each entry is copied through SymbologySettingItem.DeepCopy, which carries over only
        ' Symbology, MinChars and MaxChars. If the source list has been set to Nothing, this For
        ' Each throws a NullReferenceException.
        For Each item As SymbologySettingItem In Me.SymbologySettings
            newTCI.SymbologySettings.Add(item.DeepCopy())
        Next

        newTCI.IdleRGB = IdleRGB
        newTCI.HIDModeAsDefault = HIDModeAsDefault
        newTCI.DisableHIDSwitch = DisableHIDSwitch
        newTCI.FlickerDuration_ms = FlickerDuration_ms
        newTCI.UseMobilePrinter = UseMobilePrinter
        newTCI.EntryStatsVisibility = EntryStatsVisibility
        newTCI.ScanMode = ScanMode
        newTCI.ScanEngine = ScanEngine
        newTCI.Turnstile_CommitTimeout_s = Turnstile_CommitTimeout_s
        newTCI.Turnstile_AllowConnectWithoutCredentials = Turnstile_AllowConnectWithoutCredentials
        newTCI.Turnstile_WaitForCommit = Turnstile_WaitForCommit
        newTCI.Turnstile_ConfigString = Turnstile_ConfigString
        newTCI.AreasReverted = AreasReverted
        newTCI.WelcomeMessage = WelcomeMessage
        newTCI.DoubleScanWarningTimeout_s = DoubleScanWarningTimeout_s
        newTCI.Name = Name
        newTCI.DomainDefault = DomainDefault
        newTCI.InfoModeAllowance = InfoModeAllowance
        newTCI.ResultFadeout_s = ResultFadeout_s
        newTCI.SettingsPIN = SettingsPIN
        newTCI.Flags = Flags
        ' Copied here, although toTerminalConfigRX does not send it.
        newTCI.CountingModeEventID = CountingModeEventID

        Return newTCI
    End Function

    ' update even Serialization is changed
    <Serializable>
    Public Class SymbologySettingItem
        Inherits DBItem

        ''' <summary>
        ''' Neither DeepCopy nor toSymbologySettingRX carries this value over.
        ''' </summary>
        Private _TerminalConfigID As Integer
        Private _Symbology As TransDef.eSymbology
        Private _MinChars As Integer
        Private _MaxChars As Integer

        ''' <summary>
        ''' Maps MinChars to minLength and MaxChars to maxLength as given, with no check that the
        ''' minimum is at or below the maximum.
        ''' </summary>
        Public Function toSymbologySettingRX() As TransDef.SymbologySettingRX
            Return New TransDef.SymbologySettingRX With {
                .Symbology = Symbology,
                .minLength = MinChars,
                .maxLength = MaxChars}
        End Function

        ''' <summary>
        ''' Copies only the three symbology values. Id, TerminalConfigID and OVUpdateDate keep
        ''' whatever a new instance starts with.
        ''' </summary>
        Public Function DeepCopy() As SymbologySettingItem
            Return New SymbologySettingItem() With
                {
                    .Symbology = Symbology,
                    .MinChars = MinChars,
                    .MaxChars = MaxChars
            }
        End Function

        Public Property TerminalConfigID As Integer
            Get
                Return _TerminalConfigID
            End Get
            Set(value As Integer)
                _TerminalConfigID = value
            End Set
        End Property

        Public Property Symbology As TransDef.eSymbology
            Get
                Return _Symbology
            End Get
            Set(value As TransDef.eSymbology)
                _Symbology = value
            End Set
        End Property

        Public Property MinChars As Integer
            Get
                Return _MinChars
            End Get
            Set(value As Integer)
                _MinChars = value
            End Set
        End Property

        Public Property MaxChars As Integer
            Get
                Return _MaxChars
            End Get
            Set(value As Integer)
                _MaxChars = value
            End Set
        End Property


        ''' <summary>
        ''' Field of its own for the update date. Unlike the outer class, this setter stores the
        ''' value as given, with no zero-ticks handling and no use of UpdateDateUTC.
        ''' </summary>
        Private _OVUpdateDate         As DateTime

        Public Overrides Property OVUpdateDate() As DateTime
            Get
                Return _OVUpdateDate
            End Get
            Set(ByVal value As DateTime)
                _OVUpdateDate = value
            End Set
        End Property
    End Class

    Public Property DoubleScanWarningTimeout_s As Integer
        Get
            Return _DoubleScanWarningTimeout_s
        End Get
        Set(value As Integer)
            _DoubleScanWarningTimeout_s = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    Public Property DomainDefault As Boolean
        Get
            Return _DomainDefault
        End Get
        Set(value As Boolean)
            _DomainDefault = value
        End Set
    End Property

    Public Property AssignedTerminals As List(Of Integer)
        Get
            Return _AssignedTerminals
        End Get
        Set(value As List(Of Integer))
            _AssignedTerminals = value
        End Set
    End Property

    ''' <summary>
    ''' The setter accepts Nothing, after which DeepCopy and getEnabledSymbologies throw when they
    ''' enumerate the list.
    ''' </summary>
    Public Property SymbologySettings As List(Of SymbologySettingItem)
        Get
            Return _SymbologySettings
        End Get
        Set(value As List(Of SymbologySettingItem))
            _SymbologySettings = value
        End Set
    End Property

    Public Property DomainID As Integer
        Get
            Return _DomainID
        End Get
        Set(value As Integer)
            _DomainID = value
        End Set
    End Property

    Public Property TerminalID As Integer
        Get
            Return _TerminalID
        End Get
        Set(value As Integer)
            _TerminalID = value
        End Set
    End Property

    Public Property Language As TransDef.eLanguage
        Get
            Return _Language
        End Get
        Set(value As TransDef.eLanguage)
            _Language = Value
        End Set
    End Property

    Public Property AutoLogin As Boolean
        Get
            Return _AutoLogin
        End Get
        Set(value As Boolean)
            _AutoLogin = value
        End Set
    End Property

    Public Property SyncInterval_s As Integer
        Get
            Return _SyncInterval_s
        End Get
        Set(value As Integer)
            _SyncInterval_s = value
        End Set
    End Property

    Public Property SyncMode As ClientSession.eSyncMode
        Get
            Return _SyncMode
        End Get
        Set(value As ClientSession.eSyncMode)
            _SyncMode = value
        End Set
    End Property

    Public Property AreaSwitchable As Boolean
        Get
            Return _AreaSwitchable
        End Get
        Set(value As Boolean)
            _AreaSwitchable = value
        End Set
    End Property


    Public Property AreaSwitchablePerDoubleclick As Boolean
        Get
            Return _AreaSwitchablePerDoubleclick
        End Get
        Set(value As Boolean)
            _AreaSwitchablePerDoubleclick = value
        End Set
    End Property

    Public Property AcousticResponse As Boolean
        Get
            Return _AcousticResponse
        End Get
        Set(value As Boolean)
            _AcousticResponse = value
        End Set
    End Property

    Public Property VisibleFeedbackBoost As Boolean
        Get
            Return _VisibleFeedbackBoost
        End Get
        Set(value As Boolean)
            _VisibleFeedbackBoost = value
        End Set
    End Property

    Public Property DoubleScanTrapTime_s As Integer
        Get
            Return _DoubleScanTrapTime_s
        End Get
        Set(value As Integer)
            _DoubleScanTrapTime_s = value
        End Set
    End Property

    Public Property DisableAllOtherSymbologies As Boolean
        Get
            Return _DisableAllOtherSymbologies
        End Get
        Set(value As Boolean)
            _DisableAllOtherSymbologies = value
        End Set
    End Property

    Public Property ConnectionCheckerTimeout_s As Integer
        Get
            Return _ConnectionCheckerTimeout_s
        End Get
        Set(value As Integer)
            _ConnectionCheckerTimeout_s = value
        End Set
    End Property

    Public Property LockTerminalMagic As String
        Get
            Return _LockTerminalMagic
        End Get
        Set(value As String)
            _LockTerminalMagic = value
        End Set
    End Property

    Public Property SwitchAreasMagic As String
        Get
            Return _SwitchAreasMagic
        End Get
        Set(value As String)
            _SwitchAreasMagic = value
        End Set
    End Property

    Public Property IdleRGB As Integer
        Get
            Return _IdleRGB
        End Get
        Set(value As Integer)
            _IdleRGB = value
        End Set
    End Property

    Public Property HIDModeAsDefault As Boolean
        Get
            Return _HIDModeAsDefault
        End Get
        Set(value As Boolean)
            _HIDModeAsDefault = value
        End Set
    End Property

    Public Property DisableHIDSwitch As Boolean
        Get
            Return _DisableHIDSwitch
        End Get
        Set(value As Boolean)
            _DisableHIDSwitch = value
        End Set
    End Property

    Public Property FlickerDuration_ms As Integer
        Get
            Return _FlickerDuration_ms
        End Get
        Set(value As Integer)
            _FlickerDuration_ms = value
        End Set
    End Property

    Public Property UseMobilePrinter As Boolean
        Get
            Return _UseMobilePrinter
        End Get
        Set(value As Boolean)
            _UseMobilePrinter = value
        End Set
    End Property

    Public Property Turnstile_CommitTimeout_s As Integer
        Get
            Return _Turnstile_CommitTimeout_s
        End Get
        Set(value As Integer)
            _Turnstile_CommitTimeout_s = value
        End Set
    End Property

    Public Property Turnstile_AllowConnectWithoutCredentials As Boolean
        Get
            Return _Turnstile_AllowConnectWithoutCredentials
        End Get
        Set(value As Boolean)
            _Turnstile_AllowConnectWithoutCredentials = value
        End Set
    End Property

    Public Property Turnstile_WaitForCommit As Boolean
        Get
            Return _Turnstile_WaitForCommit
        End Get
        Set(value As Boolean)
            _Turnstile_WaitForCommit = value
        End Set
    End Property

    Public Property Turnstile_ConfigString As String
        Get
            Return _Turnstile_ConfigString
        End Get
        Set(value As String)
            _Turnstile_ConfigString = value
        End Set
    End Property

    Public Property AreasReverted As Boolean
        Get
            Return _AreasReverted
        End Get
        Set(value As Boolean)
            _AreasReverted = value
        End Set
    End Property

    Public Property ScanEngine As TransDef.eScanEngine
        Get
            Return _ScanEngine
        End Get
        Set(value As TransDef.eScanEngine)
            _ScanEngine = value
        End Set
    End Property

    Public Property WelcomeMessage As String
        Get
            Return _WelcomeMessage
        End Get
        Set(value As String)
            _WelcomeMessage = value
        End Set
    End Property

    ''' <summary>
    ''' Converts every entry in list order with toSymbologySettingRX and filters none out. The
    ''' result therefore has exactly as many elements as SymbologySettings; an empty list gives an
    ''' empty result.
    ''' </summary>
    Public Function getEnabledSymbologies() As List(Of TransDef.SymbologySettingRX)
        Dim result As New List(Of TransDef.SymbologySettingRX)
        For Each symb As SymbologySettingItem In SymbologySettings
            result.Add(symb.toSymbologySettingRX())
        Next

        Return result
    End Function

    Public Property AutoLogonUser As String
        Get
            Return _AutoLogonUser
        End Get
        Set(value As String)
            _AutoLogonUser = value
        End Set
    End Property

    Public Property AutoLogonPass As String
        Get
            Return _AutoLogonPass
        End Get
        Set(value As String)
            _AutoLogonPass = value
        End Set
    End Property

    Public Property UsedEncryptionVersion As Int32
        Get
            Return _UsedEncryptionVersion
        End Get
        Set(value As Int32)
            _UsedEncryptionVersion = value
        End Set
    End Property

    Public Property DatabasePath As String
        Get
            Return _DatabasePath
        End Get
        Set(value As String)
            _DatabasePath = value
        End Set
    End Property

    ''' <summary>
    ''' Reads and writes _DomainID, the same field as DomainID, so code working through the base
    ''' type and callers of DomainID always see one value.
    ''' </summary>
    Public Overrides Property OVDomainID As Integer
        Get
            Return Me._DomainID
        End Get
        Set(ByVal value As Integer)
            _DomainID = value
        End Set
    End Property


    ''' <summary>
    ''' Kept in the inherited UpdateDateUTC, not in a field of this class.
    ''' </summary>
    Public Overrides Property OVUpdateDate() As DateTime ' mapping to _UpdateDateUTC
        Get
            Return Me.UpdateDateUTC
        End Get
        Set(ByVal value As DateTime)
            ' A zero-ticks value, such as an unset DateTime of Unspecified kind, is replaced by
            ' the same instant with Kind set to Utc. Any other value is stored with its kind
            ' unchanged.
            If (value.Ticks = 0) Then
                Me.UpdateDateUTC = New DateTime(0, DateTimeKind.Utc)
            Else
                Me.UpdateDateUTC = value
            End If
        End Set
    End Property


    Public Property EntryStatsVisibility As TransDef.eEntryStatsVisibility
        Get
            Return _EntryStatsVisibility
        End Get
        Set(value As TransDef.eEntryStatsVisibility)
            _EntryStatsVisibility = Value
        End Set
    End Property

    Public Property ScanMode As TransDef.eScanMode
        Get
            Return _ScanMode
        End Get
        Set(value As TransDef.eScanMode)
            _ScanMode = value
        End Set
    End Property

    Public Property InfoModeAllowance As TransDef.eInfoModeAllowance
        Get
            Return _InfoModeAllowance
        End Get
        Set(value As TransDef.eInfoModeAllowance)
            _InfoModeAllowance = value
        End Set
    End Property

    Public Property ResultFadeout_s As Integer
        Get
            Return _ResultFadeout_s
        End Get
        Set(value As Integer)
            _ResultFadeout_s = value
        End Set
    End Property

    Public Property SettingsPIN As Integer
        Get
            Return _SettingsPIN
        End Get
        Set(value As Integer)
            _SettingsPIN = value
        End Set
    End Property

    Public Property Flags As TransDef.eTerminalConfigFlags
        Get
            Return Me._Flags
        End Get
        Set(value As TransDef.eTerminalConfigFlags)
            Me._Flags = Value
        End Set
    End Property

    ''' <summary>
    ''' True only when every bit of flag is also set in Flags. Example: Flags = 1 and flag = 5 gives
    ''' 1 And 5 = 1, which is not 5, so False; Flags = 7 gives 7 And 5 = 5, so True. A flag of 0
    ''' always yields True.
    ''' </summary>
    Public Function HasFlag(flag As TransDef.eTerminalConfigFlags) As Boolean
        Return ((Me.Flags And flag) = flag)
    End Function

    ''' <summary>
    ''' DeepCopy copies this value, but toTerminalConfigRX does not send it; that method takes the
    ''' counting barcode from its argument instead.
    ''' </summary>
    Private _CountingModeEventID As Integer

    Public Property CountingModeEventID As Integer
        Get
            Return Me._CountingModeEventID
        End Get
        Set(value As Integer)
            Me._CountingModeEventID = Value
        End Set
    End Property

End Class
