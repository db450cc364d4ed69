' Keeps the client-side state of a scanning terminal and drives its life cycle. A session is built
' with a language and translator, then InitOrReInitSession fills the shared ClientSettings and
' creates the server connection, Logon talks to the server and falls back to persisted logon data
' when the network fails, and InitDB/InitSynchronization attach a local store with its syncer and
' connection decider. Scan requests, commits and cancels go either to the server through
' _clientCom or to _LocalStore, depending on sync mode, scan mode and connection state. The
' area-change list and selection, the last LoginRX and several reused transaction objects are
' state shared by all these calls. Shutdown must run last so the store, syncer and connection
' decider stop in order.
Option Strict On
Option Explicit On
Option Infer Off

Imports lantavel.selnozo.access.TransObjects.TransDef
Imports lantavel.selnozo.access.TransObjects.HealthCheck

Partial Public Class ClientSession
    Implements IPiggyBackDataProvider
    Implements IAccessLogin
    Implements IAccessAdditionalFlags
    Implements HealthCheck.IPublicKeyProvider
    Implements IPublicKeyProvider
    Implements HealthCheck.ICryptoProvider

#Region "IGroovyVars Implementation"
    Private _LoginCallbacks As ILoginCallbacks
    Private _specialBackButtonHandling As Boolean
    ''' <summary>
    ''' The getter writes True into the backing field before reading it, so every read returns True
    ''' whatever the field held before.
    ''' </summary>
    Public ReadOnly Property SpecialBackButtonHandling() As Boolean
        Get
            _specialBackButtonHandling = True 'This ensures the notification of the user that the phone cannot be turned off unless the program is completely terminated in Windows Mobile UI
            Return _specialBackButtonHandling
        End Get
    End Property
    Private _StoredUsername As String
    Public ReadOnly Property StoredUsername() As String
        Get
            ' A name is returned only when settings, credentials and a non-empty user name all
            ' exist; any missing link yields an empty string, never Nothing. With token
            ' credentials the name comes from the token object.
            If Me.ClientSettings IsNot Nothing _
             AndAlso Me.ClientSettings.UserCredentials IsNot Nothing _
             AndAlso Not String.IsNullOrEmpty(Me.ClientSettings.UserCredentials.Username) Then
                Return Me.ClientSettings.UserCredentials.Username
            Else
                Return ""
            End If
        End Get
    End Property
    Public ReadOnly Property StoredURL() As String
        Get
            ' Yields the server URI as text, or an empty string when no settings or URI exist, so
            ' callers can test with String.IsNullOrEmpty.
            If Me.ClientSettings IsNot Nothing _
             AndAlso Me.ClientSettings.ServerUri IsNot Nothing Then
                Return Me.ClientSettings.ServerUri.ToString
            Else
                Return ""
            End If
        End Get
    End Property
    Private _StoredTerminalNo As Integer
    Public ReadOnly Property StoredTerminalNo() As Integer
        Get
            ' Only positive terminal numbers are passed through; zero, negative or absent
            ' credentials all give 0. StoredLogonData below sets its TerminalNo flag for any
            ' non-zero value, so a negative number counts there but reads as 0 here.
            If Me.ClientSettings IsNot Nothing _
             AndAlso Me.ClientSettings.UserCredentials IsNot Nothing _
             AndAlso Me.ClientSettings.UserCredentials.TerminalNo > 0 Then
                Return Me.ClientSettings.UserCredentials.TerminalNo
            Else
                Return 0
            End If
        End Get
    End Property
    Private _storedIniHash As String
    Public ReadOnly Property StoredIniHash() As String
        Get
            Return _storedIniHash
        End Get
    End Property
    ''' <summary>
    ''' A new LocalStoreSettings object is built on every read, so changes made to a returned
    ''' instance are not kept for the next read.
    ''' </summary>
    Public ReadOnly Property DBSettings() As LocalStoreSettings
        Get
            Return New LocalStoreSettings()
        End Get
    End Property
    Public ReadOnly Property SessionHasPersistedCredentials() As Boolean
        Get
            ' True only when every bit carried by the All flag is set in StoredLogonData, so a
            ' session that has a URL and user name but no password reports False.
            Return HasLoginDataFlag(IAccessLogin.eStoredLogonDataFlags.All)
        End Get
    End Property
    Public ReadOnly Property SessionHasPersistedUrl() As Boolean
        Get
            Return HasLoginDataFlag(IAccessLogin.eStoredLogonDataFlags.URL)
        End Get
    End Property
    Private _decryptionKeyPresent As Boolean
    Private _infoModeActive As Boolean
    ''' <summary>
    ''' Needs a session made by one of the language constructors, because the parameterless one
    ''' leaves ClientSettings as Nothing. After this call StoredLogonData keeps at most the URL
    ''' flag, and the persisted file is removed only if a persistor was created, which happens only
    ''' when PersistLogonData was set at init.
    ''' </summary>
    Public Sub DeletePersistedCredentials() Implements IAccessLogin.DeletePersistedCredentials
        Me.ClientSettings.UserCredentials = Nothing
        _StoredTerminalNo = 0
        _StoredUsername = Nothing
        If _LogonPersistor IsNot Nothing Then
            _LogonPersistor.DeleteLogonData()
        End If
    End Sub
    ''' <summary>
    ''' Bitwise subset test: with StoredLogonData = URL Or Username, asking for URL gives True,
    ''' while asking for URL Or Password gives False because the Password bit is absent.
    ''' </summary>
    Public Function HasLoginDataFlag(flag As IAccessLogin.eStoredLogonDataFlags) As Boolean Implements IAccessLogin.HasLoginDataFlag
        Return (Me.StoredLogonData And flag) = flag
    End Function

    ''' <summary>
    ''' Login reads the callbacks stored here, so this must run before Login; the info provider goes
    ''' into the same field that the DeviceInfoProvider property exposes, so the last writer wins.
    ''' </summary>
    Public Sub SetCallbacksAndDeviceInfo(callbacks As ILoginCallbacks, infoProvider As IDeviceInfoDataProvider)
        _LoginCallbacks = callbacks
        _deviceInfoProvider = infoProvider
    End Sub

    ''' <summary>
    ''' Acts only while a debugger is attached; in any other case the call returns without logging
    ''' on. It logs on without update delegates and without soft logon, then reports "LoggedIn"
    ''' itself through the callbacks, which throws if SetCallbacksAndDeviceInfo was never called.
    ''' </summary>
    Public Sub Login(ByVal tryClientUpdate As Boolean) Implements IAccessLogin.Login
        Dim debuggerAttached As Boolean = System.Diagnostics.Debugger.IsAttached
        If debuggerAttached Then
            Logon(tryClientUpdate, Nothing, Nothing, False)
            _LoginCallbacks.LoginStatusChanged("LoggedIn") 'Normally, logon state is triggered after successful database init
        End If
    End Sub

    ''' <summary>
    ''' Builds the flag set bit by bit from the current settings: URL when a server URI exists, and
    ''' Username, Password and TerminalNo only when credentials exist and each value is non-empty or
    ''' non-zero. Example: URI set, user "gate", empty password, terminal 4 gives URL Or Username Or
    ''' TerminalNo.
    ''' </summary>
    Public ReadOnly Property StoredLogonData() As IAccessLogin.eStoredLogonDataFlags
        Get
            If Me.ClientSettings Is Nothing Then
                Return IAccessLogin.eStoredLogonDataFlags.none
            End If
            Dim tempdata As IAccessLogin.eStoredLogonDataFlags
            If Me.ClientSettings.ServerUri IsNot Nothing Then
                tempdata = tempdata Or IAccessLogin.eStoredLogonDataFlags.URL
            End If
            If Me.ClientSettings.UserCredentials IsNot Nothing Then
                If Not String.IsNullOrEmpty(Me.ClientSettings.UserCredentials.Username) Then
                    tempdata = tempdata Or IAccessLogin.eStoredLogonDataFlags.Username
                End If
                If Not String.IsNullOrEmpty(Me.ClientSettings.UserCredentials.Password) Then
                    tempdata = tempdata Or IAccessLogin.eStoredLogonDataFlags.Password
                End If
                If Not Me.ClientSettings.UserCredentials.TerminalNo = 0 Then
                    tempdata = tempdata Or IAccessLogin.eStoredLogonDataFlags.TerminalNo
                End If
            End If
            Return tempdata
        End Get
    End Property

    ''' <summary>
    ''' Each call returns a new list, so callers may change it without affecting later calls.
    ''' </summary>
    Public Function GetDefaultSymbologies() As List(Of SymbologyInfo) Implements IAccessLogin.GetDefaultSymbologies
        Return New List(Of SymbologyInfo) From {
            New SymbologyInfo(SymbologyInfo.eSymbology.I2of5, 24, 24, True),
            New SymbologyInfo(SymbologyInfo.eSymbology.Code128, 24, 24, True),
            New SymbologyInfo(SymbologyInfo.eSymbology.Qrcode, 0, 0, True)
            }
    End Function
    Private _decryptionKey As TwoFactorKey
    Public ReadOnly Property DecryptionKey As TwoFactorKey
        Get
            Return _decryptionKey
        End Get
    End Property
    Public ReadOnly Property DecryptionKeyPresent As Boolean
        Get
            Return _decryptionKeyPresent
        End Get
    End Property
    Public ReadOnly Property InfoModeActive As Boolean
        Get
            Return _infoModeActive
        End Get
    End Property

    ''' <summary>
    ''' An empty barcode returns False and leaves any earlier key untouched. A barcode that passes
    ''' Couldbe2FKey replaces the stored key even when its identifier does not match, and
    ''' DecryptionKeyPresent then reports the match result; without a local store that result is
    ''' always False. Any other barcode returns False and keeps the previous key and flag.
    ''' </summary>
    Public Function ExtractDecryptionFlags(barcode As String) As Boolean Implements IAccessAdditionalFlags.ExtractDecryptionFlags
        If String.IsNullOrEmpty(barcode) Then
            Return False
        End If
        If TwoFactorKey.Couldbe2FKey(barcode) Then
            _decryptionKey = New TwoFactorKey(barcode)
            _decryptionKeyPresent = CheckTwoFactorKeyIdentifier(_decryptionKey.Identifier)
            Return DecryptionKeyPresent
        Else
            Return False
        End If
    End Function
#End Region

