' Background threads probe a primary server connection and an optional secondary one, time each
' round trip, and turn the results into connection-state flags. ConnectionChecker runs a loop on
' its own thread that sends a ComTest transaction with piggybacked device data and passes the
' latency (or -1 on failure, 0 when shutdown interrupts) to a delegate. ConnectionDecider owns one
' checker per node, and its Register*Result callbacks feed a one-minute NodeResult window per
' node. It then sets or clears eConnectionFlags through EnsureFlag/RemoveFlag, which notify
' IConnectionStateChanged. The ConnectionIsOKFor_* properties read those flags for the active
' node, and ConnStatsProvider keeps timed latency samples that it summarizes on request.
Imports System.Threading
Imports lantavel.selnozo.access.TransObjects.TransDef

''' <summary>
''' Probes one ClientCom_Base on a dedicated background thread; the constructor starts that thread
''' at once, so the first callback can arrive before the constructor returns.
''' </summary>
Friend Class ConnectionChecker

    ''' <summary>
    ''' Receives the latency in ms, -1 when the server could not be reached or the check threw, and
    ''' 0 when shutdown was seen partway through a check.
    ''' </summary>
    Friend Delegate Sub ConnectionChecked(ByVal result As Integer)
    ''' <summary>
    ''' Receives exceptions caught inside a check; the check itself still returns -1 to its caller.
    ''' </summary>
    Friend Delegate Sub ConnectionCheckError(ByVal ex As Exception)

    ''' <summary>
    ''' beginCheck starts a thread only while this is Nothing, so ReInit must clear it after joining
    ''' the old thread before a new loop can start.
    ''' </summary>
    Private _checkThread As Thread
    Private _client As ClientCom_Base
    Private _Shutdown As Boolean = False
    Private _pause As Boolean = False
    ''' <summary>
    ''' Reused for every probe: its payload list is cleared at the start of each check, and the
    ''' reply is read back from this same object after Communicate.
    ''' </summary>
    Private _checkTrO As New Transaction(TransDef.eTransType.ComTest, New TransDef.ComTestTX)
    Private _CorrectDateTime As Boolean
    Private _PiggyBackDataProvider As IPiggyBackDataProvider
    Private _connecktionCheckedDelegate As ConnectionChecked
    Private _connecktionCheckErrorDelegate As ConnectionCheckError
    Private _ThreadName As String
    ''' <summary>
    ''' Start time of the current loop iteration; the loop waits until 5 s after it before probing
    ''' again.
    ''' </summary>
    Private _LastCheckStartUTC As Date = New Date(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' Reused request payload; its fields are refreshed only when the piggyback provider is
    ''' initialized, otherwise the previous values are sent again.
    ''' </summary>
    Private _TX As New ComTestTX
    Private _LastBatteryStats As BatteryStats
    ''' <summary>
    ''' Starts far in the past so the first clock correction is allowed at once; afterwards it
    ''' limits corrections to one per 10 minutes.
    ''' </summary>
    Private _LastTimeSetUTC As New Date(2000, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    Private _onlyRelay As Boolean = False
    ''' <summary>
    ''' Holds up to 60 samples, each counted for 60 s; a slot is reused once its sample is older
    ''' than that.
    ''' </summary>
    Private _connStatsProvider As New ConnStatsProvider(60, 60)
    ''' <summary>
    ''' Serializes the loop thread and external callers such as ConnectionDecider.ManuallyOnline,
    ''' which share _checkTrO, _TX and the stats provider.
    ''' </summary>
    Private ReadOnly _checkLock As New Object

    ''' <summary>
    ''' Non-STA checker for connections to the server
    ''' </summary>
    ''' <param name="callback">Delegate to call back after the check completed</param>
    ''' <param name="client">Connection</param>
    ''' <param name="correctDateTime">Correct the local time from the server time</param>
    ''' <param name="piggyBackData">object to access data to be piggy backed.</param>
    ''' <remarks></remarks>
    Friend Sub New(ByVal callback As ConnectionChecked, ByVal client As ClientCom_Base, _
                   ByVal correctDateTime As Boolean, ByVal piggyBackData As IPiggyBackDataProvider, _
                   ByVal threadName As String, ByVal checkErrorDelegate As ConnectionCheckError)

        _ThreadName = threadName
        _connecktionCheckedDelegate = callback
        _connecktionCheckErrorDelegate = checkErrorDelegate
        _client = client
        _CorrectDateTime = correctDateTime
        _PiggyBackDataProvider = piggyBackData

        ' The thread starts here, so the owner's callbacks may run before the owner has stored
        ' this instance.
        beginCheck()

    End Sub

    ''' <summary>
    ''' After Shutdown, waits up to 100 × 10 ms = 1 s for the old thread to end and throws if it is
    ''' still alive; if the checker was never shut down, the running thread is kept and only the
    ''' provider is swapped.
    ''' </summary>
    Friend Sub ReInit(ByVal piggyBackData As IPiggyBackDataProvider)

        If _Shutdown AndAlso _checkThread IsNot Nothing Then
            For i As Integer = 1 To 100
                If _checkThread.Join(10) Then
                    _checkThread = Nothing
                    Exit For
                End If
            Next
            If _checkThread IsNot Nothing Then Throw New ApplicationException("ConnectionChecker wasn't shut down correctly, please fully re-start the app")
        End If
        ' Cleared only after the old thread is gone, so an old loop cannot see the flag drop and
        ' keep running beside the new one.
        _Shutdown = False

        _PiggyBackDataProvider = piggyBackData

        beginCheck()

    End Sub

    Private Sub beginCheck()

        If _checkThread Is Nothing Then
            _checkThread = New Thread(AddressOf checkloop)
            ' A background thread does not keep the process alive if Shutdown is never called.
            _checkThread.IsBackground = True
            _checkThread.Name = _ThreadName
            _checkThread.Start()
        End If

    End Sub

    ''' <summary>
    ''' Sets the stop flag, then runs 1000 Join(10) rounds, calling the progress callback once per
    ''' round, and finally calls Abort. If the thread is still busy, this takes about 10 s. Any
    ''' exception from Join, the callback or Abort is swallowed.
    ''' </summary>
    Friend Sub Shutdown(ByVal shutDownInProgressCallback As ClientSession.ShutDownInProgressCallback)

        _Shutdown = True
        Dim scheckThread As Thread = _checkThread
        Try
            If scheckThread IsNot Nothing Then
                For i As Integer = 1 To 1000
                    scheckThread.Join(10)
                    If shutDownInProgressCallback IsNot Nothing Then shutDownInProgressCallback.Invoke()
                Next
                scheckThread.Abort()

            End If
        Catch ex As Exception
        End Try

        ' Only the local copy is cleared; the field keeps the thread, which lets ReInit join it
        ' before starting a new one.
        scheckThread = Nothing

    End Sub


    ''' <summary>
    ''' While True, the loop keeps pacing itself but neither probes nor calls back, so the owner's
    ''' flags keep their last values.
    ''' </summary>
    Friend Property Pause() As Boolean
        Get
            Return _pause
        End Get
        Set(ByVal value As Boolean)
            _pause = value
        End Set
    End Property
    ''' <summary>
    ''' Each pass stamps its start, probes unless paused, waits in 100 ms steps until 5 s after the
    ''' start, and sleeps another 100 ms in Finally. Example: a 1.2 s probe is followed by about 3.8
    ''' s of waiting, so the next probe starts about 5.1 s after the previous one.
    ''' </summary>
    Private Sub checkloop()

        Do While Not _Shutdown
            Try
                _LastCheckStartUTC = Date.UtcNow
                If Not _pause Then _connecktionCheckedDelegate.Invoke(checkConnectionAndRespondLatency_ms())

                For i As Integer = 1 To 50
                    ' When the probe itself took longer than 5 s, this exits at once and the next
                    ' probe follows after only the 100 ms in Finally.
                    If _LastCheckStartUTC.AddSeconds(5) < Date.UtcNow Then
                        Exit For
                    Else
                        Thread.Sleep(100)
                        If _Shutdown Then Exit Sub
                    End If
                Next
            Finally
                Thread.Sleep(100)
            End Try
        Loop

    End Sub


    ''' <summary>
    ''' Latency is the Benchmark.GetTickCount difference around Communicate alone. Called both by
    ''' the loop thread and directly by ConnectionDecider.ManuallyOnline; the lock keeps the two
    ''' from mixing the shared transaction.
    ''' </summary>
    Friend Function checkConnectionAndRespondLatency_ms() As Integer

        SyncLock _checkLock
        Try

            ' The shutdown test is repeated before each slow step so that Shutdown is not held up
            ' by network work; 0 tells the caller "interrupted" rather than "failed".
            If _Shutdown Then Return 0

            _checkTrO.ClearPayloadList()
            ' Without an initialized provider, _TX goes out with whatever it held from the last
            ' check.
            If _PiggyBackDataProvider IsNot Nothing AndAlso _PiggyBackDataProvider.IsInitialized Then
                Try
                    ' A failing battery read is ignored and the previous stats are resent.
                    _LastBatteryStats = _PiggyBackDataProvider.BatteryStatus
                Catch ex As Exception

                End Try
                _TX.BatteryStatus = _LastBatteryStats
                _TX.CurAreaChangeID = _PiggyBackDataProvider.CurrentAreaChangeID
                _TX.CurSourceAreaID = _PiggyBackDataProvider.CurrentSourceAreaID
                _TX.CurTargetAreaID = _PiggyBackDataProvider.CurrentTargetAreaID
                _TX.ConnStats_PrimaryConnection = _PiggyBackDataProvider.PrimaryConnectionStatus
                _TX.ConnStats_SecondaryConnection = _PiggyBackDataProvider.SecondaryConnectionStatus
            End If
            _checkTrO.addPayLoad(TransDef.eTransType.ComTest, _TX)

            If _Shutdown Then Return 0
            ' A failed basic check returns -1 without adding a sample to _connStatsProvider,
            ' unlike an exception, which does add one.
            If Not _client.CheckBasicConnectivity() Then Return -1
            ' Timing starts after the connectivity test, so only the Communicate round trip is
            ' measured.
            Dim startTime_ms As Long = Benchmark.GetTickCount

            If _Shutdown Then Return 0
            _client.Communicate(_checkTrO)
            If _Shutdown Then Return 0

            Dim latency As Integer = Benchmark.GetTickCount - startTime_ms
            ' Only completed round trips are recorded here; the Catch block records -1 for
            ' failures that threw.
            _connStatsProvider.RegisterResult(latency)

            ' The reply is looked up in the same transaction that was sent, because the earlier
            ' ClearPayloadList leaves only this round's payloads.
            If _checkTrO.containsPayloadType(eTransType.ComTest) Then
                Dim comTestRX As TransDef.ComTestRX = _checkTrO.findFirstPayloadType(Of TransDef.ComTestRX)()

                ' Server times before 2015-01-01 are treated as unset and never applied.
                If _CorrectDateTime AndAlso comTestRX.ServerTimeUTC > New Date(2015, 1, 1) Then
                    Dim deltaT As TimeSpan = Date.UtcNow - comTestRX.ServerTimeUTC
                    ' Corrects only when the clocks differ by more than 10 s in either direction.
                    ' Example: local 12:00:30 and server 12:00:15 give deltaT = 15 s, so the time
                    ' is set.
                    If Math.Abs(deltaT.TotalSeconds) > 10 Then
                        Dim timeToSet As Date = DateTime.SpecifyKind(comTestRX.ServerTimeUTC, DateTimeKind.Utc)
                        ' Because _LastTimeSetUTC is taken after the check, the 10-minute throttle
                        ' is measured on the clock as it was just before it was set.
                        If _LastTimeSetUTC.AddMinutes(10) < Date.UtcNow Then
                            _LastTimeSetUTC = Date.UtcNow
                            lantavel.selnozo.access.TransObjects.Util.setTime(timeToSet)
                        End If
                    End If
                End If

                ' Any non-zero value means only a relay is reachable; ConnectionDecider reads this
                ' through OnlyRelayReachable after each callback.
                _onlyRelay = (comTestRX.OnlyRelayReachable <> 0)
            End If

            Return latency

        Catch ex As Exception
            ' An exception counts as a failed sample in the stats, goes to the error delegate
            ' while the lock is still held, and is returned as -1.
            _connStatsProvider.RegisterResult(-1)
            _connecktionCheckErrorDelegate.Invoke(ex)
            Return -1

        End Try
        End SyncLock

    End Function


    ''' <summary>
    ''' Reflects the last reply that contained a ComTest payload; a check that failed before getting
    ''' one leaves it unchanged.
    ''' </summary>
    Friend ReadOnly Property OnlyRelayReachable() As Boolean
        Get
            Return _onlyRelay
        End Get
    End Property

    ''' <summary>
    ''' Summary of the samples taken in the last 60 s; see ConnStatsProvider.getCurrentStats.
    ''' </summary>
    Friend ReadOnly Property GetConnStats() As TransDef.ConnectionStats
        Get
            Return _connStatsProvider.getCurrentStats()
        End Get
    End Property

