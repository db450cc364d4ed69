''' <summary>
''' Holds the request pipeline that subclasses reuse by implementing send. Communicate merges
''' payloads queued through AddToNextTransaction into the outgoing Transaction, builds a header in
''' Legacy mode, attaches an auth token and sends. It then reads the reply for capacity figures, a
''' refreshed token, relogin and update signals, error payloads and server messages. Payloads taken
''' from the queue are put back whenever any step fails, so they travel with a later call. Header
''' numbers come from a counter shared by all instances.
''' </summary>
Public MustInherit Class ClientCom_Base

    Public Enum eConnectionMode
        Legacy
        Relay
    End Enum
    ''' <summary>
    ''' Set only after a send that raised no UnknownTypeException, and taken from the reply header.
    ''' </summary>
    Private _LastServerNodeName As String

    Public ReadOnly Property LastServerNodeName() As String
        Get

            Return _LastServerNodeName

        End Get
    End Property

    Protected ClientSettings As ClientSettings

    Public Delegate Sub RelogonDelegate(TrO As Transaction)

    ''' <summary>
    ''' When set, Communicate calls this instead of ClientSettings.InternalRelogonDelegate on a
    ''' reLogin reply.
    ''' </summary>
    Protected ComCheckerInternalRelogonDelegate As RelogonDelegate

    Protected MustOverride Sub send(TrO As Transaction)

    ''' <summary>
    ''' Shared across every instance, so transaction numbers keep rising across all clients in the
    ''' process. Interlocked.Increment keeps them distinct under concurrent calls.
    ''' </summary>
    Private Shared _TransactionCtr As Integer = 0

    Private _CapCache As CapacityCache

    Private _PiggyBackDataProvider As IPiggyBackDataProvider

    Private _forcedLogout As TransDef.ForcedLogoutDelegate

    Public Class CapacityCheckSettings
        Public CurrentDomainID As Integer
        Public CurrentTargetAreaID As Integer
    End Class

    Private Function CreateHeader() As TransactionHeader
        Dim ret As New TransactionHeader

        ret.direction = TransDef.eDirection.TX

        ret.language = ClientSettings.Language
        ret.ClientVersion = ClientSettings.ClientVersion
        ' A zero version from settings is replaced with this fixed default.
        If ret.ClientVersion = 0 Then ret.ClientVersion = 1061000
        ret.clientKind = ClientSettings.ClientKind

        ret.transactionNumber = Threading.Interlocked.Increment(_TransactionCtr)

        ret.ClientKey = ClientSettings.ClientKey

        ' Name, password and terminal go into the header only for UserAndPassword credentials. Token
        ' logins send an AuthToken payload instead.
        If ClientSettings.UserCredentials.CredentialType = ClientSession.UserCredential.eCredentialType.UserAndPassword Then
            ret.userName = ClientSettings.UserCredentials.Username
            ret.passWord = Util.eP(ClientSettings.UserCredentials.Password)
            ret.terminalNr = ClientSettings.UserCredentials.TerminalNo
        End If

        If _PiggyBackDataProvider IsNot Nothing Then
            ret.GeoLocation = _PiggyBackDataProvider.GeoLocation
        End If

        ret.ClientSupportsAuthTokens = ClientSettings.UseAuthToken

        Return ret
    End Function

    Protected Sub New(settings As ClientSettings, capCache As CapacityCache, piggyBackDataProvider As IPiggyBackDataProvider)
        ClientSettings = settings
        _CapCache = capCache
        _PiggyBackDataProvider = piggyBackDataProvider
    End Sub

    ''' <summary>
    ''' Incremented on each failed send and reset by a successful send or by ReInit.
    ''' </summary>
    Private _ConsecutiveSendErrors As Integer = 0

    Public Sub ReInit()
        _ConsecutiveSendErrors = 0
    End Sub

    Friend Property ForcedLogout() As TransDef.ForcedLogoutDelegate
        Get
            Return _forcedLogout
        End Get
        Set(ByVal value As TransDef.ForcedLogoutDelegate)
            _forcedLogout = value
        End Set
    End Property

    ''' <summary>
    ''' Turns a WebException that carries an HTTP response into a new WebException whose message
    ''' holds the status code and description. The When filter lets that new exception escape, while
    ''' any other failure inside, such as a failed cast, rethrows the original.
    ''' </summary>
    Friend Sub Communicate(TrO As Transaction)

        Try
            Communicate(TrO, ClientSettings.StandardMessageDelegate)
        Catch ex As System.Net.WebException
            If ex.[Response] IsNot Nothing Then
                Try
                    Dim httpWebResponse As System.Net.HttpWebResponse = CType(ex.[Response], System.Net.HttpWebResponse)
                    Throw New System.Net.WebException("Server call failed: " & CInt(httpWebResponse.StatusCode) & ", " & httpWebResponse.StatusDescription)
                Catch innerEx As Exception When Not TypeOf innerEx Is System.Net.WebException
                    Throw ex
                End Try
            End If
            Throw ex
        End Try

    End Sub

    Private Sub SendToPrimaryOrSecondary(TrO As Transaction)
        Try

            send(TrO)
            _ConsecutiveSendErrors = 0
        Catch ex As Exception

            _ConsecutiveSendErrors += 1

            Throw ex
        End Try
    End Sub


    Private Class AddedPayload
        Public TType As TransDef.eTransType
        Public Load As Object
    End Class

    Private ReadOnly _AddLock As New Object

    Private _AddToNextTransaction As New List(Of AddedPayload)

    Friend Sub AddToNextTransaction(ttype As TransDef.eTransType, o As Object)
        SyncLock _AddLock
            _AddToNextTransaction.Add(New AddedPayload() With {.Load = o, .TType = ttype})
        End SyncLock
    End Sub

    Private Function GetAddedPayloadSnapshot() As List(Of AddedPayload)
        ' Returns Nothing rather than an empty list when nothing is queued, and Communicate tests
        ' for that before merging or re-adding.
        If _AddToNextTransaction.Count = 0 Then Return Nothing

        Dim clonedList = New List(Of AddedPayload)

        ' Copying and removing under one lock takes the whole queue at once. Items queued after
        ' the lock is released wait for the next transaction.
        SyncLock _AddLock
            For Each payLoad In _AddToNextTransaction
                clonedList.Add(payLoad)
            Next

            For Each payLoad In clonedList
                _AddToNextTransaction.Remove(payLoad)
            Next
        End SyncLock

        Return clonedList
    End Function

    Private Sub ReAddPayloads(pl As List(Of AddedPayload))
        SyncLock _AddLock

            For Each payLoad In pl
                _AddToNextTransaction.Add(payLoad)
            Next
        End SyncLock
    End Sub

    Public Sub Communicate(TrO As Transaction, messageDelegate As ClientSession.messageDelegate)

        Dim pList = GetAddedPayloadSnapshot()

        If pList IsNot Nothing Then
            For Each retP In pList
                TrO.addPayLoad(retP.TType, retP.Load)
            Next
        End If

        ' Only Legacy mode builds the header here. In Relay mode TrO.Header must already be set,
        ' because it is read below.
        If ClientSettings.ConnectionMode = eConnectionMode.Legacy Then
            Dim head As TransactionHeader = CreateHeader()
            ' The header type comes from the first payload, so a Legacy transaction needs at least
            ' one payload here. The auth token added below never decides the type.
            head.transactionType = TrO.PayloadList(0).tType
            TrO.Header = head
        End If

        If ClientSettings.UseAuthToken _
            AndAlso ClientSettings.UserCredentials.CredentialType = ClientSession.UserCredential.eCredentialType.AuthToken Then
            TrO.addPayLoad(TransDef.eTransType.AuthToken, New TransDef.AuthTokenTX() With {.AuthToken = ClientSettings.UserCredentials.AuthToken.PlainAuthToken})
        End If

        ' The request is logged before sending only for Relay, admin or load-test clients, and
        ' comTest traffic is never logged.
        If ClientSettings.ConnectionMode = eConnectionMode.Relay _
            OrElse TrO.Header.clientKind = TransDef.eClientKind.admin _
            OrElse TrO.Header.clientKind = TransDef.eClientKind.lantavelLoadTest Then
            If (ClientSettings.LogDelegate IsNot Nothing) AndAlso (TrO.Header.transactionType <> TransDef.eTransType.comTest) Then
                ClientSettings.LogDelegate.Invoke(TrO.Header.transactionType, ObjectReflector.Reflect(TrO), Nothing, "")
            End If
        End If
        Try
            Try
                SendToPrimaryOrSecondary(TrO)
                UpdateCapacityCache(TrO)
                _LastServerNodeName = TrO.Header.ServerNodeName
            Catch ex As UnknownTypeException
                If (ClientSettings.LogDelegate IsNot Nothing) Then
                    ClientSettings.LogDelegate.Invoke(TrO.Header.transactionType, "", ex, "Catched UnknownTypeException!")
                End If
            End Try

            If ClientSettings.UseAuthToken Then
                Dim lstTokens As List(Of TransDef.AuthTokenRX) = TrO.getAll(Of TransDef.AuthTokenRX)()

                ' Only the first returned token is kept.
                If lstTokens.Count > 0 Then
                    ClientSettings.UserCredentials.UpdateAuthToken(lstTokens(0))
                End If
            End If

            ' changePassword replies are excluded, so a reLogin payload in them does not start a
            ' relogon.
            If ClientSettings.ConnectionMode = eConnectionMode.Legacy _
                AndAlso TrO.containsPayloadType(TransDef.eTransType.reLogin) _
                AndAlso TrO.Header.transactionType <> TransDef.eTransType.changePassword _
                Then
                If (ComCheckerInternalRelogonDelegate IsNot Nothing) Then
                    ComCheckerInternalRelogonDelegate(TrO)
                ElseIf (Me.ClientSettings.InternalRelogonDelegate IsNot Nothing) Then
                    Me.ClientSettings.InternalRelogonDelegate.Invoke(TrO)
                End If
            End If

            If TrO.containsPayloadType(TransDef.eTransType.err) Then
                Dim e As TransDef.errorRX = TrO.findFirstPayloadType(Of TransDef.errorRX)()

                ' For blocked accounts ForcedLogout is called before the error is raised. Every
                ' error payload ends in an EVACException, which also reaches the catch below and
                ' requeues the taken payloads.
                If e.errorType = EVACException.eErrorCode.User_blocked OrElse e.errorType = EVACException.eErrorCode.User_blocked_too_many_failed_logins Then
                    If ForcedLogout IsNot Nothing Then ForcedLogout.Invoke(TrO, e)
                End If

                Throw New EVACException(e)
            End If

            If ClientSettings.ConnectionMode = eConnectionMode.Legacy _
                AndAlso TrO.containsPayloadType(TransDef.eTransType.UpdateAvailable) _
                AndAlso (ClientSettings.InternalUpdateDelegate IsNot Nothing) Then
                ClientSettings.InternalUpdateDelegate.Invoke()
            End If

            If messageDelegate IsNot Nothing Then
                MessageHandler.CheckForMessages(TrO, messageDelegate)
            End If

            ' After a successful call only Relay and admin clients log the reply, so load-test
            ' clients are logged on the way out only.
            If ClientSettings.ConnectionMode = eConnectionMode.Relay _
                OrElse TrO.Header.clientKind = TransDef.eClientKind.admin Then
                If (ClientSettings.LogDelegate IsNot Nothing) AndAlso (TrO.Header.transactionType <> TransDef.eTransType.comTest) Then
                    ClientSettings.LogDelegate.Invoke(TrO.Header.transactionType, ObjectReflector.Reflect(TrO), Nothing, "")
                End If
            End If
        Catch ex As Exception

            ' The taken payloads go back on the queue so a failed call does not lose them. They
            ' are appended after anything queued in the meantime.
            If (pList IsNot Nothing) Then
                ReAddPayloads(pList)
            End If
            If (TrO.Header.transactionType <> TransDef.eTransType.comTest) Then
                If (ClientSettings.LogDelegate IsNot Nothing) Then
                    ' Relay and admin clients log the full reflected transaction; others log only
                    ' the type name.
                    If ClientSettings.ConnectionMode = eConnectionMode.Relay OrElse TrO.Header.clientKind = TransDef.eClientKind.admin Then
                        ClientSettings.LogDelegate.Invoke(TrO.Header.transactionType, ObjectReflector.Reflect(TrO), ex, "")
                    Else
                        ClientSettings.LogDelegate.Invoke(TrO.Header.transactionType, TrO.Header.transactionType.ToString(), ex, "Communication Error")
                    End If
                End If
            End If
            Throw ex
        End Try


    End Sub

    Protected Function GetTimeout_ms(tType As TransDef.eTransType) As Integer
        ' Example: with ConnectionCheckTimeout_ms at 3000, a scan gets 5000 and a comTest 10000.
        ' Sync transfers get a fixed 240000 (four minutes) and login 20000.
        Select Case tType
            Case TransDef.eTransType.scan, TransDef.eTransType.cancelScan, TransDef.eTransType.commitScan
                Return Math.Max(ClientSettings.ConnectionCheckTimeout_ms, 5000)
            Case TransDef.eTransType.comTest
                Return Math.Max(ClientSettings.ConnectionCheckTimeout_ms, 10000)
            Case TransDef.eTransType.clientSync_DL, TransDef.eTransType.clientSync_UL
                Return 240000
            Case TransDef.eTransType.login
                Return 20000
            Case Else
                Return ClientSettings.Timeout_ms
        End Select
    End Function

    Friend Function CheckBasicConnectivity() As Boolean
        Return True
    End Function

    Private Sub UpdateCapacityCache(TrO As Transaction)
        If _CapCache IsNot Nothing Then
            ' The payload type check gates the read of DomainAreaRX objects, and each area's
            ' figures are passed on to the cache.
            If TrO.containsPayloadType(TransDef.eTransType.domainAreaListElement) Then
                Dim capInfoList As List(Of TransDef.DomainAreaRX)

                capInfoList = TrO.getAll(Of TransDef.DomainAreaRX)()

                For Each ci As TransDef.DomainAreaRX In capInfoList
                    _CapCache.UpdateCapacityInfo(ci.AreaID, ci.TotalCapacity, ci.CurrentlyIn, ci.CountMultpleEntriesAsDistinctEntries)
                Next
            End If
        End If
    End Sub


End Class