#Region "Initialize"
    ''' <summary>
    ''' Default translation file name, used both when no path is given and by the copy constructor.
    ''' </summary>
    Private Const _TRANSLATIONFILENAME As String = "Translation.txt"

    ''' <summary>
    ''' The numeric values rise in the order a session moves through construction, connection setup,
    ''' logon and database init, so states can be compared by size.
    ''' </summary>
    Enum eSessionState
        Unset
        Base_Constructor_Finished = 100
        Overload_Constructor_Finished = 110
        Connection_Initialized = 200
        Logged_On = 300
        Database_Initialized_If_Necessary = 400
        ShutDown = 999999
    End Enum
    Private _sessionState As eSessionState = eSessionState.Unset
    ''' <summary>
    ''' Creates neither ClientSettings nor a translator; members that read _ClientSettings then
    ''' throw, while the trlt overloads fall back to returning their input.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only language and debug mode are taken from the source session. The bare file name is passed
    ''' as the path, so the overload below does not take its empty-path branch that prefixes
    ''' ClientUpdater.appPath. Settings, logon data and connections of the source are not carried
    ''' over.
    ''' </summary>
    Public Sub New(source As ClientSession)
        Me.New(source.ClientSettings.Language, source._DebugMode, _TRANSLATIONFILENAME)
    End Sub
    ReadOnly Property SessionState As eSessionState
        Get
            Return _sessionState
        End Get
    End Property


    ''' <summary>
    ''' Set True by PerformLocalLogon and False on every server round trip in PerformServerLogon;
    ''' ParseLoginRX and InitSynchronization branch on it.
    ''' </summary>
    Private _LocallyLoggedOn As Boolean = False
    ''' <summary>
    ''' If True, all features requiring online communication are disabled and all permission
    ''' information was taken from the database from last logon.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property LocallyLoggedOn As Boolean
        Get
            Return _LocallyLoggedOn
        End Get
        Private Set(value As Boolean)
            _LocallyLoggedOn = value
        End Set
    End Property


    Private _DebugMode As Boolean = False
    Private _ClientSettings As ClientSettings 'should only be initialized once, extract and use values in initiate
    ''' <summary>
    ''' The same instance is handed to ClientSettings on every init and receives the domain ID after
    ''' each logon, so ClientSettings and this field always point to one object.
    ''' </summary>
    Private _CapacityCheckSettings As New ClientCom_Base.CapacityCheckSettings
    Private _deviceInfoProvider As IDeviceInfoDataProvider
    Private _clientCom As ClientCom_Base

    ''' <summary>
    ''' Contains all information given to the client by the server. 
    ''' See implementation of InitOrReInitSession for what values are optionally passed by client application
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ReadOnly Property ClientSettings As ClientSettings
        Get
            Return _ClientSettings
        End Get
    End Property

    ''' <summary>
    ''' True when sync is disabled, since no database is then needed, or once InitDB has finished;
    ''' both operands are evaluated because Or does not short-circuit.
    ''' </summary>
    Public ReadOnly Property IsInitialized As Boolean Implements IPiggyBackDataProvider.IsInitialized
        Get
            Return _ClientSettings.SynchronizationMode = eSyncMode.disabled Or _DBinitialized
        End Get
    End Property

    Public Property DeviceInfoProvider As IDeviceInfoDataProvider
        Get
            Return _deviceInfoProvider
        End Get
        Set(value As IDeviceInfoDataProvider)
            _deviceInfoProvider = value
        End Set
    End Property

    Private _DBinitialized As Boolean

    ''' <summary>
    ''' Both public language constructors chain here, so settings, language, debug mode and the
    ''' translator's marking flags are always set before any translation file is loaded.
    ''' </summary>
    Private Sub New(ByVal language As eLanguage, debugMode As Boolean)
        'must also be reached when called from http-form
        _ClientSettings = New ClientSettings
        _ClientSettings.Language = language
        _DebugMode = debugMode
        _translator = New Translator
        _translator.markTriedTranslations = debugMode
        _translator.markUnknownTranslations = debugMode
        _sessionState = eSessionState.Base_Constructor_Finished
    End Sub

    ''' <summary>
    ''' An empty path loads the file next to the executable; any exception while loading is
    ''' swallowed, so the session is still built and only translations may be missing. The state
    ''' becomes Overload_Constructor_Finished either way.
    ''' </summary>
    Public Sub New(ByVal language As eLanguage, ByVal debugMode As Boolean, translationFilePath As String)
        Me.New(language, debugMode)

        Try
            If translationFilePath = "" Then
                _translator.init(ClientUpdater.appPath + "\" + _TRANSLATIONFILENAME) 'use exe's translation file by default
            Else
                _translator.init(translationFilePath)
            End If

        Catch ex As Exception       'never should fail
            'Fehler hier ist unkritisch (=Translator funzt nicht...)
        End Try
        _sessionState = eSessionState.Overload_Constructor_Finished
    End Sub

    ''' <summary>
    ''' Same as the path overload but the translator is fed from lines already in memory; failures
    ''' are swallowed in the same way.
    ''' </summary>
    Public Sub New(ByVal language As eLanguage, debugMode As Boolean, translationFileContentsList As List(Of String))
        Me.New(language, debugMode)
        Try
            _translator.init(translationFileContentsList)
        Catch ex As Exception       'never should fail
            'Fehler hier ist unkritisch (=Translator funzt nicht...)
        End Try
        _sessionState = eSessionState.Overload_Constructor_Finished
    End Sub

    ''' <summary>
    ''' Must be called during initialization of the first session or between first login and start of possibly changed sub sessions
    ''' </summary>
    ''' <param name="settings">
    ''' Settings to intitialize the session. 
    ''' All settings usable by the client are commented. All other settings will keep their default values (defined during object creation
    ''' </param>
    ''' <remarks></remarks>
    Public Sub InitOrReInitSession(ByVal settings As ClientSettings)
        ' Passes Nothing as the forced-logout delegate, and InitOrReInitSession assigns it
        ' unconditionally, so a delegate set by an earlier call is cleared.
        InitOrReInitSession(settings, Nothing)
    End Sub

    ''' <param name="forcedLogoutDelegate">
    ''' If client session is actively trying to find a reachable server, login is reset by internal logout.
    ''' If the forcedLogoutDelegate is passed by application, it will handle the logout and cann display an error message
    ''' </param>
    Public Sub InitOrReInitSession(ByVal settings As ClientSettings, forcedLogoutDelegate As TransDef.ForcedLogoutDelegate)
        ' The existing _ClientSettings instance is kept and filled from the given settings, so
        ' _clientCom and the syncer, which were built with this instance, keep the same reference
        ' after re-init.
        Try
            _ClientSettings.TakeoverValues(settings)
            'init internally set delegates and capacitysettings
            _ClientSettings.InternalRelogonDelegate = New ClientCom_Base.RelogonDelegate(AddressOf InternalRelogon)
            _ClientSettings.InternalUpdateDelegate = New Action(AddressOf InternalUpdateNotification)
            _ClientSettings.CapacityCheckSettings = _CapacityCheckSettings
            'init BL objects
            If _CapacityCache Is Nothing Then _CapacityCache = New CapacityCache
            ' A persistor exists only when PersistLogonData is set; later calls point it at the
            ' possibly new file path instead of creating another one.
            If _ClientSettings.PersistLogonData Then

                If _LogonPersistor Is Nothing Then
                    _LogonPersistor = New LogonDataPersistor(_ClientSettings.PersistorFilePath)
                Else
                    _LogonPersistor.ReNew(_ClientSettings.PersistorFilePath)
                End If

            End If


            'go ahead and initialize com settings
            If _clientCom Is Nothing Then
                ' The first call creates the HTTP connection with the shared capacity cache and
                ' this session as data provider; later calls re-initialise the same object so it
                ' picks up the changed settings.
                _clientCom = New ClientCom_HTTP(_ClientSettings, _CapacityCache, Me, Nothing, False, False, False)
            Else
                _clientCom.ReInit()
            End If
            _clientCom.ForcedLogout = forcedLogoutDelegate
            _sessionState = eSessionState.Connection_Initialized

        Catch ex As Exception
            ' Only the first init failure is kept, so a later failure does not hide the original
            ' cause that Logon and callers read through InitException.
            If _InitException Is Nothing Then
                _InitException = ex
            End If
            Throw ex  'this throw shall not be reached in production, thus the loss of context does not matter
        End Try
    End Sub

    Private _InitException As Exception

    ''' <summary>
    ''' To be called from init session to transfer missing startup exception to server login call
    ''' </summary>
    Public ReadOnly Property InitException As Exception
        Get
            Return _InitException
        End Get
    End Property

    ''' <summary>
    ''' When sync is disabled nothing is attached and only the initialised flag is set, so
    ''' IsInitialized turns True in both cases. If synchronization setup throws, _DBinitialized
    ''' stays False and the first failure is kept in _InitException.
    ''' </summary>
    Public Sub InitDB(syncFrontend As ISyncFrontend, db As ILocalStore, deInitCurrentLocalStore As Boolean)
        Try
            If _ClientSettings.SynchronizationMode <> eSyncMode.disabled Then
                'init synchronization

                InitSynchronization(syncFrontend, db, deInitCurrentLocalStore)

                'init other properties
                db.ScanCommitTimeout_s = Me.ClientSettings.ScanCommitTimeout_s
            End If
            _DBinitialized = True
        Catch ex As Exception
            If _InitException Is Nothing Then
                _InitException = ex
            End If
            Throw ex  'this throw shall not be reached in production, thus the loss of context does not matter
        End Try
    End Sub


    Private _LogonPersistor As LogonDataPersistor
    ''' <summary>
    ''' One MediaHandler per session; logon, key fetching, scan media and public key lookups all go
    ''' through it with ClientSettings.MediaPath.
    ''' </summary>
    Private _Mediahandler As MediaHandler = New MediaHandler
    'internal lets property be used by sync object
    Private _CapacityCache As New CapacityCache
#End Region
#Region "Server Logon"
    ''' <summary>
    ''' Reads the last logon response, so it throws before the first successful Logon.
    ''' </summary>
    Public ReadOnly Property NextEventStartsAtUTC As DateTime
        Get
            Return _LogonRX.NextEventStartsAtUTC
        End Get
    End Property

    ''' <summary>
    ''' Last terminal configuration from a server logon; it is not cleared when a later logon brings
    ''' none or falls back to local logon.
    ''' </summary>
    Private _OnlineLogonTerminalConfig As TerminalConfigRX
    Private _TerminalConfigSymbologyList As New List(Of SymbologySettingRX)
    Private _GotTerminalConfig As Boolean = False

    ''' <summary>
    ''' Callers pass these to Logon to guard the file the update touches; both are optional.
    ''' </summary>
    Public Delegate Sub LockIniForUpdate()
    Public Delegate Sub UnlockIniForUpdate()


    ''' <summary>
    ''' Network exceptions become a communication error and mark the attempt as a connection
    ''' failure, while any other exception is logged and rethrown at once. On a connection failure
    ''' with persisted logon data the session logs on locally from the saved response; otherwise the
    ''' stored error is thrown. Either way lastTrO then holds a login response that ParseLoginRX
    ''' applies before the optional update.
    ''' </summary>
    Public Sub Logon(ByVal doUpdate As Boolean, fileLockDelegate As LockIniForUpdate, fileUnlockDelegate As UnlockIniForUpdate, softLogon As Boolean) 'as much as possible is done here to enable to prepare this method to run asynchroneously
        Dim lastTrO As Transaction = Nothing
        Dim connectionFailure As Boolean = False
        Try
            PerformServerLogon(lastTrO, softLogon)
        Catch ex As System.Net.WebException
            ' WebException and SocketException are both replaced by the same EVACException code,
            ' so callers see one communication error regardless of which network layer failed.
            _InitException = New EVACException(EVACException.eErrorCode.CL_communication_error)
            If _ClientSettings.LogDelegate IsNot Nothing Then
                _ClientSettings.LogDelegate.Invoke(eTransType.login, "", ex, "Login error")
            End If
            connectionFailure = True
        Catch ex As System.Net.Sockets.SocketException
            _InitException = New EVACException(EVACException.eErrorCode.CL_communication_error)
            If _ClientSettings.LogDelegate IsNot Nothing Then
                _ClientSettings.LogDelegate.Invoke(eTransType.login, "", ex, "Login error")
            End If
            connectionFailure = True
        Catch ex As Exception
            ' Unlike init, a logon failure always overwrites _InitException, so it holds the
            ' latest logon error rather than the first one.
            _InitException = ex
            If _ClientSettings.LogDelegate IsNot Nothing Then
                _ClientSettings.LogDelegate.Invoke(eTransType.login, "", ex, "Login error")
            End If
            Throw ex
        End Try


        ' Both network handlers have just set _InitException, so without persisted logon data the
        ' communication error is what the caller receives.
        If connectionFailure Then
            If _ClientSettings.PersistLogonData Then
                PerformLocalLogon(lastTrO)
            Else
                If _InitException IsNot Nothing Then Throw _InitException
                Throw New ApplicationException("Server logon failed")
            End If
        End If

        ' lastTrO comes either from the server exchange or from the persisted data filled in by
        ' DoLocalLogon; its login, area-change, domain-area and public-key payloads are all read
        ' from that one transaction.
        ParseLoginRX(lastTrO.findFirstPayloadType(Of LoginRX)(), lastTrO.getAll(Of AreachangeRX)(), lastTrO.getAll(Of DomainAreaRX)(), lastTrO.getAll(Of GreenPassPublicKeyRX)())
        If doUpdate Then
            ' The unlock delegate runs in Finally because UpdateNow throws an EVACException after
            ' a successful update, and the locked file would otherwise stay locked.
            Try
                If fileLockDelegate IsNot Nothing Then fileLockDelegate.Invoke()
                UpdateNow() 'server logon is not only done at startup but per maninteraction 
            Finally
                If fileUnlockDelegate IsNot Nothing Then fileUnlockDelegate.Invoke()
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns the last configuration a server logon delivered; after a local logon it still holds
    ''' the earlier one, or Nothing if none was ever received.
    ''' </summary>
    Public ReadOnly Property OnlineLogonTerminalConfig As TerminalConfigRX
        Get
            Return _OnlineLogonTerminalConfig
        End Get
    End Property

    ''' <summary>
    ''' The list is replaced, not changed in place, when a new terminal config brings symbology
    ''' settings, so a reference obtained earlier keeps the old entries.
    ''' </summary>
    Public ReadOnly Property SymbologySettings As List(Of SymbologySettingRX)
        Get
            Return _TerminalConfigSymbologyList
        End Get
    End Property

    Public Sub DeleteStoredLogonData()
        ' Dereferences the persistor directly, so it needs PersistLogonData to have been set at
        ' init; DeletePersistedCredentials checks for this first.
        _LogonPersistor.DeleteLogonData()
    End Sub

    Public ReadOnly Property GotTerminalConfig As Boolean
        Get
            Return _GotTerminalConfig
        End Get
    End Property

    ''' <summary>
    ''' Repeats the logon while the terminal config asks for a different autologon user: the first
    ''' pass replaces the stored credentials and returns True, the next pass logs on with them and
    ''' gets False because the names now match. Each pass builds a new transaction from the same
    ''' request object and, when persisting, saves the response for later local logons. Only after
    ''' the loop are public keys and media updated, using the last response.
    ''' </summary>
    Private Sub PerformServerLogon(ByRef TrO As Transaction, softLogon As Boolean)
        Dim logontx As loginTX = AssembleLogonTX(softLogon)
        Dim tryAgain As Boolean = True
        Dim rx As LoginRX = New LoginRX
        While tryAgain
            TrO = New Transaction(eTransType.login, logontx)
            _clientCom.Communicate(TrO)
            rx = TrO.findFirstPayloadType(Of LoginRX)()

            If _ClientSettings.PersistLogonData Then
                _LogonPersistor.SaveLogonData(_ClientSettings.UserCredentials, rx, TrO.getAll(Of AreachangeRX)(), TrO.getAll(Of DomainAreaRX)())
            End If

            tryAgain = ApplyTerminalConfig_ReturnTrueIfRelogonNeeded(TrO)
            ' Any completed server exchange clears local-logon mode, even if the loop then runs
            ' again.
            LocallyLoggedOn = False
        End While
        If _ClientSettings.PersistLogonData Then
            FetchGreenPassPublicKeys()
            _Mediahandler.CheckForNewMedia(rx, TrO, _ClientSettings.MediaPath)
        End If
    End Sub

    ''' <summary>
    ''' Requests keys page by page, sending on each request the element ID that CurPubKeyElementID
    ''' returns for the stored keys. PersistGPPKs stores each received batch, so the next request
    ''' starts from the new value. The loop ends when the server returns no keys or when any
    ''' exception occurs, which is swallowed so logon can go on.
    ''' </summary>
    Private Sub FetchGreenPassPublicKeys()
        Dim keepFetching As Boolean = True
        While keepFetching
            Try
                Dim gppkTX As New GreenPassPublicKeyTX
                gppkTX.LastInternalGreenPassID = _Mediahandler.CurPubKeyElementID(_ClientSettings.MediaPath)
                gppkTX.KeyID = ""
                Dim TrO As New Transaction(eTransType.GreenPassPublicKey, gppkTX)
                _clientCom.Communicate(TrO)
                Dim gppkRXs As List(Of GreenPassPublicKeyRX) = TrO.getAll(Of GreenPassPublicKeyRX)()
                If gppkRXs Is Nothing OrElse gppkRXs.Count = 0 Then
                    keepFetching = False
                Else
                    PersistGPPKs(gppkRXs)
                End If
            Catch ex As Exception
                keepFetching = False
            End Try
        End While
    End Sub

    ''' <summary>
    ''' DoLocalLogon fills TrO from the data saved by earlier server logons for the current
    ''' credentials; the session is then marked as locally logged on and the user is told that
    ''' administration is unavailable.
    ''' </summary>
    Private Sub PerformLocalLogon(ByRef TrO As Transaction)
        If Not _ClientSettings.PersistLogonData Then
            Throw New EVACException(EVACException.eErrorCode.CL_communication_error_LocalLogin_unsuccesful)
        Else
            _LogonPersistor.DoLocalLogon(TrO, _ClientSettings.UserCredentials)
            LocallyLoggedOn = True
            NotifyClient("Logged on locally, administration functions disabled.")
        End If
    End Sub

    ''' <summary>
    ''' Builds the request from settings and stored media data. Flag fields use integers: the domain
    ''' check is sent as 1 or 0, RespondWithNewMedia is always -1, SoftLogon is -1 for a soft logon
    ''' and 0 otherwise, and RespondAuthToken is set to -1 only when UseAuthToken is on. Text fields
    ''' pass through serStr with the length limit given on each line.
    ''' </summary>
    Private Function AssembleLogonTX(softLogon As Boolean) As loginTX
        'set up TX-Object for login
        Dim logontx As New loginTX
        logontx.forceUserTerminalDomainCheck = If(_ClientSettings.ForceUserTerminalDomainCheck, 1, 0)
        logontx.RespondWithNewMedia = -1
        ' The default indexer of MediaHandler returns the media file data for this media path; its
        ' timestamp lets the server decide whether new media must be sent.
        Dim mF As MediaHandler.MediaFileData = _Mediahandler(_ClientSettings.MediaPath)
        logontx.MediaUpdateDateUTC = mF.MediaTimestampUTC
        ' Domain data is sent only when stored data exists and is not empty; otherwise the field
        ' keeps its default.
        If mF.DomainData IsNot Nothing AndAlso mF.DomainData.Length > 0 Then logontx.LastDomainData = mF.DomainData
        ' Negating If(softLogon, 1, 0) gives -1 for True and 0 for False.
        logontx.SoftLogon = -If(softLogon, 1, 0)
        If _ClientSettings.UseAuthToken Then
            logontx.RespondAuthToken = -1
        End If
        logontx.ClientOSType = _ClientSettings.ClientOSType
        logontx.ClientOSDetails = serStr(_ClientSettings.OSDetails, 250)
        logontx.DeviceInfo = serStr(_ClientSettings.DeviceInfo, 250)
        logontx.DeviceID = serStr(_ClientSettings.DeviceID, 250)
        logontx.EventUUID = serStr(_ClientSettings.EventUUID, 50)
        Return logontx
    End Function

    ''' <summary>
    ''' Acts only when the response carries a terminal config; otherwise settings stay as they are
    ''' and no relogon is requested. The config overwrites language, sync mode, visibility, commit
    ''' timeout, flags and scan mode, while interval, checker timeout and database path are taken
    ''' only when the server sends non-zero or non-empty values. It returns True only when autologon
    ''' applies and names a user different from the current one.
    ''' </summary>
    Private Function ApplyTerminalConfig_ReturnTrueIfRelogonNeeded(TrO As Transaction) As Boolean
        'set Terminal Config if existant
        If TrO.containsPayloadType(eTransType.terminalConfig) Then
            'set field values based on terminalconfig response...
            Dim terminalConfigResponse As TerminalConfigRX = TrO.findFirstPayloadType(Of TerminalConfigRX)()
            'decode autologon password
            Dim deserializedAutoLogonPass As String = deSerStr(terminalConfigResponse.AutoLogonPass)
            ' For encryption version 1 the password field is replaced in the response object
            ' itself with the Util.dP result, serialized with a 200-character limit, so later
            ' deSerStr calls on AutoLogonPass read the replaced value.
            If terminalConfigResponse.UsedEncryptionVersion = 1 AndAlso deserializedAutoLogonPass <> "" Then
                terminalConfigResponse.AutoLogonPass = serStr(Util.dP(deserializedAutoLogonPass), 200)
            End If
            ' Symbology settings are replaced only when that payload is present, so a config
            ' without it keeps the previous list.
            If TrO.containsPayloadType(eTransType.symbologySetting) Then 'prepa set list of symbologies
                _TerminalConfigSymbologyList = New List(Of SymbologySettingRX)(TrO.getAll(Of SymbologySettingRX)())
            End If
            _GotTerminalConfig = True
            _OnlineLogonTerminalConfig = terminalConfigResponse
            _ClientSettings.Language = terminalConfigResponse.Language
            _ClientSettings.SynchronizationMode = terminalConfigResponse.Syncmode
            _ClientSettings.EntryStatusVisibility = terminalConfigResponse.EntryStatsVisibility
            _ClientSettings.ScanCommitTimeout_s = terminalConfigResponse.ScanCommitTimeout_s
            _ClientSettings.TerminalConfigFlags = terminalConfigResponse.Flags

            ' Zero means not sent, so the current interval stays.
            If terminalConfigResponse.SyncInterval_s <> 0 Then
                _ClientSettings.SyncInterval_s = terminalConfigResponse.SyncInterval_s
            End If
            ' The server gives seconds and settings store milliseconds: a value of 15 becomes
            ' 15000.
            If terminalConfigResponse.ConnectionCheckerTimeout_s <> 0 Then
                _ClientSettings.ConnectionCheckTimeout_ms = terminalConfigResponse.ConnectionCheckerTimeout_s * 1000
            End If
            Dim dbPath As String = deSerStr(terminalConfigResponse.DatabasePath)
            If Not String.IsNullOrEmpty(dbPath) Then
                _ClientSettings.LocalDBPath = dbPath
            End If
            _ClientSettings.ScanMode = terminalConfigResponse.ScanMode

            ' Four conditions must hold: the client kind supports autologon, the config enables
            ' it, the autologon user is non-empty, and it differs from the current user name.
            ' UserCredentials must exist here, since its user name is compared.
            If ClientShouldSupportsAutologon(_ClientSettings.ClientKind) AndAlso terminalConfigResponse.AutoLogin <> 0 AndAlso
                    Not String.IsNullOrEmpty(deSerStr(terminalConfigResponse.AutoLogonUser)) AndAlso
                    _ClientSettings.UserCredentials.Username <> deSerStr(terminalConfigResponse.AutoLogonUser) Then
                _ClientSettings.UserCredentials.UpdateUserAndPass(deSerStr(terminalConfigResponse.AutoLogonUser), deSerStr(terminalConfigResponse.AutoLogonPass))
                Return True
            End If

        End If
        Return False
    End Function

    ''' <summary>
    ''' Applies a login response, from the server or from persisted data, to the session state.
    ''' </summary>
    Private Sub ParseLoginRX(loginResponse As LoginRX, areaChangeRXs As List(Of AreachangeRX), areas As List(Of DomainAreaRX), pks As List(Of GreenPassPublicKeyRX))
        Dim diff As TimeSpan = Date.UtcNow - loginResponse.serverTimeUTC
        Dim diffSeconds As Double = Math.Abs(diff.TotalSeconds)
        ' The device clock is corrected only after a server logon and only when it is off by more
        ' than 5 seconds either way: a server time of 12:00:00 against a device time of 12:00:07
        ' gives 7 seconds and triggers the correction. A local logon is excluded because its
        ' response time comes from saved data.
        If Not _LocallyLoggedOn AndAlso diffSeconds > 5 Then
            Select Case _ClientSettings.ClientOSType
                ' The clock is set only for the WindowsMobile and WindowsCE OS types; all other OS
                ' types keep their own time.
                Case eClientOSType.WindowsMobile, eClientOSType.WindowsCE
                    Util.setTime(loginResponse.serverTimeUTC)
                Case Else
                    ' Do not set the time if the task runs on another platform
            End Select
        End If

        ' Must come before the rights check below, which reads the user rights from _LogonRX.
        _LogonRX = loginResponse
        ' Names are added or overwritten by area ID, and the dictionary is never cleared, so areas
        ' from earlier logons stay available.
        For Each dar As DomainAreaRX In areas
            _AreaDict(dar.AreaID) = dar.AreaDisplayName
        Next
        _AreaChanges = areaChangeRXs
        If AreasSwitchablePerRight = False Then
            _AreasCurrentlyReverted = False 'in nonswitchable case, reversion is no longer needed
        End If
        reSetAreachanges() 'depends from area info above

        ' Shares the domain ID with the capacity check settings that ClientSettings and the
        ' connections also hold.
        _CapacityCheckSettings.CurrentDomainID = loginResponse.domainID
        Try
            ' An empty parent URL keeps the previous fallback; an invalid one throws inside the
            ' Try and is ignored, also keeping the previous value.
            Dim parentNodeURL As String = deSerStr(loginResponse.ParentNodeURL)
            If Not String.IsNullOrEmpty(parentNodeURL) Then
                _ClientSettings.FallbackURI = New Uri(parentNodeURL)
            End If

        Catch ex As Exception
            'ignore, do nothing, fallback is not too important
        End Try

    End Sub
