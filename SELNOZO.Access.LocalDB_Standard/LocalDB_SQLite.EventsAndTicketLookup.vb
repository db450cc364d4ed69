' Backs a local SQLite ticket store: it releases the prepared commands, routes log output to a
' delegate, mirrors a server-supplied event list into the Event table, reads and writes named
' integer and string settings, gathers scan statistics, runs the scan transaction and looks up
' tickets. Most queries reuse prepared command fields whose parameter values are overwritten on
' every call, so two calls sharing one command must not run interleaved. The sync and scan paths
' bracket their work with RequestOwnership and GiveBackOwnership for the matching eDBContextOwner.
' Every ticket lookup reads rows through Internal_GetTicketInfo and then enriches each result with
' advanced rules and additional data according to its flags.
Imports Microsoft.Data.Sqlite
Imports lantavel.selnozo.access.TransObjects
Imports lantavel.selnozo.access.TransObjects.TransDef
Imports lantavel.selnozo.access.TransObjects.TransDef.eTransType

Public Class LocalDB_SQLite
    Inherits LocalDB_Base

    ''' <summary>
    ''' Disposes the prepared commands in two independently guarded groups (parameter commands and
    ''' everything else), then sets each field to Nothing and clears the flag so a later
    ''' initialization can rebuild them.
    ''' </summary>
    Private Sub DeInitializePreloadedCommands()
        ' The flag guard makes a second call a no-op instead of disposing already released
        ' commands.
        If _ParametercommandsInitialized Then

            _SetIntParam.Dispose()
            _GetIntParam.Dispose()
            _SetStringParam.Dispose()
            _GetStringParam.Dispose()

            _SetIntParam = Nothing
            _GetIntParam = Nothing
            _SetStringParam = Nothing
            _GetStringParam = Nothing
            _ParametercommandsInitialized = False
        End If
        If _CommandsInitialized Then
            _EventInsertCmd.Dispose()
            _EventUpdateCmd.Dispose()
            _EventSelectCmd.Dispose()
            _emptyDBCMD.Dispose()
            _insertScanCmd.Dispose()
            _setScanDurationCmd.Dispose()
            _UpdateAdvancedRuleArea1Cmd.Dispose()
            _UpdateAdvancedRuleArea2Cmd.Dispose()
            _TicketInfoCmdByAreaChangeID.Dispose()
            _TicketInfoCmdByBarcode.Dispose()
            _TicketInfoCmdByLocalID.Dispose()
            _GetScanStatistics1.Dispose()
            _GetScanStatistics2.Dispose()
            _IdentityCmd_TicketInsertTrans.Dispose()
            _IdentityCmd_ScanTrans.Dispose()
            _IdentityCmd_NoTrans.Dispose()
            _AdditionalDataByServerTicketID.Dispose()
            _AdvRuleSelectCmd.Dispose()
            _BarcodeInsertCmd.Dispose()
            _DeleteAdvancedRule.Dispose()
            _AdditionalDataRowIDAndADLengthByServerTicketID.Dispose()
            _AdditionalDataByRowID.Dispose()
            _AdditionalDataUpdate.Dispose()
            _AdditionalDataInsert.Dispose()
            _TicketRowIDByServerTicketID_AreaChangeID.Dispose()
            _TicketVolatileDataByServerTicketID_AreaChangeID.Dispose()
            _TicketInsertCmd.Dispose()
            _TicketUpdateCmd.Dispose()
            _AdvRuleLookupCmd.Dispose()
            _AdvRuleInsertCmd.Dispose()
            _AdvRuleUpdateCmd.Dispose()
            _DistinctLocalEventIDsCmd.Dispose()
            _ValidTicketCountForAreaChange.Dispose()
            _BarcodeDeleteCmd.Dispose()

            _UpdateTicketWithNOKScanCmd.Dispose()
            _UpdateTicketWithOKScanToArea1Cmd.Dispose()
            _UpdateTicketWithOKScanToArea2Cmd.Dispose()

            _EventInsertCmd = Nothing
            _EventUpdateCmd = Nothing
            _EventSelectCmd = Nothing
            _emptyDBCMD = Nothing
            _insertScanCmd = Nothing
            _setScanDurationCmd = Nothing
            _UpdateAdvancedRuleArea1Cmd = Nothing
            _UpdateAdvancedRuleArea2Cmd = Nothing
            _TicketInfoCmdByAreaChangeID = Nothing
            _TicketInfoCmdByBarcode = Nothing
            _TicketInfoCmdByLocalID = Nothing
            _GetScanStatistics1 = Nothing
            _GetScanStatistics2 = Nothing
            _IdentityCmd_TicketInsertTrans = Nothing
            _IdentityCmd_ScanTrans = Nothing
            _IdentityCmd_NoTrans = Nothing
            _AdditionalDataByServerTicketID = Nothing
            _AdvRuleSelectCmd = Nothing
            _BarcodeInsertCmd = Nothing
            _DeleteAdvancedRule = Nothing
            _AdditionalDataRowIDAndADLengthByServerTicketID = Nothing
            _AdditionalDataByRowID = Nothing
            _AdditionalDataUpdate = Nothing
            _AdditionalDataInsert = Nothing
            _TicketRowIDByServerTicketID_AreaChangeID = Nothing
            _TicketVolatileDataByServerTicketID_AreaChangeID = Nothing
            _TicketInsertCmd = Nothing
            _TicketUpdateCmd = Nothing
            _AdvRuleLookupCmd = Nothing
            _AdvRuleInsertCmd = Nothing
            _AdvRuleUpdateCmd = Nothing
            _DistinctLocalEventIDsCmd = Nothing
            _ValidTicketCountForAreaChange = Nothing
            _BarcodeDeleteCmd = Nothing

            _UpdateTicketWithNOKScanCmd = Nothing
            _UpdateTicketWithOKScanToArea1Cmd = Nothing
            _UpdateTicketWithOKScanToArea2Cmd = Nothing

            ' These six are disposed with the null-conditional operator, so this block still
            ' completes when any of them was never created.
            _UpdateTicketWhenOnSitePersonalizedCmd?.Dispose()
            _UpdateTicketWhenGreenPassCheckedCmd?.Dispose()
            _Deleter_BarcodesCmd?.Dispose()
            _Deleter_AdvancedRulesCmd?.Dispose()
            _Deleter_TicketsCmd?.Dispose()
            _Deleter_AdditionalDataCmd?.Dispose()

            _UpdateTicketWhenOnSitePersonalizedCmd = Nothing
            _UpdateTicketWhenGreenPassCheckedCmd = Nothing

            _Deleter_BarcodesCmd = Nothing
            _Deleter_AdvancedRulesCmd = Nothing
            _Deleter_TicketsCmd = Nothing
            _Deleter_AdditionalDataCmd = Nothing

            _CommandsInitialized = False

        End If
    End Sub

    ''' <summary>
    ''' Forwards a plain message with no exception and eTransTypeNotSet; without a delegate the
    ''' message is dropped.
    ''' </summary>
    Protected Overrides Sub Log(message As String)
        If _logDelegate IsNot Nothing Then
            Dim dummyex As Exception = Nothing
            _logDelegate(eTransTypeNotSet, Nothing, dummyex, message)
        End If
    End Sub
    ''' <summary>
    ''' Forwards an exception with an empty message string; without a delegate it is dropped.
    ''' </summary>
    Protected Overrides Sub Log(ex As Exception)
        If _logDelegate IsNot Nothing Then
            Dim dummystring As String = ""
            _logDelegate(eTransTypeNotSet, Nothing, ex, dummystring)
        End If

    End Sub

    ''' <summary>
    ''' Counts through _emptyDBCMD while holding Synchronization ownership; the Finally hands
    ''' ownership back even when the query throws.
    ''' </summary>
    Public Overrides Function TicketDbIsEmpty() As Boolean
        Dim ret As Integer
        RequestOwnership(eDBContextOwner.Synchronization)
        Try
            ret = CInt(_emptyDBCMD.ExecuteScalar())
            ' An empty store also resets LastSyncID to 0, so a stale sync position is not kept for
            ' a store that has no data.
            If ret = 0 Then IntParameter(eDBParameter.LastSyncID) = 0
        Finally
            GiveBackOwnership(eDBContextOwner.Synchronization)
        End Try
        Return ret = 0
    End Function

    ''' <summary>
    ''' Reads through IntParameter, so a LastSyncID that was never stored comes back as 0.
    ''' </summary>
    Public Overrides Function GetLastSyncID() As Integer
        RequestOwnership(eDBContextOwner.Synchronization)
        Try
            Return IntParameter(eDBParameter.LastSyncID)
        Finally
            GiveBackOwnership(eDBContextOwner.Synchronization)
        End Try
    End Function


    ''' <summary>
    ''' Builds a dictionary keyed by LocalEventID from _EventSelectCmd, reading columns by position
    ''' 0 to 15; nullable columns are only read when not NULL, leaving the object's defaults
    ''' otherwise.
    ''' </summary>
    Protected Overrides Function GetEventListFromDB() As Dictionary(Of Integer, ClientSyncDLEventRX)
        Dim ret As New Dictionary(Of Integer, ClientSyncDLEventRX)

        ' The command is bound to the transaction GetCurTrans returns, as Microsoft.Data.Sqlite
        ' requires when the connection has a pending transaction.
        _EventSelectCmd.Transaction = GetCurTrans()

        Using sdr As SqliteDataReader = _EventSelectCmd.ExecuteReader
            ' Reading stops at the first row whose column 0 is NULL as well as at the end of the
            ' results, so any rows after such a row are not returned.
            While sdr.Read() AndAlso Not sdr.IsDBNull(0)
                Dim el As New ClientSyncDLEventRX(1)
                el.LocalEventID = sdr.GetInt32(0)
                ' VB converts True to -1 and False to 0 here; WriteEventListToDB tests the flag
                ' with <> 0, so either value round-trips.
                el.ActiveFlag = CType(sdr.GetBoolean(1), Integer)
                If Not sdr.IsDBNull(2) Then el.EventUUID = SerDes.serStr(sdr.GetString(2), 50)
                el.IsUpgradeEvent = CType(sdr.GetBoolean(3), Integer)
                If Not sdr.IsDBNull(4) Then el.UpgradeServerEventID = sdr.GetInt32(4)
                ' Dates are stored as DateTime tick counts in 64-bit integers and rebuilt directly
                ' from them.
                If Not sdr.IsDBNull(5) Then el.ActiveFromUTC = New DateTime(sdr.GetInt64(5))
                If Not sdr.IsDBNull(6) Then el.ActiveUntilUTC = New DateTime(sdr.GetInt64(6))
                If Not sdr.IsDBNull(7) Then el.EventTitle = SerDes.serStr(sdr.GetString(7), 202)
                If Not sdr.IsDBNull(8) Then el.EventDateUTC = New DateTime(sdr.GetInt64(8))
                If Not sdr.IsDBNull(9) Then el.MinSyncElementID = sdr.GetInt32(9)
                If Not sdr.IsDBNull(10) Then el.ServerEventID = sdr.GetInt32(10)
                If Not sdr.IsDBNull(11) Then el.OwnerPublicKeyLength = sdr.GetInt32(11)
                If Not sdr.IsDBNull(12) Then el.AdditionalDataLength = sdr.GetInt32(12)

                ' The blob is only read when the stored length is positive; the array returned by
                ' GetFieldValue replaces the one allocated above, so the blob's actual size is
                ' what ends up in the event.
                If el.OwnerPublicKeyLength > 0 AndAlso Not sdr.IsDBNull(13) Then
                    Dim OPK(el.OwnerPublicKeyLength - 1) As Byte
                    OPK = sdr.GetFieldValue(Of Byte())(13)
                    el.OwnerPublicKey = OPK
                End If
                If el.AdditionalDataLength > 0 AndAlso Not sdr.IsDBNull(14) Then
                    Dim AD(el.AdditionalDataLength - 1) As Byte
                    AD = sdr.GetFieldValue(Of Byte())(14)
                    el.AdditionalData = AD
                End If

                If Not sdr.IsDBNull(15) Then el.TwoFactorKeyIdentifier = sdr.GetInt32(15)
                ' Dictionary.Add throws if two rows carry the same LocalEventID.
                ret.Add(el.LocalEventID, el)
            End While
            sdr.Close()
        End Using
        Return ret
    End Function

    ''' <summary>
    ''' Upserts each incoming event by ServerEventID, then deletes every Event row not touched in
    ''' this pass, and finally records the list hash for the domain.
    ''' </summary>
    Protected Overrides Sub WriteEventListToDB(eventList As List(Of ClientSyncDLEventRX), domainID As Integer, Optional eventListHash As String = "")
        ' The stored hash is cleared first and set again only after the delete succeeds, so an
        ' exception part-way leaves an empty hash rather than one claiming the table matches the
        ' list.
        StoredEventListHash(domainID) = ""


        ' Seeding with -1 keeps the NOT IN list non-empty: events mapped to local IDs 3 and 7 give
        ' "-1, 3, 7", and an empty eventList deletes every row.
        Dim eventIDString As String = "-1"


        For Each el As ClientSyncDLEventRX In eventList
            Dim LocalEvID As Integer = 0
            Using readEventCMD As SqliteCommand = _conn.CreateCommand
                ' A row matches when its MinSyncElementID is NULL or 0, or not lower than the
                ' incoming one: stored 10 with incoming 8 is updated, while stored 5 with incoming
                ' 8 gets no match, so a new row is inserted and the old one falls to the delete
                ' below.
                readEventCMD.CommandText = "SELECT LocalEventID, MinSyncElementID FROM [Event] WHERE ServerEventID=@ServerEventID AND (IFNULL(MinSyncElementID,0)=0 OR IFNULL(MinSyncElementID,0)>=@MinSyncElementID);"
                readEventCMD.Parameters.Add(New SqliteParameter("@ServerEventID", el.ServerEventID))
                readEventCMD.Parameters.Add(New SqliteParameter("@MinSyncElementID", el.MinSyncElementID))

                Using sdr As SqliteDataReader = readEventCMD.ExecuteReader
                    If sdr.Read AndAlso Not sdr.IsDBNull(0) Then
                        LocalEvID = sdr.GetInt32(0)
                        _EventUpdateCmd.Parameters("@ServerEventID").Value = el.ServerEventID
                        ' The update keeps the larger of the incoming and stored MinSyncElementID,
                        ' e.g. incoming 8 against stored 10 stays 10.
                        _EventUpdateCmd.Parameters("@MinSyncElementID").Value = System.Math.Max(el.MinSyncElementID, If(sdr.IsDBNull(1), 0, sdr.GetInt32(1)))
                        _EventUpdateCmd.Parameters("@IsActive").Value = (el.ActiveFlag <> 0)
                        _EventUpdateCmd.Parameters("@EventUUID").Value = SerDes.deSerStr(el.EventUUID)

                        _EventUpdateCmd.Parameters("@IsUpgradeEvent").Value = (el.IsUpgradeEvent <> 0)
                        _EventUpdateCmd.Parameters("@UpgradeEventID").Value = el.UpgradeServerEventID

                        ' Dates earlier than _MINPLAUSIBLEDATE, such as an unset DateTime, are
                        ' written as NULL; other dates are written as tick counts.
                        _EventUpdateCmd.Parameters("@ActiveFromUTC").Value = If(el.ActiveFromUTC < _MINPLAUSIBLEDATE, DBNull.Value, CType(el.ActiveFromUTC.Ticks, Object))
                        _EventUpdateCmd.Parameters("@ActiveToUTC").Value = If(el.ActiveUntilUTC < _MINPLAUSIBLEDATE, DBNull.Value, CType(el.ActiveUntilUTC.Ticks, Object))
                        _EventUpdateCmd.Parameters("@EventTitle").Value = SerDes.deSerStr(el.EventTitle)
                        _EventUpdateCmd.Parameters("@EventDate").Value = If(el.EventDateUTC < _MINPLAUSIBLEDATE, DBNull.Value, CType(el.EventDateUTC.Ticks, Object))
                        _EventUpdateCmd.Parameters("@OwnerPublicKeyLength").Value = el.OwnerPublicKeyLength
                        _EventUpdateCmd.Parameters("@AdditionalDataLength").Value = el.AdditionalDataLength
                        ' A zero or negative length writes nullBuffer instead of the event's byte
                        ' array.
                        If el.OwnerPublicKeyLength > 0 Then
                            _EventUpdateCmd.Parameters("@OwnerPublicKey").Value = el.OwnerPublicKey
                        Else
                            _EventUpdateCmd.Parameters("@OwnerPublicKey").Value = nullBuffer
                        End If

                        If el.AdditionalDataLength > 0 Then
                            _EventUpdateCmd.Parameters("@AdditionalData").Value = el.AdditionalData
                        Else
                            _EventUpdateCmd.Parameters("@AdditionalData").Value = nullBuffer
                        End If

                        _EventUpdateCmd.Parameters("@TFKIdentifier").Value = el.TwoFactorKeyIdentifier

                        _EventUpdateCmd.ExecuteNonQuery()
                    Else
                        _EventInsertCmd.Parameters("@ServerEventID").Value = el.ServerEventID
                        _EventInsertCmd.Parameters("@IsActive").Value = (el.ActiveFlag <> 0)
                        _EventInsertCmd.Parameters("@EventUUID").Value = SerDes.deSerStr(el.EventUUID)
                        _EventInsertCmd.Parameters("@IsUpgradeEvent").Value = (el.IsUpgradeEvent <> 0)
                        _EventInsertCmd.Parameters("@UpgradeEventID").Value = el.UpgradeServerEventID
                        _EventInsertCmd.Parameters("@ActiveFromUTC").Value = If(el.ActiveFromUTC < _MINPLAUSIBLEDATE, DBNull.Value, CType(el.ActiveFromUTC.Ticks, Object))
                        _EventInsertCmd.Parameters("@ActiveToUTC").Value = If(el.ActiveUntilUTC < _MINPLAUSIBLEDATE, DBNull.Value, CType(el.ActiveUntilUTC.Ticks, Object))
                        _EventInsertCmd.Parameters("@EventTitle").Value = SerDes.deSerStr(el.EventTitle)
                        _EventInsertCmd.Parameters("@EventDate").Value = If(el.EventDateUTC < _MINPLAUSIBLEDATE, DBNull.Value, CType(el.EventDateUTC.Ticks, Object))
                        _EventInsertCmd.Parameters("@MinSyncElementID").Value = el.MinSyncElementID
                        _EventInsertCmd.Parameters("@OwnerPublicKeyLength").Value = el.OwnerPublicKeyLength
                        _EventInsertCmd.Parameters("@AdditionalDataLength").Value = el.AdditionalDataLength

                        If el.OwnerPublicKeyLength > 0 Then
                            _EventInsertCmd.Parameters("@OwnerPublicKey").Value = el.OwnerPublicKey
                        Else
                            _EventInsertCmd.Parameters("@OwnerPublicKey").Value = nullBuffer
                        End If

                        If el.AdditionalDataLength > 0 Then
                            _EventInsertCmd.Parameters("@AdditionalData").Value = el.AdditionalData
                        Else
                            _EventInsertCmd.Parameters("@AdditionalData").Value = nullBuffer
                        End If

                        _EventInsertCmd.Parameters("@TFKIdentifier").Value = el.TwoFactorKeyIdentifier

                        _EventInsertCmd.ExecuteNonQuery()
                        ' The new row's ID is read through _IdentityCmd_NoTrans directly after the
                        ' insert, before any other insert on the connection can change it.
                        LocalEvID = CInt(_IdentityCmd_NoTrans.ExecuteScalar)
                    End If

                    sdr.Close()
                End Using
            End Using
            ' Both the updated and the inserted row IDs are collected, so the delete below keeps
            ' exactly the rows written in this pass.
            eventIDString &= ", " & LocalEvID
        Next

        Using delcmd As SqliteCommand = _conn.CreateCommand
            ' The list is built only from integers, so concatenating it into the SQL text is safe
            ' from quoting problems.
            delcmd.CommandText = "DELETE FROM [Event] WHERE LocalEventID NOT IN (" & eventIDString & ");"
            delcmd.ExecuteNonQuery()
        End Using

        StoredEventListHash(domainID) = eventListHash
    End Sub

    '--------------------------------------------------------------------------------------------------
    'parameters
    Default Public Overrides Property IntParameter(ByVal parameter As eDBParameter) As Integer
        Get
            ' Settings are keyed by the enum member's name, so renaming an eDBParameter member
            ' detaches it from values already stored.
            _GetIntParam.Parameters("@Parameter").Value = parameter.ToString()
            Dim tmp As Object = _GetIntParam.ExecuteScalar()
            ' A missing row or a NULL value both read as 0.
            If tmp Is Nothing OrElse tmp.Equals(DBNull.Value) Then
                Return 0
            Else
                Return CInt(tmp)
            End If
        End Get
        Set(value As Integer)
            ' Writes through _SetIntParam with the same enum-name key the getter uses.
            _SetIntParam.Parameters("@Parameter").Value = parameter.ToString()
            _SetIntParam.Parameters("@Value").Value = value
            _SetIntParam.ExecuteNonQuery()
        End Set
    End Property

    Public Overrides Property StringParameter(ByVal parameter As eDBParameter) As String
        Get
            ' Same keying as IntParameter; a missing row or NULL value reads as an empty string.
            _GetStringParam.Parameters("@Parameter").Value = parameter.ToString()
            Dim tmp As Object = _GetStringParam.ExecuteScalar()

            If tmp Is Nothing OrElse tmp.Equals(DBNull.Value) Then
                Return ""
            Else
                Return CStr(tmp)
            End If
        End Get
        Set(value As String)
            ' Writes through _SetStringParam keyed by the enum member's name.
            _SetStringParam.Parameters("@Parameter").Value = parameter.ToString()
            _SetStringParam.Parameters("@Value").Value = value
            _SetStringParam.ExecuteNonQuery()
        End Set
    End Property

    ''' <summary>
    ''' Runs two queries against the current transaction: the first fills good scans, bad scans and
    ''' unknown barcodes, the second the distinct entries count.
    ''' </summary>
    Public Overrides Function GetScanStatistics() As ScanStatistics
        _GetScanStatistics1.Transaction = GetCurTrans()
        Using sdr As SqliteDataReader = _GetScanStatistics1.ExecuteReader
            If sdr.Read Then
                ' A NULL column leaves the value from an earlier call in _CurScanStatistics
                ' instead of resetting it.
                If Not sdr.IsDBNull(0) Then _CurScanStatistics.GoodScans = sdr.GetInt32(0)
                If Not sdr.IsDBNull(1) Then _CurScanStatistics.BadScans = sdr.GetInt32(1)
                If Not sdr.IsDBNull(2) Then _CurScanStatistics.UnknownBarcodes = sdr.GetInt32(2)
            End If
            sdr.Close()
        End Using

        _GetScanStatistics2.Transaction = GetCurTrans()
        Using sdr As SqliteDataReader = _GetScanStatistics2.ExecuteReader
            If sdr.Read AndAlso Not sdr.IsDBNull(0) Then _CurScanStatistics.DistinctEntries = sdr.GetInt32(0)
            sdr.Close()
        End Using
        ' The same _CurScanStatistics field is filled and returned on every call.
        Return _CurScanStatistics
    End Function

    ''' <summary>
    ''' Any scan transaction still open is rolled back first with exitSemaphore False, so ownership
    ''' is not handed back before Scanning ownership is requested and a new transaction begins on
    ''' _conn.
    ''' </summary>
    Public Overrides Sub StartScanTransaction()
        EndScanTransactionInternal(False, False)
        RequestOwnership(eDBContextOwner.Scanning)
        _CurScanTrans = _conn.BeginTransaction
    End Sub

    ''' <summary>
    ''' Always hands Scanning ownership back after committing or rolling back.
    ''' </summary>
    Protected Overrides Sub EndScanTransaction(commit As Boolean)
        EndScanTransactionInternal(commit, True)
    End Sub

    ''' <summary>
    ''' Commit or rollback failures and dispose failures are logged rather than rethrown, and
    ''' _CurScanTrans is cleared either way so the next StartScanTransaction begins fresh.
    ''' </summary>
    Private Sub EndScanTransactionInternal(commit As Boolean, exitSemaphore As Boolean)
        If _CurScanTrans IsNot Nothing Then
            Try
                If commit Then
                    _CurScanTrans.Commit()
                Else
                    _CurScanTrans.Rollback()
                End If
            Catch ex As Exception
                Log("Couldn't  finish transaction: " & ex.ToString)
            End Try
            Try
                _CurScanTrans.Dispose()
            Catch ex As Exception
                Log("Couldn't dispose transaction: " & ex.ToString)
            End Try
            _CurScanTrans = Nothing
        End If
        ' Ownership is handed back when requested even if no transaction was open.
        If exitSemaphore Then GiveBackOwnership(eDBContextOwner.Scanning)
    End Sub

    ''' <summary>
    ''' Records the scan time, binds the barcode after PrepBC and the area change ID, and returns
    ''' every matching ticket with rules and additional data attached.
    ''' </summary>
    Protected Overrides Function GetTicketInfoByBarcode(encNonce As Integer, barcode As String, areachangeID As Integer) As List(Of LocalTicketInfo)
        _LastLocalScanUTC = Date.UtcNow

        Dim ret As List(Of LocalTicketInfo) = Nothing
        _TicketInfoCmdByBarcode.Transaction = GetCurTrans()
        _TicketInfoCmdByBarcode.Parameters("@Barcode").Value = PrepBC(barcode)
        _TicketInfoCmdByBarcode.Parameters("@AreaChangeID").Value = areachangeID
        Using sdr As SqliteDataReader = _TicketInfoCmdByBarcode.ExecuteReader
            ret = Internal_GetTicketInfo(sdr)
            sdr.Close()
        End Using
        Internal_AddAdvancedRuleInfoAndAdditionalData(ret)
        Return ret
    End Function

    ''' <summary>
    ''' Runs the same barcode query as GetTicketInfoByBarcode but returns only the first ticket, or
    ''' Nothing when no row matched.
    ''' </summary>
    Protected Overrides Function GetFirstTicketInfoByBarcode(encNonce As Integer, barcode As String, areaChangeID As Integer, domainID As Integer) As LocalTicketInfo
        _LastLocalScanUTC = Date.UtcNow

        _TicketInfoCmdByBarcode.Transaction = GetCurTrans()
        _TicketInfoCmdByBarcode.Parameters("@Barcode").Value = PrepBC(barcode)
        _TicketInfoCmdByBarcode.Parameters("@AreaChangeID").Value = areaChangeID

        Dim tl As List(Of LocalTicketInfo)
        Using sdr As SqliteDataReader = _TicketInfoCmdByBarcode.ExecuteReader
            tl = Internal_GetTicketInfo(sdr)
            sdr.Close()
        End Using
        Internal_AddAdvancedRuleInfoAndAdditionalData(tl)
        Dim ret As LocalTicketInfo
        ' The first entry is the first row in the query's result order after enrichment.
        If tl.Count > 0 Then
            ret = tl(0)
        Else
            ret = Nothing
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Looks a ticket up by its local row ID; unlike the barcode lookups it does not update
    ''' _LastLocalScanUTC.
    ''' </summary>
    Protected Overrides Function GetTicketInfoByLocalTicketID(encNonce As Integer, localTicketID As Integer) As LocalTicketInfo
        _TicketInfoCmdByLocalID.Transaction = GetCurTrans()
        _TicketInfoCmdByLocalID.Parameters("@RowID").Value = localTicketID

        Dim tl As List(Of LocalTicketInfo)
        Using sdr As SqliteDataReader = _TicketInfoCmdByLocalID.ExecuteReader
            tl = Internal_GetTicketInfo(sdr)
            sdr.Close()
        End Using
        Internal_AddAdvancedRuleInfoAndAdditionalData(tl)
        Dim ret As LocalTicketInfo
        If tl.Count > 0 Then
            ret = tl(0)
        Else
            ret = Nothing
        End If
        Return ret
    End Function
    ''' <summary>
    ''' Looks a ticket up by server ticket ID within one area change and returns the first match or
    ''' Nothing.
    ''' </summary>
    Protected Overrides Function GetTicketInfoByServerTicketIDAndAreaChangeID(encNonce As Integer, serverTicketID As Integer, areaChangeID As Integer) As LocalTicketInfo
        _TicketInfoCmdByAreaChangeID.Transaction = GetCurTrans()
        _TicketInfoCmdByAreaChangeID.Parameters("@ServerTicketID").Value = serverTicketID
        _TicketInfoCmdByAreaChangeID.Parameters("@AreaChangeID").Value = areaChangeID

        Dim tl As List(Of LocalTicketInfo)
        Using sdr As SqliteDataReader = _TicketInfoCmdByAreaChangeID.ExecuteReader
            tl = Internal_GetTicketInfo(sdr)
            sdr.Close()
        End Using
        Internal_AddAdvancedRuleInfoAndAdditionalData(tl)
        Dim ret As LocalTicketInfo
        If tl.Count > 0 Then
            ret = tl(0)
        Else
            ret = Nothing
        End If
        Return ret

    End Function

    ''' <summary>
    ''' Adds advanced rule info and additional data to each ticket whose flags ask for them; a
    ''' Nothing or empty list returns at once.
    ''' </summary>
    Private Sub Internal_AddAdvancedRuleInfoAndAdditionalData(tl As List(Of LocalTicketInfo))
        If tl Is Nothing OrElse tl.Count = 0 Then Exit Sub
        For Each t As LocalTicketInfo In tl
            ' The two flags are tested separately, so a ticket carrying both gets both kinds of
            ' data attached.
            If (t.Flags And eTicketFlags.Client_ContainsAdvancedRules) = eTicketFlags.Client_ContainsAdvancedRules Then Internal_AddAdvancedRuleInfo(t)
            If (t.Flags And eTicketFlags.ContainsAdditionalData) = eTicketFlags.ContainsAdditionalData Then Internal_AddAdditionalData(t)
        Next
    End Sub

End Class