End Class
''' <summary>
''' Will hold connection checkers for primary and backup server,
''' decides which connection to use for Online- and Admin-Scanning
''' </summary>
''' <remarks></remarks>
Friend Class ConnectionDecider

    Private _connCheckerComm_Primary As ClientCom_HTTP
    Private _connChecker_Primary As ConnectionChecker
    Private _connCheckerComm_Secondary As ClientCom_HTTP
    Private _connChecker_Secondary As ConnectionChecker

    ''' <summary>
    ''' Bit set of eConnectionFlags, written under _flagLock by EnsureFlag/RemoveFlag and read
    ''' without the lock by HasFlag and ConnectionState.
    ''' </summary>
    Private _CurConnectionState As ClientSession.eConnectionFlags
    Private _ClientSettings As ClientSettings
    Private _iConnStateChanged As IConnectionStateChanged
    ''' <summary>
    ''' Never below 5000 and only ever raised. Example: a setting of 3000 leaves 5000, and a setting
    ''' of 8000 gives 8000. NodeResult.RegisterResult gets this value, while exceededScanTimeout
    ''' gets the raw setting.
    ''' </summary>
    Private _ScanTimeout_ms As Integer = 5000
    ''' <summary>
    ''' Forces the next EnsureFlag/RemoveFlag to notify even if no flag changed; also set when a
    ''' change happened while no listener was attached.
    ''' </summary>
    Private _changeNotificationPending As Boolean = False
    Private ReadOnly _flagLock As New Object

    ''' <summary>
    ''' Expects the constructor to have built the primary objects. The settings are stored first
    ''' because RemoveFlag/EnsureFlag read BlockNodeSwitch, and the secondary checker is created,
    ''' stopped or restarted depending on FallbackURI.
    ''' </summary>
    Friend Sub ReInit(ByVal iConnStateChanged As IConnectionStateChanged, ByVal clientSettings As ClientSettings, _
                      ByVal startupConnState As ClientSession.eConnectionFlags, ByVal piggyBackData As IPiggyBackDataProvider)

        _iConnStateChanged = iConnStateChanged
        _CurConnectionState = startupConnState
        _ClientSettings = clientSettings
        _connCheckerComm_Primary.ReInit()
        ' If the primary checker was shut down, this blocks for up to 1 s while the old thread is
        ' joined.
        _connChecker_Primary.ReInit(piggyBackData)

        If clientSettings.ConnectionCheckTimeout_ms > _ScanTimeout_ms Then _ScanTimeout_ms = clientSettings.ConnectionCheckTimeout_ms

        ' Without a fallback URI, the secondary checker is stopped (this can take about 10 s) and
        ' dropped, and the configured flag is cleared.
        If _ClientSettings.FallbackURI Is Nothing Then
            RemoveFlag(ClientSession.eConnectionFlags.secondaryNodeConfigured)
            If _connChecker_Secondary IsNot Nothing Then
                _connChecker_Secondary.Shutdown(Nothing)
                _connChecker_Secondary = Nothing
                _connChecker_Secondary = Nothing
            End If
        Else
            EnsureFlag(ClientSession.eConnectionFlags.secondaryNodeConfigured)
            ' Built the same way as in the constructor, and its thread starts immediately.
            If _connChecker_Secondary Is Nothing Then
                _connCheckerComm_Secondary = New ClientCom_HTTP(_ClientSettings, Nothing, piggyBackData, AddressOf SecondaryRelogon, False, True, False)
                _connChecker_Secondary = New ConnectionChecker(AddressOf RegisterSecondaryResult, _connCheckerComm_Secondary, _
                                                       CorrectDateAndTime, piggyBackData, "Terminal " & _ClientSettings.UserCredentials.TerminalNo & " - ConnectionChecker_Secondary", AddressOf RegisterCheckError)
            Else
                _connCheckerComm_Secondary.ReInit()
                _connChecker_Secondary.ReInit(piggyBackData)

            End If
        End If

        ' Makes the next flag call report the full state to the listener, even if the state is
        ' unchanged.
        _changeNotificationPending = True
    End Sub

    ''' <summary>
    ''' The settings and timeout are stored before the checkers are built because each checker
    ''' thread starts at once and calls RegisterPrimaryResult/RegisterSecondaryResult, which read
    ''' them. The NodeResult fields declared further down are initialized before this body runs.
    ''' </summary>
    Friend Sub New(ByVal iConnStateChanged As IConnectionStateChanged, ByVal clientSettings As ClientSettings, _
                   ByVal startupConnState As ClientSession.eConnectionFlags, ByVal piggyBackData As IPiggyBackDataProvider)

        _iConnStateChanged = iConnStateChanged
        _CurConnectionState = startupConnState
        _ClientSettings = clientSettings

        If clientSettings.ConnectionCheckTimeout_ms > _ScanTimeout_ms Then _ScanTimeout_ms = clientSettings.ConnectionCheckTimeout_ms

        _connCheckerComm_Primary = New ClientCom_HTTP(_ClientSettings, Nothing, piggyBackData, AddressOf PrimaryRelogon, True, False, False)
        _connChecker_Primary = New ConnectionChecker(AddressOf RegisterPrimaryResult, _connCheckerComm_Primary, _
                                                     CorrectDateAndTime, piggyBackData, "Terminal " & _ClientSettings.UserCredentials.TerminalNo & " - ConnectionChecker_Primary", AddressOf RegisterCheckError)

        ' The secondary checker and its flag exist only when a fallback URI is configured;
        ' otherwise the flag stays as given in startupConnState.
        If _ClientSettings.FallbackURI IsNot Nothing Then
            EnsureFlag(ClientSession.eConnectionFlags.secondaryNodeConfigured)
            _connCheckerComm_Secondary = New ClientCom_HTTP(_ClientSettings, Nothing, piggyBackData, AddressOf SecondaryRelogon, False, True, False)
            _connChecker_Secondary = New ConnectionChecker(AddressOf RegisterSecondaryResult, _connCheckerComm_Secondary, _
                                                   CorrectDateAndTime, piggyBackData, "Terminal " & _ClientSettings.UserCredentials.TerminalNo & " - ConnectionChecker_Secondary", AddressOf RegisterCheckError)
        End If

        _changeNotificationPending = True

    End Sub


    ''' <summary>
    ''' Clock correction from server time is enabled only for Windows CE and Windows Mobile clients.
    ''' </summary>
    Private ReadOnly Property CorrectDateAndTime() As Boolean
        Get
            Return _ClientSettings.ClientOSType = TransDef.eClientOSType.WindowsCE OrElse _ClientSettings.ClientOSType = TransDef.eClientOSType.WindowsMobile
        End Get
    End Property


    Friend ReadOnly Property PrimaryConnStats() As TransDef.ConnectionStats
        Get
            Return _connChecker_Primary.GetConnStats
        End Get
    End Property

    ''' <summary>
    ''' Without a secondary checker, this reports the same all-zero stats as an empty sample window.
    ''' </summary>
    Friend ReadOnly Property SecondaryConnStats() As TransDef.ConnectionStats
        Get
            If _connChecker_Secondary IsNot Nothing Then
                Return _connChecker_Secondary.GetConnStats
            Else
                Return New TransDef.ConnectionStats(0, 0, 0)
            End If
        End Get
    End Property

    ''' <summary>
    ''' A relogon request from the primary HTTP client is forwarded only while the primary is the
    ''' active node; SecondaryRelogon does the opposite, so only the active node's client can
    ''' trigger one.
    ''' </summary>
    Private Sub PrimaryRelogon(ByVal TrO As Transaction)
        If Not Me.HasFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode) Then _ClientSettings.InternalRelogonDelegate.Invoke(TrO)
    End Sub

    Private Sub SecondaryRelogon(ByVal TrO As Transaction)
        If Me.HasFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode) Then _ClientSettings.InternalRelogonDelegate.Invoke(TrO)
    End Sub

    ''' <summary>
    ''' True only if every bit of flag is set, so a combined flag requires all of its parts.
    ''' </summary>
    Private ReadOnly Property HasFlag(ByVal flag As ClientSession.eConnectionFlags) As Boolean
        Get
            Return (_CurConnectionState And flag) = flag
        End Get
    End Property

    ''' <summary>
    ''' Does nothing at all while BlockNodeSwitch is set, which freezes every flag, not just the
    ''' node choice. Otherwise it sets the bit under the lock and keeps the old value to detect a
    ''' change. The listener is called outside the lock.
    ''' </summary>
    Private Sub EnsureFlag(ByVal flag As ClientSession.eConnectionFlags)
        If _ClientSettings.BlockNodeSwitch Then Return

        Dim tempFlags As ClientSession.eConnectionFlags
        SyncLock _flagLock
            tempFlags = _CurConnectionState
            _CurConnectionState = _CurConnectionState Or flag
        End SyncLock

        ' Mirrors the active-node bit into the settings so that other users of ClientSettings see
        ' which node is in use.
        If flag = ClientSession.eConnectionFlags.runningOnSecondaryNode Then
            _ClientSettings.RunningOnSecondaryNode = ((_CurConnectionState And ClientSession.eConnectionFlags.runningOnSecondaryNode) = ClientSession.eConnectionFlags.runningOnSecondaryNode)
        End If

        ' Example: with the state already containing flag, the Or changes nothing, so the listener
        ' is called only if a notification is pending. Without a listener, the notification stays
        ' pending for the next call.
        If _changeNotificationPending OrElse tempFlags <> _CurConnectionState Then
            If _iConnStateChanged IsNot Nothing Then
                _iConnStateChanged.ConnectionStateChanged(_CurConnectionState)
                _changeNotificationPending = False
            Else
                _changeNotificationPending = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mirror of EnsureFlag that clears the bit with And Not, with the same BlockNodeSwitch,
    ''' mirroring and notification rules.
    ''' </summary>
    Private Sub RemoveFlag(ByVal flag As ClientSession.eConnectionFlags)
        If _ClientSettings.BlockNodeSwitch Then Return

        Dim tempFlags As ClientSession.eConnectionFlags
        SyncLock _flagLock
            tempFlags = _CurConnectionState
            _CurConnectionState = _CurConnectionState And (Not flag)
        End SyncLock

        If flag = ClientSession.eConnectionFlags.runningOnSecondaryNode Then
            _ClientSettings.RunningOnSecondaryNode = ((_CurConnectionState And ClientSession.eConnectionFlags.runningOnSecondaryNode) = ClientSession.eConnectionFlags.runningOnSecondaryNode)
        End If

        If _changeNotificationPending OrElse tempFlags <> _CurConnectionState Then
            If _iConnStateChanged IsNot Nothing Then
                _iConnStateChanged.ConnectionStateChanged(_CurConnectionState)
                _changeNotificationPending = False
            Else
                _changeNotificationPending = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does not notify by itself; a pending notification reaches the new listener at the next
    ''' EnsureFlag or RemoveFlag.
    ''' </summary>
    Friend Sub SetIConnectionStateChanged(ByVal iConnStateChanged As IConnectionStateChanged)
        _iConnStateChanged = iConnStateChanged
    End Sub


    Friend Sub SetCapacityFrontend(ByVal capFE As ICapacityFrontend)

    End Sub


    ''' <summary>
    ''' Online scanning needs the active node to be both available and fast enough, according to its
    ''' latest NodeResult evaluation.
    ''' </summary>
    Friend ReadOnly Property ConnectionIsOKFor_ScanningOnline() As Boolean
        Get
            If Me.HasFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode) Then
                Return Me.HasFlag(ClientSession.eConnectionFlags.secondaryConnectionIsFastEnoughForOnlineScanning) And Me.HasFlag(ClientSession.eConnectionFlags.secondaryNodeAvailable)
            Else
                Return Me.HasFlag(ClientSession.eConnectionFlags.primaryConnectionIsFastEnoughForOnlineScanning) And Me.HasFlag(ClientSession.eConnectionFlags.primaryNodeAvailable)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Synchronization needs only the active node to be available, regardless of its speed or relay
    ''' status.
    ''' </summary>
    Friend ReadOnly Property ConnectionIsOKFor_Synchronization() As Boolean
        Get
            If Me.HasFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode) Then
                Return Me.HasFlag(ClientSession.eConnectionFlags.secondaryNodeAvailable)
            Else
                Return Me.HasFlag(ClientSession.eConnectionFlags.primaryNodeAvailable)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Administration also needs the active node to be reachable directly rather than only through
    ''' a relay.
    ''' </summary>
    Friend ReadOnly Property ConnectionIsOKFor_Administration() As Boolean
        Get
            If Me.HasFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode) Then
                Return Me.HasFlag(ClientSession.eConnectionFlags.secondaryNodeAvailable) AndAlso Not Me.HasFlag(ClientSession.eConnectionFlags.secondaryNodeIsRelayOnly)
            Else
                Return Me.HasFlag(ClientSession.eConnectionFlags.primaryNodeAvailable) AndAlso Not Me.HasFlag(ClientSession.eConnectionFlags.primaryNodeIsRelayOnly)
            End If
        End Get
    End Property

    Friend ReadOnly Property ConnectionState() As ClientSession.eConnectionFlags
        Get
            Return _CurConnectionState
        End Get
    End Property


    ''' <summary>
    ''' The checkers are stopped one after the other, so this can take twice the per-checker wait,
    ''' and the callback keeps firing during both waits.
    ''' </summary>
    Friend Sub ShutDown(ByVal shutDownInProgressCallback As ClientSession.ShutDownInProgressCallback)

        If _connChecker_Primary IsNot Nothing Then _connChecker_Primary.Shutdown(shutDownInProgressCallback)
        If _connChecker_Secondary IsNot Nothing Then _connChecker_Secondary.Shutdown(shutDownInProgressCallback)

    End Sub


    ''' <summary>
    ''' Runs on the primary checker's thread after every probe. It records the result, updates the
    ''' relay flag, may switch back to the primary, and then classifies the primary as down,
    ''' degraded or healthy. A 0 from an interrupted check is stored as a valid 0 ms response.
    ''' </summary>
    Friend Sub RegisterPrimaryResult(ByVal result_ms As Integer)

        EnsureFlag(ClientSession.eConnectionFlags.primaryConnectionChecked)
        _PrimaryNodeResults.RegisterResult(result_ms, _ScanTimeout_ms)

        ' The first result can come in before the checker's constructor (which starts its thread) has returned.
        If _connChecker_Primary?.OnlyRelayReachable Then
            EnsureFlag(ClientSession.eConnectionFlags.primaryNodeIsRelayOnly)
        Else
            ' While the checker field is still Nothing, the null-conditional yields Nothing, which
            ' If treats as False, so the relay flag is cleared.
            RemoveFlag(ClientSession.eConnectionFlags.primaryNodeIsRelayOnly)
        End If

        ' PLCount is the number of timeouts in the last minute, or 999 when there was no valid
        ' response. Example: primary 1 and secondary 2 gives 1 <= 2, so the primary becomes active
        ' again.
        If Me.HasFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode) AndAlso _PrimaryNodeResults.PLCount <= _SecondaryNodeResults.PLCount Then
            RemoveFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode)
        End If

        Dim PrimaryNodeWorsening As Boolean = False

        ' Two failures in a row (or a single failure when the window holds only one result) mark
        ' the primary as unavailable.
        If _PrimaryNodeResults.LastTwoAttemptsFailed Then
            RemoveFlag(ClientSession.eConnectionFlags.primaryNodeAvailable)
            RemoveFlag(ClientSession.eConnectionFlags.primaryConnectionIsFastEnoughForOnlineScanning)
            PrimaryNodeWorsening = True
        ElseIf _PrimaryNodeResults.countTimeouts > 0 AndAlso _PrimaryNodeResults.isNoRecovery Then
            EnsureFlag(ClientSession.eConnectionFlags.primaryNodeAvailable)
            RemoveFlag(ClientSession.eConnectionFlags.primaryConnectionIsFastEnoughForOnlineScanning)
            PrimaryNodeWorsening = True
        Else
            ' When the primary is healthy, the active node returns to it, unless admin traffic is
            ' meant to run on the secondary.
            EnsureFlag(ClientSession.eConnectionFlags.primaryNodeAvailable)
            If Not _ClientSettings.UseSecondaryConnectionForAdminTransactions Then
                RemoveFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode)
            End If

            ' Example with a setting of 3000 (so _ScanTimeout_ms is 5000): a single 5200 ms
            ' result, or an average of 3050 ms over [2500, 3600], removes online scanning.
            If _PrimaryNodeResults.exceededScanTimeout(_ClientSettings.ConnectionCheckTimeout_ms) Then
                'We won't scan online if we exceeded the scan request PL that was defined in capacity parameter #8
                'The termina will continue working online though and fill up a positive connection state up to 5000ms PL.
                RemoveFlag(ClientSession.eConnectionFlags.primaryConnectionIsFastEnoughForOnlineScanning)
            Else
                EnsureFlag(ClientSession.eConnectionFlags.primaryConnectionIsFastEnoughForOnlineScanning)
            End If
        End If

        ' When the primary is worsening, the secondary takes over only if it is available and had
        ' fewer timeouts in the last minute; otherwise the primary stays active.
        If PrimaryNodeWorsening Then
            If Me.HasFlag(ClientSession.eConnectionFlags.secondaryNodeAvailable) AndAlso _PrimaryNodeResults.PLCount > _SecondaryNodeResults.PLCount Then
                EnsureFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode)
            Else
                RemoveFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Mirrors RegisterPrimaryResult for the secondary node, with two differences: the secondary is
    ''' marked unavailable only when the whole window has no valid response, and switching back
    ''' requires the primary to be available.
    ''' </summary>
    Friend Sub RegisterSecondaryResult(ByVal result_ms As Integer)

        EnsureFlag(ClientSession.eConnectionFlags.secondaryConnectionChecked)
        _SecondaryNodeResults.RegisterResult(result_ms, _ScanTimeout_ms)

        ' The first result can come in before the checker's constructor (which starts its thread) has returned.
        If _connChecker_Secondary?.OnlyRelayReachable Then
            EnsureFlag(ClientSession.eConnectionFlags.secondaryNodeIsRelayOnly)
        Else
            RemoveFlag(ClientSession.eConnectionFlags.secondaryNodeIsRelayOnly)
        End If

        ' Unlike the primary path, this switch-back also requires primaryNodeAvailable, because a
        ' down primary would otherwise be chosen on a tie.
        If Me.HasFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode) AndAlso Me.HasFlag(ClientSession.eConnectionFlags.primaryNodeAvailable) _
                    AndAlso _PrimaryNodeResults.PLCount <= _SecondaryNodeResults.PLCount Then

            RemoveFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode)
        End If

        Dim SecondaryNodeWorsening As Boolean = False


        If _SecondaryNodeResults.countValidResponseTimes = 0 Then
            RemoveFlag(ClientSession.eConnectionFlags.secondaryNodeAvailable)
            RemoveFlag(ClientSession.eConnectionFlags.secondaryConnectionIsFastEnoughForOnlineScanning)
            SecondaryNodeWorsening = True
        ElseIf _SecondaryNodeResults.countTimeouts > 0 AndAlso _SecondaryNodeResults.isNoRecovery Then
            EnsureFlag(ClientSession.eConnectionFlags.secondaryNodeAvailable)
            RemoveFlag(ClientSession.eConnectionFlags.secondaryConnectionIsFastEnoughForOnlineScanning)
            SecondaryNodeWorsening = True
        Else
            EnsureFlag(ClientSession.eConnectionFlags.secondaryNodeAvailable)
            ' With secondary-for-admin configured, a healthy secondary becomes active here, while
            ' the primary path at the same point deliberately leaves the node unchanged.
            If _ClientSettings.UseSecondaryConnectionForAdminTransactions Then
                EnsureFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode)
            End If

            If _SecondaryNodeResults.exceededScanTimeout(_ClientSettings.ConnectionCheckTimeout_ms) Then
                'We won't scan online if we exceeded the scan request PL that was defined in capacity parameter #8
                'The termina will continue working online though and fill up a positive connection state up to 5000ms PL.
                RemoveFlag(ClientSession.eConnectionFlags.secondaryConnectionIsFastEnoughForOnlineScanning)
            Else
                EnsureFlag(ClientSession.eConnectionFlags.secondaryConnectionIsFastEnoughForOnlineScanning)
            End If
        End If

        ' This requires strictly fewer timeouts on the primary, whereas the check above accepts a
        ' tie.
        If SecondaryNodeWorsening AndAlso Me.HasFlag(ClientSession.eConnectionFlags.primaryNodeAvailable) AndAlso _PrimaryNodeResults.PLCount < _SecondaryNodeResults.PLCount Then
            RemoveFlag(ClientSession.eConnectionFlags.runningOnSecondaryNode)
        End If


    End Sub

    ''' <summary>
    ''' One window per node, each written only from the matching checker's callback.
    ''' </summary>
    Private _PrimaryNodeResults As New NodeResult
    Private _SecondaryNodeResults As New NodeResult

    ''' <summary>
    ''' Sliding window of probe results from the last minute; every RegisterResult ages out old
    ''' entries, appends the new one and recomputes all aggregates from scratch.
    ''' </summary>
    Private Class NodeResult

        Private Structure CheckResult
            Public ResultDateUTC As Date
            Public ResultTime_ms As Integer
        End Structure

        ''' <summary>
        ''' Oldest first; the evaluation depends on this order to find the last two results.
        ''' </summary>
        Private _ResultList As New List(Of CheckResult)
        ''' <summary>
        ''' Scratch list, so that expired entries are not removed while _ResultList is being
        ''' enumerated.
        ''' </summary>
        Private _DeletionList As New List(Of CheckResult)
        Friend isNoRecovery As Boolean
        Friend sumValidResponseTimes_ms As Integer
        Friend countValidResponseTimes As Integer
        Friend countTimeouts As Integer
        Private exceededScanPL As Boolean

        Friend LastTwoAttemptsFailed As Boolean

        ''' <summary>
        ''' True if any result in the window exceeded the timeout given to RegisterResult, or if the
        ''' average of the valid responses exceeds scanTimeout_ms.
        ''' </summary>
        Friend ReadOnly Property exceededScanTimeout(ByVal scanTimeout_ms As Integer) As Boolean
            Get
                If exceededScanPL Then Return True
                ' "/" on two Integers yields a Double. Example: 6100 / 2 = 3050 > 3000 returns
                ' True.
                If sumValidResponseTimes_ms / countValidResponseTimes > scanTimeout_ms Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' An empty window gives 0; a window of only failures gives 999; otherwise it is the count
        ''' of timeouts. Example: [-1, 200, -1] gives 2.
        ''' </summary>
        Friend ReadOnly Property PLCount() As Integer
            Get
                If _ResultList.Count > 0 AndAlso countValidResponseTimes = 0 Then Return 999
                Return countTimeouts
            End Get
        End Property

        ''' <summary>
        ''' Results of -1 are timeouts, and anything else is a valid response time. The loop walks
        ''' the whole window, leaving prevResult_ms and lastResult_ms holding the last two entries.
        ''' </summary>
        Friend Sub RegisterResult(ByVal result_ms As Integer, ByVal scanTimeout_ms As Integer)

            ClearList()
            _ResultList.Add(New CheckResult() With {.ResultDateUTC = Date.UtcNow, .ResultTime_ms = result_ms})
            Dim prevResult_ms, lastResult_ms As Integer
            ' Starting at -1 makes the first entry's predecessor count as a failure.
            lastResult_ms = -1 : isNoRecovery = False

            sumValidResponseTimes_ms = 0 : countValidResponseTimes = 0 : countTimeouts = 0
            exceededScanPL = False

            For Each chk As CheckResult In _ResultList
                prevResult_ms = lastResult_ms
                lastResult_ms = chk.ResultTime_ms
                ' Set whenever a valid result is followed by a failure anywhere in the window, so
                ' it stays True until that entry is more than a minute old.
                If prevResult_ms > -1 AndAlso lastResult_ms = -1 Then isNoRecovery = True
                If lastResult_ms > -1 Then
                    sumValidResponseTimes_ms += lastResult_ms
                    countValidResponseTimes += 1
                Else
                    countTimeouts += 1
                End If
                ' A failure (-1) can never trip this, because it is compared against a
                ' non-negative timeout.
                If lastResult_ms > scanTimeout_ms Then exceededScanPL = True
            Next

            ' With a single entry, prevResult_ms is still -1, so isNoRecovery is always True after
            ' the first sample.
            If prevResult_ms = -1 OrElse lastResult_ms = -1 Then isNoRecovery = True

            ' A single failed result in an otherwise empty window also counts as two failed
            ' attempts.
            If prevResult_ms = -1 And lastResult_ms = -1 Then
                LastTwoAttemptsFailed = True
            Else
                LastTwoAttemptsFailed = False
            End If

        End Sub

        ''' <summary>
        ''' Removes the entries older than one minute, measured against the current UTC time.
        ''' </summary>
        Private Sub ClearList()

            For Each rslt As CheckResult In _ResultList
                If rslt.ResultDateUTC.AddMinutes(1) < Date.UtcNow Then _DeletionList.Add(rslt)
            Next

            For Each rslt As CheckResult In _DeletionList
                _ResultList.Remove(rslt)
            Next

            _DeletionList.Clear()

        End Sub

    End Class

    ''' <summary>
    ''' Called on a checker thread; the exception is dropped when no listener is attached.
    ''' </summary>
    Friend Sub RegisterCheckError(ByVal ex As Exception)

        If _iConnStateChanged IsNot Nothing Then _iConnStateChanged.ConnectionErrorOccured(ex)

    End Sub

    ''' <summary>
    ''' Marks both nodes as checked but unavailable. The checker threads keep probing, so the next
    ''' result can restore availability, and while BlockNodeSwitch is set nothing changes.
    ''' </summary>
    Friend Sub ManuallyOffline()

        RemoveFlag(ClientSession.eConnectionFlags.primaryNodeAvailable)
        RemoveFlag(ClientSession.eConnectionFlags.secondaryNodeAvailable)

        EnsureFlag(ClientSession.eConnectionFlags.primaryConnectionChecked)
        EnsureFlag(ClientSession.eConnectionFlags.secondaryConnectionChecked)

    End Sub

    ''' <summary>
    ''' Runs a synchronous probe on the caller's thread, waiting for any check in progress on the
    ''' lock. The result is recorded only in the primary checker's stats, not in
    ''' _PrimaryNodeResults, and the callback is not invoked. A 0 from a shut-down checker is not
    ''' -1, so the flags are still set.
    ''' </summary>
    Friend Sub ManuallyOnline()

        If _connChecker_Primary.checkConnectionAndRespondLatency_ms() = -1 Then
            Throw New ApplicationException("Can't connect to server")
        Else
            EnsureFlag(ClientSession.eConnectionFlags.primaryNodeAvailable)
            EnsureFlag(ClientSession.eConnectionFlags.primaryConnectionChecked)
            EnsureFlag(ClientSession.eConnectionFlags.primaryConnectionIsFastEnoughForOnlineScanning)
        End If

    End Sub


End Class


''' <summary>
''' Volatile Memory-Class to compute the average latency of the last minute or so.
''' </summary>
''' <remarks></remarks>
Friend Class ConnStatsProvider

    ''' <summary>
    ''' One timed latency sample; a negative latency marks a failed check.
    ''' </summary>
    Private Structure StatsEntry
        Public EntryDateUTC As Date
        Public Latency As Integer
    End Structure

    ''' <summary>
    ''' Number of slots in use; slots at this index and above are never read.
    ''' </summary>
    Private _EntryCtr As Integer = 0
    Private _EntryArray() As StatsEntry
    Private _sampleLength_s As Integer = 0

    ''' <summary>
    ''' Allocates maxSamples fixed slots; a sample counts toward the stats for sampleLength_s
    ''' seconds.
    ''' </summary>
    Friend Sub New(ByVal maxSamples As Integer, ByVal sampleLength_s As Integer)
        ReDim _EntryArray(maxSamples - 1)
        _sampleLength_s = sampleLength_s
    End Sub


    ''' <summary>
    ''' Reuses the first expired or empty slot below _EntryCtr; otherwise it appends one. It throws
    ''' only when all slots hold samples younger than sampleLength_s.
    ''' </summary>
    Friend Sub RegisterResult(ByVal latency_ms As Integer)

        For i As Integer = 0 To _EntryCtr - 1
            Dim checkDate As Date = _EntryArray(i).EntryDateUTC
            ' Nothing here is the default Date, which an unused slot still holds.
            If checkDate = Nothing OrElse checkDate.AddSeconds(_sampleLength_s) < Date.UtcNow Then
                _EntryArray(i).EntryDateUTC = Date.UtcNow
                _EntryArray(i).Latency = latency_ms
                Exit Sub
            End If
        Next

        If _EntryCtr >= _EntryArray.Length Then Throw New ApplicationException("No space to register connection check")

        _EntryCtr += 1
        _EntryArray(_EntryCtr - 1).EntryDateUTC = Date.UtcNow
        _EntryArray(_EntryCtr - 1).Latency = latency_ms

    End Sub

    ''' <summary>
    ''' Walks from the top slot down and counts only samples younger than sampleLength_s. Expired
    ''' slots at the top shrink _EntryCtr. Example: with ctr = 4, slots 3 and 2 expired, slot 1 live
    ''' and slot 0 expired, ctr becomes 2 and slot 0 waits to be reused.
    ''' </summary>
    Friend Function getCurrentStats() As TransDef.ConnectionStats

        Dim countTotal As Integer = 0
        Dim countLatencyNotAvbl As Integer = 0
        Dim sumLatency As Integer = 0

        For i As Integer = _EntryCtr - 1 To 0 Step -1
            Dim checkDate As Date = _EntryArray(i).EntryDateUTC
            If checkDate = Nothing OrElse checkDate.AddSeconds(_sampleLength_s) < Date.UtcNow Then
                'EntryArray should be shortened correctly
                If i = _EntryCtr - 1 Then _EntryCtr -= 1
            Else
                countTotal += 1
                If _EntryArray(i).Latency < 0 Then
                    countLatencyNotAvbl += 1
                Else
                    sumLatency += _EntryArray(i).Latency
                End If
            End If
        Next

        ' An empty or fully expired window reports all zeros.
        If countTotal = 0 Then
            Return New TransDef.ConnectionStats(0, 0, 0)
        Else
            ' Counts are capped at 255 and the average at Int16.MaxValue. Failed samples add to
            ' the divisor but not to the sum. Example: 100, 300 and -1 give 400 / 3, which
            ' Convert.ToInt16 rounds to 133.
            Return New TransDef.ConnectionStats(Math.Min(countTotal, 255), Math.Min(countLatencyNotAvbl, 255), Convert.ToInt16(Math.Min((sumLatency / CDbl(countTotal)), Int16.MaxValue)))
        End If

    End Function

End Class
