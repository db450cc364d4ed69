Imports lantavel.selnozo.access.TransObjects.TransDef

Partial Public Class ClientSession

    ''' <summary>
    ''' Takes over user, terminal and server address and logs in. Without a password the stored one
    ''' is kept.
    ''' </summary>
    Public Sub Login(tryClientUpdate As Boolean, username As String, terminalNo As Integer, url As String, Optional password As String = Nothing) Implements IAccessLogin.Login
        If password Is Nothing AndAlso _ClientSettings.UserCredentials IsNot Nothing Then
            _ClientSettings.UserCredentials.UpdateUserAndTerminal(username, terminalNo)
        Else
            _ClientSettings.UserCredentials = New UserCredential(username, password, terminalNo)
        End If
        _ClientSettings.ServerUri = New Uri(url)
        Login(tryClientUpdate)
    End Sub

    ''' <summary>
    ''' After a new area-change list: the area change in use stays if the list still holds it,
    ''' otherwise the server's default one is taken, or else the first.
    ''' </summary>
    Private Sub reSetAreachanges()
        Dim chosen As AreachangeRX = New AreachangeRX
        Dim found As Boolean = False
        If _AreaChanges IsNot Nothing Then
            For Each ac As AreachangeRX In _AreaChanges
                If _curAreaChange.AreaChangeID <> 0 AndAlso ac.AreaChangeID = _curAreaChange.AreaChangeID Then
                    chosen = ac
                    found = True
                    Exit For
                End If
            Next
            If Not found Then
                For Each ac As AreachangeRX In _AreaChanges
                    If ac.IsDefaultAreaChange <> 0 Then
                        chosen = ac
                        found = True
                        Exit For
                    End If
                Next
            End If
            If Not found AndAlso _AreaChanges.Count > 0 Then
                chosen = _AreaChanges(0)
            End If
        End If
        _curAreaChange = chosen
    End Sub

    Public Function GetTicketInfo(bc As String, ByRef outEncNonce As Integer) As List(Of TicketInfoTicketRX)
        Return GetTicketInfo(bc, outEncNonce, CurrentSourceAreaID, CurrentTargetAreaID)
    End Function

    Public Function GetTicketInfoAndNonce(bc As String) As TicketInfos
        Return GetTicketInfoAndNonce(bc, CurrentSourceAreaID, CurrentTargetAreaID)
    End Function

    ''' <summary>
    ''' Entry statistics of the current area change and direction; Nothing without a local store.
    ''' </summary>
    Public Function GetEntries() As CurrentEntries
        If _LocalStore Is Nothing Then Return Nothing
        Return _LocalStore.GetCurrentEntries(CurrentAreaChangeID, CurrentTargetAreaID, False, _ClientSettings.EntryStatusVisibility)
    End Function

    Public Function CommitSharedMediumScan(elements As List(Of SharedMediumPermission), areaChangeID As Integer) As ScanResult
        Return CommitSharedMediumScan(elements, areaChangeID, CurrentTargetAreaID)
    End Function

    ''' <summary>
    ''' Scans in the current area change and direction.
    ''' </summary>
    Public Function CheckID(barcode As String) As ScanResult
        Return CheckID(barcode, CurrentSourceAreaID, CurrentTargetAreaID, CurrentAreaChangeID)
    End Function

    ''' <summary>
    ''' Checks the barcode online through the server's scan transaction, or in the local store when
    ''' the session's settings say so (UseLocalDBForScanning). A barcode the local store does not
    ''' know goes online when ScanOnlineOnUnknownBarcode allows it. An OK online scan is written
    ''' back to the local store, at once or, with ClientSupportsScanFinish, by FinishScan.
    ''' </summary>
    Public Function CheckID(barcode As String, sourceAreaID As Integer, targetAreaID As Integer, areaChangeID As Integer, waitForTurnstileCommitment As Boolean, isUpgradeScan As Boolean, originalID As String, verifiedBySignature As Boolean) As ScanResult
        SyncLock _scanLock
            LastScanBench = New ScanBenchmark
            LastScanBench.Prep1Ticks = DateTime.UtcNow.Ticks
            Dim result As New ScanResult(Me)
            result.Barcode = barcode
            Dim encNonce As Integer = BitConverter.ToInt32(Crypt2018.GetRandomBytes(4), 0)
            ' Over-long codes (e.g. personal data) never leave the device.
            Dim scanBarcode As String = AnonymizeLongBarcodes(barcode)
            RefreshScanTrO(scanBarcode, sourceAreaID, targetAreaID, waitForTurnstileCommitment, isUpgradeScan, originalID, encNonce)
            _ToWriteBack = Nothing
            Dim scanOnline As Boolean = Not UseLocalDBForScanning
            LastScanBench.Prep2Ticks = DateTime.UtcNow.Ticks
            Try
                If Not scanOnline Then
                    _LocalStore.PrepareForPriorityDBAction() 'block sync
                    _LocalStore.StartScanTransaction()
                    Dim scanDone As Boolean = False
                    Try
                        Dim localTIs As List(Of LocalTicketInfo) = _LocalStore.GetTicketData(encNonce, scanBarcode, areaChangeID)
                        LastScanBench.PreFetchingTicketTicks = DateTime.UtcNow.Ticks
                        If (localTIs Is Nothing OrElse localTIs.Count = 0) AndAlso ScanOnlineOnUnknownBarcode Then
                            scanOnline = True
                        Else
                            _LocalStore.DoLocalScan(_scanTrO, AreaChangeDict(areaChangeID), GetAllACIDs(), True, 0, True, "", localTIs, verifiedBySignature, False, False)
                            LastScanBench.LocalScanTicks = DateTime.UtcNow.Ticks
                        End If
                        scanDone = True
                    Finally
                        _LocalStore.PriorityDBActionFinished(scanDone)
                    End Try
                Else
                    LastScanBench.PreFetchingTicketTicks = DateTime.UtcNow.Ticks
                End If
                If scanOnline Then
                    _clientCom.Communicate(_scanTrO)
                    LastScanBench.OnlineScanTicks = DateTime.UtcNow.Ticks
                End If
                _LastScanWasRedirectedToServer = scanOnline

                Dim rx As ScanRX = _scanTrO.findFirstPayloadType(Of ScanRX)()
                LastScanBench.PreparedRXTicks = DateTime.UtcNow.Ticks
                Dim writeBack As Boolean = scanOnline AndAlso CanUseLocalDBForScanning AndAlso TransDef.scanIsOK(rx.result)
                result.Refresh(writeBack AndAlso _ClientSupportsScanFinish, rx, getIntervalScanText(rx), _ClientSettings.MediaPath, Not scanOnline, encNonce, _Mediahandler, areaChangeID, targetAreaID)
                If result.IsSharedPermissionAnswer Then
                    For Each smRX As SharedMediumElementRX In _scanTrO.getAll(Of SharedMediumElementRX)()
                        result.SharedMediumElements.Add(rx2SharedElement(barcode, sourceAreaID, targetAreaID, smRX, Not scanOnline, encNonce, areaChangeID))
                    Next
                End If
                ' The node must stay the same until the scan is committed or cancelled.
                If (result.Flags And eScanFlags.commitmentNecessary) = eScanFlags.commitmentNecessary Then
                    _ClientSettings.BlockNodeSwitch = True
                End If

                If result.ScanIsOK AndAlso CanUseLocalDBForScanning AndAlso _LocalStore.EnableEntryStatsCache Then
                    result.CurrentEntries = _LocalStore.RegisterScanInEntryCache(areaChangeID, rx.EventID, rx.ServerTicketID, sourceAreaID, targetAreaID, _ClientSettings.EntryStatusVisibility)
                End If
                LastScanBench.UpdateEntryStatsTicks = DateTime.UtcNow.Ticks
                LastScanBench.FinishRXTicks = DateTime.UtcNow.Ticks

                If writeBack Then
                    _ToWriteBack = New WriteBackOnlineScanData With {.encNonce = encNonce, .barcode = barcode, .areaChangeID = areaChangeID, .scanResponse = rx}
                    _LocalStore.PrepareForPriorityDBAction()
                    _LocalStore.StartScanTransaction()
                    If Not _ClientSupportsScanFinish Then
                        FinishScan(barcode)
                    End If
                End If
            Finally
                _scanResult = result
            End Try
            Return result
        End SyncLock
    End Function
End Class
