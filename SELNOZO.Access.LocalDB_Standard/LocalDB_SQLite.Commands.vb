' Builds the reusable parameterized SQLite commands that LocalDB_SQLite runs against its local
' ticket store. They cover batched per-event deletes, inserts and updates for events, tickets,
' barcodes, scans, advanced rules and additional data, keyed lookups, and scan statistics.
' InitializeCommands creates each command on _conn only while its field is still Nothing, sets the
' SQL text and adds the named parameters with initial values, so later code only assigns Values
' and executes. Some commands depend on each other: after an insert, a last_insert_rowid() query
' yields the RowID that commands such as the scan-duration update and the barcode and
' advanced-rule commands key on. The _CommandsInitialized flag is set only once every block has
' run.
Imports Microsoft.Data.Sqlite

Partial Public Class LocalDB_SQLite
    Inherits LocalDB_Base

    ''' <summary>
    ''' Each block is guarded by an Is Nothing check, so calling this again does not replace
    ''' existing commands or their parameter collections. It only creates the ones still missing,
    ''' for example after an exception stopped an earlier run partway. The initial parameter values
    ''' given here stay in effect until a caller assigns new ones.
    ''' </summary>
    Private Sub InitializeCommands()

        ' Deletes the Barcode rows of one event in chunks of at most 500. The trailing SELECT
        ' changes() returns how many rows that DELETE removed. For example, 1200 matching rows
        ' give 500, 500, 200 and then 0 on successive runs, which lets a caller repeat until 0 and
        ' keep each step short.
        If (_Deleter_BarcodesCmd Is Nothing) Then
            _Deleter_BarcodesCmd = _conn.CreateCommand
            ' The limit sits in a RowID IN (SELECT ... LIMIT 500) subquery because plain DELETE
            ' ... LIMIT works only in SQLite builds compiled with that option. The subquery form
            ' works in any build.
            _Deleter_BarcodesCmd.CommandText = "DELETE FROM Barcode WHERE RowID IN (SELECT RowID FROM Barcode WHERE LocalEventID=@LocalEventID LIMIT 500); SELECT changes();"
            _Deleter_BarcodesCmd.Parameters.Add(New SqliteParameter("@LocalEventID", 0))
        End If

        ' This uses the same 500-row chunking and changes() count as the Barcode deleter, applied
        ' to AdvancedRuleData rows of one LocalEventID. Those rows carry LocalEventID only because
        ' _AdvRuleInsertCmd writes it.
        If (_Deleter_AdvancedRulesCmd Is Nothing) Then
            _Deleter_AdvancedRulesCmd = _conn.CreateCommand
            _Deleter_AdvancedRulesCmd.CommandText = "DELETE FROM AdvancedRuleData WHERE RowID IN (SELECT RowID FROM AdvancedRuleData WHERE LocalEventID=@LocalEventID LIMIT 500); SELECT changes();"
            _Deleter_AdvancedRulesCmd.Parameters.Add(New SqliteParameter("@LocalEventID", 0))
        End If

        ' This uses the same chunked pattern for Ticket rows of one event. Barcode and
        ' AdvancedRuleData rows point at tickets through LocalTicketID, and this command does not
        ' remove them, so they are cleared by their own deleters.
        If (_Deleter_TicketsCmd Is Nothing) Then
            _Deleter_TicketsCmd = _conn.CreateCommand
            _Deleter_TicketsCmd.CommandText = "DELETE FROM Ticket WHERE RowID IN (SELECT RowID FROM Ticket WHERE LocalEventID=@LocalEventID  LIMIT 500); SELECT changes();"
            _Deleter_TicketsCmd.Parameters.Add(New SqliteParameter("@LocalEventID", 0))
        End If

        ' Removes up to 100 AdditionalData rows whose ServerTicketID no longer appears in any
        ' Ticket row, so it is not scoped to an event. It has no SELECT changes(), so the
        ' affected-row count comes from the execute call itself. Under SQL NOT IN semantics, a
        ' NULL ServerTicketID in Ticket makes the condition unknown for every row, and then
        ' nothing is deleted.
        If (_Deleter_AdditionalDataCmd Is Nothing) Then
            _Deleter_AdditionalDataCmd = _conn.CreateCommand
            _Deleter_AdditionalDataCmd.CommandText = "DELETE FROM AdditionalData WHERE RowID IN (SELECT RowID FROM AdditionalData WHERE ServerTicketID NOT IN (SELECT DISTINCT ServerTicketID FROM Ticket) LIMIT 100);"
            _Deleter_AdditionalDataCmd.Parameters.Add(New SqliteParameter("@LocalEventID", 0))
        End If

        ' A rejected scan only records LastScanInfo on the ticket row addressed by its local
        ' RowID. Unlike the two accepted-scan commands below, it leaves curAreaID and the
        ' last-entry timestamps unchanged.
        If (_UpdateTicketWithNOKScanCmd Is Nothing) Then
            _UpdateTicketWithNOKScanCmd = _conn.CreateCommand
            _UpdateTicketWithNOKScanCmd.CommandText = "UPDATE Ticket SET LastScanInfo=@LastScanInfo WHERE RowID=@LocalTicketID"

            _UpdateTicketWithNOKScanCmd.Parameters.Add(New SqliteParameter("@LastScanInfo", nullBuffer))
            _UpdateTicketWithNOKScanCmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If
        ' An accepted scan moves the ticket to @ResultAreaID and stores LastScanInfo. It stamps
        ' LastEntryArea1UTC and leaves LastEntryArea2UTC as it was.
        If (_UpdateTicketWithOKScanToArea1Cmd Is Nothing) Then
            _UpdateTicketWithOKScanToArea1Cmd = _conn.CreateCommand
            _UpdateTicketWithOKScanToArea1Cmd.CommandText = "UPDATE Ticket SET curAreaID=@ResultAreaID, LastScanInfo=@LastScanInfo, LastEntryArea1UTC=@LastEntryArea1UTC WHERE RowID=@LocalTicketID"

            _UpdateTicketWithOKScanToArea1Cmd.Parameters.Add(New SqliteParameter("@ResultAreaID", 0))
            _UpdateTicketWithOKScanToArea1Cmd.Parameters.Add(New SqliteParameter("@LastScanInfo", nullBuffer))
            _UpdateTicketWithOKScanToArea1Cmd.Parameters.Add(New SqliteParameter("@LastEntryArea1UTC", CLng(0)))
            _UpdateTicketWithOKScanToArea1Cmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If
        ' This is the Area2 counterpart of the command above. It differs only in writing
        ' LastEntryArea2UTC, so the two must be kept in step if the Ticket update logic changes.
        If (_UpdateTicketWithOKScanToArea2Cmd Is Nothing) Then
            _UpdateTicketWithOKScanToArea2Cmd = _conn.CreateCommand
            _UpdateTicketWithOKScanToArea2Cmd.CommandText = "UPDATE Ticket SET curAreaID=@ResultAreaID, LastScanInfo=@LastScanInfo, LastEntryArea2UTC=@LastEntryArea2UTC WHERE RowID=@LocalTicketID"

            _UpdateTicketWithOKScanToArea2Cmd.Parameters.Add(New SqliteParameter("@ResultAreaID", 0))
            _UpdateTicketWithOKScanToArea2Cmd.Parameters.Add(New SqliteParameter("@LastScanInfo", nullBuffer))
            _UpdateTicketWithOKScanToArea2Cmd.Parameters.Add(New SqliteParameter("@LastEntryArea2UTC", CLng(0)))
            _UpdateTicketWithOKScanToArea2Cmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If
        ' The bitwise OR adds flag bits without clearing any that are already set. For example, a
        ' status of 2 with @FlagsToSet 4 becomes 6, and running it again with 4 leaves 6. In
        ' SQLite, NULL | x is NULL, so a NULL PersonalizationStatus stays NULL.
        If (_UpdateTicketWhenOnSitePersonalizedCmd Is Nothing) Then
            _UpdateTicketWhenOnSitePersonalizedCmd = _conn.CreateCommand
            _UpdateTicketWhenOnSitePersonalizedCmd.CommandText = "UPDATE Ticket SET PersonalizationStatus=PersonalizationStatus | @FlagsToSet WHERE RowID=@LocalTicketID"

            _UpdateTicketWhenOnSitePersonalizedCmd.Parameters.Add(New SqliteParameter("@FlagsToSet", 0))
            _UpdateTicketWhenOnSitePersonalizedCmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If
        ' This uses the same OR-only flag update as the personalization command, applied to
        ' GreenPassStatus. Bits can only be added here, never removed.
        If (_UpdateTicketWhenGreenPassCheckedCmd Is Nothing) Then
            _UpdateTicketWhenGreenPassCheckedCmd = _conn.CreateCommand
            _UpdateTicketWhenGreenPassCheckedCmd.CommandText = "UPDATE Ticket SET GreenPassStatus=GreenPassStatus | @FlagsToSet WHERE RowID=@LocalTicketID"

            _UpdateTicketWhenGreenPassCheckedCmd.Parameters.Add(New SqliteParameter("@FlagsToSet", 0))
            _UpdateTicketWhenGreenPassCheckedCmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If

        ' The column order fixes the ordinals a reader sees. RowID is 0 and LocalTicketID is 1.
        ' The ten Area1 fields run from EntriesInArea1 at 2 to FirstEntryArea1UTC at 11, and the
        ' matching Area2 fields run from 12 to 21. Adding or reordering columns shifts every later
        ' ordinal.
        If (_AdvRuleSelectCmd Is Nothing) Then
            _AdvRuleSelectCmd = _conn.CreateCommand
            _AdvRuleSelectCmd.CommandText = "SELECT RowID, LocalTicketID, EntriesInArea1, EntryHistoryArea1, AllowedFromArea1UTC, AllowedUntilArea1UTC, MaxTotalScansArea1, MaxScansPerIntervalArea1, ValidAfterFirstScanArea1_min, ScanIntervalArea1, ScanIntervalUnitArea1, FirstEntryArea1UTC, EntriesInArea2, EntryHistoryArea2, AllowedFromArea2UTC, AllowedUntilArea2UTC, MaxTotalScansArea2, MaxScansPerIntervalArea2, ValidAfterFirstScanArea2_min, ScanIntervalArea2, ScanIntervalUnitArea2, FirstEntryArea2UTC FROM AdvancedRuleData WHERE LocalTicketID=@LocalTicketID"
            _AdvRuleSelectCmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If

        ' last_insert_rowid() is per connection. It reports the RowID of the most recent
        ' successful INSERT on _conn, or 0 if there has been none, so it must run right after the
        ' insert it refers to and before any other insert on the connection.
        If (_IdentityCmd_ScanTrans Is Nothing) Then
            _IdentityCmd_ScanTrans = _conn.CreateCommand
            _IdentityCmd_ScanTrans.CommandText = "SELECT last_insert_rowid();"
        End If

        ' The SQL is identical to the scan identity query. Holding separate command objects lets
        ' each carry its own Transaction setting, which Microsoft.Data.Sqlite checks against the
        ' connection's active transaction when a command executes.
        If (_IdentityCmd_TicketInsertTrans Is Nothing) Then
            _IdentityCmd_TicketInsertTrans = _conn.CreateCommand
            _IdentityCmd_TicketInsertTrans.CommandText = "SELECT last_insert_rowid();"
        End If

        ' This is the third copy of the identity query, kept apart from the two above so it can
        ' run with no transaction assigned.
        If (_IdentityCmd_NoTrans Is Nothing) Then
            _IdentityCmd_NoTrans = _conn.CreateCommand
            _IdentityCmd_NoTrans.CommandText = "SELECT last_insert_rowid();"
        End If

        ' Inserts one event row. Most parameter names equal their column names, but @EventDate
        ' fills EventDateUTC. LocalEventID is not listed, so SQLite assigns it.
        If (_EventInsertCmd Is Nothing) Then
            _EventInsertCmd = _conn.CreateCommand
            _EventInsertCmd.CommandText = "INSERT INTO [Event] (ServerEventID, IsActive, EventUUID, IsUpgradeEvent, UpgradeEventID, ActiveFromUTC, ActiveToUTC, EventTitle, EventDateUTC, MinSyncElementID, OwnerPublicKeyLength, AdditionalDataLength, OwnerPublicKey, AdditionalData, TFKIdentifier) VALUES (@ServerEventID, @IsActive, @EventUUID, @IsUpgradeEvent, @UpgradeEventID, @ActiveFromUTC, @ActiveToUTC, @EventTitle, @EventDate, @MinSyncElementID, @OwnerPublicKeyLength, @AdditionalDataLength, @OwnerPublicKey, @AdditionalData, @TFKIdentifier);"

            _EventInsertCmd.Parameters.Add(New SqliteParameter("@ServerEventID", 0))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@IsActive", False))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@EventUUID", ""))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@IsUpgradeEvent", False))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@UpgradeEventID", 0))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@ActiveFromUTC", CLng(0)))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@ActiveToUTC", CLng(0)))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@EventTitle", ""))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@EventDate", CLng(0)))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@MinSyncElementID", 0))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@OwnerPublicKeyLength", 0))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@AdditionalDataLength", 0))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@OwnerPublicKey", nullBuffer))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@AdditionalData", nullBuffer))
            _EventInsertCmd.Parameters.Add(New SqliteParameter("@TFKIdentifier", 0))
        End If

        ' Has no WHERE clause, so it returns every Event row. The ordinals are: LocalEventID 0,
        ' EventDateUTC 8, MinSyncElementID 9, ServerEventID 10, OwnerPublicKeyLength 11,
        ' AdditionalDataLength 12, OwnerPublicKey 13, AdditionalData 14 and TFKIdentifier 15. An
        ' empty table yields no rows.
        If (_EventSelectCmd Is Nothing) Then
            _EventSelectCmd = _conn.CreateCommand
            _EventSelectCmd.CommandText = "SELECT LocalEventID, IsActive, EventUUID, IsUpgradeEvent, UpgradeEventID, ActiveFromUTC, ActiveToUTC, EventTitle, EventDateUTC, MinSyncElementID, ServerEventID, OwnerPublicKeyLength, AdditionalDataLength, OwnerPublicKey, AdditionalData, TFKIdentifier FROM Event;"
        End If

        ' The row is matched on both ServerEventID and MinSyncElementID, and neither is changed by
        ' the SET list. If either value differs from the stored row, zero rows are updated, and
        ' the affected-row count of 0 is how that case shows.
        If (_EventUpdateCmd Is Nothing) Then
            _EventUpdateCmd = _conn.CreateCommand
            _EventUpdateCmd.CommandText = "UPDATE [Event] SET IsActive=@IsActive, EventUUID=@EventUUID, IsUpgradeEvent=@IsUpgradeEvent, UpgradeEventID=@UpgradeEventID, ActiveFromUTC=@ActiveFromUTC, ActiveToUTC=@ActiveToUTC, EventTitle=@EventTitle, EventDateUTC=@EventDate, OwnerPublicKeyLength=@OwnerPublicKeyLength, AdditionalDataLength=@AdditionalDataLength, OwnerPublicKey=@OwnerPublicKey, AdditionalData=@AdditionalData, TFKIdentifier=@TFKIdentifier WHERE ServerEventID=@ServerEventID And MinSyncElementID=@MinSyncElementID;"

            ' The parameters are bound by name, so adding @ServerEventID and @MinSyncElementID
            ' first does not need to match their place in the SQL text.
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@ServerEventID", 0))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@MinSyncElementID", 0))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@IsActive", False))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@EventUUID", ""))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@IsUpgradeEvent", False))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@UpgradeEventID", 0))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@ActiveFromUTC", CLng(0)))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@ActiveToUTC", CLng(0)))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@EventTitle", ""))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@EventDate", CLng(0)))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@OwnerPublicKeyLength", 0))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@AdditionalDataLength", 0))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@OwnerPublicKey", nullBuffer))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@AdditionalData", nullBuffer))
            _EventUpdateCmd.Parameters.Add(New SqliteParameter("@TFKIdentifier", 0))
        End If

        ' Reads at most one Ticket RowID. An empty Ticket table returns no row at all, so
        ' ExecuteScalar gives Nothing rather than 0. IFNULL only matters if RowID were NULL.
        If (_emptyDBCMD Is Nothing) Then
            _emptyDBCMD = _conn.CreateCommand
            _emptyDBCMD.CommandText = "SELECT IFNULL(RowID,0) FROM Ticket LIMIT 1"
        End If

        ' Appends one scan record. @WsaID and @WtaID fill wantedSourceAreaID and
        ' wantedTargetAreaID. ScanDuration_ms is not written here; it is filled afterwards by
        ' _setScanDurationCmd.
        If _insertScanCmd Is Nothing Then
            _insertScanCmd = _conn.CreateCommand
            _insertScanCmd.CommandText = "INSERT INTO Scan (ServerTicketID, Barcode, wantedSourceAreaID, wantedTargetAreaID, scanresult, scantext, ServerEventID, lastKnownPositionAreaID, AreaChangeID, InsertDateUTC, PersonalizationBC, PersonalizationResult, GreenPassResult, GreenPassData) VALUES (@ServerTicketID, @Barcode, @WsaID, @WtaID, @ScanResult, @ScanText, @ServerEventID, @LastKnownPositionAreaID, @AreaChangeID, @InsertDateUTC, @PersonalizationBC, @PersonalizationResult, @GreenPassResult, @GreenPassData);"

            _insertScanCmd.Parameters.Add(New SqliteParameter("@ServerTicketID", 0))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@Barcode", ""))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@WsaID", 0))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@WtaID", 0))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@ScanResult", 0))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@ScanText", ""))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@ServerEventID", 0))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@LastKnownPositionAreaID", 0))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@AreaChangeID", 0))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@InsertDateUTC", CLng(0)))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@PersonalizationBC", ""))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@PersonalizationResult", 0))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@GreenPassResult", 0))
            _insertScanCmd.Parameters.Add(New SqliteParameter("@GreenPassData", ""))
        End If
        ' Targets a single Scan row by RowID. That RowID is what last_insert_rowid() returns right
        ' after _insertScanCmd, so the duration can be written once the scan has been stored.
        If (_setScanDurationCmd Is Nothing) Then
            _setScanDurationCmd = _conn.CreateCommand
            _setScanDurationCmd.CommandText = "UPDATE Scan SET ScanDuration_ms=@ScanDuration_ms WHERE RowID=@RowID"

            _setScanDurationCmd.Parameters.Add(New SqliteParameter("@ScanDuration_ms", 0))
            _setScanDurationCmd.Parameters.Add(New SqliteParameter("@RowID", 0))
        End If
        ' Dim lateBuffer(99) declares indexes 0 to 99, which makes a 100-byte array. It serves as
        ' the initial value of both area history parameters below.
        Dim lateBuffer(99) As Byte
        ' Updates only the running entry state of Area1 (count, history and first-entry time) for
        ' the rule row of one ticket. The limits and allowed windows stay as _AdvRuleInsertCmd or
        ' _AdvRuleUpdateCmd last wrote them.
        If (_UpdateAdvancedRuleArea1Cmd Is Nothing) Then
            _UpdateAdvancedRuleArea1Cmd = _conn.CreateCommand
            _UpdateAdvancedRuleArea1Cmd.CommandText = "UPDATE AdvancedRuleData SET EntriesInArea1=@EntriesInArea1, EntryHistoryArea1=@EntryHistoryArea1, FirstEntryArea1UTC=@FirstEntryArea1UTC WHERE LocalTicketID=@LocalTicketID "

            _UpdateAdvancedRuleArea1Cmd.Parameters.Add(New SqliteParameter("@EntriesInArea1", 0))
            _UpdateAdvancedRuleArea1Cmd.Parameters.Add(New SqliteParameter("@EntryHistoryArea1", lateBuffer))
            _UpdateAdvancedRuleArea1Cmd.Parameters.Add(New SqliteParameter("@FirstEntryArea1UTC", CLng(0)))
            _UpdateAdvancedRuleArea1Cmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If

        ' This is the Area2 counterpart. It touches only EntriesInArea2, EntryHistoryArea2 and
        ' FirstEntryArea2UTC, so an Area2 scan cannot overwrite Area1 counters.
        If (_UpdateAdvancedRuleArea2Cmd Is Nothing) Then
            _UpdateAdvancedRuleArea2Cmd = _conn.CreateCommand
            _UpdateAdvancedRuleArea2Cmd.CommandText = "UPDATE AdvancedRuleData SET EntriesInArea2=@EntriesInArea2, EntryHistoryArea2=@EntryHistoryArea2, FirstEntryArea2UTC=@FirstEntryArea2UTC WHERE LocalTicketID=@LocalTicketID "

            _UpdateAdvancedRuleArea2Cmd.Parameters.Add(New SqliteParameter("@EntriesInArea2", 0))
            _UpdateAdvancedRuleArea2Cmd.Parameters.Add(New SqliteParameter("@EntryHistoryArea2", lateBuffer))
            _UpdateAdvancedRuleArea2Cmd.Parameters.Add(New SqliteParameter("@FirstEntryArea2UTC", CLng(0)))
            _UpdateAdvancedRuleArea2Cmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If

        ' Finds tickets through the Barcode table, matching both barcode and AreaChangeID. The
        ' selected @Barcode echoes the parameter back as column 1 instead of reading it from a
        ' table. Because of the IN subquery, a ticket with several matching barcode rows still
        ' returns once. The inner JOIN to Event drops tickets whose LocalEventID has no Event row.
        If (_TicketInfoCmdByBarcode Is Nothing) Then
            _TicketInfoCmdByBarcode = _conn.CreateCommand
            ' The result has 35 columns. ServerTicketID is 0, barcode 1, curAreaID 2, rowid 5,
            ' Flags 18, SyncElementID 19, AreaChangeID 21, LocalEventID 26, LastScanInfo 27 and
            ' GreenPassDetails 34. The other two TicketInfo queries use the same order, so one set
            ' of ordinals fits all three.
            _TicketInfoCmdByBarcode.CommandText = "SELECT ServerTicketID, @Barcode, curAreaID, scanText, t.ServerEventID, rowid, TSSeatInfo, TSEntryText, TSAreaText, TSRow, TSSeat, OKImageMediaID, OKSoundMediaID, OKSpecialRGB, NOKImageMediaID, NOKSoundMediaID, NOKSpecialRGB, PriceLevel, Flags, SyncElementID, ServerTicketUpdateDateUTC, AreaChangeID, LastEntryArea1UTC, LastEntryArea2UTC, ValidInTimeOfDayIntervalArea1, ValidInTimeOfDayIntervalArea2, t.LocalEventID, LastScanInfo, TFCustomerData, Initials, PersonalizationStatus, PersonalizationSettings, GreenPassStatus, GreenPassSettings, GreenPassDetails FROM Ticket t JOIN [Event] e ON e.LocalEventID=t.LocalEventID WHERE t.RowID IN (SELECT LocalTicketID FROM Barcode WHERE Barcode=@Barcode AND AreaChangeID=@AreaChangeID)"

            _TicketInfoCmdByBarcode.Parameters.Add(New SqliteParameter("@Barcode", ""))
            _TicketInfoCmdByBarcode.Parameters.Add(New SqliteParameter("@AreaChangeID", 0))
        End If

        ' Looks the ticket up by ServerTicketID and AreaChangeID instead of a barcode. The barcode
        ' column is filled with an empty string to keep the 35-column layout of the barcode query.
        If (_TicketInfoCmdByAreaChangeID Is Nothing) Then
            _TicketInfoCmdByAreaChangeID = _conn.CreateCommand
            _TicketInfoCmdByAreaChangeID.CommandText = "SELECT t.ServerTicketID, '' as Barcode, t.curAreaID, t.scanText, t.ServerEventID, t.rowid, TSSeatInfo, TSEntryText, TSAreaText, TSRow, TSSeat, OKImageMediaID, OKSoundMediaID, OKSpecialRGB, NOKImageMediaID, NOKSoundMediaID, NOKSpecialRGB, t.PriceLevel, t.Flags, SyncElementID, ServerTicketUpdateDateUTC, t.AreaChangeID, LastEntryArea1UTC, LastEntryArea2UTC, ValidInTimeOfDayIntervalArea1, ValidInTimeOfDayIntervalArea2, t.LocalEventID, LastScanInfo, TFCustomerData, Initials, PersonalizationStatus, PersonalizationSettings, GreenPassStatus, GreenPassSettings, GreenPassDetails FROM Ticket t JOIN [Event] e ON e.LocalEventID=t.LocalEventID WHERE t.ServerTicketID=@ServerTicketID AND t.AreaChangeID=@AreaChangeID"

            _TicketInfoCmdByAreaChangeID.Parameters.Add(New SqliteParameter("@ServerTicketID", 0))
            _TicketInfoCmdByAreaChangeID.Parameters.Add(New SqliteParameter("@AreaChangeID", 0))
        End If

        ' Looks up by local Ticket RowID and takes the barcode from the joined Barcode table. This
        ' yields one row per barcode attached to the ticket, and none if it has no barcode. It
        ' does not join Event, so it still returns tickets whose event row is gone.
        If (_TicketInfoCmdByLocalID Is Nothing) Then
            _TicketInfoCmdByLocalID = _conn.CreateCommand
            _TicketInfoCmdByLocalID.CommandText = "SELECT t.ServerTicketID, b.Barcode, t.curAreaID, t.scanText, t.ServerEventID, t.rowid, TSSeatInfo, TSEntryText, TSAreaText, TSRow, TSSeat, OKImageMediaID, OKSoundMediaID, OKSpecialRGB, NOKImageMediaID, NOKSoundMediaID, NOKSpecialRGB, t.PriceLevel, t.Flags, SyncElementID, ServerTicketUpdateDateUTC, t.AreaChangeID, LastEntryArea1UTC, LastEntryArea2UTC, ValidInTimeOfDayIntervalArea1, ValidInTimeOfDayIntervalArea2, t.LocalEventID, LastScanInfo, TFCustomerData, Initials, PersonalizationStatus, PersonalizationSettings, GreenPassStatus, GreenPassSettings, GreenPassDetails FROM Ticket t JOIN Barcode b ON t.RowID=b.LocalTicketID WHERE t.RowID=@RowID"

            _TicketInfoCmdByLocalID.Parameters.Add(New SqliteParameter("@RowID", 0))
        End If

        ' Splits all scans at scanresult 1000. Values of 1000 and above count as good and lower
        ' values as bad, while UnknownBarcodes counts exactly 3, which also falls inside BadScans.
        ' For example, results 1000, 3 and 5 give 1 good, 2 bad and 1 unknown.
        If (_GetScanStatistics1 Is Nothing) Then
            _GetScanStatistics1 = _conn.CreateCommand
            ' On an empty Scan table, SUM returns NULL and the CAST keeps it NULL, so all three
            ' columns come back NULL rather than 0. A NULL scanresult makes the comparison
            ' unknown, so CASE takes the ELSE branch and counts it as good.
            _GetScanStatistics1.CommandText = "SELECT CAST(SUM(CASE WHEN s.scanresult<1000 THEN 0 ELSE 1 END) AS INTEGER) AS GoodScans, CAST(SUM(CASE WHEN s.scanresult<1000 THEN 1 ELSE 0 END) AS INTEGER) AS BadScans, CAST(SUM(CASE WHEN s.scanresult=3 THEN 1 ELSE 0 END) AS INTEGER) AS UnknownBarcodes FROM Scan s;"
        End If

        ' Counts tickets with at least one scan whose result is exactly 1000, each counted once.
        ' For example, ticket 7 scanned twice and ticket 9 once give 2. Count over the column
        ' skips NULL ServerTicketIDs, and an empty table gives 0.
        If (_GetScanStatistics2 Is Nothing) Then
            _GetScanStatistics2 = _conn.CreateCommand
            _GetScanStatistics2.CommandText = "SELECT CAST(Count(ts.ServerTicketID) AS INTEGER) AS DistinctEntries FROM (SELECT DISTINCT s.ServerTicketID FROM Scan s WHERE s.ScanResult=1000) ts;"
        End If

        ' Returns every AdditionalData row for the ticket. There is no uniqueness check in the
        ' SQL, so duplicates for one ServerTicketID would all appear. The length columns precede
        ' the two blob columns.
        If (_AdditionalDataByServerTicketID Is Nothing) Then
            _AdditionalDataByServerTicketID = _conn.CreateCommand
            _AdditionalDataByServerTicketID.CommandText = "SELECT RowID, ServerTicketID, OwnerPublicKeyLength, AdditionalDataLength, OwnerPublicKey, AdditionalData FROM AdditionalData a WHERE a.ServerTicketID=@ServerTicketID"

            _AdditionalDataByServerTicketID.Parameters.Add(New SqliteParameter("@ServerTicketID", 0))
        End If
        ' Inserts one Ticket row. RowID is left to SQLite and becomes the LocalTicketID that
        ' Barcode and AdvancedRuleData rows refer to.
        If (_TicketInsertCmd Is Nothing) Then
            _TicketInsertCmd = _conn.CreateCommand
            _TicketInsertCmd.CommandText = "INSERT INTO TICKET (ServerTicketID, ServerEventID,  curAreaID, ScanText, AreaChangeID, TSSeatInfo, TSEntryText, TSAreaText, TSRow, TSSeat, OKImageMediaID, OKSoundMediaID, OKSpecialRGB, NOKImageMediaID, NOKSoundMediaID, NOKSpecialRGB, PriceLevel, LastEntryArea1UTC, LastEntryArea2UTC, Flags, SyncElementID,ServerTicketUpdateDateUTC, ValidInTimeOfDayIntervalArea1, ValidInTimeOfDayIntervalArea2, LocalEventID, LastScanInfo, TFCustomerData, Initials, PersonalizationStatus, PersonalizationSettings, GreenPassStatus, GreenPassSettings, GreenPassDetails) VALUES (@ServerTicketID, @ServerEventID, @CurAreaID, @ScanText, @AreaChangeID, @TSSeatInfo, @TSEntryText, @TSAreaText, @TSRow, @TSSeat, @OKImageMediaID, @OKSoundMediaID, @OKSpecialRGB, @NOKImageMediaID, @NOKSoundMediaID, @NOKSpecialRGB, @PriceLevel, @LastEntryArea1UTC, @LastEntryArea2UTC, @Flags, @SyncElementID,@ServerTicketUpdateDateUTC, @ValidInTimeOfDayIntervalArea1, @ValidInTimeOfDayIntervalArea2, @LocalEventID, @LastScanInfo, @TFCustomerData, @Initials, @PersonalizationStatus, @PersonalizationSettings, @GreenPassStatus, @GreenPassSettings, @GreenPassDetails) "

            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@ServerTicketID", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@ServerEventID", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@CurAreaID", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@ScanText", ""))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@AreaChangeID", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@TSSeatInfo", ""))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@TSEntryText", ""))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@TSAreaText", ""))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@TSRow", ""))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@TSSeat", ""))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@OKImageMediaID", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@OKSoundMediaID", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@OKSpecialRGB", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@NOKImageMediaID", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@NOKSoundMediaID", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@NOKSpecialRGB", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@PriceLevel", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@LastEntryArea1UTC", CLng(0)))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@LastEntryArea2UTC", CLng(0)))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@Flags", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@SyncElementID", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@ServerTicketUpdateDateUTC", 0L))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@ValidInTimeOfDayIntervalArea1", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@ValidInTimeOfDayIntervalArea2", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@LocalEventID", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@LastScanInfo", nullBuffer))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@TFCustomerData", nullBuffer))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@Initials", ""))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@PersonalizationStatus", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@PersonalizationSettings", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@GreenPassStatus", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@GreenPassSettings", 0))
            _TicketInsertCmd.Parameters.Add(New SqliteParameter("@GreenPassDetails", nullBuffer))
            ' This is the only command prepared here. Prepare requires _conn to be open, so this
            ' method has to run after the connection is opened, and an error in the SQL text
            ' surfaces now instead of at the first insert.
            _TicketInsertCmd.Prepare()
        End If
        ' Rewrites every stored field of a ticket. ServerTicketID and AreaChangeID together select
        ' the row and are not changed themselves. If no row has that pair, nothing is updated and
        ' the affected count is 0.
        If (_TicketUpdateCmd Is Nothing) Then
            _TicketUpdateCmd = _conn.CreateCommand

            _TicketUpdateCmd.CommandText = "UPDATE Ticket SET ServerEventID=@ServerEventID, CurAreaID=@CurAreaID, scanText=@ScanText, TSSeatInfo=@TSSeatInfo, TSEntryText=@TSEntryText, TSAreaText=@TSAreaText, TSRow=@TSRow, TSSeat=@TSSeat, OKImageMediaID=@OKImageMediaID, OKSoundMediaID=@OKSoundMediaID, OKSpecialRGB=@OKSpecialRGB, NOKImageMediaID=@NOKImageMediaID, NOKSoundMediaID=@NOKSoundMediaID, NOKSpecialRGB=@NOKSpecialRGB, PriceLevel=@PriceLevel, LastEntryArea1UTC=@LastEntryArea1UTC, LastEntryArea2UTC=@LastEntryArea2UTC, Flags=@Flags, SyncElementID=@SyncElementID,ServerTicketUpdateDateUTC=@ServerTicketUpdateDateUTC, ValidInTimeOfDayIntervalArea1=@ValidInTimeOfDayIntervalArea1, ValidInTimeOfDayIntervalArea2=@ValidInTimeOfDayIntervalArea2, LocalEventID=@LocalEventID, LastScanInfo=@LastScanInfo , TFCustomerData=@TFCustomerData, Initials=@Initials, PersonalizationStatus=@PersonalizationStatus, PersonalizationSettings=@PersonalizationSettings, GreenPassStatus=@GreenPassStatus, GreenPassSettings=@GreenPassSettings, GreenPassDetails=@GreenPassDetails WHERE ServerTicketID=@ServerTicketID And AreaChangeID=@AreaChangeID;"

            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@ServerTicketID", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@ServerEventID", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@CurAreaID", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@ScanText", ""))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@AreaChangeID", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@TSSeatInfo", ""))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@TSEntryText", ""))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@TSAreaText", ""))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@TSRow", ""))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@TSSeat", ""))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@OKImageMediaID", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@OKSoundMediaID", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@OKSpecialRGB", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@NOKImageMediaID", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@NOKSoundMediaID", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@NOKSpecialRGB", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@PriceLevel", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@LastEntryArea1UTC", CLng(0)))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@LastEntryArea2UTC", CLng(0)))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@Flags", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@SyncElementID", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@ServerTicketUpdateDateUTC", CLng(0)))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@ValidInTimeOfDayIntervalArea1", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@ValidInTimeOfDayIntervalArea2", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@LocalEventID", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@LastScanInfo", nullBuffer))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@TFCustomerData", nullBuffer))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@Initials", ""))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@PersonalizationStatus", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@PersonalizationSettings", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@GreenPassStatus", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@GreenPassSettings", 0))
            _TicketUpdateCmd.Parameters.Add(New SqliteParameter("@GreenPassDetails", nullBuffer))
        End If
        ' Links one barcode to a ticket through its local Ticket RowID. It also stores
        ' LocalEventID so that the chunked barcode deleter can clear it by event.
        If (_BarcodeInsertCmd Is Nothing) Then
            _BarcodeInsertCmd = _conn.CreateCommand

            _BarcodeInsertCmd.CommandText = "INSERT INTO Barcode (LocalTicketID, Barcode, AreaChangeID, Type, LocalEventID) VALUES (@LocalTicketID, @Barcode, @AreaChangeID, @Type, @LocalEventID);"

            _BarcodeInsertCmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
            _BarcodeInsertCmd.Parameters.Add(New SqliteParameter("@Barcode", ""))
            _BarcodeInsertCmd.Parameters.Add(New SqliteParameter("@AreaChangeID", 0))
            _BarcodeInsertCmd.Parameters.Add(New SqliteParameter("@Type", 0))
            _BarcodeInsertCmd.Parameters.Add(New SqliteParameter("@LocalEventID", 0))
        End If

        ' Returns the RowID of the ticket's rule row, or no row when none exists. This lets a
        ' caller choose between _AdvRuleInsertCmd and _AdvRuleUpdateCmd.
        If (_AdvRuleLookupCmd Is Nothing) Then
            _AdvRuleLookupCmd = _conn.CreateCommand
            _AdvRuleLookupCmd.CommandText = "SELECT RowID FROM AdvancedRuleData WHERE LocalTicketID=@LocalTicketID"
            _AdvRuleLookupCmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If

        ' Writes the full rule set for both areas of one ticket. The trailing LocalEventID is what
        ' the chunked AdvancedRuleData deleter keys on.
        If (_AdvRuleInsertCmd Is Nothing) Then
            _AdvRuleInsertCmd = _conn.CreateCommand
            _AdvRuleInsertCmd.CommandText = "INSERT INTO AdvancedRuleData (LocalTicketID, EntriesInArea1, EntryHistoryArea1, AllowedFromArea1UTC, AllowedUntilArea1UTC, MaxTotalScansArea1, MaxScansPerIntervalArea1, ValidAfterFirstScanArea1_min, ScanIntervalArea1, ScanIntervalUnitArea1, FirstEntryArea1UTC, EntriesInArea2, EntryHistoryArea2, AllowedFromArea2UTC, AllowedUntilArea2UTC, MaxTotalScansArea2, MaxScansPerIntervalArea2, ValidAfterFirstScanArea2_min, ScanIntervalArea2, ScanIntervalUnitArea2, FirstEntryArea2UTC, LocalEventID) " _
                & " VALUES (@LocalTicketID, @EntriesInArea1, @EntryHistoryArea1, @AllowedFromArea1UTC, @AllowedUntilArea1UTC, @MaxTotalScansArea1, @MaxScansPerIntervalArea1, @ValidAfterFirstScanArea1_min, @ScanIntervalArea1, @ScanIntervalUnitArea1, @FirstEntryArea1UTC, @EntriesInArea2, @EntryHistoryArea2, @AllowedFromArea2UTC, @AllowedUntilArea2UTC, @MaxTotalScansArea2, @MaxScansPerIntervalArea2, @ValidAfterFirstScanArea2_min, @ScanIntervalArea2, @ScanIntervalUnitArea2, @FirstEntryArea2UTC, @LocalEventID) "

            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@EntriesInArea1", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@EntryHistoryArea1", nullBuffer))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@AllowedFromArea1UTC", CLng(0)))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@AllowedUntilArea1UTC", CLng(0)))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@MaxTotalScansArea1", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@MaxScansPerIntervalArea1", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@ValidAfterFirstScanArea1_min", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@ScanIntervalArea1", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@ScanIntervalUnitArea1", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@FirstEntryArea1UTC", CLng(0)))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@EntriesInArea2", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@EntryHistoryArea2", nullBuffer))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@AllowedFromArea2UTC", CLng(0)))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@AllowedUntilArea2UTC", CLng(0)))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@MaxTotalScansArea2", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@MaxScansPerIntervalArea2", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@ValidAfterFirstScanArea2_min", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@ScanIntervalArea2", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@ScanIntervalUnitArea2", 0))
            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@FirstEntryArea2UTC", CLng(0)))

            _AdvRuleInsertCmd.Parameters.Add(New SqliteParameter("@LocalEventID", 0))
        End If

        ' Overwrites limits and entry state for both areas together, matched by LocalTicketID.
        ' LocalTicketID and LocalEventID stay unchanged, and a ticket without a rule row yields
        ' zero affected rows.
        If (_AdvRuleUpdateCmd Is Nothing) Then
            _AdvRuleUpdateCmd = _conn.CreateCommand
            _AdvRuleUpdateCmd.CommandText = "UPDATE AdvancedRuleData SET EntriesInArea1=@EntriesInArea1, EntryHistoryArea1=@EntryHistoryArea1, AllowedFromArea1UTC=@AllowedFromArea1UTC, AllowedUntilArea1UTC=@AllowedUntilArea1UTC, MaxTotalScansArea1=@MaxTotalScansArea1, MaxScansPerIntervalArea1=@MaxScansPerIntervalArea1, ValidAfterFirstScanArea1_min=@ValidAfterFirstScanArea1_min, ScanIntervalArea1=@ScanIntervalArea1, ScanIntervalUnitArea1=@ScanIntervalUnitArea1, FirstEntryArea1UTC=@FirstEntryArea1UTC, EntriesInArea2=@EntriesInArea2, EntryHistoryArea2=@EntryHistoryArea2, AllowedFromArea2UTC=@AllowedFromArea2UTC, AllowedUntilArea2UTC=@AllowedUntilArea2UTC, MaxTotalScansArea2=@MaxTotalScansArea2, MaxScansPerIntervalArea2=@MaxScansPerIntervalArea2, ValidAfterFirstScanArea2_min=@ValidAfterFirstScanArea2_min, ScanIntervalArea2=@ScanIntervalArea2, ScanIntervalUnitArea2=@ScanIntervalUnitArea2, FirstEntryArea2UTC=@FirstEntryArea2UTC WHERE LocalTicketID=@LocalTicketID"
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@EntriesInArea1", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@EntryHistoryArea1", nullBuffer))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@AllowedFromArea1UTC", CLng(0)))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@AllowedUntilArea1UTC", CLng(0)))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@MaxTotalScansArea1", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@MaxScansPerIntervalArea1", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@ValidAfterFirstScanArea1_min", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@ScanIntervalArea1", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@ScanIntervalUnitArea1", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@FirstEntryArea1UTC", CLng(0)))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@EntriesInArea2", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@EntryHistoryArea2", nullBuffer))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@AllowedFromArea2UTC", CLng(0)))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@AllowedUntilArea2UTC", CLng(0)))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@MaxTotalScansArea2", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@MaxScansPerIntervalArea2", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@ValidAfterFirstScanArea2_min", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@ScanIntervalArea2", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@ScanIntervalUnitArea2", 0))
            _AdvRuleUpdateCmd.Parameters.Add(New SqliteParameter("@FirstEntryArea2UTC", CLng(0)))
        End If

        ' Removes every rule row of one ticket in a single statement, without the 500-row chunking
        ' used for whole events.
        If (_DeleteAdvancedRule Is Nothing) Then
            _DeleteAdvancedRule = _conn.CreateCommand
            _DeleteAdvancedRule.CommandText = "DELETE FROM AdvancedRuleData WHERE LocalTicketID = @LocalTicketID;"
            _DeleteAdvancedRule.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If

        ' Returns only the local RowID for a ServerTicketID and AreaChangeID pair. The Event join
        ' means tickets without an Event row are not found.
        If (_TicketRowIDByServerTicketID_AreaChangeID Is Nothing) Then
            _TicketRowIDByServerTicketID_AreaChangeID = _conn.CreateCommand
            _TicketRowIDByServerTicketID_AreaChangeID.CommandText = "SELECT t.RowID FROM Ticket t JOIN [Event] e ON e.LocalEventID=t.LocalEventID WHERE t.ServerTicketID=@ServerTicketID AND t.AreaChangeID=@AreaChangeID"
            ' The parameters are added in the reverse of their SQL order, which is harmless
            ' because SqliteParameter binding is by name.
            _TicketRowIDByServerTicketID_AreaChangeID.Parameters.Add(New SqliteParameter("@AreaChangeID", 0))
            _TicketRowIDByServerTicketID_AreaChangeID.Parameters.Add(New SqliteParameter("@ServerTicketID", 0))
        End If

        ' Reads a small subset of ticket columns without the text and blob fields. The ordinals
        ' are RowID 0, CurAreaID 1, Flags 2, SyncElementID 3, ServerTicketUpdateDateUTC 4,
        ' LastEntryArea1UTC 5 and LastEntryArea2UTC 6.
        If (_TicketVolatileDataByServerTicketID_AreaChangeID Is Nothing) Then
            _TicketVolatileDataByServerTicketID_AreaChangeID = _conn.CreateCommand
            _TicketVolatileDataByServerTicketID_AreaChangeID.CommandText = "SELECT t.RowID, CurAreaID, Flags, SyncElementID, ServerTicketUpdateDateUTC, LastEntryArea1UTC, LastEntryArea2UTC FROM Ticket t JOIN [Event] e ON e.LocalEventID=t.LocalEventID WHERE t.ServerTicketID=@ServerTicketID AND t.AreaChangeID=@AreaChangeID"
            _TicketVolatileDataByServerTicketID_AreaChangeID.Parameters.Add(New SqliteParameter("@AreaChangeID", 0))
            _TicketVolatileDataByServerTicketID_AreaChangeID.Parameters.Add(New SqliteParameter("@ServerTicketID", 0))
        End If

        ' Fetches RowID and AdditionalDataLength without reading the blob columns. That is enough
        ' to know whether a row exists and how large its data is before choosing between
        ' _AdditionalDataUpdate and _AdditionalDataInsert.
        If (_AdditionalDataRowIDAndADLengthByServerTicketID Is Nothing) Then
            _AdditionalDataRowIDAndADLengthByServerTicketID = _conn.CreateCommand
            _AdditionalDataRowIDAndADLengthByServerTicketID.CommandText = "SELECT RowID, AdditionalDataLength FROM AdditionalData a WHERE a.ServerTicketID=@ServerTicketID"
            _AdditionalDataRowIDAndADLengthByServerTicketID.Parameters.Add(New SqliteParameter("@ServerTicketID", 0))
        End If

        ' Addresses the row by RowID, so ServerTicketID is never changed. The length columns are
        ' written alongside their blobs and should be set together.
        If (_AdditionalDataUpdate Is Nothing) Then
            _AdditionalDataUpdate = _conn.CreateCommand
            _AdditionalDataUpdate.CommandText = "UPDATE AdditionalData SET OwnerPublicKeyLength=@OwnerPublicKeyLength, AdditionalDataLength=@AdditionalDataLength, OwnerPublicKey=@OwnerPublicKey, AdditionalData=@AdditionalData WHERE RowID=@RowID"
            _AdditionalDataUpdate.Parameters.Add(New SqliteParameter("@OwnerPublicKeyLength", 0))
            _AdditionalDataUpdate.Parameters.Add(New SqliteParameter("@AdditionalDataLength", 0))
            _AdditionalDataUpdate.Parameters.Add(New SqliteParameter("@OwnerPublicKey", nullBuffer))
            _AdditionalDataUpdate.Parameters.Add(New SqliteParameter("@AdditionalData", nullBuffer))
            _AdditionalDataUpdate.Parameters.Add(New SqliteParameter("@RowID", 0))
        End If

        ' SQLite assigns RowID, which _AdditionalDataByRowID can use after a last_insert_rowid()
        ' query. The parameter order differs from the column list, which is fine because binding
        ' is by name.
        If (_AdditionalDataInsert Is Nothing) Then
            _AdditionalDataInsert = _conn.CreateCommand
            _AdditionalDataInsert.CommandText = "INSERT INTO AdditionalData (ServerTicketID, OwnerPublicKeyLength, AdditionalDataLength, OwnerPublicKey, AdditionalData) VALUES (@ServerTicketID, @OwnerPublicKeyLength, @AdditionalDataLength, @OwnerPublicKey, @AdditionalData)"
            _AdditionalDataInsert.Parameters.Add(New SqliteParameter("@OwnerPublicKeyLength", 0))
            _AdditionalDataInsert.Parameters.Add(New SqliteParameter("@AdditionalDataLength", 0))
            _AdditionalDataInsert.Parameters.Add(New SqliteParameter("@OwnerPublicKey", nullBuffer))
            _AdditionalDataInsert.Parameters.Add(New SqliteParameter("@AdditionalData", nullBuffer))
            _AdditionalDataInsert.Parameters.Add(New SqliteParameter("@ServerTicketID", 0))
        End If

        ' Returns the same six columns in the same order as the ServerTicketID lookup, but at most
        ' one row, since RowID is unique.
        If (_AdditionalDataByRowID Is Nothing) Then
            _AdditionalDataByRowID = _conn.CreateCommand
            _AdditionalDataByRowID.CommandText = "SELECT RowID, ServerTicketID, OwnerPublicKeyLength, AdditionalDataLength, OwnerPublicKey, AdditionalData FROM AdditionalData a WHERE a.RowID=@RowID"
            _AdditionalDataByRowID.Parameters.Add(New SqliteParameter("@RowID", 0))
        End If

        ' Clears all barcodes of a single ticket at once. This differs from the chunked deleter,
        ' which works per event.
        If (_BarcodeDeleteCmd Is Nothing) Then
            _BarcodeDeleteCmd = _conn.CreateCommand
            _BarcodeDeleteCmd.CommandText = "DELETE FROM Barcode WHERE LocalTicketID=@LocalTicketID"
            _BarcodeDeleteCmd.Parameters.Add(New SqliteParameter("@LocalTicketID", 0))
        End If

        ' Counts tickets per CurAreaID for one AreaChangeID and event, keeping only rows with
        ' Flags bits 1 and 512 both clear. In SQLite, & binds tighter than =, so t.Flags&512=0
        ' means (Flags & 512) = 0. For example, Flags 513 is excluded and Flags 2 is counted.
        ' Areas with no qualifying ticket produce no row rather than a zero count.
        If _ValidTicketCountForAreaChange Is Nothing Then
            _ValidTicketCountForAreaChange = _conn.CreateCommand
            _ValidTicketCountForAreaChange.CommandText = "SELECT t.CurAreaID, count(t.RowID) FROM Ticket t WHERE t.AreaChangeID=@AreaChangeID AND t.LocalEventID=@LocalEventID AND t.Flags&512=0 AND t.Flags&1=0 GROUP BY t.CurAreaID;"
            _ValidTicketCountForAreaChange.Parameters.Add(New SqliteParameter("@AreaChangeID", 0))
            _ValidTicketCountForAreaChange.Parameters.Add(New SqliteParameter("@LocalEventID", 0))
        End If

        ' Lists each LocalEventID present in Event once. An empty Event table yields no rows.
        If _DistinctLocalEventIDsCmd Is Nothing Then
            _DistinctLocalEventIDsCmd = _conn.CreateCommand
            _DistinctLocalEventIDsCmd.CommandText = "SELECT DISTINCT LocalEventID FROM [Event];"
        End If

        ' This is reached only if none of the blocks above threw. After a failure the flag stays
        ' False, while commands created before the failure keep their fields.
        _CommandsInitialized = True
    End Sub


End Class