#End Region

    ''' <summary>
    ''' TryEnter does not wait: if another thread is already relogging on, this call returns at once
    ''' without a second logon. The thread that gets the lock relogs on without an update, pushes
    ''' the commit timeout and entry-stats setting of the last terminal config into the local store,
    ''' and then notifies the application. The lock is released in Finally so a failed logon does
    ''' not block later relogons.
    ''' </summary>
    Private Sub InternalRelogon(TrO As Transaction)
        Dim isOnlyThread As Boolean = System.Threading.Monitor.TryEnter(_RelogonLock)
        If isOnlyThread Then
            Try
                'do relogon and put in new userCredentials
                Logon(False, Nothing, Nothing, False) 'this will overwrite all setting read from server-side terminalconfig 
                If _LocalStore IsNot Nothing Then
                    ' Only positive timeouts are pushed; zero or negative keep the store's current
                    ' value.
                    If _OnlineLogonTerminalConfig.ScanCommitTimeout_s > 0 Then
                        _LocalStore.ScanCommitTimeout_s = _OnlineLogonTerminalConfig.ScanCommitTimeout_s
                    End If
                    ' The cache is switched on only when it was off and the config asks for
                    ' entry-stats visibility; it is then cleared so no stale counts from before
                    ' the relogon remain.
                    If Not _LocalStore.EnableEntryStatsCache AndAlso
                            Not _OnlineLogonTerminalConfig.EntryStatsVisibility = eEntryStatsVisibility.none Then
                        _LocalStore.EnableEntryStatsCache = True
                        _LocalStore.ClearEntryStatsCacheAfterRelogon()
                    End If
                End If
                If _relogonNotificationDelegate IsNot Nothing Then _relogonNotificationDelegate.Invoke()
                If _ClientSettings.StandardMessageDelegate IsNot Nothing Then
                    _ClientSettings.StandardMessageDelegate.Invoke(New ServerMessage With {.SeverityText = "Info", .Type = eMessageType.Relogon, .Text = trlt("RelogonDemanded")}) 'marker to limit log if first repeated access fails
                End If
            Finally
                System.Threading.Monitor.Exit(_RelogonLock)
            End Try
        End If
    End Sub

#Region "Public Server-Interfaces "
    ''' <summary>
    ''' ParseLoginRX replaces the whole object, so a reader gets either the previous response or the
    ''' new one.
    ''' </summary>
    Private _LogonRX As LoginRX 'holds a full-synchronous thread-proof variant of the last logon
    ReadOnly Property LogonResult() As LoginRX
        Get
            Return _LogonRX
        End Get
    End Property
    ''' <summary>
    ''' An empty or Nothing update URL gives an empty string, because the VB = comparison treats
    ''' Nothing as "". A URL starting with "http" in any letter case is returned as is. Otherwise it
    ''' is treated as a path relative to the server URI: a trailing "service.asmx" is cut off,
    ''' exactly one "/" joins the two parts, so a server URI ending in ".../app/Service.asmx" with
    ''' the path "/upd/x" gives ".../app/upd/x".
    ''' </summary>
    ReadOnly Property NewerVersionAvailableLink As String
        Get
            If _LogonRX.ClientUpdateURL = "" Then
                Return ""
            Else
                If _LogonRX.ClientUpdateURL.ToLower.StartsWith("http") Then
                    Return _LogonRX.ClientUpdateURL
                Else
                    'create link to newer version based on actual uri and given extension
                    Dim tempURI As String = _ClientSettings.ServerUri.ToString
                    If tempURI.ToLower.EndsWith("service.asmx") Then tempURI = tempURI.Substring(0, tempURI.Length - "service.asmx".Length)
                    If Not tempURI.EndsWith("/") Then tempURI += "/"
                    Dim tempPath As String = _LogonRX.ClientUpdateURL
                    If tempPath.StartsWith("/") Then tempPath = tempPath.Remove(0, 1)
                    Return tempURI + tempPath
                End If
            End If
        End Get
    End Property

    ' <summary>
    ' Change the Password on the server. Set new Password if SYNC
    ' </summary>
    ' <param name="newPassword">The cleartext new Password</param>
    ' <remarks>The Exeptions will be passed through</remarks>
    Public Sub ChangePassword(ByVal newPassword As String)

        'serialize new password for transmission
        Dim serializedPW As String = Util.eP(newPassword)
        Dim changeTX As New changePasswordTX
        changeTX.newPW_122 = serStr(serializedPW, 200)
        Dim changeTrO As New Transaction(eTransType.changePassword, changeTX)
        _clientCom.Communicate(changeTrO)
        If _ClientSettings.UserCredentials.CredentialType = ClientSession.UserCredential.eCredentialType.UserAndPassword Then
            _ClientSettings.UserCredentials.UpdatePassword(newPassword)
        End If
    End Sub
#End Region

#Region "GUI communication"

#Region "Version update notification"
    ''' <summary>
    ''' Triggers the LD-Version Update Process preparing all resources needed. Must be called Synchronised by Admin only
    ''' </summary>
    Public Sub UpdateNow()
        ' In debug mode no update is searched, and no exception is thrown.
        If _DebugMode Then
            NotifyClient("Debug mode, skipping update...")
            Exit Sub
        End If
        NotifyClient(trlt("SearchForClientUpdates") + ".")
        ' All failures during the update are reported to the user and swallowed. Only a successful
        ' update throws CL_Application_Terminating_For_Update afterwards, so callers must treat
        ' that exception as the signal to exit.
        Dim updateDone As Boolean
        Try
            Dim upt As ClientUpdater = New ClientUpdater(_clientCom, _ClientSettings.Language, _ClientSettings.MainExecutableName, _ClientSettings.WorkingPath, _ClientSettings.UpdaterPath, _ClientSettings.UpdaterFileName)
            updateDone = upt.DoUpdate               'triggers the update of the presentation layer
            If Not updateDone Then
                NotifyClient(trlt("NoUpdateDone") + ".")
            End If
        Catch ex As EVACException
            NotifyClient(trlt(ex.errorCode))
        Catch ex As Exception
            NotifyClient(trlt("Update failed") + ":" + ex.Message)
        End Try

        If updateDone Then
            Throw New EVACException(EVACException.eErrorCode.CL_Application_Terminating_For_Update)
        End If
    End Sub

    ''' <summary>
    ''' Exceptions from the message delegate are swallowed so that a failing display cannot
    ''' interrupt logon or update.
    ''' </summary>
    Private Sub NotifyClient(ByVal text As String)
        Try
            If _ClientSettings.StandardMessageDelegate IsNot Nothing Then
                _ClientSettings.StandardMessageDelegate.Invoke(New ServerMessage With {.Type = eMessageType.Other, .SeverityText = "Info", .Text = text})
            End If
        Catch ex As Exception
        End Try
    End Sub

    Dim _relogonNotificationDelegate As RelogonNotificationDelegate
    ''' <summary>
    ''' Only one delegate is kept; a new registration replaces the previous one, and InternalRelogon
    ''' invokes it after each successful relogon.
    ''' </summary>
    Public Sub RegisterRelogonNotificationDelegate(relogonnotificationDelegate As RelogonNotificationDelegate)
        _relogonNotificationDelegate = relogonnotificationDelegate
    End Sub
    Private _updateNotificationDelegate As Action
    Public Sub RegisterUpdateNotificationDelegate(updateNotificationDelegate As Action)
        _updateNotificationDelegate = updateNotificationDelegate
    End Sub

    ''' <summary>
    ''' Wired into ClientSettings as InternalUpdateDelegate on every init, and forwards to the
    ''' application's delegate only when one was registered.
    ''' </summary>
    Private Sub InternalUpdateNotification()
        If _updateNotificationDelegate IsNot Nothing Then _updateNotificationDelegate.Invoke()
    End Sub
    ''' <summary>
    ''' The store is told to prepare first, then syncer and connection decider stop, then the store
    ''' shuts down and is released. StopSync gets only the progress callback, so the finished
    ''' callback runs once at the very end.
    ''' </summary>
    Public Sub [Shutdown](Optional shutDownInProgressCallback As ShutDownInProgressCallback = Nothing, Optional shutDownFinishedCallback As ShutDownFinishedCallback = Nothing)
        If _LocalStore IsNot Nothing Then _LocalStore.PrepareShutdown()
        StopSync(shutDownInProgressCallback)
        If _LocalStore IsNot Nothing Then
            _LocalStore.ShutdownAndWait(shutDownInProgressCallback)
            _LocalStore = Nothing
        End If
        If shutDownFinishedCallback IsNot Nothing Then shutDownFinishedCallback.Invoke()
    End Sub
    ''' <summary>
    ''' This is used to shut down the database and availability check threads and wait until INI-writing operations has stopped.
    ''' Each ClientSession MUST be closed down this way to avoid system stability issues
    ''' </summary>
    ''' <param name="shutDownInProgressCallback"></param>
    ''' <param name="shutDownFinishedCallback"></param>
    ''' <remarks></remarks>
    Public Sub StopSync(Optional shutDownInProgressCallback As ShutDownInProgressCallback = Nothing, Optional shutDownFinishedCallback As ShutDownFinishedCallback = Nothing)
        ' Every step checks for Nothing, so calling it twice is harmless. Afterwards members such
        ' as SynchronizeNow, SetSyncFrontend and ConnectionState that use the syncer or decider
        ' throw until InitSynchronization runs again.
        If _syncer IsNot Nothing Then
            _syncer.Shutdown(shutDownInProgressCallback)
        End If
        _syncer = Nothing
        If _ConnectionDecider IsNot Nothing Then
            _ConnectionDecider.ShutDown(shutDownInProgressCallback)
        End If
        _ConnectionDecider = Nothing
        If shutDownFinishedCallback IsNot Nothing Then shutDownFinishedCallback.Invoke()
    End Sub
#End Region
#End Region
    ''' <summary>
    ''' Without a local store no key can match, so ExtractDecryptionFlags then always reports False.
    ''' </summary>
    Public Function CheckTwoFactorKeyIdentifier(tfkIdentifier As Integer) As Boolean
        If _LocalStore Is Nothing Then Return False
        Return _LocalStore.TwoFactorKeyMatch(tfkIdentifier)
    End Function

#Region "Scan Handling Sub Classes"
    Public Delegate Sub ExceptionHandlerDelegate(ex As Exception)
    Public Delegate Sub RelogonNotificationDelegate()
    Public Delegate Sub ShutDownFinishedCallback()
    Public Delegate Sub ShutDownInProgressCallback()
    Public Delegate Sub messageDelegate(message As ServerMessage)

