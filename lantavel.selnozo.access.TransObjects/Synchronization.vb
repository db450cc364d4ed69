' Runs a background thread that, while automatic mode is on and the connection checker allows it,
' uploads unsynced local scans and then downloads ticket and event-list batches into the local
' store until the server reports no new element ID. After each pass it idles or cleans up until
' the sync interval has passed. The object itself is a monitor lock, so only one synchronize pass
' runs at a time, whether it comes from the loop or from beginSynchronize. State and progress
' reach the front end through the Syncstate and SyncPercentage setters, which drop repeated values
' unless ten seconds have passed. Shutdown sets a flag that every loop polls, and ReInit waits for
' the old thread to end before starting a new one.
Imports System.Threading

Friend Class Synchronization
    '++++++++++++ Richtet automatische Synchronisierung ein
    Private _client As ClientCom_Base
    Private _syncState As ClientSession.eSyncState = ClientSession.eSyncState.idling 'Status der Synchronisierung
    Private _lastError As String = ""
    Private _SyncFrontend As ISyncFrontend
    ''' <summary>
    ''' Set in the Finally of every synchronize pass that got the lock, whether it succeeded or not.
    ''' </summary>
    Private _lastSyncDateUTC As Date = Date.UtcNow
    ''' <summary>
    ''' Polled by the syncer loop, CleanUpOrIdle and the download loop; Shutdown sets it and ReInit
    ''' clears it again.
    ''' </summary>
    Private _shutdown As Boolean = False
    Private _LocalStore As ILocalStore
    Private _connChecker As ConnectionDecider
    ''' <summary>
    ''' Not Nothing while a syncer thread exists; the thread resets it as its last step, which is
    ''' what ReInit waits for and what StartSyncerThread checks so that no second thread is started.
    ''' </summary>
    Private _SyncerThread As Thread

    Private _settings As ClientSettings
    ''' <summary>
    ''' The early start value forces a cleanup on the first idle pass; it only moves forward when a
    ''' cleanup deletes nothing, which then pauses cleanup for 60 seconds.
    ''' </summary>
    Private _lastCleanDBConfirmedUTC As Date = #1/1/2000#
    ''' <summary>
    ''' The early start values make the first percentage and state updates always reach the front
    ''' end, because the ten-second window has long expired.
    ''' </summary>
    Private _LastPercentageUpdate As Date = #1/1/2000#
    Private _LastStatusUpdate As Date = #1/1/2000#

    Private _SyncPercentage As Integer

    Friend Sub New(ByVal clientSettings As ClientSettings, ByVal owner As ISyncFrontend,
                   ByVal connChecker As ConnectionDecider, ByVal localDB As ILocalStore,
                   ByVal syncClient As ClientCom_Base)

        _SyncFrontend = owner
        _LocalStore = localDB
        _client = syncClient
        _settings = clientSettings
        _connChecker = connChecker
        ' Admin clients get a start batch count of 500 for ticket inserts; other client kinds
        ' leave it unset here.
        If clientSettings.ClientKind = TransDef.eClientKind.admin Then
            _LocalStore.SetInitialTicketInsertBatchCount(500)
        End If
        ' The thread starts at once, so every field must be assigned before this call.
        StartSyncerThread()

    End Sub

    Friend Sub ReInit(ByVal owner As ISyncFrontend, ByVal localDB As ILocalStore, ByVal syncClient As ClientCom_Base)

        ' Waits up to 100 x 100 ms = 10 seconds for the previous syncer thread to exit, which only
        ' happens once _shutdown is set, so Shutdown has to come first.
        If Not _SyncerThread Is Nothing Then
            For i = 1 To 100
                If _SyncerThread Is Nothing Then
                    Exit For
                Else
                    Thread.Sleep(100)
                End If
            Next
        End If

        If Not _SyncerThread Is Nothing Then
            Throw New ApplicationException("Could not re-initialize synchronization, please Re-Start App")
        End If
        ' The flag must be cleared before the thread starts, or the new loop would exit at once;
        ' resetting the cleanup time forces a cleanup of the new local store, while settings and
        ' connection checker are kept.
        _shutdown = False
        _lastCleanDBConfirmedUTC = #1/1/2000#

        _SyncFrontend = owner
        _LocalStore = localDB
        _client = syncClient
        StartSyncerThread()

    End Sub

    Private Sub StartSyncerThread()
        If _SyncerThread Is Nothing Then
            _SyncerThread = New Threading.Thread(AddressOf syncerThreadLoop)
            ' A background thread does not keep the process alive when the app exits.
            _SyncerThread.IsBackground = True
            _SyncerThread.Name = "Terminal " & _settings.UserCredentials.TerminalNo & " - SyncerThread"
            _SyncerThread.Start()
        End If
    End Sub

    Private Sub syncerThreadLoop()
        Try
            While Not _shutdown

                Try
                    If _settings.SynchronizationMode = ClientSession.eSyncMode.auto Then
                        If _connChecker.ConnectionIsOKFor_Synchronization Then
                            synchronize()
                            CleanUpOrIdle()

                        Else
                            If _settings.UseLessDetailedSyncUpdates Then
                                Syncstate = ClientSession.eSyncState.No_Connection
                            Else
                                Syncstate = ClientSession.eSyncState.errors
                            End If

                            ' Waits about one second (100 x 10 ms) before checking again, but
                            ' leaves within about 10 ms once shutdown is requested.
                            For i = 1 To 100
                                If _shutdown Then Exit For
                                Thread.Sleep(10)
                            Next
                        End If
                    Else
                        Syncstate = ClientSession.eSyncState.disabled

                        For i = 1 To 100
                            If _shutdown Then Exit For
                            Thread.Sleep(10)
                        Next
                    End If
                Catch ex As Exception
                    ' An exception in one pass only marks errors and is logged; the loop goes on
                    ' after the 10 ms pause in Finally.
                    Syncstate = ClientSession.eSyncState.errors
                    If _settings.LogDelegate IsNot Nothing Then
                        _settings.LogDelegate.Invoke(TransDef.eTransType.notset, Nothing, ex, "")
                    End If
                    _lastError = ex.Message
                Finally
                    Thread.Sleep(10)
                End Try
            End While
        Catch ex As Exception

        End Try
        ' Cleared only after the While ends, so ReInit sees Nothing only once this thread is
        ' really done.
        _SyncerThread = Nothing
    End Sub

    ''' <summary>
    ''' Fills the rest of the sync interval, polling about every 100 ms; e.g. with SyncInterval_s =
    ''' 30 and a first cleanup that deletes nothing, one cleanup call is followed by roughly 300
    ''' idle checks before the next synchronize.
    ''' </summary>
    Private Sub CleanUpOrIdle()
        Dim t As Date = Date.UtcNow
        Dim iDeleted As Integer
        While t.AddSeconds(_settings.SyncInterval_s) > Date.UtcNow
            If _lastCleanDBConfirmedUTC.AddSeconds(60) < Date.UtcNow Then
                Syncstate = ClientSession.eSyncState.cleanUp
                iDeleted = _LocalStore.SyncIdling_DeleteUnusedTickets()

                If iDeleted = 0 Then
                    _lastCleanDBConfirmedUTC = Date.UtcNow
                End If
            Else
                Syncstate = ClientSession.eSyncState.idling
            End If
            If _shutdown Then Exit While
            ' While tickets are being deleted the loop runs again without sleeping, so cleanup
            ' repeats back to back until a call deletes nothing or the interval ends.
            If iDeleted = 0 Then
                Thread.Sleep(100)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Polls every 10 ms, up to 1000 times (about 10 seconds), until the object's monitor is free,
    ''' meaning no synchronize pass holds it; each failed poll calls the callback if one is given.
    ''' It returns then without waiting for the syncer thread itself.
    ''' </summary>
    Friend Sub Shutdown(ByVal shutDownInProgressCallback As ClientSession.ShutDownInProgressCallback)
        _shutdown = True
        Dim t = _SyncerThread
        For x = 1 To 1000  'Warte maximal 10 sekunden auf das Ende aller Syncs

            ' Taking and releasing the lock at once only shows that no pass holds it at this
            ' moment.
            If Monitor.TryEnter(Me) Then
                Monitor.Exit(Me)      'Wir haben ohne auf Freigabe zu warten das Sync-Lock erhalten...
                Exit For              'Das war alles.....
            Else
                Thread.Sleep(10)
                If Not shutDownInProgressCallback Is Nothing Then
                    shutDownInProgressCallback()
                End If
            End If
        Next
    End Sub

    '++++++++++++++++++++++++++++++++++++++++++++ Synchronisierung
    Friend ReadOnly Property lastError As String
        Get
            Return _lastError
        End Get
    End Property

    Friend Property Syncstate As ClientSession.eSyncState
        Get
            Return _syncState
        End Get
        Private Set(value As ClientSession.eSyncState)
            ' With less detailed updates, all working states collapse into Generalized_Syncing, so
            ' the front end sees fewer distinct states.
            If _settings.UseLessDetailedSyncUpdates Then
                Select Case value
                    Case ClientSession.eSyncState.downloading, ClientSession.eSyncState.uploading, ClientSession.eSyncState.readDB, ClientSession.eSyncState.writeDB, ClientSession.eSyncState.cleanUp
                        value = ClientSession.eSyncState.Generalized_Syncing
                End Select
            End If
            ' The front end is told on a change, or for an unchanged state at most once per 10
            ' seconds; e.g. idling, set every 100 ms by CleanUpOrIdle, reaches it about every 10
            ' seconds.
            If _syncState <> value OrElse _LastStatusUpdate.AddSeconds(10) < Date.UtcNow Then
                _syncState = value
                If _SyncFrontend IsNot Nothing Then
                    _SyncFrontend.SyncStateChanged(_syncState)

                End If
                _LastStatusUpdate = Date.UtcNow
            End If
        End Set
    End Property


    Friend Property SyncPercentage() As Integer
        Get
            Return _SyncPercentage
        End Get
        Private Set(ByVal value As Integer)
            ' Same rule as Syncstate: notify on a change, or repeat the same value at most once
            ' per 10 seconds.
            If _SyncPercentage <> value OrElse _LastPercentageUpdate.AddSeconds(10) < Date.UtcNow Then
                _SyncPercentage = value
                If _SyncFrontend IsNot Nothing Then
                    _SyncFrontend.SyncPercentageChanged(value)
                End If
                _LastPercentageUpdate = Date.UtcNow
            End If
        End Set
    End Property

    ''' <summary>
    ''' Can be swapped at any time; every callback is guarded against Nothing, so syncing works
    ''' without a front end.
    ''' </summary>
    Friend Property SyncFrontend As ISyncFrontend
        Get
            Return Me._SyncFrontend
        End Get
        Set(ByVal value As ISyncFrontend)
            Me._SyncFrontend = value
        End Set
    End Property

    ''' <summary>
    ''' One pass does the upload, then downloads batches in a loop; TryEnter makes a second caller
    ''' return at once instead of waiting, so a manual sync during a running pass does nothing.
    ''' </summary>
    Private Sub synchronize()
        Try
            If Monitor.TryEnter(Me) Then
                Try
                    ' Checked again inside the lock because beginSynchronize calls this without
                    ' the loop's connection check.
                    If Not _connChecker.ConnectionIsOKFor_Synchronization Then
                        If _settings.UseLessDetailedSyncUpdates Then
                            Syncstate = ClientSession.eSyncState.No_Connection
                        End If
                        Exit Sub
                    End If

                    ' Upload 
                    Upload()
                    ' Download
                    Dim dataServer As New TransDef.ClientSyncDLTX

                    ' Each turn sends the last sync ID and the event-list hash from the store,
                    ' gets one batch back and writes it; the next turn reads the last sync ID
                    ' again.
                    While Not _shutdown
                        Syncstate = ClientSession.eSyncState.downloading

                        dataServer.emptyDB = CInt(_LocalStore.TicketDbIsEmpty())
                        dataServer.elementID = _LocalStore.GetLastSyncID()
                        dataServer.EventListMD5 = SerDes.serStr(_LocalStore(0), 26)
                        dataServer.EventUUID = SerDes.serStr(_settings.EventUUID, 50)

                        Dim trans As Transaction = New Transaction(TransDef.eTransType.clientSync_DL, dataServer)
                        _client.Communicate(trans)
                        Dim transHead As TransDef.ClientSyncDLRX = trans.findFirstPayloadType(Of TransDef.ClientSyncDLRX)()

                        ' Checked after the possibly long server call, so a shutdown does not
                        ' start writing a batch.
                        If _shutdown Then Exit Sub

                        ' A full refresh wipes local ticket data and resets the shown percentage;
                        ' the loop then asks again, starting from the emptied store.
                        If transHead.fullRefresh Then
                            _LocalStore.DeleteAllTicketData(0)
                            If _SyncFrontend IsNot Nothing Then _SyncFrontend.SyncPercentageChanged(0)
                        Else
                            Dim eventListElements As List(Of TransDef.ClientSyncDLEventRX) = trans.getAll(Of TransDef.ClientSyncDLEventRX)()

                            ' Extra data is only pulled from the response when the server enables
                            ' it, and it is inserted only when the batch is written.
                            Dim AdditionalDataRecs As List(Of TransDef.AdditionalTicketDataRX) =
                            If(transHead.AdditionalDataEnabled <> 0,
                               TransDef.FindAdditionalData(eventListElements, trans),
                               Nothing)

                            Dim newID As Integer = transHead.newElementID

                            'Bei Sync im Hintergrund oder bei Anfangs Synchronisierung wird keine Event Liste zurück gegeben
                            If Not transHead.IgnoreEventList Then
                                'Wurde seit dem Login event gewechselt?
                                Dim bEventDatesChanged As Boolean = _LocalStore.SetEventList(eventListElements, 0, SerDes.deSerStr(transHead.EventListMD5))

                                ' The front end only gets the new event list when SetEventList
                                ' reports changed event dates.
                                If _SyncFrontend IsNot Nothing Then
                                    If bEventDatesChanged Then
                                        Dim enSyncEventData As List(Of ClientSession.EventData) = New List(Of ClientSession.EventData)
                                        For Each e As TransDef.ClientSyncDLEventRX In eventListElements
                                            enSyncEventData.Add(New ClientSession.EventData(e))
                                        Next
                                        _SyncFrontend.SyncedEventListChanged(enSyncEventData)
                                    End If
                                End If

                            End If

                            If _shutdown Then Exit Sub

                            ' FillPercentage is a fraction, e.g. 0.37 becomes 37; it is set before
                            ' the exit check, so the last batch's value is reported too.
                            SyncPercentage = CInt(transHead.FillPercentage * 100)

                            ' A newElementID of 0 or the same ID that was sent means there is
                            ' nothing new, which ends the download.
                            If newID = 0 Or newID = dataServer.elementID Then Exit While
                            Syncstate = ClientSession.eSyncState.writeDB
                            If transHead.AdditionalDataEnabled <> 0 Then
                                _LocalStore.InsertAdditionalData(AdditionalDataRecs)
                            End If

                            ' Used164RXes picks which ticket record type the response holds; both
                            ' kinds go to InsertTickets with newID.
                            If transHead.Used164RXes Then
                                _LocalStore.InsertTickets(trans.getAll(Of TransDef.ClientSyncDLTicketRX_164)(), newID)
                            Else
                                _LocalStore.InsertTickets(trans.getAll(Of TransDef.ClientSyncDLTicketRX)(), newID)
                            End If
                        End If
                    End While

                Catch ex As Exception
                    ' Messages starting with the generic text are replaced by the inner base
                    ' exception's message, and if that is generic too, by the base exception's
                    ' type name, e.g. "A TimeoutException occured while syncing."
                    Dim ExMsg As String = ex.Message
                    If ex.Message.StartsWith("An error message") Then
                        If Not ex.InnerException Is Nothing Then
                            ExMsg = ex.InnerException.GetBaseException.Message
                        End If
                        If ExMsg.StartsWith("An error message") Then
                            ExMsg = "A " & ex.GetBaseException.GetType.Name & " occured while syncing."
                        End If
                    End If
                    _lastError = ExMsg
                    If _SyncFrontend IsNot Nothing Then
                        _SyncFrontend.SyncErrorOccured(ex)
                    End If
                    Syncstate = ClientSession.eSyncState.errors
                    If _settings.LogDelegate IsNot Nothing Then
                        _settings.LogDelegate.Invoke(TransDef.eTransType.notset, Nothing, ex, "")
                    End If
                    _lastError = ExMsg
                Finally
                    ' This Try sits inside the TryEnter branch, so the lock is released only by a
                    ' caller that holds it.
                    _lastSyncDateUTC = Date.UtcNow
                    Monitor.Exit(Me)
                End Try
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Starts one pass on its own low-priority background thread and returns at once; if a pass is
    ''' already running, that thread ends without syncing.
    ''' </summary>
    Friend Sub beginSynchronize()
        Dim t As New Thread(AddressOf synchronize)
        t.IsBackground = True
        t.Priority = ThreadPriority.BelowNormal
        t.Name = "ManualSyncThread"
        t.Start()
    End Sub

    ''' <summary>
    ''' Sends up to 500 local scans that are not yet uploaded in one transaction, each tagged with
    ''' this terminal's instance name; with none, no server call is made. Errors are logged and
    ''' stored but not rethrown, so the download still runs.
    ''' </summary>
    Private Sub Upload()
        Try
            Dim hadUpdates As Boolean = False
            Dim dataclient As New TransDef.ClientSyncULTX
            dataclient.CurClientDateUTC = Date.UtcNow
            Dim transULClient As New Transaction(TransDef.eTransType.clientSync_UL, dataclient)
            Dim NotSyncedScansFromMyself As List(Of TransDef.ClientSyncULScanTX) = _LocalStore.GetTopXLocalScans(500, 0)
            For Each dat As TransDef.ClientSyncULScanTX In NotSyncedScansFromMyself
                dat.ScanInstance = SerDes.serStr("Terminal " & _settings.UserCredentials.TerminalNo & " LocalDB", 50)
                transULClient.addPayLoad(TransDef.eTransType.clientSyncElement_UL, dat)
                hadUpdates = True
            Next
            If hadUpdates Then
                Syncstate = ClientSession.eSyncState.uploading

                ' The scans are marked only after Communicate returns; if it throws, they stay
                ' unmarked.
                _client.Communicate(transULClient)
                'Pass the max ElementID of the server that is synchronised with the CC to the local DB
                _LocalStore.MarkScansAsUploaded(NotSyncedScansFromMyself, transULClient.findFirstPayloadType(Of TransDef.ClientSyncULRX))
            End If
            ' Cleared after every upload pass that did not fail, even one that sent nothing.
            _lastError = ""
        Catch ex As Exception
            If _settings.LogDelegate IsNot Nothing Then
                _settings.LogDelegate.Invoke(TransDef.eTransType.notset, Nothing, ex, "")
            End If
            _lastError = ex.Message
        End Try

    End Sub

End Class

''' <summary>
''' Public fields for valid and invalid ticket counts and the local DB insert/update rate per
''' second.
''' </summary>
Public Class SyncStats
    Public ValidTickets As Integer
    Public InvalidTickets As Integer
    Public InsUpdRecordsPerSecond_LocalDB As Integer

End Class
