Imports System.Threading
Imports Microsoft.Data.Sqlite
Imports lantavel.selnozo.access.LocalDB_Standard
Imports lantavel.selnozo.access.TransObjects
Imports lantavel.selnozo.access.TransObjects.TransDef

Partial Public Class LocalDB_SQLite

    Inherits LocalDB_Base


#Region "Insert Download Scan-Tickets"

    ''' <summary>
    ''' Inserts the tickets given per transactions. On error the sequence stops.
    ''' </summary>
    ''' <param name="fullList">List containing the tickets to insert</param>
    ''' <param name="newSyncElementID">New sync element id</param>
    ''' <returns>Count of given tickets, 0 if the list is empty</returns>
    Public Overrides Function InsertTickets(fullList As List(Of ClientSyncDLTicketRX_164), newSyncElementID As Integer) As Integer

        ' The time spent waiting for scans inside the loop is subtracted later, so the
        ' recorded duration covers only database work.
        Dim startTicksForDiagnostics As Long = DateTime.UtcNow.Ticks
        Dim insertCount As Integer = 0

        'Inserting can only start when nobody else has access
        'until now, no active connection should exist
        Me.RequestOwnership(LocalDB_Base.eDBContextOwner.Synchronization)

        ' Every exit, including the early return for an empty list and any exception, passes
        ' through the Finally that returns ownership.
        Try

            'If not done alraedy, initializes entry stats cache 
            Me.InitEventCacheIfNeeded()

            ' An empty list returns before LastSyncID is stored and before diagnostics, but
            ' after the entry stats cache has been initialised.
            If fullList.Count = 0 Then
                Return 0
            End If

            'Init the random-BC to be used with the corresponding database operations, just take the first element
            _randomBC = SerDes.deSerStr(fullList(0).barcode_142)

            'Init the random-ACID to be used with the corresponding database operations, just take the first element
            _randomACID = fullList(0).AreaChangeID

            'Wait until scanning has finished, i.e. simply "do nothing", await the necessary event. 
            'If the event is already set, the thread is not blocked cause no wait is necessary
            WaitIfScanIsRunning(LocalDB_Base.eDBContextOwner.Synchronization, "InsertTickets before loop")

            'Develop a transaction over all ticket operations
            _CurrentTicketInsertTransaction = _conn.BeginTransaction

            Try
                'Assign transaction for all ongoing commands
                _TicketVolatileDataByServerTicketID_AreaChangeID.Transaction = _CurrentTicketInsertTransaction

                ' Microsoft.Data.Sqlite refuses to run a command on a connection with an open
                ' transaction unless the command's Transaction is that transaction. Every
                ' prepared command the loop uses is therefore bound here, and a command added
                ' to the loop must be bound both here and in the rebinding after a pause.
                _TicketUpdateCmd.Transaction = _CurrentTicketInsertTransaction
                _TicketInsertCmd.Transaction = _CurrentTicketInsertTransaction

                _AdvRuleLookupCmd.Transaction = _CurrentTicketInsertTransaction
                _AdvRuleInsertCmd.Transaction = _CurrentTicketInsertTransaction
                _AdvRuleUpdateCmd.Transaction = _CurrentTicketInsertTransaction

                _BarcodeDeleteCmd.Transaction = _CurrentTicketInsertTransaction
                _BarcodeInsertCmd.Transaction = _CurrentTicketInsertTransaction

                _IdentityCmd_TicketInsertTrans.Transaction = _CurrentTicketInsertTransaction

                _DeleteAdvancedRule.Transaction = _CurrentTicketInsertTransaction

                'Anschliessend den ScanStatsCache zu updaten...
                Dim lastArea As Integer = 0
                ' Stays Nothing while the entry stats cache is disabled. Every use below is
                ' guarded by EnableEntryStatsCache.
                Dim cache As EntryStatsCacheElement = Nothing

                'Map local eventIDs<->serverEventIDs to reduce the number of DB queries
                Dim lastLocalEventID As Integer = 0
                ' 0 means no event has been looked up yet.
                Dim lastServerEventID As Integer = 0

                'Go thru the full sequence as given
                For Each sElem In fullList
                    'Only insert tickets that shall be downloaded based on the sync-profiles
                    'This includes e.g. sectors and domains
                    If Not PriorityDBActionOngoing AndAlso insertCount Mod 20 = 0 Then
                        Thread.Sleep(5)
                    End If
                    ' The counter also counts elements that are filtered out or skipped for a
                    ' missing event, so it is the number of elements visited, not the number
                    ' of rows written. It falls short of fullList.Count only when Shutdown
                    ' ends the loop, as the element left unprocessed is not counted.
                    insertCount += 1

                    If ShouldWriteSyncDownload(sElem) Then

                        'Look for the corresponding LocalEventID only once for every different group of the fullList (to reduce queries)                            
                        Dim localEventID As Integer = 0

                        'if last serverid equals the provided one, do not perform a lookup versus db but take the result from the last iteration
                        If sElem.EventID = lastServerEventID Then
                            'Provided eventID not set -> quit, ticket will be rejected
                            If sElem.EventID = 0 Then
                                Continue For 'Go on with next
                            End If
                            'take last lookup result
                            localEventID = lastLocalEventID
                        Else
                            'get new local id
                            localEventID = GetEventByServerEventId(sElem.EventID).LocalEventID
                            'Could not evaluate corresponding local eventID -> quit
                            If localEventID = 0 Then
                                Continue For 'Go on with next
                            End If
                            ' Only a successful lookup is remembered, so consecutive tickets
                            ' whose event cannot be found are looked up again one by one.
                            lastLocalEventID = localEventID
                            lastServerEventID = sElem.EventID
                        End If

                        'Timing of end of lookups versus DB
                        Dim endTicksForDiagnostics As Long = DateTime.UtcNow.Ticks

                        ' Committing here makes every ticket written so far permanent, so a
                        ' later error rolls back only the work since this pause; LastSyncID is
                        ' still not stored then, and the tickets already written are found as
                        ' existing rows on the next download and take the update path.
                        If PriorityDBActionOngoing Then

                            'End transaction so that waiting thread can start in meantime..
                            _CurrentTicketInsertTransaction.Commit()
                            _CurrentTicketInsertTransaction.Dispose()
                            _CurrentTicketInsertTransaction = Nothing

                            'Wait until scanning is finished
                            WaitIfScanIsRunning(LocalDB_Base.eDBContextOwner.Synchronization, "InsertTickets, Inner Loop")

                            'Resume with DB transaction
                            _CurrentTicketInsertTransaction = _conn.BeginTransaction

                            'Assign transaction for all ongoing commands
                            _TicketVolatileDataByServerTicketID_AreaChangeID.Transaction = _CurrentTicketInsertTransaction

                            ' The new transaction is a different object, so every command has
                            ' to be rebound to it. This list must stay identical to the one
                            ' before the loop, or the first command left out fails on its next
                            ' execution.
                            _TicketUpdateCmd.Transaction = _CurrentTicketInsertTransaction
                            _TicketInsertCmd.Transaction = _CurrentTicketInsertTransaction

                            _AdvRuleLookupCmd.Transaction = _CurrentTicketInsertTransaction
                            _AdvRuleInsertCmd.Transaction = _CurrentTicketInsertTransaction
                            _AdvRuleUpdateCmd.Transaction = _CurrentTicketInsertTransaction

                            _BarcodeDeleteCmd.Transaction = _CurrentTicketInsertTransaction
                            _BarcodeInsertCmd.Transaction = _CurrentTicketInsertTransaction

                            _IdentityCmd_TicketInsertTrans.Transaction = _CurrentTicketInsertTransaction

                            _DeleteAdvancedRule.Transaction = _CurrentTicketInsertTransaction

                            'Exclude the waiting time from the diagnostics
                            startTicksForDiagnostics += DateTime.UtcNow.Ticks - endTicksForDiagnostics

                        End If

                        'Check for 'shutdown' event or server not accessible 
                        If Shutdown Then
                            ' Leaving the loop here still reaches the commit below but does
                            ' not store newSyncElementID as LastSyncID.
                            insertCount -= 1
                            Exit For
                        End If

                        'actual insert/update, also barcode 
                        Try

                            ' All of these stay 0 when no row exists or a column is NULL. A
                            ' stored update ticks value of NULL therefore counts as changed
                            ' unless the incoming date is also 0 ticks.
                            Dim haveFlags As Integer = 0
                            Dim haveAreaID As Integer = 0
                            Dim haveLocalTicketID As Integer = 0

                            Dim haveAreaChangeID As Integer = 0
                            Dim haveServerTicketUpdateDateUTCTicks As Long = 0
                            Dim haveLastEntryArea1UTCTicks As Long = 0
                            Dim haveLastEntryArea2UTCTicks As Long = 0

                            Dim newTicket As Boolean = True
                            Dim ticketUpdateDateChanged As Boolean = False

                            'Get the local ticket ID for server ID - if any, and old flags
                            _TicketVolatileDataByServerTicketID_AreaChangeID.Parameters("@ServerTicketID").Value = sElem.TicketID
                            _TicketVolatileDataByServerTicketID_AreaChangeID.Parameters("@AreaChangeID").Value = sElem.AreaChangeID

                            ' The lookup key is the server ticket ID together with
                            ' AreaChangeID. The same server ticket arriving with another
                            ' AreaChangeID finds no row and is inserted as a new ticket.
                            Using rdr As SqliteDataReader = _TicketVolatileDataByServerTicketID_AreaChangeID.ExecuteReader()

                                ' The columns are read by position: local ticket ID, area,
                                ' flags, AreaChangeID, server update ticks, and the last entry
                                ' for area 1 and area 2. Any change to the command's select
                                ' list must keep this order.
                                If rdr.Read Then

                                    'Row found - assign result 
                                    If Not rdr.IsDBNull(0) Then
                                        haveLocalTicketID = rdr.GetInt32(0)
                                    End If

                                    If Not rdr.IsDBNull(1) Then
                                        haveAreaID = rdr.GetInt32(1)
                                    End If

                                    If Not rdr.IsDBNull(2) Then
                                        haveFlags = rdr.GetInt32(2)
                                    End If

                                    If Not rdr.IsDBNull(3) Then
                                        haveAreaChangeID = rdr.GetInt32(3)
                                    End If

                                    If Not rdr.IsDBNull(4) Then
                                        haveServerTicketUpdateDateUTCTicks = rdr.GetInt64(4)
                                    End If

                                    If Not rdr.IsDBNull(5) Then
                                        haveLastEntryArea1UTCTicks = rdr.GetInt64(5)
                                    End If

                                    If Not rdr.IsDBNull(6) Then
                                        haveLastEntryArea2UTCTicks = rdr.GetInt64(6)
                                    End If

                                    ' A found row with a NULL or non-positive ID is still
                                    ' handled as a new ticket and inserted.
                                    If haveLocalTicketID > 0 Then
                                        'Ok, no new anymore
                                        newTicket = False
                                    End If

                                End If

                                rdr.Close()

                            End Using

                            'If "AdvancedRuleData" shall be inserted, hand it also to the transaction - so it can be used later....
                            If ContainsAdvancedRuleData(sElem) Then
                                ' The flag is set before the update or insert so that it is
                                ' stored with the ticket. It is also set before the delete
                                ' check below, which relies on this flag alone to tell whether
                                ' the incoming element carries rule data. The flag is only
                                ' ever added here, never cleared.
                                sElem.Flags = sElem.Flags Or eTicketFlags.Client_ContainsAdvancedRules
                            End If

                            'Update/Create the EventStatistics-Cache if needed
                            If Me.EnableEntryStatsCache Then

                                'Takeout once per specific areachange-id
                                If cache Is Nothing OrElse lastArea <> sElem.AreaChangeID Then
                                    ' The cache is fetched once per run of equal
                                    ' AreaChangeIDs, and whenever none is held yet. An
                                    ' exception while fetching rolls back the batch.
                                    cache = Me.EntryStatsCache(sElem.AreaChangeID)
                                    lastArea = sElem.AreaChangeID
                                End If

                            End If
                            'Check if there is a need to delete possible advanced rule data 
                            Dim needToDeleteAdvancedRuleInfos As Boolean = False


                            'UPDATE TICKET
                            If Not newTicket Then

                                _TicketUpdateCmd.Parameters("@ServerTicketID").Value = sElem.TicketID
                                _TicketUpdateCmd.Parameters("@ServerEventID").Value = sElem.EventID
                                _TicketUpdateCmd.Parameters("@CurAreaID").Value = sElem.CurAreaID

                                _TicketUpdateCmd.Parameters("@ScanText").Value = SerDes.deSerStr(sElem.Scantext)
                                _TicketUpdateCmd.Parameters("@AreaChangeID").Value = sElem.AreaChangeID

                                _TicketUpdateCmd.Parameters("@TSSeatInfo").Value = SerDes.deSerStr(sElem.TSSeatInfo)
                                _TicketUpdateCmd.Parameters("@TSEntryText").Value = SerDes.deSerStr(sElem.TSEntryText)
                                _TicketUpdateCmd.Parameters("@TSAreaText").Value = SerDes.deSerStr(sElem.TSAreaText)
                                _TicketUpdateCmd.Parameters("@TSRow").Value = SerDes.deSerStr(sElem.TSRow)
                                _TicketUpdateCmd.Parameters("@TSSeat").Value = SerDes.deSerStr(sElem.TSSeat)

                                _TicketUpdateCmd.Parameters("@OKImageMediaID").Value = sElem.OKImageMediaID
                                _TicketUpdateCmd.Parameters("@OKSoundMediaID").Value = sElem.OKSoundMediaID
                                _TicketUpdateCmd.Parameters("@OKSpecialRGB").Value = sElem.OKSpecialRGB
                                _TicketUpdateCmd.Parameters("@NOKImageMediaID").Value = sElem.NOKImageMediaID
                                _TicketUpdateCmd.Parameters("@NOKSoundMediaID").Value = sElem.NOKSoundMediaID
                                _TicketUpdateCmd.Parameters("@NOKSpecialRGB").Value = sElem.NOKSpecialRGB

                                _TicketUpdateCmd.Parameters("@PriceLevel").Value = sElem.PriceLevel
                                ' Dates at or before _MINPLAUSIBLEDATE are stored as NULL;
                                ' later dates are stored as their Ticks value.
                                _TicketUpdateCmd.Parameters("@LastEntryArea1UTC").Value = If(sElem.LastEntryArea1UTC <= _MINPLAUSIBLEDATE, DBNull.Value, DirectCast(sElem.LastEntryArea1UTC.Ticks, Object))
                                _TicketUpdateCmd.Parameters("@LastEntryArea2UTC").Value = If(sElem.LastEntryArea2UTC <= _MINPLAUSIBLEDATE, DBNull.Value, DirectCast(sElem.LastEntryArea2UTC.Ticks, Object))

                                _TicketUpdateCmd.Parameters("@Flags").Value = sElem.Flags
                                _TicketUpdateCmd.Parameters("@SyncElementID").Value = sElem.ElementID
                                _TicketUpdateCmd.Parameters("@ServerTicketUpdateDateUTC").Value = sElem.TicketUpdateDateUTC.Ticks

                                _TicketUpdateCmd.Parameters("@ValidInTimeOfDayIntervalArea1").Value = sElem.ValidInTimeOfDayIntervalArea1.IntValue
                                _TicketUpdateCmd.Parameters("@ValidInTimeOfDayIntervalArea2").Value = sElem.ValidInTimeOfDayIntervalArea2.IntValue

                                _TicketUpdateCmd.Parameters("@LocalEventID").Value = localEventID

                                ' Missing byte arrays are stored as database NULL rather than
                                ' as an empty blob.
                                _TicketUpdateCmd.Parameters("@LastScanInfo").Value = If(sElem.LastScanInfoBytes Is Nothing, DBNull.Value, CType(sElem.LastScanInfoBytes, Object))

                                _TicketUpdateCmd.Parameters("@TFCustomerData").Value = If(sElem.TwoFactorEncCustomerData.PayloadBytes Is Nothing, DBNull.Value, CType(sElem.TwoFactorEncCustomerData.PayloadBytes, Object))

                                _TicketUpdateCmd.Parameters("@Initials").Value = sElem.CustomerData.Initials
                                _TicketUpdateCmd.Parameters("@PersonalizationStatus").Value = CInt(sElem.PersonalizationStatus)
                                _TicketUpdateCmd.Parameters("@PersonalizationSettings").Value = CInt(sElem.PersonalizationSettings)
                                _TicketUpdateCmd.Parameters("@GreenPassStatus").Value = CInt(sElem.GreenPassStatus)
                                _TicketUpdateCmd.Parameters("@GreenPassSettings").Value = CInt(sElem.GreenPassSettings)
                                _TicketUpdateCmd.Parameters("@GreenPassDetails").Value = If(sElem.GreenPassDetails Is Nothing, DBNull.Value, CType(sElem.GreenPassDetails.ToBlob, Object))

                                'Update cache concerning "NEW"-state based on SyncInfos
                                If Me.EnableEntryStatsCache AndAlso ((haveFlags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.FirstInitializationTicket) = lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.FirstInitializationTicket OrElse (haveFlags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Cancelled) = lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Cancelled) Then
                                    'Ticket got visible/undeleted through SYNC download
                                    If ((sElem.Flags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.FirstInitializationTicket) <> lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.FirstInitializationTicket) AndAlso ((sElem.Flags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Cancelled) <> lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Cancelled) Then 'ENTRY STATS: selnozo app sync, new ticket 
                                        'AREA2?
                                        cache.AddNewSyncTicket(localEventID, sElem.CurAreaID)
                                    End If
                                End If

                                ' The removal uses haveAreaID, the area the ticket was counted
                                ' under before this update, and happens only when the stored
                                ' ticket was still visible.
                                If ((sElem.Flags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.FirstInitializationTicket) = lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.FirstInitializationTicket OrElse (sElem.Flags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Cancelled) = lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Cancelled) Then
                                    'Ticket got invisible/deleted/.. through SYNC download 
                                    If ((haveFlags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.FirstInitializationTicket) <> lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.FirstInitializationTicket) AndAlso ((haveFlags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Cancelled) <> lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Cancelled) AndAlso Me.EnableEntryStatsCache Then
                                        'AREA2?
                                        cache.RemoveSyncTicket(localEventID, haveAreaID)
                                    End If
                                End If

                                ' The old and new areas are both handed over so the cache can
                                ' move the ticket between areas.
                                If sElem.CurAreaID <> haveAreaID AndAlso Me.EnableEntryStatsCache Then
                                    ' area change through sync
                                    cache.TicketAreaUpdatedBySync(localEventID, sElem.TicketID, haveAreaID, sElem.CurAreaID)
                                End If

                                'Just big check for definitoin of whether to delete possible advanced rule info from a ticket
                                If (haveFlags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Client_ContainsAdvancedRules) = lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Client_ContainsAdvancedRules AndAlso (sElem.Flags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Client_ContainsAdvancedRules) <> lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Client_ContainsAdvancedRules Then
                                    'Check if there is a need to delete possible advanced rule data - seems yes...
                                    needToDeleteAdvancedRuleInfos = True
                                End If

                                'Update general ticket info
                                _TicketUpdateCmd.ExecuteNonQuery()

                                'Check whether TicketUpdateDateChanged changed - only then the verification of the barcodes is neccessary
                                ticketUpdateDateChanged = Not (sElem.TicketUpdateDateUTC.Ticks = haveServerTicketUpdateDateUTCTicks)

                            Else

                                'Insert new ticket
                                'INSERT TICKET
                                _TicketInsertCmd.Parameters("@ServerTicketID").Value = sElem.TicketID
                                _TicketInsertCmd.Parameters("@ServerEventID").Value = sElem.EventID
                                _TicketInsertCmd.Parameters("@CurAreaID").Value = sElem.CurAreaID

                                _TicketInsertCmd.Parameters("@ScanText").Value = SerDes.deSerStr(sElem.Scantext)
                                _TicketInsertCmd.Parameters("@AreaChangeID").Value = sElem.AreaChangeID

                                _TicketInsertCmd.Parameters("@TSSeatInfo").Value = SerDes.deSerStr(sElem.TSSeatInfo)
                                _TicketInsertCmd.Parameters("@TSEntryText").Value = SerDes.deSerStr(sElem.TSEntryText)
                                _TicketInsertCmd.Parameters("@TSAreaText").Value = SerDes.deSerStr(sElem.TSAreaText)
                                _TicketInsertCmd.Parameters("@TSRow").Value = SerDes.deSerStr(sElem.TSRow)
                                _TicketInsertCmd.Parameters("@TSSeat").Value = SerDes.deSerStr(sElem.TSSeat)

                                _TicketInsertCmd.Parameters("@OKImageMediaID").Value = sElem.OKImageMediaID
                                _TicketInsertCmd.Parameters("@OKSoundMediaID").Value = sElem.OKSoundMediaID
                                _TicketInsertCmd.Parameters("@OKSpecialRGB").Value = sElem.OKSpecialRGB
                                _TicketInsertCmd.Parameters("@NOKImageMediaID").Value = sElem.NOKImageMediaID
                                _TicketInsertCmd.Parameters("@NOKSoundMediaID").Value = sElem.NOKSoundMediaID
                                _TicketInsertCmd.Parameters("@NOKSpecialRGB").Value = sElem.NOKSpecialRGB

                                _TicketInsertCmd.Parameters("@PriceLevel").Value = sElem.PriceLevel
                                _TicketInsertCmd.Parameters("@LastEntryArea1UTC").Value = If(sElem.LastEntryArea1UTC <= _MINPLAUSIBLEDATE, DBNull.Value, DirectCast(sElem.LastEntryArea1UTC.Ticks, Object))
                                _TicketInsertCmd.Parameters("@LastEntryArea2UTC").Value = If(sElem.LastEntryArea2UTC <= _MINPLAUSIBLEDATE, DBNull.Value, DirectCast(sElem.LastEntryArea2UTC.Ticks, Object))

                                _TicketInsertCmd.Parameters("@Flags").Value = sElem.Flags
                                _TicketInsertCmd.Parameters("@SyncElementID").Value = sElem.ElementID
                                _TicketInsertCmd.Parameters("@ServerTicketUpdateDateUTC").Value = sElem.TicketUpdateDateUTC.Ticks

                                _TicketInsertCmd.Parameters("@ValidInTimeOfDayIntervalArea1").Value = sElem.ValidInTimeOfDayIntervalArea1.IntValue
                                _TicketInsertCmd.Parameters("@ValidInTimeOfDayIntervalArea2").Value = sElem.ValidInTimeOfDayIntervalArea2.IntValue

                                _TicketInsertCmd.Parameters("@LocalEventID").Value = localEventID

                                _TicketInsertCmd.Parameters("@LastScanInfo").Value = If(sElem.LastScanInfoBytes Is Nothing, DBNull.Value, CType(sElem.LastScanInfoBytes, Object))

                                _TicketInsertCmd.Parameters("@TFCustomerData").Value = If(sElem.TwoFactorEncCustomerData.PayloadBytes Is Nothing, DBNull.Value, CType(sElem.TwoFactorEncCustomerData.PayloadBytes, Object))

                                _TicketInsertCmd.Parameters("@Initials").Value = sElem.CustomerData.Initials
                                _TicketInsertCmd.Parameters("@PersonalizationStatus").Value = CInt(sElem.PersonalizationStatus)
                                _TicketInsertCmd.Parameters("@PersonalizationSettings").Value = CInt(sElem.PersonalizationSettings)
                                _TicketInsertCmd.Parameters("@GreenPassStatus").Value = CInt(sElem.GreenPassStatus)
                                _TicketInsertCmd.Parameters("@GreenPassSettings").Value = CInt(sElem.GreenPassSettings)
                                _TicketInsertCmd.Parameters("@GreenPassDetails").Value = If(sElem.GreenPassDetails Is Nothing, DBNull.Value, CType(sElem.GreenPassDetails.ToBlob, Object))

                                'Update cache concerning "NEW"-state based on SyncInfos
                                If Me.EnableEntryStatsCache AndAlso ((sElem.Flags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.FirstInitializationTicket) <> lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.FirstInitializationTicket AndAlso (sElem.Flags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Cancelled) <> lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Cancelled) Then 'ENTRY STATS: selnozo app sync, new ticket 
                                    'AREA2?
                                    cache.AddNewSyncTicket(localEventID, sElem.CurAreaID)
                                End If


                                'Insert new ticket					
                                _TicketInsertCmd.ExecuteNonQuery()

                                'and get ID
                                haveLocalTicketID = CType(_IdentityCmd_TicketInsertTrans.ExecuteScalar, Integer)

                            End If


                            'BARCODE VERIFICATION
                            'In case of the following, check that the current BC is valid...
                            If newTicket OrElse ticketUpdateDateChanged Then
                                ' Barcodes are rewritten only for new tickets or when the
                                ' server update timestamp differs from the stored one. An
                                ' update with an unchanged timestamp leaves the stored
                                ' barcodes as they are, even if other fields changed.
                                Internal_InsUpdtBarcodes(sElem, haveLocalTicketID, newTicket, localEventID)
                            End If

                            'ADVANCED RULES HANDLING
                            If ((sElem.Flags And lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Client_ContainsAdvancedRules) = lantavel.selnozo.access.TransObjects.TransDef.eTicketFlags.Client_ContainsAdvancedRules) Then
                                ' For an existing ticket, haveLocalTicketID is the ID read
                                ' above. For a new ticket, it is the identity value read right
                                ' after the insert.
                                Internal_InsUpdtAdvancedRuleData(sElem, haveLocalTicketID, localEventID)
                            Else
                                'Check if there is a need to delete possible advanced rule data 
                                If needToDeleteAdvancedRuleInfos Then
                                    ' Reached only for an existing ticket whose stored flags
                                    ' had rule data mounted while the incoming flags do not.
                                    ' New tickets never delete rule data.
                                    Internal_DeleteAdvancedRuleData(haveLocalTicketID)
                                End If
                            End If

                        Catch ex As Exception
                            ' A failure on any one ticket is rethrown, so the whole batch
                            ' since the last pause is rolled back rather than the ticket being
                            ' skipped.
                            Log("Ticket insert error: " & ex.ToString)
                            Throw
                        End Try

                    End If

                Next

                ' Reached when the loop finishes or Shutdown ends it early. Both cases keep
                ' the written tickets.
                _CurrentTicketInsertTransaction.Commit()

            Catch ex As Exception

                'Insert failed, so roll back. Sync will NOT set the LastSyncID, leads to rejoining the same tickets again
                _CurrentTicketInsertTransaction.Rollback()
                ' Rethrowing skips storing LastSyncID, and the outer Finally still returns
                ' ownership.
                Throw
            Finally
                'Delete transaction in every case
                _CurrentTicketInsertTransaction.Dispose()
                ' Cleared so the field never refers to a disposed transaction.
                _CurrentTicketInsertTransaction = Nothing
            End Try

            'Reflect new ID in db when successful
            If insertCount = fullList.Count Then
                Me(eDBParameter.LastSyncID) = newSyncElementID
            End If
        Finally
            'Ownership ends here
            Me.GiveBackOwnership(LocalDB_Base.eDBContextOwner.Synchronization)
        End Try
        'All went well, diagnostics
        If fullList.Count > 0 AndAlso fullList.Count = insertCount Then
            ' Durations are in ticks of 100 ns. For example, a 2.5 s sync adds 25,000,000.
            _syncDuration += DateTime.UtcNow.Ticks - startTicksForDiagnostics
            _syncRecords += fullList.LongCount
        End If

        ' Returns the full list count, including elements that were filtered out, skipped for
        ' a missing event, or not reached after Shutdown.
        Return fullList.Count

    End Function

    ''' <summary>
    ''' True as soon as any one limit is present: a plausible allowed-from or allowed-until
    ''' date, a positive scan limit per interval, a positive total scan limit, or a non-zero
    ''' first-scan validity in either area.
    ''' </summary>
    Private Function ContainsAdvancedRuleData(sElem As ClientSyncDLTicketRX_164) As Boolean

        ' The first-scan validity uses a non-zero test, so a negative value also counts as
        ' rule data, while the scan limits must be greater than 0.
        Return sElem.AllowedFromArea1UTC > _MINPLAUSIBLEDATE OrElse sElem.AllowedFromArea2UTC > _MINPLAUSIBLEDATE OrElse sElem.AllowedUntilArea1UTC > _MINPLAUSIBLEDATE OrElse sElem.AllowedUntilArea2UTC > _MINPLAUSIBLEDATE _
        OrElse sElem.ScanHistoryArea1.MaxScansPerInterval > 0 OrElse sElem.ScanHistoryArea2.MaxScansPerInterval > 0 _
        OrElse sElem.MaxTotalScansArea1 > 0 OrElse sElem.MaxTotalScansArea2 > 0 _
        OrElse sElem.ValidAfterFirstScanArea1_min <> 0 OrElse sElem.ValidAfterFirstScanArea2_min <> 0
    End Function

    ''' <summary>
    ''' Runs on the current insert transaction, bound to this command before the loop and after
    ''' each pause, so the deletion commits or rolls back together with the ticket update.
    ''' </summary>
    Private Sub Internal_DeleteAdvancedRuleData(localTicketID As Integer)
        'simply delete the pertaining ticket's advancedrule info
        _DeleteAdvancedRule.Parameters("@LocalTicketID").Value = localTicketID

        'Finally delete the advanced entry rule data
        _DeleteAdvancedRule.ExecuteNonQuery()
    End Sub
#End Region


End Class