#Region "Barcode transaction handling"
    ''' <summary>
    ''' Collects all stateholding elements during general scantransation processing
    ''' </summary>
    ''' <remarks></remarks>
    Class TicketInfos
        ''' <summary>
        ''' Lets a caller receive the ticket list together with the nonce generated for the request.
        ''' </summary>
        Public Property TicketInfoList As List(Of TicketInfoTicketRX)
        Public Property encNonce As Integer
    End Class
    Public Function GetTicketInfo(bc As String) As List(Of TransDef.TicketInfoTicketRX)
        Return GetTicketInfo(bc, 0)
    End Function
    ''' <summary>
    ''' The initializer assigns TicketInfoList first, and that call fills encNonce through the ByRef
    ''' argument, so the nonce is set by the time .encNonce is read.
    ''' </summary>
    Public Function GetTicketInfoAndNonce(bc As String, sourceAreaID As Integer, targetAreaID As Integer) As TicketInfos
        Dim encNonce As Integer
        Return New TicketInfos With {
            .TicketInfoList = GetTicketInfo(bc, encNonce, sourceAreaID, targetAreaID),
            .encNonce = encNonce
        }
    End Function
    ''' <summary>
    ''' Decides once whether to use the local database, then builds the ticket-info request in the
    ''' reused scan and info objects, so each call overwrites the previous request's fields. Online
    ''' it sends the request; locally it reads ticket data with the new nonce and lets the store
    ''' write its answer into the same transaction object. The result is always a non-null list,
    ''' empty when the response reports no results.
    ''' </summary>
    Public Function GetTicketInfo(bc As String, ByRef outEncNonce As Integer, sourceAreaID As Integer, targetAreaID As Integer) As List(Of TicketInfoTicketRX)
        Dim useLocalDB As Boolean = UseLocalDBForScanning
        ' Blocks synchronization before the local read; the matching PriorityDBActionFinished runs
        ' in the Finally below.
        If _LocalStore IsNot Nothing AndAlso useLocalDB Then
            _LocalStore.PrepareForPriorityDBAction() 'block sync
        End If
        ' A fresh random 32-bit nonce per request; BitConverter.ToInt32 on 4 random bytes can give
        ' any Int32, negative values included.
        outEncNonce = BitConverter.ToInt32(Crypt2018.GetRandomBytes(4), 0)
        _scanTX.ScanAction = eScanAction.NotSet
        _scanTX.Barcode_142 = serStr(bc, 100)
        _scanTX.sourceAreaID = sourceAreaID
        _scanTX.targetAreaID = targetAreaID
        _scanTX.EncNonce = outEncNonce
        _InfoTX.scanTX = _scanTX
        _InfoTrO.changePayLoad(eTransType.ticketInfo, _InfoTX)
        If Not useLocalDB Then
            _clientCom.Communicate(_InfoTrO)
        Else 'do local ticketinfo
            _LocalStore.StartScanTransaction()
            Try
                Dim localTIs As List(Of LocalTicketInfo) = _LocalStore.GetTicketData(outEncNonce, bc, CurrentAreaChangeID)
                ' With no local match the request goes online only when ScanOnlineOnUnknownBarcode
                ' allows it; Exit Try then skips the local answer while the Finally still releases
                ' the database.
                If localTIs Is Nothing OrElse localTIs.Count = 0 Then
                    If ScanOnlineOnUnknownBarcode Then
                        _clientCom.Communicate(_InfoTrO)
                        Exit Try
                    End If
                End If
                _LocalStore.DoLocalTicketInfo(_InfoTrO, AreaChangeDict(CurrentAreaChangeID), GetAllACIDs(), 0, True, "", localTIs, False, _AreaDict, False, False)
            Finally
                _LocalStore.PriorityDBActionFinished(True)
            End Try
        End If
        Dim ticketInfoList As List(Of TicketInfoTicketRX)
        ' Reads the first TicketInfoRX, so the transaction must contain one after either path.
        If _InfoTrO.findFirstPayloadType(Of TicketInfoRX)().ResultCount = 0 Then
            ticketInfoList = New List(Of TicketInfoTicketRX)
        Else
            ticketInfoList = _InfoTrO.getAll(Of TicketInfoTicketRX)()
        End If
        Return ticketInfoList

    End Function
    ''' <summary>
    ''' Builds one request with the current user and terminal in the header and one element payload
    ''' per permission, then sends it to the server or commits it in the local store under the same
    ''' rule as turnstile commits. The returned result is always OK, with the number of committed
    ''' persons from the response in its text.
    ''' </summary>
    Public Function CommitSharedMediumScan(elements As List(Of SharedMediumPermission), areaChangeID As Integer, targetAreaID As Integer) As ScanResult
        Dim sfmTrO As New Transaction(eTransType.sharedMediumScan, New SharedMediumCommitTX)
        sfmTrO.Header.userName = _ClientSettings.UserCredentials.Username
        sfmTrO.Header.terminalNr = _ClientSettings.UserCredentials.TerminalNo
        For Each sme As SharedMediumPermission In elements
            sfmTrO.addPayLoad(eTransType.sharedMediumScanElement, sharedElementToTX(sme))
        Next
        ' The field behind _LastScanWasRedirectedToServer starts as True, so before any scan has
        ' changed it commits go to the server even in local-database mode.
        If Not UseLocalDBForScanning OrElse _LastScanWasRedirectedToServer Then
            _clientCom.Communicate(sfmTrO)
        Else
            Try
                ' PrepareForPriorityDBAction sits inside the Try, so the Finally releases the
                ' database even if preparing or committing throws.
                _LocalStore.PrepareForPriorityDBAction()
                _LocalStore.StartScanTransaction()
                _LocalStore.CommitSharedMediumScan(sfmTrO, AreaChangeDict(areaChangeID), GetAllACIDs(), True, "")
            Finally
                _LocalStore.PriorityDBActionFinished(True)
            End Try
        End If
        Dim sfmRX As SharedMediumCommitRX = sfmTrO.findFirstPayloadType(Of SharedMediumCommitRX)()
        Dim result As New ScanResult(Me)
        result.AreaChangeID = areaChangeID
        result.TargetAreaID = targetAreaID
        result.Result = eScanResult.OK
        result.ScanText = sfmRX.CommitedPersons & " " & trlt("nPerson(s)Commited")
        Return result
    End Function

    Public Function CommitSharedMediumScan(elements As List(Of SharedMediumPermission)) As ScanResult
        Return CommitSharedMediumScan(elements, Me.CurrentAreaChangeID)
    End Function

    ''' <summary>
    ''' Turns one shared-medium element of a response into a permission with its own ScanResult;
    ''' Refresh is called with mustBeFinished False and the interval text built from the element's
    ''' scan data.
    ''' </summary>
    Private Function rx2SharedElement(barcode As String, sourceAreaID As Integer, targetAreaID As Integer, RX As SharedMediumElementRX, wasLocalScan As Boolean, encNonce As Integer, areaChangeID As Integer) As SharedMediumPermission
        Dim sme As New SharedMediumPermission
        sme.DomainID = RX.DomainID
        sme.LastScanDateUTC = RX.LastScanDateUTC
        sme.Barcode = barcode
        sme.SourceAreaID = sourceAreaID
        sme.TargetAreaID = targetAreaID
        sme.ScanResult = New ScanResult(Me)
        sme.ScanResult.Refresh(False, RX.GetScanRX(), getIntervalScanText(RX.GetScanRX()), _ClientSettings.MediaPath, wasLocalScan, encNonce, _Mediahandler, areaChangeID, targetAreaID)
        sme.TicketID = RX.ServerTicketID
        sme.TicketType = deSerStr(RX.Tickettype)
        sme.UserID = RX.UserID
        sme.TerminalID = RX.TerminalID
        sme.EncNonce = encNonce
        Return sme
    End Function
    ''' <summary>
    ''' Needs a ScanResult whose OriginalScanRX was set by Refresh or DeepCopy. Because the
    ''' element's own fields are written after TakeValuesFromRX, they win over the same fields from
    ''' the scan response.
    ''' </summary>
    Private Function sharedElementToRX(sElem As SharedMediumPermission) As SharedMediumElementRX
        Dim rx As New SharedMediumElementRX
        'first take all values from ScanRX (overwrites some of below setting in rare cases, but that should not be relevant in production)
        rx.TakeValuesFromRX(sElem.ScanResult.OriginalScanRX)
        rx.DomainID = sElem.DomainID
        rx.LastScanDateUTC = sElem.LastScanDateUTC
        rx.TerminalID = sElem.TerminalID
        rx.ServerTicketID = sElem.TicketID
        rx.UserID = sElem.UserID
        rx.Barcode_142 = serStr(sElem.Barcode, 100)
        rx.sourceAreaID = sElem.SourceAreaID
        rx.targetAreaID = sElem.TargetAreaID
        Return rx
    End Function
    Private Function sharedElementToTX(sElem As SharedMediumPermission) As SharedMediumElementTX
        Dim tx As New SharedMediumElementTX
        tx.SharedMediumElementRX = sharedElementToRX(sElem)
        Return tx
    End Function

    ''' <summary>
    ''' Uses the key from the last logon response, so it needs a completed Logon.
    ''' </summary>
    Public Function CheckPhoneNumberSignature(personalDataBC As PersonalData) As Boolean Implements IPublicKeyProvider.CheckPhoneNumberSignature
        Return PersonalizationHelper.CheckPhoneNumberSignature(personalDataBC, _LogonRX.PersonalizationBarcodeEncryptionKey)
    End Function


    ''' <summary>
    ''' Commits without health-pass data: status unset and no data objects.
    ''' </summary>
    Public Sub CommitTurnstileScan(scan As ScanResult, personalDataBC As String, personalizationResult As ePersonalizationStatus)
        CommitTurnstileScan(scan, personalDataBC, personalizationResult, eGreenPassStatus.unset, Nothing)
    End Sub
    ''' <summary>
    ''' Non-zero statuses get the on-site flag added before sending. Health-pass data is serialized
    ''' only when a non-zero health-pass status is given, and two data objects are joined with "|":
    ''' data1 serializing to "A" and data2 to "B" gives "A|B", only data2 gives "B". Personal data
    ''' is encrypted with the logon key before either path. BlockNodeSwitch is reset in Finally
    ''' whatever the outcome.
    ''' </summary>
    Public Sub CommitTurnstileScan(scan As ScanResult, personalDataBC As String, personalizationResult As ePersonalizationStatus, greenPassResult As eGreenPassStatus, greenPassData1 As GreenPassData, greenPassData2 As GreenPassData)
        Try
            Dim greenPassDataRaw As String = ""
            ' Example: a non-zero status S is sent as S Or OnSitePersonalized, while 0 stays 0 so
            ' "no result" is not marked as on-site.
            If personalizationResult <> 0 Then personalizationResult = personalizationResult Or ePersonalizationStatus.OnSitePersonalized
            If greenPassResult <> 0 Then
                greenPassResult = greenPassResult Or eGreenPassStatus.OnSiteGreenPassed
                If greenPassData1 IsNot Nothing Then
                    greenPassDataRaw = greenPassData1.SerializeToString(Me)

                End If
                If greenPassData2 IsNot Nothing Then
                    If Not String.IsNullOrEmpty(greenPassDataRaw) Then
                        greenPassDataRaw += "|"
                    End If

                    greenPassDataRaw += greenPassData2.SerializeToString(Me)
                End If
            End If


            If Not String.IsNullOrEmpty(personalDataBC) Then
                personalDataBC = PersonalizationHelper.EncryptPersonalizationBC(personalDataBC, _LogonRX.PersonalizationBarcodeEncryptionKey, _LogonRX.PersonalizationBarcodeEncryptionKeyID)
            End If

            ' Same routing rule as shared-medium commits: the server is used unless local scanning
            ' is active and the last scan was not redirected to the server.
            If Not UseLocalDBForScanning OrElse _LastScanWasRedirectedToServer Then
                _CommitTurnstileScanTX.ScanID = scan.ServerScanID
                _CommitTurnstileScanTX.PersonalizationBC = personalDataBC
                _CommitTurnstileScanTX.PersonalizationResult = personalizationResult
                _CommitTurnstileScanTX.GreenPassResult = greenPassResult
                _CommitTurnstileScanTX.GreenPassData = greenPassDataRaw
                _CommitTurnstileScanTrO.changePayLoad(eTransType.commitScan, _CommitTurnstileScanTX)
                _clientCom.Communicate(_CommitTurnstileScanTrO)
            Else
                _LocalStore.PrepareForPriorityDBAction() 'block sync
                _LocalStore.StartScanTransaction()
                Try
                    ' The local commit identifies the ticket by server ticket ID and this
                    ' session's stored terminal number.
                    _LocalStore.CommitLocalScan(New LocalTicketInfo.TicketTerminal With {.ServerTicketID = scan.ServerTicketID, .TerminalNo = Me.StoredTerminalNo}, "", personalDataBC, personalizationResult, greenPassResult, greenPassDataRaw)
                    ' The database is released with True after success and with False after any
                    ' failure, before the exception is rethrown.
                    _LocalStore.PriorityDBActionFinished(True)
                Catch ex As EVACException
                    _LocalStore.PriorityDBActionFinished(False)
                    Throw
                Catch ex As Exception
                    _LocalStore.PriorityDBActionFinished(False)
                    Throw
                End Try
            End If
        Finally
            _ClientSettings.BlockNodeSwitch = False
        End Try
    End Sub

    Public Sub CommitTurnstileScan(scan As ScanResult, personalDataBC As String, personalizationResult As ePersonalizationStatus, greenPassResult As eGreenPassStatus, greenPassData As GreenPassData)
        CommitTurnstileScan(scan, personalDataBC, personalizationResult, greenPassResult, greenPassData, Nothing)
    End Sub

    ''' <summary>
    ''' Cancels online or in the local store under the same routing rule as commits. After either
    ''' path, a usable local store with an enabled entry-stats cache also drops the last scan from
    ''' that cache. BlockNodeSwitch is reset in Finally.
    ''' </summary>
    Public Sub CancelTurnstileScan(scan As ScanResult, reason As eCancelScanReason)
        Try
            If Not UseLocalDBForScanning OrElse _LastScanWasRedirectedToServer Then
                _CancelTurnstileScanTX.ScanID = scan.ServerScanID
                _CancelTurnstileScanTX.CancelScanReason = reason
                _CancelTurnstileScanTrO.changePayLoad(eTransType.cancelScan, _CancelTurnstileScanTX)
                _clientCom.Communicate(_CancelTurnstileScanTrO)
            Else
                _LocalStore.PrepareForPriorityDBAction() 'block sync
                _LocalStore.StartScanTransaction()
                Try
                    _LocalStore.CancelLocalScan(New LocalTicketInfo.TicketTerminal With {.ServerTicketID = scan.ServerTicketID, .TerminalNo = Me.StoredTerminalNo}, reason, "")
                    _LocalStore.PriorityDBActionFinished(True)
                Catch ex As Exception
                    _LocalStore.PriorityDBActionFinished(False)
                    Throw 'transaction failed, thus the for display purposes written data has to be deleted also there and thus has be approached again here...
                End Try
            End If
            If CanUseLocalDBForScanning AndAlso _LocalStore.EnableEntryStatsCache Then
                _LocalStore.CancelLastScanInEntryCache()
            End If
        Finally
            _ClientSettings.BlockNodeSwitch = False
        End Try
    End Sub

    ''' <summary>
    ''' Local scanning needs an attached store and a sync mode other than disabled or none, so only
    ''' manual and auto qualify.
    ''' </summary>
    Private ReadOnly Property CanUseLocalDBForScanning As Boolean
        Get
            If _LocalStore Is Nothing OrElse _ClientSettings.SynchronizationMode = eSyncMode.disabled OrElse _ClientSettings.SynchronizationMode = eSyncMode.none Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' With a usable store, auto mode with a non-zero scan mode always scans locally; without a
    ''' connection decider the scan goes online; otherwise it goes local only when the decider says
    ''' the connection is not good enough for online scanning. Example: manual mode with a good
    ''' connection scans online, the same with a broken connection scans locally.
    ''' </summary>
    Private ReadOnly Property UseLocalDBForScanning As Boolean
        Get
            If Not CanUseLocalDBForScanning Then
                Return False
            ElseIf _ClientSettings.SynchronizationMode = eSyncMode.auto AndAlso _ClientSettings.ScanMode <> 0 Then
                Return True
            ElseIf _ConnectionDecider Is Nothing Then
                Return False
            Else
                Return Not _ConnectionDecider.ConnectionIsOKFor_ScanningOnline
            End If
        End Get
    End Property

    ''' <summary>
    ''' Sync mode none always allows going online; otherwise the scan mode must not be LocalDBOnly
    ''' and the connection must be good enough. The connection decider must exist when the second
    ''' test is reached.
    ''' </summary>
    Private ReadOnly Property ScanOnlineOnUnknownBarcode As Boolean
        Get
            If _ClientSettings.SynchronizationMode = eSyncMode.none Then
                Return True
            ElseIf _ClientSettings.ScanMode <> eScanMode.LocalDBOnly AndAlso _ConnectionDecider.ConnectionIsOKFor_ScanningOnline Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' AreaChangeDict builds a new dictionary on each access, so it is built twice here, once for
    ''' the size and once for the values. With three area changes the array has three IDs in
    ''' dictionary order; with none, Dim acIDs(-1) gives an empty array.
    ''' </summary>
    Private Function GetAllACIDs() As Integer()
        Dim acIDs(AreaChangeDict.Count - 1) As Integer
        Dim i As Integer = 0
        For Each ac As AreaChange In AreaChangeDict.Values
            acIDs(i) = ac.AreachangeID
            i += 1
        Next
        Return acIDs
    End Function

    Public Function CheckID(barcode As String, sourceAreaID As Integer, targetAreaID As Integer, areaChangeID As Integer) As ScanResult
        Return CheckID(barcode, sourceAreaID, targetAreaID, areaChangeID, False, False, "", False)
    End Function

    Public Function CheckID(barcode As String, sourceAreaID As Integer, targetAreaID As Integer, areaChangeID As Integer, msgDelegate As messageDelegate) As ScanResult
        Return CheckID(barcode, sourceAreaID, targetAreaID, areaChangeID, False, False, "", False)
    End Function

    ''' <summary>
    ''' These request objects are created once and their payloads replaced on each call, so one scan
    ''' request, commit or cancel of each kind is in flight at a time.
    ''' </summary>
    Private _InfoTrO As Transaction = New Transaction 'we need just a general Tentative-Return-TrasactionObject
    Private _InfoTX As New TransDef.TicketInfoTX

    Private _CommitTurnstileScanTrO As Transaction = New Transaction 'were going to have only one barcode to commit at one time, thus we could keep the References to Transaction Outcoming fallow and resend them
    Private _CommitTurnstileScanTX As New TransDef.CommitScanTX

    Private _CancelTurnstileScanTrO As Transaction = New Transaction 'were going to have only one barcode to commit at one time, thus we could keep the References to Transaction Outcoming fallow and resend them
    Private _CancelTurnstileScanTX As New TransDef.CancelScanTX

    Private _scanTrO As Transaction = New Transaction 'we need just a general Tentative-Return-TrasactionObject
    Private _scanTX As New TransDef.ScanTX
    Private _scanResult As ScanResult = New ScanResult(Me)
    Private ReadOnly _scanLock As Object = New Object
    ''' <summary>
    ''' Starts True, so commits and cancels go to the server until a scan sets otherwise.
    ''' </summary>
    Private _LastScanWasRedirectedToServer As Boolean = True
    Private _ClientSupportsScanFinish As Boolean
    ''' <summary>
    ''' FinishScan writes tick stamps into this object without a null check, so it must be assigned
    ''' before FinishScan is called.
    ''' </summary>
    Public LastScanBench As ScanBenchmark

    ''' <summary>
    ''' Holds the data of an online scan that FinishScan writes back into the local store;
    ''' FinishScan clears it in every case.
    ''' </summary>
    Private _ToWriteBack As WriteBackOnlineScanData
    Private Class WriteBackOnlineScanData
        Public encNonce As Integer
        Public barcode As String
        Public areaChangeID As Integer
        Public scanResponse As ScanRX
    End Class

    Public Class ClientEnrichedSharedMediumPermission
        Implements IComparable(Of ClientEnrichedSharedMediumPermission)
        Public CleartextCustomerName As String
        Public OrigSMP As SharedMediumPermission

        ''' <summary>
        ''' Sorts by scan result in descending numeric order, then by ticket type, then by customer
        ''' name, so an element with a higher result value comes before one with a lower value
        ''' regardless of names.
        ''' </summary>
        Public Function CompareTo(other As ClientEnrichedSharedMediumPermission) As Integer Implements IComparable(Of ClientEnrichedSharedMediumPermission).CompareTo
            If OrigSMP.ScanResult.Result > other.OrigSMP.ScanResult.Result Then
                Return -1
            ElseIf OrigSMP.ScanResult.Result < other.OrigSMP.ScanResult.Result Then
                Return 1
            ElseIf OrigSMP.TicketType.CompareTo(other.OrigSMP.TicketType) <> 0 Then
                Return OrigSMP.TicketType.CompareTo(other.OrigSMP.TicketType)
            Else
                Return CleartextCustomerName.CompareTo(other.CleartextCustomerName)
            End If
        End Function
    End Class

    Public Class SharedMediumPermission
        Implements IComparable(Of SharedMediumPermission)
        Friend Barcode As String
        Friend SourceAreaID As Integer
        Friend TargetAreaID As Integer
        Private _TicketID As Integer
        Private _Tickettype As String
        Private _ScanResult As ScanResult
        Public EncNonce As Integer
        Friend UserID As Integer
        Friend TerminalID As Integer
        Friend DomainID As Integer
        Friend LastScanDate As DateTime
        Private _LastScanDate_UTC As DateTime

        Public Property ScanResult As ScanResult
            Get
                Return _ScanResult
            End Get
            Friend Set(value As ScanResult)
                _ScanResult = value
            End Set
        End Property
        Public Property TicketType As String
            Get
                Return _Tickettype
            End Get
            Friend Set(value As String)
                _Tickettype = value
            End Set
        End Property
        Public Property TicketID As Integer
            Get
                Return _TicketID
            End Get
            Friend Set(value As Integer)
                _TicketID = value
            End Set
        End Property
        ''' <summary>
        ''' When only the local date was ever set (UTC ticks 0, local ticks positive), the getter
        ''' derives UTC from it; otherwise it returns the stored UTC value.
        ''' </summary>
        Friend Property LastScanDateUTC As DateTime
            Get
                If _LastScanDate_UTC.Ticks = 0 AndAlso LastScanDate.Ticks > 0 Then
                    Return LastScanDate.ToUniversalTime
                Else
                    Return _LastScanDate_UTC
                End If
            End Get
            Set(value As DateTime)
                ' A zero value is stored as a zero date of UTC kind and clears the local date to
                ' its default; any other value is also converted with ToLocalTime, which treats
                ' values of unspecified kind as UTC.
                _LastScanDate_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
                Me.LastScanDate = If(value.Ticks <> 0, value.ToLocalTime, Nothing)
            End Set
        End Property
        ''' <summary>
        ''' Higher scan results sort first; equal results are ordered by ticket type with
        ''' String.CompareTo.
        ''' </summary>
        Public Function CompareTo(other As SharedMediumPermission) As Integer Implements IComparable(Of SharedMediumPermission).CompareTo
            If Me.ScanResult.Result > other.ScanResult.Result Then
                Return -1
            ElseIf Me.ScanResult.Result < other.ScanResult.Result Then
                Return 1
            Else
                Return TicketType.CompareTo(other.TicketType)
            End If
        End Function
        ''' <summary>
        ''' The scan result is deep-copied; the other members are values or strings. LastScanDateUTC
        ''' goes through its setter, so the copy's local date is recomputed from the UTC value.
        ''' </summary>
        Public Function DeepCopy() As SharedMediumPermission
            Return New SharedMediumPermission With {
                .Barcode = Barcode,
                .DomainID = DomainID,
                .LastScanDateUTC = LastScanDateUTC,
                .ScanResult = Me.ScanResult.DeepCopy,
                .SourceAreaID = SourceAreaID,
                .TargetAreaID = TargetAreaID,
                .TerminalID = TerminalID,
                .TicketID = TicketID,
                .TicketType = TicketType,
                .UserID = UserID,
                .EncNonce = EncNonce
            }
        End Function
    End Class

    ''' <summary>
    ''' Outcome of one scan with its texts and media. Refresh overwrites it from a scan response,
    ''' and it keeps a reference to its session to build result texts.
    ''' </summary>
    Public Class ScanResult

        ''' <summary>
        ''' Contains the returncode of a scanRequest and displayable elements, properties and handles
        ''' </summary>
        ''' <remarks></remarks>


        Private _session As ClientSession
        Public CurrentEntries As CurrentEntries
        Private _ServerScanID As Integer
        Public WasLocalScan As Boolean
        ''' <summary>
        ''' Each new instance gets its own GUID; DeepCopy copies it, so a copy keeps the identity of
        ''' its original.
        ''' </summary>
        Public GUID As System.Guid = System.Guid.NewGuid
        Friend OKImage() As Byte
        Friend NOKImage() As Byte
        Friend OKSound() As Byte
        Friend NOKSound() As Byte
        Friend OKSpecialRGB As Integer
        Friend NOKSpecialRGB As Integer
        Public OverriddenImage() As Byte
        Public OverriddenScanResulText As String
        Public ScanMustBeFinished As Boolean = False
        Public PersonalizationSettings As ePersonalizationSettings
        Public GreenPassSettings As eGreenPassSettings
        Public GreenPassDetails As GreenPassDetails

        Public Sub New(session As ClientSession)
            _session = session
        End Sub
        ''' <summary>
        ''' Recomputed on every read from the session's current area-change list, so it follows area
        ''' changes loaded by a later logon.
        ''' </summary>
        ReadOnly Property PrimaryResultText As String
            Get
                Return _session.GetPrimaryResultText(Result, AreaChangeID, TargetAreaID)
            End Get
        End Property

        Public Property ServerScanID As Integer
            Get
                Return _ServerScanID
            End Get
            Friend Set(value As Integer)
                _ServerScanID = value
            End Set
        End Property
        ''' <summary>
        ''' Image, Sound and SpecialRGB all pick the OK or NOK value by TransDef.scanIsOK on the
        ''' current result, so OverwriteScanResult also switches the media.
        ''' </summary>
        Public ReadOnly Property Image As Byte()
            Get
                If TransDef.scanIsOK(Result) Then
                    Return OKImage
                Else
                    Return NOKImage
                End If
            End Get
        End Property
        Public ReadOnly Property Sound As Byte()
            Get
                If TransDef.scanIsOK(Result) Then
                    Return OKSound
                Else
                    Return NOKSound
                End If
            End Get
        End Property
        Public ReadOnly Property SpecialRGB As Integer
            Get
                If TransDef.scanIsOK(Result) Then
                    Return OKSpecialRGB
                Else
                    Return NOKSpecialRGB
                End If
            End Get
        End Property
        Private _ServerEventID As Integer
        Public ReadOnly Property ServerEventID As Integer
            Get
                Return _ServerEventID
            End Get
        End Property
        Private _ServerTicketID As Integer
        Public Property ServerTicketID As Integer
            Get
                Return _ServerTicketID
            End Get
            Friend Set(value As Integer)
                _ServerTicketID = value
            End Set
        End Property
        Private _AdditionalData() As Byte
        Public ReadOnly Property AdditionalData As Byte()
            Get
                Return _AdditionalData
            End Get

        End Property
        Private _ServerTimeout_ms As Integer
        Public ReadOnly Property ServerTimeout_ms As Integer
            Get
                Return _ServerTimeout_ms
            End Get

        End Property
        ''' <summary>
        ''' Resets the overrides and shared-medium list, then copies every field from the response.
        ''' Media are loaded through the handler only for non-zero media IDs; a zero ID sets the
        ''' media to Nothing. Barcode, ScanDuration_ms, Exception, GUID and CurrentEntries are not
        ''' touched and keep their earlier values. RX.CustomerData must not be Nothing because it is
        ''' deep-copied.
        ''' </summary>
        Public Sub Refresh(mustBeFinished As Boolean, RX As ScanRX, intervalScanText As String, ByVal mediaPath As String, isLocalScan As Boolean, nonce As Integer, handler As MediaHandler, newAreaChangeID As Integer, newTargetAreaID As Integer)
            Me.ScanMustBeFinished = mustBeFinished
            OverriddenImage = Nothing
            OverriddenScanResulText = ""
            OverriddenSeatData = ""
            SharedMediumElements.Clear()
            Flags = RX.scanFlags
            Result = RX.result
            ScanText = intervalScanText
            ServerScanID = RX.ServerScanID
            WasLocalScan = isLocalScan
            SeatInfo = deSerStr(RX.TSSeatInfo)
            Seat = deSerStr(RX.TSSeat)
            Row = deSerStr(RX.TSRow)
            EntryText = deSerStr(RX.TSEntryText)
            AreaText = deSerStr(RX.TSAreaText)
            If RX.OKImageMediaID <> 0 Then
                OKImage = handler.GetMediaFile(RX.OKImageMediaID, eMediaType.Image_JPG, mediaPath)
            Else
                OKImage = Nothing
            End If
            If RX.OKSoundMediaID <> 0 Then
                OKSound = handler.GetMediaFile(RX.OKSoundMediaID, eMediaType.Sound_WAV, mediaPath)
            Else
                OKSound = Nothing
            End If
            OKSpecialRGB = RX.OKSpecialRGB
            If RX.NOKImageMediaID <> 0 Then
                NOKImage = handler.GetMediaFile(RX.NOKImageMediaID, eMediaType.Image_JPG, mediaPath)
            Else
                NOKImage = Nothing
            End If
            If RX.NOKSoundMediaID <> 0 Then
                NOKSound = handler.GetMediaFile(RX.NOKSoundMediaID, eMediaType.Sound_WAV, mediaPath)
            Else
                NOKSound = Nothing
            End If
            NOKSpecialRGB = RX.NOKSpecialRGB
            PriceLevel = RX.PL
            _ServerTimeout_ms = RX.ServerTimeout_ms
            _AdditionalData = RX.AdditionalData
            _ServerEventID = RX.EventID
            _ServerTicketID = RX.ServerTicketID
            _OriginalScanRX = RX
            _EncNonce = nonce
            _CustomerData = RX.CustomerData.DeepCopy
            Me.AreaChangeID = newAreaChangeID
            Me.TargetAreaID = newTargetAreaID
            Me.PersonalizationSettings = RX.PersonalizationSettings
            Me.GreenPassSettings = RX.GreenPassSettings
            Me.GreenPassDetails = RX.GreenPassDetails
        End Sub
        Friend ReadOnly Property OriginalScanRX As ScanRX
            Get
                Return _OriginalScanRX
            End Get
        End Property
        Public ReadOnly Property ScanIsOK As Boolean
            Get
                Return TransDef.scanIsOK(_result)
            End Get
        End Property
        Private _PL As Integer
        Public Property PriceLevel As Integer
            Get
                Return _PL
            End Get
            Friend Set(value As Integer)
                _PL = value
            End Set
        End Property
        Private _result As eScanResult
        Public Property Result As eScanResult
            Get
                Return _result
            End Get
            Friend Set(value As eScanResult)
                _result = value
            End Set
        End Property
        Private _flags As eScanFlags
        Public Property Flags As eScanFlags
            Get
                Return _flags
            End Get
            Friend Set(value As eScanFlags)
                _flags = value
            End Set
        End Property
        ''' <summary>
        ''' Each flag property tests its own bit with And, so several can be True at once.
        ''' </summary>
        Public ReadOnly Property IsSharedPermissionAnswer As Boolean
            Get
                Return (_flags And eScanFlags.sharedMedium) = eScanFlags.sharedMedium
            End Get
        End Property
        Public ReadOnly Property IsDiscountFeedback As Boolean
            Get
                Return (_flags And eScanFlags.playDiscountSound) = eScanFlags.playDiscountSound
            End Get
        End Property
        Public ReadOnly Property DiscountConfirmationNeeded As Boolean
            Get
                Return (_flags And eScanFlags.DiscountConfirmationNeeded) = eScanFlags.DiscountConfirmationNeeded
            End Get
        End Property
        Public ReadOnly Property PersonalizationNeeded As Boolean
            Get
                Return (_flags And eScanFlags.PersonalizationNeeded) = eScanFlags.PersonalizationNeeded
            End Get
        End Property
        Public ReadOnly Property GreenPassNeeded As Boolean
            Get
                Return (_flags And eScanFlags.GreenPassNeeded) = eScanFlags.GreenPassNeeded
            End Get
        End Property
        Public ReadOnly Property DiscountConfirmationScanPossible As Boolean
            Get
                Return (_flags And eScanFlags.DiscountConfirmationScanPossible) = eScanFlags.DiscountConfirmationScanPossible
            End Get
        End Property
        ''' <summary>
        ''' Public way to change the result, since the Result setter is Friend; image, sound, colour
        ''' and ScanIsOK follow the new value.
        ''' </summary>
        Public Sub OverwriteScanResult(newResult As eScanResult)
            _result = newResult
        End Sub
        Private _ScanText As String
        Public Property ScanText As String
            Get
                Return _ScanText
            End Get
            Set(value As String)
                _ScanText = value
            End Set
        End Property
        Private _SeatInfo As String
        Public Property SeatInfo As String
            Get
                Return _SeatInfo
            End Get
            Friend Set(value As String)
                _SeatInfo = value
            End Set
        End Property
        Private _EntryText As String
        Public Property EntryText As String
            Get
                Return _EntryText
            End Get
            Friend Set(value As String)
                _EntryText = value
            End Set
        End Property
        Private _AreaText As String
        Public Property AreaText As String
            Get
                Return _AreaText
            End Get
            Friend Set(value As String)
                _AreaText = value
            End Set
        End Property
        Private _Row As String
        Public Property Row As String
            Get
                Return _Row
            End Get
            Friend Set(value As String)
                _Row = value
            End Set
        End Property
        Private _Seat As String
        Public Property Seat As String
            Get
                Return _Seat
            End Get
            Friend Set(value As String)
                _Seat = value
            End Set
        End Property
        ''' <summary>
        ''' Two results count as the same place when seat, area text, entry text, seat info, row and
        ''' price level all match; the VB = operator treats Nothing and "" as equal. A Nothing
        ''' reference gives False.
        ''' </summary>
        Function EqualsPlace(reference As ScanResult) As Boolean
            If reference Is Nothing Then Return False
            Return _Seat = reference.Seat AndAlso _AreaText = reference.AreaText AndAlso _EntryText = reference.EntryText AndAlso _SeatInfo = reference.SeatInfo AndAlso _Row = reference.Row AndAlso _PL = reference.PriceLevel
        End Function
        ''' <summary>
        ''' Needs customer data from Refresh or DeepCopy; a newly built ScanResult has none and
        ''' throws here.
        ''' </summary>
        Function PersonData() As String
            If _CustomerData.EncryptionVersion = 0 Then 'fallback to clearform if first name, last name and mail and given and not initials
                Return _CustomerData.FirstName + " " + _CustomerData.LastName
            Else
                Return _CustomerData.Initials
            End If
        End Function

        Private _CustomerData As CustomerData
        Public ReadOnly Property CustomerData As CustomerData
            Get
                Return _CustomerData
            End Get
        End Property


        Private _EncNonce As Integer
        Public ReadOnly Property EncNonce As Integer
            Get
                Return _EncNonce
            End Get
        End Property
        ''' <summary>
        ''' Byte arrays and OriginalScanRX are shared by reference, while customer data and
        ''' shared-medium elements are deep-copied. CurrentEntries and the override fields are not
        ''' copied and start with their defaults in the copy.
        ''' </summary>
        Public Function DeepCopy() As ScanResult
            Dim copy As New ScanResult(_session)
            copy.Flags = Me._flags
            copy.Result = Me._result
            copy.ServerScanID = Me.ServerScanID
            copy.ServerTicketID = Me.ServerTicketID
            copy.WasLocalScan = Me.WasLocalScan
            copy.GUID = Me.GUID

            copy.ScanText = Me.ScanText
            copy.AreaText = Me.AreaText
            copy.EntryText = Me.EntryText
            copy.Row = Me.Row
            copy.Seat = Me.Seat
            copy.SeatInfo = Me.SeatInfo
            For Each sme As SharedMediumPermission In Me.SharedMediumElements
                copy.SharedMediumElements.Add(sme.DeepCopy)
            Next
            copy.OKImage = OKImage
            copy.OKSound = OKSound
            copy.OKSpecialRGB = OKSpecialRGB
            copy.NOKImage = NOKImage
            copy.NOKSound = NOKSound
            copy.NOKSpecialRGB = NOKSpecialRGB
            copy.ScanDuration_ms = Me.ScanDuration_ms
            copy.Exception = Me.Exception
            copy.Barcode = Me.Barcode
            copy._PL = Me._PL
            copy._ServerTimeout_ms = Me.ServerTimeout_ms
            copy._OriginalScanRX = Me._OriginalScanRX
            copy.ScanMustBeFinished = Me.ScanMustBeFinished
            copy._EncNonce = Me.EncNonce
            copy._CustomerData = Me.CustomerData.DeepCopy
            copy.AreaChangeID = Me.AreaChangeID
            copy.TargetAreaID = Me.TargetAreaID
            copy.PersonalizationSettings = Me.PersonalizationSettings
            copy.GreenPassSettings = Me.GreenPassSettings
            copy.GreenPassDetails = Me.GreenPassDetails
            Return copy
        End Function
        Public AreaChangeID As Integer
        Public TargetAreaID As Integer
        Public OverriddenSeatData As String = ""
        Private _OriginalScanRX As ScanRX
        Public ReadOnly SharedMediumElements As New List(Of SharedMediumPermission)
        Private _ScanDuration_ms As Integer

        Public Property ScanDuration_ms As Integer
            Get
                Return _ScanDuration_ms
            End Get
            Friend Set(value As Integer)
                _ScanDuration_ms = value
            End Set
        End Property

        Private _exception As Exception
        Public Property Exception As System.Exception
            Get
                Return _exception
            End Get
            Friend Set(ByVal Value As System.Exception)
                _exception = Value
            End Set
        End Property

        Private _Barcode As String
        Public Property Barcode As String
            Get
                Return _Barcode
            End Get
            Friend Set(value As String)
                _Barcode = value
            End Set
        End Property
    End Class
    ''' <summary>
    ''' Stores DateTime.UtcNow.Ticks stamps of scan phases; ticks are 100 ns units, so two stamps
    ''' 10,000 ticks apart are 1 ms apart.
    ''' </summary>
    Public Class ScanBenchmark
        Public Prep1Ticks As Long
        Public Prep2Ticks As Long
        Public PreFetchingTicketTicks As Long
        Public OnlineScanTicks As Long
        Public LocalScanTicks As Long
        Public PreparedRXTicks As Long
        Public UpdateEntryStatsTicks As Long
        Public FinishRXTicks As Long
        Public FinishScanStartTicks As Long
        Public FinishScanTicketInfoTicks As Long
        Public FinishScanFinishedTicks As Long
    End Class

    ''' <summary>
    ''' Finds the area change by ID and treats the areas as reversed when the current target equals
    ''' Area1. An unknown ID gives the plain translated result name. Needs _AreaChanges from a
    ''' completed logon.
    ''' </summary>
    Public Function GetPrimaryResultText(resultCode As eScanResult, areaChangeID As Integer, curTargetAreaID As Integer) As String
        For Each ac As AreachangeRX In _AreaChanges
            If ac.AreaChangeID = areaChangeID Then
                Dim areasRevertedToDisplay As Boolean = False
                If ac.Area1ID = curTargetAreaID Then areasRevertedToDisplay = True
                Return GetPrimaryResultText(resultCode, ac, areasRevertedToDisplay)
            End If
        Next
        Return trlt("ScanResult", resultCode.ToString)
    End Function
    ''' <summary>
    ''' For OK results the names and current target are taken from the area change, swapped when
    ''' reversed; for any other result only the translated result name is returned.
    ''' </summary>
    Public Function GetPrimaryResultText(resultCode As eScanResult, ac As AreachangeRX, areasReverted As Boolean) As String
        If resultCode = eScanResult.OK Then
            Dim sourceAreaName As String = ""
            Dim targetAreaName As String = ""
            Dim curTargetAreaID As Integer = 0
            If Not areasReverted Then
                'areas are shown as set from the server
                curTargetAreaID = ac.Area2ID
                sourceAreaName = deSerStr(ac.Area1DisplayName)
                targetAreaName = deSerStr(ac.Area2DisplayName)
            Else
                curTargetAreaID = ac.Area1ID
                targetAreaName = deSerStr(ac.Area1DisplayName)
                sourceAreaName = deSerStr(ac.Area2DisplayName)
            End If
            Return GetPrimaryResultText(resultCode, curTargetAreaID, sourceAreaName, targetAreaName, ac.TargetAreaID)
        Else
            Return trlt("ScanResult", resultCode.ToString)
        End If
    End Function

    ''' <summary>
    ''' Concentrates the ScanResult-To-text conversion within one single function to avoid repeating the same code
    ''' </summary>
    ''' <param name="resultCode"></param>
    ''' <param name="targetAreaID">Current target area, by perspective of the client</param>
    ''' <param name="sourceAreaName"></param>
    ''' <param name="targetAreaName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPrimaryResultText(resultCode As eScanResult, targetAreaID As Integer, sourceAreaName As String, targetAreaName As String, entryTargetAreaID As Integer) As String
        If resultCode = eScanResult.OK Then
            Select Case GetEntryDirection(targetAreaID, entryTargetAreaID)
                Case eEntryDirection.IsEntry
                    If String.IsNullOrEmpty(targetAreaName) OrElse targetAreaName.Length < 5 Then
                        Return String.Format(trlt("ScanResult", "OKScanResult_Entry_ShortTargetArea"), targetAreaName)
                    Else
                        Return String.Format(trlt("ScanResult", "OKScanResult_Entry_LongTargetArea"), targetAreaName)
                    End If
                Case eEntryDirection.IsExit
                    If String.IsNullOrEmpty(sourceAreaName) OrElse sourceAreaName.Length < 5 Then
                        Return String.Format(trlt("ScanResult", "OKScanResult_Exit_ShortSourceArea"), sourceAreaName)
                    Else
                        Return String.Format(trlt("ScanResult", "OKScanResult_Exit_LongSourceArea"), sourceAreaName)
                    End If
                Case Else 'must be eEntryDirection.UnDirected
                    If String.IsNullOrEmpty(targetAreaName) OrElse targetAreaName.Length < 5 Then
                        Return String.Format(trlt("ScanResult", "OKScanResult_CoEqual_ShortTargetArea"), targetAreaName)
                    Else
                        Return String.Format(trlt("ScanResult", "OKScanResult_CoEqual_LongTargetArea"), targetAreaName)
                    End If

            End Select


        Else
            Return trlt("ScanResult", resultCode.ToString)
        End If
    End Function

    ''' <summary>
    ''' Can be called before scan finish to collect picking list data
    ''' </summary>
    ''' <param name="barcode"></param>
    ''' <remarks></remarks>
    Public Sub FinishScan(barcode As String)
        ' Needs LastScanBench to be assigned, since the stamp is written before the Try.
        LastScanBench.FinishScanStartTicks = DateTime.UtcNow.Ticks
        Try
            ' Writes back only when a pending online scan exists for the same barcode. Among the
            ' local tickets the last one whose server ticket ID matches the response is used, and
            ' it is registered with unset personalization and health-pass statuses.
            If _ToWriteBack IsNot Nothing AndAlso _ToWriteBack.barcode = barcode Then
                Dim localTIs As List(Of LocalTicketInfo) = _LocalStore.GetTicketData(_ToWriteBack.encNonce, _ToWriteBack.barcode, _ToWriteBack.areaChangeID)
                LastScanBench.FinishScanTicketInfoTicks = DateTime.UtcNow.Ticks
                If localTIs IsNot Nothing AndAlso localTIs.Count > 0 Then
                    'find current ticket information
                    Dim lti As LocalTicketInfo = Nothing
                    For Each ti As LocalTicketInfo In localTIs
                        If ti.ServerTicketID = _ToWriteBack.scanResponse.ServerTicketID Then
                            lti = ti
                        End If
                    Next
                    If lti IsNot Nothing Then
                        _LocalStore.RegisterOnlineScan(_ClientSettings.UserCredentials.TerminalNo, AreaChangeDict(_ToWriteBack.areaChangeID), _scanTX, lti, _ToWriteBack.scanResponse, ePersonalizationStatus.unset, eGreenPassStatus.unset)
                    End If
                End If
            End If
            ' The database is released with True on success and also after any swallowed
            ' exception, so synchronization is never left blocked; the pending write-back is
            ' cleared in Finally.
            If _LocalStore IsNot Nothing Then _LocalStore.PriorityDBActionFinished(True)
        Catch ex As Exception
            If _LocalStore IsNot Nothing Then _LocalStore.PriorityDBActionFinished(True)
        Finally
            _ToWriteBack = Nothing
            LastScanBench.FinishScanFinishedTicks = DateTime.UtcNow.Ticks
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the reused scan request: ScanAction is CommitmentNecessary or NotSet, with
    ''' UpgradeScan added for upgrade scans. For non-upgrade scans UpgradedBarcode is not reset and
    ''' keeps the last value. The header terminal number is filled only while it is still 0.
    ''' </summary>
    Private Sub RefreshScanTrO(barcode As String, sourceAreaID As Integer, targetAreaID As Integer, waitForTurnstileCommitment As Boolean, isUpgradeScan As Boolean, originalID As String, encNonce As Integer)
        If waitForTurnstileCommitment Then
            _scanTX.ScanAction = eScanAction.CommitmentNecessary
        Else
            _scanTX.ScanAction = eScanAction.NotSet
        End If
        If isUpgradeScan Then
            _scanTX.ScanAction = _scanTX.ScanAction Or eScanAction.UpgradeScan
            _scanTX.UpgradedBarcode = serStr(originalID, 100)
        End If
        _scanTX.Barcode_142 = serStr(barcode, 100)
        _scanTX.sourceAreaID = sourceAreaID
        _scanTX.targetAreaID = targetAreaID
        _scanTX.EncNonce = encNonce
        _scanTX.EventUUID = serStr(Me.ClientSettings.EventUUID, 50)
        If _scanTrO.Header.terminalNr = 0 Then
            _scanTrO.Header.terminalNr = _ClientSettings.UserCredentials.TerminalNo
        End If
        _scanTrO.changePayLoad(eTransType.scan, _scanTX)
    End Sub

    ''' <summary>
    ''' Builds the text shown with a scan result from the server text and the validity dates. For
    ''' interval, validity and too-many-entries errors it adds a from/until range; for "already in
    ''' target area" it replaces the text with the time of the last entry; for an inactive event it
    ''' adds active-from/until dates. Those branches return the text untrimmed, so it may end with a
    ''' space; all other results return the trimmed server text.
    ''' </summary>
    Friend Function getIntervalScanText(ByVal scanResponse As ScanRX) As String

        'this assembles a customized scan text with the valid from and until entries
        Dim staticText As String = deSerStr(scanResponse.scanText)
        ' The trailing space lets the date parts be appended without checking.
        If Not staticText.EndsWith(" ") Then
            staticText += " "
        End If
        Select Case scanResponse.result 'to save bandwidth, interval details are ommitted if not necessary or currently valid
            Case eScanResult.NOKRuleIntervalMissmatch, eScanResult.NOKValidityExpired, eScanResult.NOKTooManyIntervalEntries
                ' When both dates fall on today's local date only the times are shown, for example
                ' "ValidFrom 08:00 Until 18:00" with the translated words.
                If scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.Date = Date.Now.Date AndAlso
                        scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.Date = Date.Now.Date Then
                    staticText += trlt("ValidFrom") + " " + scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("t") + " " + trlt("Until") + " " + scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.ToString("t")
                ElseIf scanResponse.DTFromUTC_OrLocalTimeOfDay < New DateTime(2001, 1, 1) AndAlso scanResponse.DTUntilUTC_OrLocalTime < New DateTime(2001, 1, 1) Then
                    'at least one of these values should show values below 2001 to verify this being an invalidity information (not set from server)
                    If scanResponse.DTFromUTC_OrLocalTimeOfDay.Hour <> 0 OrElse scanResponse.DTFromUTC_OrLocalTimeOfDay.Minute <> 0 OrElse scanResponse.DTUntilUTC_OrLocalTime.Hour <> 0 OrElse scanResponse.DTUntilUTC_OrLocalTime.Minute <> 0 Then
                        staticText += trlt("ValidFrom") + " " + scanResponse.DTFromUTC_OrLocalTimeOfDay.ToString("t") + " " + trlt("Until") + " " + scanResponse.DTUntilUTC_OrLocalTime.ToString("t")
                    End If
                Else
                    Dim dateExtended As Boolean = False
                    ' DateTime equality ignores Kind, so this compares with zero ticks. The
                    ' from-date is shown only when it lies in the future, formatted as a time if
                    ' it is today, as a date if it is at midnight, and as date and time otherwise.
                    If scanResponse.DTFromUTC_OrLocalTimeOfDay <> New DateTime(0, DateTimeKind.Utc) AndAlso scanResponse.DTFromUTC_OrLocalTimeOfDay > Date.UtcNow Then
                        staticText += trlt("ValidFrom") + " "
                        If scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.Date = Date.Now.Date Then
                            staticText += scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("t")
                        ElseIf scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.Date = scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime Then
                            staticText += scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("d")
                        Else
                            staticText += scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("g")
                        End If
                        dateExtended = True
                        staticText += " "
                    End If
                    ' The until-date is shown only when it is after 2001 and already past; it says
                    ' "ValidUntil" alone, or "Until" after a from-date.
                    If scanResponse.DTUntilUTC_OrLocalTime <> New DateTime(0, DateTimeKind.Utc) AndAlso scanResponse.DTUntilUTC_OrLocalTime > New DateTime(2001, 1, 1) AndAlso scanResponse.DTUntilUTC_OrLocalTime < Date.UtcNow Then
                        If Not dateExtended Then
                            staticText += trlt("ValidUntil") + " "
                        Else
                            staticText += " " + trlt("Until") + " "
                        End If
                        If scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.Date = Date.Now.Date Then
                            staticText += scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.ToString("t")
                        ElseIf scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.Date = scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime Then
                            staticText += scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.ToString("d")
                        Else
                            staticText += scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.ToString("g")
                        End If
                    End If
                End If
            Case eScanResult.NOKAlreadyInTargetArea
                ' The server text is replaced, not extended, and nothing is added when no valid
                ' last-entry time is given.
                If scanResponse.DTFromUTC_OrLocalTimeOfDay > New DateTime(2001, 1, 1) Then
                    staticText = trlt("LastEntry") + ": "
                    Dim diffSec As Double = (Date.UtcNow - scanResponse.DTFromUTC_OrLocalTimeOfDay).TotalSeconds
                    ' Elapsed time is rounded into wording: under 60 s "less than a minute", under
                    ' 20 min the minutes via CInt, which rounds halves to even (150 s gives 2), 20
                    ' to 38 min "half an hour", up to 53 min "45 minutes", up to 75 min "one
                    ' hour", up to 105 min "one and a half hours", under 12 h Math.Round of the
                    ' hours (9000 s is 2.5 h and rounds to 2), beyond that a time or date.
                    If diffSec < 60 Then
                        staticText += trlt("LessThanAMinuteAgo")
                    ElseIf diffSec < 60 * 20 Then
                        staticText += CInt(diffSec / 60) & " " & trlt("minutesAgo")
                    ElseIf diffSec < 60 * 38 Then
                        staticText += trlt("halfAnHourAgo")
                    ElseIf diffSec < 60 * 53 Then
                        staticText += trlt("45MinutesAgo")
                    ElseIf diffSec < 60 * 75 Then
                        staticText += trlt("oneHourAgo")
                    ElseIf diffSec < 60 * 105 Then
                        staticText += trlt("oneAndAHalfHourAgo")
                    ElseIf diffSec < 60 * 720 Then
                        staticText += Math.Round(diffSec / (60 * 60)) & " " & trlt("hoursAgo")
                    Else 'besser tagesdatum
                        If scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.Date = Date.Now.Date Then
                            staticText += scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("t")
                        ElseIf scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.Date = scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime Then
                            staticText += scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("d")
                        Else
                            staticText += scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("g")
                        End If
                    End If
                End If
                Return staticText.Trim
            Case eScanResult.NOKEventNotActivated
                ' Both dates must be after 2001, otherwise the server text is returned trimmed.
                ' Dates on today's date show times only; otherwise the from-date is shown when in
                ' the future and the until-date when already past, with the same time, date or
                ' date-and-time formats as above.
                If scanResponse.DTFromUTC_OrLocalTimeOfDay > New DateTime(2001, 1, 1) AndAlso
                        scanResponse.DTUntilUTC_OrLocalTime > New DateTime(2001, 1, 1) Then
                    If scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.Date = Date.Now.Date AndAlso
                            scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.Date = Date.Now.Date Then
                        staticText += trlt("ActiveFrom") + " " + scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("t") + " " + trlt("Until") + " " + scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.ToString("t")
                    Else
                        Dim dateExtended As Boolean = False
                        If scanResponse.DTFromUTC_OrLocalTimeOfDay > Date.UtcNow Then
                            staticText += trlt("ActiveFrom") + " "
                            If scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.Date = Date.Now.Date Then
                                staticText += scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("t")
                            ElseIf scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.Date = scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime Then
                                staticText += scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("d")
                            Else
                                staticText += scanResponse.DTFromUTC_OrLocalTimeOfDay.ToLocalTime.ToString("g")
                            End If
                            dateExtended = True
                            staticText += " "
                        End If
                        If scanResponse.DTUntilUTC_OrLocalTime < Date.UtcNow Then
                            If Not dateExtended Then
                                staticText += trlt("ActiveTo") + " "
                            Else
                                staticText += " " + trlt("Until") + " "
                            End If
                            If scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.Date = Date.Now.Date Then
                                staticText += scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.ToString("t")
                            ElseIf scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.Date = scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime Then
                                staticText += scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.ToString("d")
                            Else
                                staticText += scanResponse.DTUntilUTC_OrLocalTime.ToLocalTime.ToString("g")
                            End If
                        End If
                    End If
                Else
                    Return staticText.Trim
                End If
            Case Else
                Return staticText.Trim
        End Select
        Return staticText


    End Function

    ''' <summary>
    ''' A local scan with an attached store writes the duration directly under a priority database
    ''' action. Any other scan attaches a ScanDurationTX to the next server transaction, so nothing
    ''' is sent until another exchange happens.
    ''' </summary>
    Public Sub RegisterScanDuration(wasLocalScan As Boolean, scanID As Integer, scanDuration_ms As Integer)
        'do local write operation directly and online via next transaction
        If wasLocalScan AndAlso _LocalStore IsNot Nothing Then
            Try
                _LocalStore.PrepareForPriorityDBAction()
                _LocalStore.SetScanDuration(Me.ClientSettings.UserCredentials.TerminalNo, scanID, scanDuration_ms)
            Finally
                _LocalStore.PriorityDBActionFinished(True)
            End Try
        Else
            _clientCom.AddToNextTransaction(eTransType.scanDuration, New ScanDurationTX With {.TerminalNo = Me.ClientSettings.UserCredentials.TerminalNo, .ServerScanID = scanID, .ScanDuration_ms = scanDuration_ms})
        End If
    End Sub

#End Region
#End Region
    ''' <summary>
    ''' Returns the session's own list, not a copy.
    ''' </summary>
    Friend Function getRawAreaChanges() As List(Of AreachangeRX)
        Return _AreaChanges
    End Function
    ''' <summary>
    ''' Starts as an empty response object, so the current area-change ID and area IDs hold default
    ''' values until one is selected.
    ''' </summary>
    Private _curAreaChange As AreachangeRX = New AreachangeRX
    Private _AreaChanges As List(Of AreachangeRX)
    Private _AreaDict As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)
    Private _AreasCurrentlyReverted As Boolean = False
    Enum eEntryDirection
        UnDirected = 0
        IsEntry = 1
        IsExit = 2
    End Enum
    ''' <summary>
    ''' The effective target is Area1 when reversed and Area2 otherwise; that target is compared
    ''' with the directed entry area.
    ''' </summary>
    Function GetCurrentEntryDirection() As eEntryDirection
        If _AreasCurrentlyReverted Then
            Return GetEntryDirection(_curAreaChange.Area1ID, _curAreaChange.TargetAreaID)
        Else
            Return GetEntryDirection(_curAreaChange.Area2ID, _curAreaChange.TargetAreaID)
        End If
    End Function
    ''' <summary>
    ''' Example: an entry target of 7 with target 7 is an entry, with target 3 an exit; an entry
    ''' target of 0 or less means no direction.
    ''' </summary>
    Public Shared Function GetEntryDirection(targetAreaID As Integer, entryTargetAreaID As Integer) As eEntryDirection
        If entryTargetAreaID > 0 Then
            If targetAreaID = entryTargetAreaID Then
                Return eEntryDirection.IsEntry
            Else
                Return eEntryDirection.IsExit
            End If
        Else 'No entry selected, AreaChangeID decides
            Return eEntryDirection.UnDirected
        End If
    End Function

    ''' <summary>
    ''' Builds a new dictionary on every read, so changes made to it are lost. A repeated
    ''' area-change ID makes Add throw, and _AreaChanges must be set by a logon first.
    ''' </summary>
    Public ReadOnly Property AreaChangeDict As Dictionary(Of Integer, AreaChange)
        Get
            Dim dict As New Dictionary(Of Integer, AreaChange)
            For Each acRX As AreachangeRX In _AreaChanges
                Dim ac As New AreaChange
                ac.FromACRX(acRX)
                dict.Add(ac.AreachangeID, ac)
            Next
            Return dict
        End Get
    End Property

    ''' <summary>
    ''' Setting an ID the area-change list does not hold leaves the current one in place.
    ''' </summary>
    Public Property CurrentAreaChangeID As Integer
        Get
            ' The selection stores a reference to the matching list element, so this returns that
            ' element's ID.
            Return _curAreaChange.AreaChangeID
        End Get
        Set(value As Integer)
            For Each ac As AreachangeRX In _AreaChanges
                If ac.AreaChangeID = value Then
                    _curAreaChange = ac
                    Exit For
                End If
            Next
        End Set
    End Property

    Public Property AreasReverted As Boolean
        Get
            Return _AreasCurrentlyReverted
        End Get
        Set(value As Boolean)
            _AreasCurrentlyReverted = value
        End Set
    End Property

    Public ReadOnly Property CurSourceAreaName As String
        Get
            If _AreasCurrentlyReverted Then
                Return deSerStr(_curAreaChange.Area2DisplayName)
            Else
                Return deSerStr(_curAreaChange.Area1DisplayName)
            End If
        End Get
    End Property

    Public ReadOnly Property CurTargetAreaName As String
        Get
            If _AreasCurrentlyReverted Then
                Return deSerStr(_curAreaChange.Area1DisplayName)
            Else
                Return deSerStr(_curAreaChange.Area2DisplayName)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Example: Area1 = 10 and Area2 = 20 give source 10 and target 20, and the reversed flag swaps
    ''' them to 20 and 10; the target property below follows the same rule.
    ''' </summary>
    Private ReadOnly Property CurrentSourceAreaID As Integer Implements IPiggyBackDataProvider.CurrentSourceAreaID
        Get
            If _AreasCurrentlyReverted Then
                Return _curAreaChange.Area2ID
            Else
                Return _curAreaChange.Area1ID
            End If
        End Get
    End Property

    Private ReadOnly Property CurrentTargetAreaID As Integer Implements IPiggyBackDataProvider.CurrentTargetAreaID
        Get
            If _AreasCurrentlyReverted Then
                Return _curAreaChange.Area1ID
            Else
                Return _curAreaChange.Area2ID
            End If
        End Get
    End Property

    ''' <summary>
    ''' Exposes the current selection to the connection through the interface.
    ''' </summary>
    Private ReadOnly Property PiggyBackCurrentAreaChangeID As Integer Implements IPiggyBackDataProvider.CurrentAreaChangeID
        Get
            Return CurrentAreaChangeID
        End Get
    End Property

    Public Class AreaChange
        Public AreachangeID As Integer
        Public SourceAreaID As Integer
        Public TargetAreaID As Integer
        Public SourceAreaName As String
        Public TargetAreaName As String
        Public IsDefault As Boolean
        Public MayBeReverted As Boolean
        Public DirectedEntryAreaID As Integer 'Used for directed entry areachanges instead of actual entry information
        Public ReadOnly Property SourceAreaNameProperty As String
            Get
                Return SourceAreaName
            End Get
        End Property
        Public ReadOnly Property TargetAreaNameProperty As String
            Get
                Return TargetAreaName
            End Get
        End Property
        Public Overrides Function ToString() As String
            Return SourceAreaName + " -> " + TargetAreaName
        End Function
        Public Function ToRevertableString() As String
            Return SourceAreaName + " <-> " + TargetAreaName
        End Function
        ''' <summary>
        ''' Swaps IDs and names of source and target but keeps the ID, flags and directed entry
        ''' area.
        ''' </summary>
        Public Function ReverseCopy() As AreaChange
            Return New AreaChange With {.AreachangeID = AreachangeID,
            .IsDefault = IsDefault,
            .MayBeReverted = MayBeReverted,
            .SourceAreaID = TargetAreaID,
            .SourceAreaName = TargetAreaName,
            .TargetAreaID = SourceAreaID,
            .TargetAreaName = SourceAreaName,
            .DirectedEntryAreaID = DirectedEntryAreaID
            }
        End Function
        ''' <summary>
        ''' Area1 becomes the source and Area2 the target; any non-zero SwitchDirection or
        ''' IsDefaultAreaChange value becomes True.
        ''' </summary>
        Public Sub FromACRX(acRX As AreachangeRX)
            Me.AreachangeID = acRX.AreaChangeID
            Me.SourceAreaID = acRX.Area1ID
            Me.SourceAreaName = deSerStr(acRX.Area1DisplayName)
            Me.TargetAreaID = acRX.Area2ID
            Me.TargetAreaName = deSerStr(acRX.Area2DisplayName)
            Me.MayBeReverted = acRX.SwitchDirection <> 0
            Me.IsDefault = acRX.IsDefaultAreaChange <> 0
            Me.DirectedEntryAreaID = acRX.TargetAreaID
        End Sub
    End Class

    Public Class UserCredential
        Private _username As String
        Private _password As String
        Private _terminalNo As Integer
        Friend AuthToken As IAuthTokenWithEvacInfo
        Public CredentialType As eCredentialType
        Enum eCredentialType
            UserAndPassword
            AuthToken
        End Enum
        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Token credentials give the hash of the token; user credentials give the hash of user
        ''' name followed by terminal number, so user "gate" at terminal 12 hashes "gate12". A
        ''' missing token, empty name or terminal of 0 or less gives the fixed text
        ''' "EmptyUserCredential".
        ''' </summary>
        Public ReadOnly Property UniqueKey As String
            Get
                Select Case CredentialType
                    Case eCredentialType.AuthToken
                        If AuthToken IsNot Nothing AndAlso Not String.IsNullOrEmpty(AuthToken.PlainAuthToken) Then
                            Return Crypt2018.Hash(AuthToken.PlainAuthToken)
                        End If
                    Case Else
                        If Not String.IsNullOrEmpty(_username) AndAlso TerminalNo > 0 Then
                            Return Crypt2018.Hash(Username & CStr(TerminalNo))
                        End If
                End Select
                Return "EmptyUserCredential"
            End Get
        End Property

        Public Sub New(user As String, pass As String, terminal As Integer)
            _username = user
            _password = pass
            _terminalNo = terminal
            Me.CredentialType = eCredentialType.UserAndPassword
        End Sub
        ''' <summary>
        ''' Clears the user fields and switches to token mode; Username and TerminalNo are then read
        ''' from the token.
        ''' </summary>
        Public Sub UpdateAuthToken(tokenInfo As IAuthTokenWithEvacInfo)
            _username = ""
            _password = ""
            _terminalNo = 0
            Me.AuthToken = tokenInfo
            Me.CredentialType = eCredentialType.AuthToken
        End Sub
        ''' <summary>
        ''' The password keeps its current value because it is assigned to itself; the token is
        ''' dropped.
        ''' </summary>
        Public Sub UpdateUserAndTerminal(user As String, terminal As Integer)
            Me._username = user
            Me._password = Me.Password
            Me._terminalNo = terminal
            Me.AuthToken = Nothing
            Me.CredentialType = eCredentialType.UserAndPassword
        End Sub
        ''' <summary>
        ''' TerminalNo is read before the mode changes, so switching from a token keeps the token's
        ''' terminal number.
        ''' </summary>
        Public Sub UpdateUserAndPass(user As String, pass As String)
            Me._username = user
            Me._password = pass
            Me._terminalNo = Me.TerminalNo
            Me.AuthToken = Nothing
            Me.CredentialType = eCredentialType.UserAndPassword
        End Sub
        Public Sub UpdatePassword(newPass As String)
            _password = newPass
        End Sub
        ''' <summary>
        ''' User name, password and terminal number stay Nothing or 0 and are read from the token
        ''' instead.
        ''' </summary>
        Public Sub New(tokenInfo As IAuthTokenWithEvacInfo)
            Me.AuthToken = tokenInfo
            Me.CredentialType = eCredentialType.AuthToken
        End Sub
        ''' <summary>
        ''' In token mode the token object must be set, otherwise this throws.
        ''' </summary>
        Public ReadOnly Property Username As String
            Get
                If Me.CredentialType = eCredentialType.AuthToken Then
                    Return AuthToken.UserName
                Else
                    Return _username
                End If
            End Get

        End Property
        Friend ReadOnly Property Password As String
            Get
                Return _password 'no pass in AuthTokenCase...
            End Get

        End Property
        Public ReadOnly Property TerminalNo As Integer
            Get
                If Me.CredentialType = eCredentialType.AuthToken Then
                    Return AuthToken.TerminalNo
                Else
                    Return _terminalNo
                End If
            End Get
        End Property
        Public ReadOnly Property Token As String
            Get
                If CredentialType = eCredentialType.AuthToken Then
                    Return AuthToken.PlainAuthToken
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        ''' <summary>
        ''' In token mode the password is empty or Nothing, and &amp; treats Nothing as "", so the
        ''' hash rests on the token. In user mode user name, terminal number and password are
        ''' concatenated: "gate", 12 and "pw" hash "gate12pw".
        ''' </summary>
        Friend ReadOnly Property CredentialHash As String
            Get
                If Me.CredentialType = eCredentialType.AuthToken Then
                    Return Crypt2018.Hash(Password & AuthToken.PlainAuthToken)

                Else
                    Return Crypt2018.Hash(Me.Username + Me.TerminalNo.ToString + Me.Password)
                End If
            End Get
        End Property
        ''' <summary>
        ''' The copy in token mode holds the same token object; in user mode it gets the same user
        ''' name, password and terminal number.
        ''' </summary>
        Friend Function DeepCopy() As UserCredential
            Select Case CredentialType
                Case eCredentialType.AuthToken
                    Return New UserCredential(AuthToken)
                Case Else
                    Return New UserCredential(Username, Password, TerminalNo)
            End Select
        End Function
    End Class

    Public Interface IAuthTokenWithEvacInfo
        ReadOnly Property PlainAuthToken As String
        ReadOnly Property TerminalNo As Integer
        ReadOnly Property UserName As String
    End Interface

    ''' <summary>
    ''' Logon calls this with an empty reflected transaction string, the exception and a fixed
    ''' message.
    ''' </summary>
    Public Delegate Sub LogDelegate(ByVal transType As eTransType, ByVal reflectedTrO As String, ByVal ex As Exception, message As String)


#Region "ScugTE"

    ''' <summary>
    ''' disabled skips database setup in InitDB, none and disabled both rule out local scanning, and
    ''' only manual allows SynchronizeNow and the manual online/offline switches.
    ''' </summary>
    Public Enum eSyncMode
        none = 1 'only saves data offline, not interested in ticketinfo...
        manual = 2
        auto = 3
        disabled = 4
    End Enum

#Region "SessionMemberVariables"


    ''' <summary>
    ''' Класс обеспечивает хранение и преобразование строк и текстовых блоков сообщений, а также предоставляет методы для получения перевода.
    ''' </summary>
    Private _translator As Translator
#End Region

#Region "Session Control"


    ''' <summary>
    ''' Acts only when no translator exists; it then loads the file next to the executable and sets
    ''' both marking flags from debug mode.
    ''' </summary>
    Private Sub initTranslator()
        If _translator Is Nothing Then
            _translator = New Translator
            _translator.init(ClientUpdater.appPath + "\" + _TRANSLATIONFILENAME)
            If _DebugMode Then
                _translator.markUnknownTranslations = True
                _translator.markTriedTranslations = True
            Else
                _translator.markUnknownTranslations = False
                _translator.markTriedTranslations = False
            End If
        End If
    End Sub


#End Region

#Region "Translation handling"

    ''' <summary>
    ''' The textblocksnlength are set in reference to the original length to allow approximate layout
    ''' adaption. A Messure is "One M", a Symbol is the defining factor of the referenced textblock
    ''' </summary>
    ''' <remarks></remarks>
    Public Function trlt(ByVal toTranslate As String) As String

        ' Any exception, including a missing translator, returns the input text so the user still
        ' sees a readable key.
        Try

            Return _translator.getTranslation("Common", toTranslate, _ClientSettings.Language)
        Catch ex As Exception
            Return toTranslate
        End Try

    End Function

    Public Function trlt(ByVal context As String, ByVal toTranslate As String) As String
        Try
            Return _translator.getTranslation(context, toTranslate, _ClientSettings.Language)
        Catch ex As Exception
            Return toTranslate
        End Try
    End Function

    ''' <summary>
    ''' The error code's number is the lookup key in the "Servermessage" context; on failure the
    ''' enum name is returned.
    ''' </summary>
    Public Function trlt(ByVal errorCode As EVACException.eErrorCode) As String
        Try
            Return _translator.getTranslation("Servermessage", CStr(errorCode), _ClientSettings.Language)
        Catch ex As Exception
            Return errorCode.ToString
        End Try
    End Function

#End Region

#Region "Language handling"

    ''' <summary>
    ''' Gibt die Integer-Sprachdefinition als Ausgabeparameter anhand des Inputstrings zurück. 
    ''' Wenn der String keinen definierten Wert abbildet, wird irgendeine Sprache zurückgegeben.
    ''' </summary>
    ''' <param name="languageName">Als Input wird der String erwartet, der Informationen über die gewünschte Sprache enthält.</param>
    ''' <returns>Enumeration über Instanz der eLanguage</returns>
    ''' <remarks>Diese Funktion gehört eindeutig nicht hierher. Die Sprachvariante muss ein getrenntes Element darstellen, da sie in fast allen Elementen des Programms verwendet wird.</remarks>

    Public Function GetLanguageCode(ByVal languageName As String) As eLanguage
        ' Unlike trlt these have no fallback and throw when no translator exists.
        Return _translator.getLanguageCode(languageName)
    End Function

    ''' <summary>
    ''' Gibt für die Integereumeration eine als String lesbare Sprachbezeichnung zurück
    ''' </summary>
    ''' <param name="languageCode">Eingabeparamater, der die Integer-Representation der Sprache werden soll.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLanguageName(ByVal languageCode As eLanguage) As String
        Return _translator.getLanguageName(languageCode)
    End Function


    Public Function GetSupportedLanguages() As List(Of eLanguage)
        Return _translator.supportedLanguages
    End Function

#End Region

#Region "Rechte"

    ''' <summary>
    ''' The rights members read the last logon response and throw before the first logon; each right
    ''' is a bit test on userRechte.
    ''' </summary>
    ReadOnly Property AreasSwitchablePerRight() As Boolean
        Get
            Return (_LogonRX.userRechte And eUserRights.switchDir) = eUserRights.switchDir
        End Get
    End Property

    ReadOnly Property MaxActiveEvents() As Integer
        Get
            Return _LogonRX.MaxActiveEvents
        End Get
    End Property

    ReadOnly Property syncModeChoosablePerRight() As Boolean
        Get
            Return (_LogonRX.userRechte And eUserRights.adminSynchronisation) = eUserRights.adminSynchronisation
        End Get
    End Property

    ReadOnly Property DomainID As Integer
        Get
            Return _LogonRX.domainID
        End Get
    End Property

    ' <summary>
    ' User Rechte, evt. muss das in 2 Variablen destributet werden 
    ' </summary>
    ' <value></value>
    ' <remarks>Munkpoint for the plugin Rechte management</remarks>

    ReadOnly Property UserRights() As Integer
        Get
            Return _LogonRX.userRechte
        End Get
    End Property
    ReadOnly Property UserID() As Integer
        Get
            Return _LogonRX.userID
        End Get
    End Property

    ReadOnly Property UserHasAcceptedAGBVersion() As Integer
        Get
            Return _LogonRX.HasAcceptedAGBVersion
        End Get
    End Property

    Friend ReadOnly Property ServerTimeInfo() As LoginRX.ServerTimeUTCOffset
        Get
            Return _LogonRX.ServerUTCOffset
        End Get
    End Property

#End Region
#End Region
#Region "Synchronization"

    Enum eSyncState
        none = 0
        idling = 1
        writeDB = 2         'Writing random access memory to sd cardDB
        errors = 3          'Some error Occured
        downloading = 4
        uploading = 5
        readDB = 6
        cleanUp = 7
        disabled = 8        'Synchronization has not even been initialized
        paused = 9
        No_Connection = 10 'ca. 3 modes of reestab: timer, timer incr\(CheckConnection) / manual, soft reset
        Generalized_Syncing = 100   'Upper Boundary for Progress Calculation, see eSyncState
    End Enum

    ''' <summary>
    ''' Set by InitSynchronization and cleared by Shutdown; the scan routing properties check it
    ''' before use.
    ''' </summary>
    Private _LocalStore As ILocalStore
    ''' <summary>
    ''' A second HTTP connection, separate from _clientCom, used only by the syncer.
    ''' </summary>
    Private _syncerComm As ClientCom_HTTP
    Private _syncer As Synchronization

    Public ReadOnly Property LocalStore As ILocalStore
        Get
            Return _LocalStore
        End Get
    End Property

    ''' <summary>
    ''' An existing store is shut down first only when asked; otherwise the reference is simply
    ''' replaced by the new store. The connection decider starts with no connection after a local
    ''' logon, and with the primary node available and checked after a server logon. The first call
    ''' creates the syncer connection and syncer; later calls stop the old syncer, re-initialise the
    ''' connection and build a new syncer bound to the new store and frontend.
    ''' </summary>
    Public Sub InitSynchronization(syncFrontend As ISyncFrontend, newLocalStore As ILocalStore, deInitCurrentLocalStore As Boolean)
        If _LocalStore IsNot Nothing Then
            If deInitCurrentLocalStore Then
                _LocalStore.PrepareShutdown()
                _LocalStore.ShutdownAndWait(Nothing)
                _LocalStore = Nothing
            End If
        End If
        _LocalStore = newLocalStore
        If _ConnectionDecider Is Nothing Then
            _ConnectionDecider = New ConnectionDecider(syncFrontend, _ClientSettings, If(LocallyLoggedOn, eConnectionFlags.none, eConnectionFlags.primaryNodeAvailable Or eConnectionFlags.primaryConnectionChecked), Me)
        Else
            _ConnectionDecider.ReInit(syncFrontend, _ClientSettings, If(LocallyLoggedOn, eConnectionFlags.none, eConnectionFlags.primaryNodeAvailable Or eConnectionFlags.primaryConnectionChecked), Me)
        End If
        ' The communication object is created once. Later calls re-initialise it and replace the
        ' syncer so that it works on the current store and frontend.
        If _syncer Is Nothing Then
            _syncerComm = New ClientCom_HTTP(_ClientSettings, _CapacityCache, Me, Nothing, False, False, False)
            _syncer = New Synchronization(_ClientSettings, syncFrontend, _ConnectionDecider, _LocalStore, _syncerComm)
        Else
            _syncer.Shutdown(Nothing)
            _syncerComm.ReInit()
            _syncer = New Synchronization(_ClientSettings, syncFrontend, _ConnectionDecider, _LocalStore, _syncerComm)
        End If
    End Sub

    ''' <summary>
    ''' Only manual mode allows this; the syncer must exist, so InitSynchronization must have run.
    ''' </summary>
    Public Sub SynchronizeNow()
        If _ClientSettings.SynchronizationMode <> eSyncMode.manual Then
            Throw New ApplicationException("Synchronization mode has to be set to manual")
        End If
        _syncer.beginSynchronize()
    End Sub

    Public Sub SwitchToOnlineMode()
        If _ClientSettings.SynchronizationMode <> eSyncMode.manual Then
            Throw New ApplicationException("Synchronization mode has to be set to manual")
        End If
        _ConnectionDecider.ManuallyOnline()
    End Sub

    Public Sub SwitchToOfflineMode()
        If _ClientSettings.SynchronizationMode <> eSyncMode.manual Then
            Throw New ApplicationException("Synchronization mode has to be set to manual")
        End If
        _ConnectionDecider.ManuallyOffline()
    End Sub

    ''' <summary>
    ''' Each value is its own bit, so states combine with Or: after a server logon the decider
    ''' starts with 1 Or 16 = 17.
    ''' </summary>
    <Flags>
    Enum eConnectionFlags
        none = 0
        primaryNodeAvailable = 1
        primaryNodeIsRelayOnly = 2
        primaryConnectionIsFastEnoughForOnlineScanning = 4
        runningOnSecondaryNode = 8
        primaryConnectionChecked = 16 '* primaryNodeAvailable => Connection icon is ok / else is fail 
        secondaryNodeConfigured = 32
        secondaryNodeAvailable = 64
        secondaryNodeIsRelayOnly = 128
        secondaryConnectionIsFastEnoughForOnlineScanning = 256
        secondaryConnectionChecked = 512
    End Enum
    Private _ConnectionDecider As ConnectionDecider
    ''' <summary>
    ''' Both the connection decider and the syncer must exist, so this works only after
    ''' InitSynchronization.
    ''' </summary>
    Public Sub SetSyncFrontend(syncFE As ISyncFrontend)
        _ConnectionDecider.SetIConnectionStateChanged(syncFE)
        _syncer.SyncFrontend = syncFE
    End Sub
    Public Sub SetCapacityFrontend(capFE As ICapacityFrontend)
        _CapacityCache.SetCapacityFrontend(capFE)
    End Sub
    Public Function GetCapacityInfo(areaID As Integer) As CapacityInfo
        Return _CapacityCache.GetCurrentCapacity(areaID)
    End Function

    Public ReadOnly Property ConnectionState() As eConnectionFlags
        Get
            Return _ConnectionDecider.ConnectionState
        End Get
    End Property

    Public ReadOnly Property ConnectionIsOKForAdministration As Boolean
        Get
            Return _ConnectionDecider.ConnectionIsOKFor_Administration
        End Get
    End Property
    ReadOnly Property ConnectionIsExisting As Boolean
        Get
            Return _ConnectionDecider.ConnectionIsOKFor_Synchronization
        End Get
    End Property

    ''' <summary>
    ''' If sync is initialized and properly working, this prjperties holds the percentage of syncing done to the database. Else it will return a false value.
    ''' </summary>
    ''' <value>Int</value>
    ''' <returns>-1 if no valid value could be returned</returns>
    ''' <remarks></remarks>
    Public ReadOnly Property CurSyncPercentage() As Integer
        Get
            If _syncer IsNot Nothing Then
                Return _syncer.SyncPercentage
            Else
                Return -1
            End If
        End Get
    End Property

    Public ReadOnly Property CurSyncStatus() As eSyncState
        Get
            If _syncer IsNot Nothing Then
                Return _syncer.Syncstate
            Else
                Return eSyncState.none
            End If
        End Get
    End Property


    Public ReadOnly Property GetLastSyncError() As String
        Get
            If _syncer IsNot Nothing Then
                Return _syncer.lastError
            Else
                Return ""
            End If
        End Get
    End Property

    ''' <summary>
    ''' Without a local store an empty list is returned; otherwise each synced event record becomes
    ''' an EventData.
    ''' </summary>
    Public Function GetSyncedEventList() As List(Of EventData)
        Dim events As New List(Of EventData)
        If _LocalStore Is Nothing Then
            Return events
        End If
        For Each erx As ClientSyncDLEventRX In _LocalStore.GetSyncedEventList(0)
            events.Add(New EventData(erx))
        Next
        Return events
    End Function

    Public Class EventData
        Public EventTitle As String
        Public EventDateUTC As DateTime
        Public EventIsActive As Boolean

        Public Sub New()
        End Sub

        Public Sub New(erx As ClientSyncDLEventRX)
            EventTitle = deSerStr(erx.EventTitle)
            EventDateUTC = erx.EventDateUTC
            ' Any non-zero flag counts as active.
            EventIsActive = erx.ActiveFlag <> 0
        End Sub
    End Class

#End Region

    Friend ReadOnly Property connection As ClientCom_Base
        Get
            Return _clientCom
        End Get
    End Property

    Public Shared Function DeSerializeString(serializedString As Byte()) As String
        Return deSerStr(serializedString)
    End Function

    ''' <summary>
    ''' An application-supplied provider takes precedence; without one the OS-type helper supplies
    ''' the values.
    ''' </summary>
    Friend ReadOnly Property BatteryStatus As BatteryStats Implements IPiggyBackDataProvider.BatteryStatus
        Get
            If _deviceInfoProvider Is Nothing Then
                Return Util.GetBatteryStats(_ClientSettings.ClientOSType)
            Else
                Return _deviceInfoProvider.GetBatteryStats()
            End If
        End Get
    End Property

    Public ReadOnly Property PrimaryConnectionStatus As ConnectionStats Implements IPiggyBackDataProvider.PrimaryConnectionStatus
        Get
            Return _ConnectionDecider.PrimaryConnStats
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing unless the connection state carries the secondaryNodeConfigured bit.
    ''' </summary>
    Public ReadOnly Property SecondaryConnectionStatus As ConnectionStats Implements IPiggyBackDataProvider.SecondaryConnectionStatus
        Get
            Dim stats As ConnectionStats = Nothing
            If (_ConnectionDecider.ConnectionState And eConnectionFlags.secondaryNodeConfigured) = eConnectionFlags.secondaryNodeConfigured Then
                stats = _ConnectionDecider.SecondaryConnStats
            End If
            Return stats
        End Get
    End Property

    Friend ReadOnly Property GeoLocation As GeoLocation Implements IPiggyBackDataProvider.GeoLocation
        Get
            ' Without a device info provider there is no location, so Nothing is returned.
            If _deviceInfoProvider Is Nothing Then
                Return Nothing
            Else
                Return _deviceInfoProvider.GetGeoLocation()
            End If
        End Get
    End Property

#Region "Green pass keys and crypto"
    Private _RSAProvider As Crypt2018.RSAInstance

    ''' <summary>
    ''' Stores keys under the media path, where CurPubKeyElementID and the key lookups read them.
    ''' </summary>
    Private Sub PersistGPPKs(gpList As List(Of GreenPassPublicKeyRX))
        _Mediahandler.InsUpdtPubKeys(gpList, _ClientSettings.MediaPath)
    End Sub

    Private Function ToPKD(gppk As GreenPassPublicKeyRX) As PublicKeyData
        Return New PublicKeyData With {
            .AESKey = gppk.SymKey,
            .ECDSA_X = gppk.ECDSA_X,
            .ECDSA_Y = gppk.ECDSA_Y,
            .RSAPubKey = gppk.RSAPublicKey,
            .Restriction = gppk.RestrictedToTypeOfProof,
            .ECCurve = gppk.ECCurve,
            .Country = gppk.County_ISO2
        }
    End Function

    ''' <summary>
    ''' With persisted logon data the key is looked up in the stored keys; otherwise the server is
    ''' asked for issuer and key ID, and the first returned key is used, or Nothing when none
    ''' arrives.
    ''' </summary>
    Public Function GetMatchingPublicKey(issuer As eGreenPassIssuer, keyID As String) As PublicKeyData Implements HealthCheck.IPublicKeyProvider.GetMatchingPublicKey
        If Me.ClientSettings.PersistLogonData Then
            Return ToPKD(_Mediahandler.GetPubKey(issuer, keyID, _ClientSettings.MediaPath))
        Else
            Dim keys As New List(Of PublicKeyData)
            Dim gppkTX As New GreenPassPublicKeyTX
            gppkTX.Issuer = issuer
            gppkTX.KeyID = keyID
            Dim TrO As New Transaction(eTransType.GreenPassPublicKey, gppkTX)
            _clientCom.Communicate(TrO)
            For Each gppk As GreenPassPublicKeyRX In TrO.getAll(Of GreenPassPublicKeyRX)()
                keys.Add(ToPKD(gppk))
            Next
            If keys.Count > 0 Then
                Return keys(0)
            Else
                Return Nothing
            End If
        End If
    End Function

    ''' <summary>
    ''' With persisted logon data the stored keys are converted, with Nothing turned into an empty
    ''' list; otherwise one server request is sent per call and every returned key is converted.
    ''' </summary>
    Public Function GetAllPublicKeys(issuer As eGreenPassIssuer) As List(Of PublicKeyData) Implements HealthCheck.IPublicKeyProvider.GetAllPublicKeys
        If Me.ClientSettings.PersistLogonData Then
            Dim storedKeys As List(Of GreenPassPublicKeyRX) = _Mediahandler.GetPubKeys(issuer, _ClientSettings.MediaPath)
            If storedKeys Is Nothing Then
                Return New List(Of PublicKeyData)
            Else
                Return storedKeys.Select(Function(gppk As GreenPassPublicKeyRX) ToPKD(gppk)).ToList()
            End If
        Else
            Dim keys As New List(Of PublicKeyData)
            Dim gppkTX As New GreenPassPublicKeyTX
            gppkTX.Issuer = issuer
            gppkTX.KeyID = ""
            Dim TrO As New Transaction(eTransType.GreenPassPublicKey, gppkTX)
            _clientCom.Communicate(TrO)
            For Each gppk As GreenPassPublicKeyRX In TrO.getAll(Of GreenPassPublicKeyRX)()
                keys.Add(ToPKD(gppk))
            Next
            Return keys
        End If
    End Function

    ''' <summary>
    ''' The RSA instance is built on first use from the server identifier key of the current logon
    ''' and then kept for all later calls.
    ''' </summary>
    Public Function EncryptAsym(rawData As Byte()) As Byte() Implements HealthCheck.ICryptoProvider.EncryptAsym
        If _RSAProvider Is Nothing Then
            _RSAProvider = New Crypt2018.RSAInstance(_LogonRX.ServerIdentifierPublicKey, False)
        End If
        Return _RSAProvider.EncryptData(rawData)
    End Function

    ''' <summary>
    ''' EncryptSym and DecryptSym pass key and IV straight through to Crypt2018 and keep no state.
    ''' </summary>
    Public Function EncryptSym(rawData As Byte(), aesKey As Byte(), aesIV As Byte()) As Byte() Implements HealthCheck.ICryptoProvider.EncryptSym
        Return Crypt2018.EncryptPlain(rawData, aesKey, aesIV)
    End Function

    Public Function DecryptSym(encryptedData As Byte(), aesKey As Byte(), aesIV As Byte()) As Byte() Implements HealthCheck.ICryptoProvider.DecryptSym
        Return Crypt2018.DecryptPlain(encryptedData, aesKey, aesIV)
    End Function
#End Region

    Enum eMessageType
        Other
        TSConnectionNotOK 'This is the message state switching the background offline copy-mode in SYNC
        DongleWarning
        Relogon
    End Enum

    ''' <summary>
    ''' Passed to the application's message delegate; the SeverityText set in this file is always
    ''' "Info".
    ''' </summary>
    Public Structure ServerMessage
        Public Type As eMessageType
        Public Text As String
        Public SeverityText As String
    End Structure

    ''' <summary>
    ''' This internal variable shall be used to determine if it's the first call to relogon by different threads => locks relogon.
    ''' This is to keep the Application from doing different logins at the same time starting with login
    ''' and doing multiple logins at the same time. In such a case one of these would be successfull which can lead to confusion
    ''' We do block relogon here that multiple calls result in priorisation of a user-influenced relogon by link another failure call
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _RelogonLock As Object = New Object

    Public Property ClientSupportsScanFinish As Boolean
        Get
            Return _ClientSupportsScanFinish
        End Get
        Set(value As Boolean)
            _ClientSupportsScanFinish = value
        End Set
    End Property

    ''' <summary>
    ''' Barcodes up to 100 characters, and empty ones, are returned unchanged; longer ones are
    ''' replaced by a fixed prefix plus the current Unix time in milliseconds, so a 101-character
    ''' barcode never appears in full.
    ''' </summary>
    Private Function AnonymizeLongBarcodes(bc As String) As String
        If String.IsNullOrEmpty(bc) Then
            Return bc
        ElseIf bc.Length > 100 Then
            Dim unixMs As Long = CLng((DateTime.UtcNow - New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds)
            Return "ExcessLenghtBarcode" & unixMs.ToString
        Else
            Return bc
        End If
    End Function

End Class
