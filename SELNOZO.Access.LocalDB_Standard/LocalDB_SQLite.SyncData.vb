' Stores data received during synchronization in the local SQLite database and hands locally
' recorded scans back for upload. Additional ticket data is gathered into batches, and each batch
' is written inside one transaction held in _CurrentTicketInsertTransaction. That transaction is
' paused whenever a priority action is pending. Barcode and advanced-rule rows are written per
' ticket, keyed by a local ticket ID. Scans are read oldest first and deleted only up to the RowID
' the server confirms. Tickets whose event row is gone are removed in stages across repeated
' calls, and GetCurTrans picks the transaction that matches the current context owner.
Imports System
Imports System.Runtime.CompilerServices
Imports System.Data
Imports System.Data.Common

Imports Microsoft.Data.Sqlite

Imports lantavel.selnozo.access.TransObjects
Imports lantavel.selnozo.access.TransObjects.TransDef
Imports lantavel.selnozo.access.TransObjects.HealthCheck
Imports lantavel.selnozo.access.TransObjects.SerDes
Imports lantavel.selnozo.access.TransObjects.Benchmark

Partial Public Class LocalDB_SQLite
    Inherits LocalDB_Base

    Private Sub Internal_InsUpdtAdvancedRuleData(sElem As ClientSyncDLTicketRX_164, localTicketID As Integer, localEventID As Integer)
        ' This runs only when the ticket carries the advanced-rules flag, which InsertTickets
        ' sets whenever the element holds rule data. Otherwise any existing rule row is left
        ' untouched.
        If ((sElem.Flags And eTicketFlags.Client_ContainsAdvancedRules) = eTicketFlags.Client_ContainsAdvancedRules) Then
            ' If ExecuteScalar throws, the exception is swallowed and the count stays 0, so the
            ' insert branch is taken.
            Dim existingRuleRowCount As Integer = 0
            ' GetCurTrans returns the transaction of whichever context (scanning or
            ' synchronization) owns the database, or Nothing.
            _AdvRuleLookupCmd.Transaction = GetCurTrans()
            _AdvRuleLookupCmd.Parameters("@LocalTicketID").Value = localTicketID
            Try
                existingRuleRowCount = CInt(_AdvRuleLookupCmd.ExecuteScalar)
            Catch ex As Exception
            End Try
            If (existingRuleRowCount > 0) Then
                'Update
                _AdvRuleUpdateCmd.Transaction = GetCurTrans()
                _AdvRuleUpdateCmd.Parameters("@EntriesInArea1").Value = sElem.EntriesInArea1
                _AdvRuleUpdateCmd.Parameters("@EntryHistoryArea1").Value = sElem.ScanHistoryArea1.RawData
                ' For example, a date equal to _MINPLAUSIBLEDATE makes Date.Compare return 0, so
                ' DBNull is stored; a date one tick later is stored as its Ticks value.
                _AdvRuleUpdateCmd.Parameters("@AllowedFromArea1UTC").Value = If(Date.Compare(sElem.AllowedFromArea1UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.AllowedFromArea1UTC.Ticks)
                _AdvRuleUpdateCmd.Parameters("@AllowedUntilArea1UTC").Value = If(Date.Compare(sElem.AllowedUntilArea1UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.AllowedUntilArea1UTC.Ticks)
                _AdvRuleUpdateCmd.Parameters("@MaxTotalScansArea1").Value = sElem.MaxTotalScansArea1
                _AdvRuleUpdateCmd.Parameters("@MaxScansPerIntervalArea1").Value = sElem.ScanHistoryArea1.MaxScansPerInterval
                _AdvRuleUpdateCmd.Parameters("@ValidAfterFirstScanArea1_min").Value = sElem.ValidAfterFirstScanArea1_min
                _AdvRuleUpdateCmd.Parameters("@ScanIntervalArea1").Value = sElem.ScanHistoryArea1.IntervalLength
                _AdvRuleUpdateCmd.Parameters("@ScanIntervalUnitArea1").Value = sElem.ScanHistoryArea1.ScanIntervalUnit
                _AdvRuleUpdateCmd.Parameters("@FirstEntryArea1UTC").Value = If(Date.Compare(sElem.FirstEntryArea1UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.FirstEntryArea1UTC.Ticks)

                _AdvRuleUpdateCmd.Parameters("@EntriesInArea2").Value = sElem.EntriesInArea2
                _AdvRuleUpdateCmd.Parameters("@EntryHistoryArea2").Value = sElem.ScanHistoryArea2.RawData
                _AdvRuleUpdateCmd.Parameters("@AllowedFromArea2UTC").Value = If(Date.Compare(sElem.AllowedFromArea2UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.AllowedFromArea2UTC.Ticks)
                _AdvRuleUpdateCmd.Parameters("@AllowedUntilArea2UTC").Value = If(Date.Compare(sElem.AllowedUntilArea2UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.AllowedUntilArea2UTC.Ticks)
                _AdvRuleUpdateCmd.Parameters("@MaxTotalScansArea2").Value = sElem.MaxTotalScansArea2
                _AdvRuleUpdateCmd.Parameters("@MaxScansPerIntervalArea2").Value = sElem.ScanHistoryArea2.MaxScansPerInterval
                _AdvRuleUpdateCmd.Parameters("@ValidAfterFirstScanArea2_min").Value = sElem.ValidAfterFirstScanArea2_min
                _AdvRuleUpdateCmd.Parameters("@ScanIntervalArea2").Value = sElem.ScanHistoryArea2.IntervalLength
                _AdvRuleUpdateCmd.Parameters("@ScanIntervalUnitArea2").Value = sElem.ScanHistoryArea2.ScanIntervalUnit
                _AdvRuleUpdateCmd.Parameters("@FirstEntryArea2UTC").Value = If(Date.Compare(sElem.FirstEntryArea2UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.FirstEntryArea2UTC.Ticks)

                _AdvRuleUpdateCmd.Parameters("@LocalTicketID").Value = localTicketID
                _AdvRuleUpdateCmd.ExecuteNonQuery()
            Else
                'Insert
                _AdvRuleInsertCmd.Transaction = GetCurTrans()
                ' The insert also binds @LocalEventID. That binding ties the rule row to an event,
                ' so DeleteTickets can later remove it through _Deleter_AdvancedRulesCmd.
                _AdvRuleInsertCmd.Parameters("@LocalTicketID").Value = localTicketID
                _AdvRuleInsertCmd.Parameters("@EntriesInArea1").Value = sElem.EntriesInArea1
                _AdvRuleInsertCmd.Parameters("@EntryHistoryArea1").Value = sElem.ScanHistoryArea1.RawData
                _AdvRuleInsertCmd.Parameters("@AllowedFromArea1UTC").Value = If(Date.Compare(sElem.AllowedFromArea1UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.AllowedFromArea1UTC.Ticks)
                _AdvRuleInsertCmd.Parameters("@AllowedUntilArea1UTC").Value = If(Date.Compare(sElem.AllowedUntilArea1UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.AllowedUntilArea1UTC.Ticks)
                _AdvRuleInsertCmd.Parameters("@MaxTotalScansArea1").Value = sElem.MaxTotalScansArea1
                _AdvRuleInsertCmd.Parameters("@MaxScansPerIntervalArea1").Value = sElem.ScanHistoryArea1.MaxScansPerInterval
                _AdvRuleInsertCmd.Parameters("@ValidAfterFirstScanArea1_min").Value = sElem.ValidAfterFirstScanArea1_min
                _AdvRuleInsertCmd.Parameters("@ScanIntervalArea1").Value = sElem.ScanHistoryArea1.IntervalLength
                _AdvRuleInsertCmd.Parameters("@ScanIntervalUnitArea1").Value = sElem.ScanHistoryArea1.ScanIntervalUnit
                _AdvRuleInsertCmd.Parameters("@FirstEntryArea1UTC").Value = If(Date.Compare(sElem.FirstEntryArea1UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.FirstEntryArea1UTC.Ticks)

                _AdvRuleInsertCmd.Parameters("@EntriesInArea2").Value = sElem.EntriesInArea2
                _AdvRuleInsertCmd.Parameters("@EntryHistoryArea2").Value = sElem.ScanHistoryArea2.RawData
                _AdvRuleInsertCmd.Parameters("@AllowedFromArea2UTC").Value = If(Date.Compare(sElem.AllowedFromArea2UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.AllowedFromArea2UTC.Ticks)
                _AdvRuleInsertCmd.Parameters("@AllowedUntilArea2UTC").Value = If(Date.Compare(sElem.AllowedUntilArea2UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.AllowedUntilArea2UTC.Ticks)
                _AdvRuleInsertCmd.Parameters("@MaxTotalScansArea2").Value = sElem.MaxTotalScansArea2
                _AdvRuleInsertCmd.Parameters("@MaxScansPerIntervalArea2").Value = sElem.ScanHistoryArea2.MaxScansPerInterval
                _AdvRuleInsertCmd.Parameters("@ValidAfterFirstScanArea2_min").Value = sElem.ValidAfterFirstScanArea2_min
                _AdvRuleInsertCmd.Parameters("@ScanIntervalArea2").Value = sElem.ScanHistoryArea2.IntervalLength
                _AdvRuleInsertCmd.Parameters("@ScanIntervalUnitArea2").Value = sElem.ScanHistoryArea2.ScanIntervalUnit
                _AdvRuleInsertCmd.Parameters("@FirstEntryArea2UTC").Value = If(Date.Compare(sElem.FirstEntryArea2UTC, _MINPLAUSIBLEDATE) <= 0, DBNull.Value, sElem.FirstEntryArea2UTC.Ticks)

                _AdvRuleInsertCmd.Parameters("@LocalEventID").Value = localEventID
                _AdvRuleInsertCmd.ExecuteNonQuery()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rewrites the barcode rows of a ticket from the five codes the element carries, with type
    ''' numbers 1 to 5 in the order main barcode, fancard, order, print-at-home, RFID. A code that
    ''' equals one already taken is blanked, so each distinct value gets exactly one row, under the
    ''' lowest type that carries it.
    ''' </summary>
    Private Sub Internal_InsUpdtBarcodes(sElem As ClientSyncDLTicketRX_164, localTicketID As Integer, ticketIsNew As Boolean, localEventID As Integer)

        ' Holds the non-empty codes already accepted, in type order; these are used for the
        ' duplicate checks below.
        Dim bcList As New List(Of String)

        Dim barCodeBC As String = deSerStr(sElem.barcode_142)
        If Not (barCodeBC = "") Then
            bcList.Add(barCodeBC)
        End If
        Dim fancardBC As String = deSerStr(sElem.FancardBarcode)
        If Not (fancardBC = "") Then
            ' For example, if the fancard and order codes are both "A1" and the main barcode
            ' differs, "A1" is stored once with type 2, and the order code is dropped.
            If (bcList.Contains(fancardBC)) Then
                fancardBC = ""
            Else
                bcList.Add(fancardBC)
            End If
        End If
        Dim OrderBC As String = deSerStr(sElem.OrderBarcode)
        If Not (OrderBC = "") Then
            If (bcList.Contains(OrderBC)) Then
                OrderBC = ""
            Else
                bcList.Add(OrderBC)
            End If
        End If
        Dim PrintAtHomeBC As String = deSerStr(sElem.PrintAtHomeCode)
        If Not (PrintAtHomeBC = "") Then
            If (bcList.Contains(PrintAtHomeBC)) Then
                PrintAtHomeBC = ""
            Else
                bcList.Add(PrintAtHomeBC)
            End If
        End If
        ' RFID is checked last, so it is compared against the list but never added to it.
        Dim RFID_BC As String = deSerStr(sElem.RFID)
        If Not (RFID_BC = "") Then
            If (bcList.Contains(RFID_BC)) Then
                RFID_BC = ""
            End If
        End If

        ' An existing ticket first loses all of its barcode rows, so codes that the new element no
        ' longer carries disappear. A new ticket has no rows yet, so the delete is skipped.
        If Not (ticketIsNew) Then
            _BarcodeDeleteCmd.Parameters("@LocalTicketID").Value = localTicketID
            _BarcodeDeleteCmd.ExecuteNonQuery()
        End If
        ' The inserts run after the delete; reversing this order would wipe the rows just written.
        If Not (barCodeBC = "") Then
            Internal_InsertBarcode(localTicketID, sElem.AreaChangeID, barCodeBC, 1, localEventID)
        End If
        If Not (fancardBC = "") Then
            Internal_InsertBarcode(localTicketID, sElem.AreaChangeID, fancardBC, 2, localEventID)
        End If
        If Not (OrderBC = "") Then
            Internal_InsertBarcode(localTicketID, sElem.AreaChangeID, OrderBC, 3, localEventID)
        End If
        If Not (PrintAtHomeBC = "") Then
            Internal_InsertBarcode(localTicketID, sElem.AreaChangeID, PrintAtHomeBC, 4, localEventID)
        End If
        If Not (RFID_BC = "") Then
            Internal_InsertBarcode(localTicketID, sElem.AreaChangeID, RFID_BC, 5, localEventID)
        End If

    End Sub

    ''' <summary>
    ''' Adds one barcode row. The barcode is stored in the form PrepBC returns, and
    ''' GetTopXLocalScans applies GetBC when it reads barcodes back. The type number comes from
    ''' Internal_InsUpdtBarcodes.
    ''' </summary>
    Private Sub Internal_InsertBarcode(localTicketID As Integer, areaChangeID As Integer, barcode As String, type As Integer, localEventID As Integer)

        _BarcodeInsertCmd.Parameters("@LocalTicketID").Value = localTicketID
        _BarcodeInsertCmd.Parameters("@AreaChangeID").Value = areaChangeID
        _BarcodeInsertCmd.Parameters("@Barcode").Value = PrepBC(barcode)
        _BarcodeInsertCmd.Parameters("@Type").Value = type
        _BarcodeInsertCmd.Parameters("@LocalEventID").Value = localEventID
        _BarcodeInsertCmd.ExecuteNonQuery()

    End Sub

    ''' <summary>
    ''' Upserts additional data by ServerTicketID, in batches of _curAdditionalDataInsertBatchSize
    ''' items. Each batch runs under Synchronization ownership and inside its own transaction. An
    ''' empty list returns 0 at once. The function has no Return after the loop, so a completed run
    ''' also yields the Integer default 0.
    ''' </summary>
    Public Overrides Function InsertAdditionalData(adRXList As List(Of AdditionalTicketDataRX)) As Integer
        Dim remCount = adRXList.Count

        If (remCount = 0) Then
            Return 0
        End If

        Dim processingIndex As Integer

        ' The loop is 1-based, so processingIndex = adRXList.Count marks the last item. This
        ' forces a final flush of a partial batch.
        For processingIndex = 1 To remCount

            _ADWorkList.Add(adRXList(processingIndex - 1))

            ' With a batch size of 100 and 250 items, batches are flushed after items 100, 200 and
            ' 250.
            If _ADWorkList.Count = _curAdditionalDataInsertBatchSize OrElse processingIndex = adRXList.Count Then

                ' Ownership is taken per batch rather than for the whole list. Between batches,
                ' the scanning context can get the database.
                RequestOwnership(eDBContextOwner.Synchronization)
                Try
                    InitEventCacheIfNeeded()

                    If Me.Shutdown Then
                        Exit For
                    End If

                    ' GetCurTrans returns this transaction while Synchronization owns the context,
                    ' which is why the lookups below run inside it.
                    _CurrentTicketInsertTransaction = _conn.BeginTransaction
                    Try
                        For Each tRX In _ADWorkList
                            ' When a priority action is waiting, the rows written so far are
                            ' committed and the transaction is closed. The method then waits for
                            ' the scan and opens a fresh transaction. A later rollback therefore
                            ' only undoes rows written after the most recent commit.
                            If (PriorityDBActionOngoing) Then
                                _CurrentTicketInsertTransaction.Commit()
                                _CurrentTicketInsertTransaction.Dispose()
                                _CurrentTicketInsertTransaction = Nothing
                                WaitIfScanIsRunning(eDBContextOwner.Synchronization, "InsertAdditionalData, Inner Loop")
                                _CurrentTicketInsertTransaction = _conn.BeginTransaction
                            End If

                            ' Leaves the batch early; the rows handled so far are still committed.
                            If Me.Shutdown Then
                                Exit For
                            End If

                            Dim ownerPublicKey As Byte() = Nothing
                            ' A declared length of 0 or less means the byte arrays are treated as
                            ' absent.
                            If (tRX.OwnerPublicKeyLength > 0) Then
                                ownerPublicKey = tRX.OwnerPublicKey
                            End If

                            Dim additionalData As Byte() = Nothing
                            If (tRX.AdditionalDataLength > 0) Then
                                additionalData = tRX.AdditionalData
                            End If

                            'RowID, ADLen

                            _AdditionalDataRowIDAndADLengthByServerTicketID.Transaction = GetCurTrans()
                            _AdditionalDataRowIDAndADLengthByServerTicketID.Parameters("@ServerTicketID").Value = tRX.ServerTicketID

                            ' A rowID of 0 means no row exists for this ServerTicketID, and the
                            ' insert branch is used. A negative stored length marks data kept in a
                            ' file, with the file GUID stored in the blob column.
                            Dim rowID As Integer = 0
                            Dim adLengthDB = 0
                            Using rdr As SqliteDataReader = _AdditionalDataRowIDAndADLengthByServerTicketID.ExecuteReader
                                If rdr.Read Then
                                    If Not (rdr.IsDBNull(0)) Then
                                        rowID = rdr.GetInt32(0)
                                    End If
                                    If Not (rdr.IsDBNull(1)) Then
                                        adLengthDB = rdr.GetInt32(1)
                                    End If
                                End If
                                rdr.Close()
                            End Using

                            If (rowID > 0) Then
                                'Update
                                _AdditionalDataUpdate.Parameters("@RowID").Value = rowID

                                ' Arrays shorter than 5 bytes count as empty. The update stores
                                ' length 0 and an empty blob for them.
                                If (ownerPublicKey Is Nothing) OrElse (ownerPublicKey.Length < 5) Then
                                    _AdditionalDataUpdate.Parameters("@OwnerPublicKeyLength").Value = 0
                                    _AdditionalDataUpdate.Parameters("@OwnerPublicKey").Value = nullBuffer
                                Else
                                    _AdditionalDataUpdate.Parameters("@OwnerPublicKeyLength").Value = tRX.OwnerPublicKeyLength
                                    _AdditionalDataUpdate.Parameters("@OwnerPublicKey").Value = ownerPublicKey
                                End If

                                If (additionalData Is Nothing) OrElse (additionalData.Length < 5) Then
                                    _AdditionalDataUpdate.Parameters("@AdditionalDataLength").Value = 0
                                    _AdditionalDataUpdate.Parameters("@AdditionalData").Value = nullBuffer
                                Else
                                    ' Payloads over 128 bytes go to a file through _MediaHandler
                                    ' when UseFileSystemForAdditionalData is set. The row then
                                    ' holds the negated length and the 16 GUID bytes: a 300-byte
                                    ' payload is stored as length -300. A 128-byte payload stays
                                    ' inline.
                                    If (UseFileSystemForAdditionalData AndAlso (additionalData.Length > 128)) Then
                                        ' The row already points to a file, so its GUID is read
                                        ' back and that same file is overwritten. No second file
                                        ' is created.
                                        If (adLengthDB < 0) Then
                                            Dim guidID As New System.Guid
                                            Dim guidBytes = New Byte(15) {}
                                            Dim guidFound = False

                                            _AdditionalDataByRowID.Transaction = _CurrentTicketInsertTransaction
                                            _AdditionalDataByRowID.Parameters("@RowID").Value = rowID

                                            ' The GUID bytes are taken from column index 5 of the
                                            ' row returned by _AdditionalDataByRowID.
                                            Using rdr2 As SqliteDataReader = _AdditionalDataByRowID.ExecuteReader
                                                If rdr2.Read Then
                                                    If Not (rdr2.IsDBNull(0)) Then
                                                        guidBytes = rdr2.GetFieldValue(Of Byte())(5)
                                                        If guidBytes.Length <> 16 Then
                                                            guidBytes = New Byte(15) {}
                                                        End If
                                                        guidFound = True
                                                    End If
                                                End If
                                                rdr2.Close()
                                            End Using

                                            ' If no GUID could be read, neither length nor data is
                                            ' bound in this pass.
                                            If guidFound Then
                                                guidID = New System.Guid(guidBytes)
                                                _MediaHandler.InsUpdtBinaryFile(guidID, additionalData, _mediaPath)
                                                _AdditionalDataUpdate.Parameters("@AdditionalDataLength").Value = -additionalData.Length ' Negative!
                                                _AdditionalDataUpdate.Parameters("@AdditionalData").Value = guidBytes
                                            End If
                                        Else
                                            'Insert
                                            Dim mediaGuid As System.Guid = _MediaHandler.InsertBinaryFile(additionalData, _mediaPath)
                                            ' Before this, the row held inline data or nothing, so
                                            ' a new file is created and its GUID replaces the
                                            ' blob.
                                            _AdditionalDataUpdate.Parameters("@AdditionalDataLength").Value = -additionalData.Length ' Negative!
                                            _AdditionalDataUpdate.Parameters("@AdditionalData").Value = mediaGuid.ToByteArray
                                        End If
                                    Else
                                        _AdditionalDataUpdate.Parameters("@AdditionalDataLength").Value = additionalData.Length
                                        _AdditionalDataUpdate.Parameters("@AdditionalData").Value = additionalData
                                    End If
                                End If

                                ' The update is bound to the batch transaction directly, not
                                ' through GetCurTrans.
                                _AdditionalDataUpdate.Transaction = _CurrentTicketInsertTransaction
                                _AdditionalDataUpdate.ExecuteNonQuery()
                            Else
                                'Insert
                                _AdditionalDataInsert.Parameters("@ServerTicketID").Value = tRX.ServerTicketID
                                ' Unlike the update, the insert stores the declared key length
                                ' even when the key itself is replaced by an empty blob.
                                _AdditionalDataInsert.Parameters("@OwnerPublicKeyLength").Value = tRX.OwnerPublicKeyLength

                                If (ownerPublicKey Is Nothing) OrElse (ownerPublicKey.Length < 5) Then
                                    _AdditionalDataInsert.Parameters("@OwnerPublicKey").Value = nullBuffer
                                Else
                                    _AdditionalDataInsert.Parameters("@OwnerPublicKey").Value = ownerPublicKey
                                End If

                                ' Absent or short data is stored as length 0 with a NULL blob
                                ' here, whereas the update stores an empty blob.
                                If (additionalData Is Nothing) OrElse (additionalData.Length < 5) Then
                                    _AdditionalDataInsert.Parameters("@AdditionalDataLength").Value = 0
                                    _AdditionalDataInsert.Parameters("@AdditionalData").Value = System.DBNull.Value
                                Else
                                    ' Same file rule as the update: payloads over 128 bytes go to
                                    ' a new file, and the row stores the negative length and the
                                    ' GUID bytes.
                                    If (UseFileSystemForAdditionalData AndAlso (additionalData.Length > 128)) Then
                                        Dim mediaGuid As System.Guid = _MediaHandler.InsertBinaryFile(additionalData, _mediaPath)
                                        _AdditionalDataInsert.Parameters("@AdditionalDataLength").Value = -additionalData.Length ' Negative!
                                        _AdditionalDataInsert.Parameters("@AdditionalData").Value = mediaGuid.ToByteArray
                                    Else
                                        _AdditionalDataInsert.Parameters("@AdditionalDataLength").Value = additionalData.Length
                                        _AdditionalDataInsert.Parameters("@AdditionalData").Value = additionalData
                                    End If
                                End If

                                _AdditionalDataInsert.Transaction = _CurrentTicketInsertTransaction
                                _AdditionalDataInsert.ExecuteNonQuery()
                            End If
                        Next
                        ' One commit per batch, after the last item or after a shutdown break.
                        _CurrentTicketInsertTransaction.Commit()
                    Catch exInner As Exception
                        ' Any failure rolls back the uncommitted part of the batch and rethrows.
                        ' The Finally blocks still dispose the transaction and release ownership.
                        _CurrentTicketInsertTransaction.Rollback()
                        Throw
                    Finally
                        ' Resetting to Nothing makes GetCurTrans return Nothing once the batch
                        ' ends.
                        _CurrentTicketInsertTransaction.Dispose()
                        _CurrentTicketInsertTransaction = Nothing
                    End Try
                Finally
                    GiveBackOwnership(eDBContextOwner.Synchronization)
                End Try

                ' Runs only after a batch completes without an exception, so the next batch starts
                ' empty.
                _ADWorkList.Clear()
            End If
        Next

    End Function

    ''' <summary>
    ''' Returns up to topX of the oldest scans, ordered by ascending RowID, for upload. Barcode and
    ''' scan text pass through serStr with lengths 100 and 50. Columns 1 to 6 are read without NULL
    ''' checks, while columns 7 to 15 are optional and keep the object's defaults when NULL.
    ''' </summary>
    Public Overrides Function GetTopXLocalScans(topX As Integer, Optional sessionID As Integer = 0) As List(Of ClientSyncULScanTX)
        Dim retList As New List(Of ClientSyncULScanTX)

        RequestOwnership(eDBContextOwner.Synchronization)

        Try
            Using readCmd As SqliteCommand = _conn.CreateCommand
                ' topX is an Integer and is concatenated directly into the LIMIT clause.
                readCmd.CommandText = "SELECT RowID, InsertDateUTC, Barcode, WantedSourceAreaID, WantedTargetAreaID, ScanResult, ScanText, ServerEventID, LastKnownPositionAreaID, ServerTicketID, " &
                                      "AreaChangeID, ScanDuration_ms, PersonalizationBC, PersonalizationResult, GreenPassResult, GreenPassData FROM Scan ORDER BY RowID ASC LIMIT " & topX & ";"
                WaitIfScanIsRunning(eDBContextOwner.Synchronization, "GetTopXLocalScans")  ' Take current scan transaction as marker for rows to retrieve...
                If (Me.Shutdown) Then
                    Return retList
                End If
                Using sd As SqliteDataReader = readCmd.ExecuteReader
                    While sd.Read()
                        ' Reading stops early if a priority action starts. The caller then gets a
                        ' shorter list that is still the oldest-first prefix, so the RowID
                        ' watermark logic of MarkScansAsUploadedInternal stays valid.
                        If (sd.IsDBNull(0)) OrElse (Me.PriorityDBActionOngoing) Then
                            Exit While
                        End If
                        Dim lscan = New ClientSyncULScanTX
                        lscan.localScanID = sd.GetInt32(0)
                        ' InsertDateUTC is stored as Ticks and is rebuilt here with New DateTime.
                        lscan.ScanDateUTC = New DateTime(sd.GetInt64(1))
                        lscan.Barcode_142 = serStr(GetBC(sd.GetString(2)), 100)
                        lscan.sourceAreaID = sd.GetInt32(3)
                        lscan.targetAreaID = sd.GetInt32(4)
                        lscan.result = sd.GetInt32(5)
                        lscan.scanText = serStr(sd.GetString(6), 50)
                        If Not (sd.IsDBNull(7)) Then
                            lscan.eventID = sd.GetInt32(7)
                        End If
                        If Not (sd.IsDBNull(8)) Then
                            lscan.lastKnownPositionAreaID = sd.GetInt32(8)
                        End If
                        If Not (sd.IsDBNull(9)) Then
                            lscan.ServerTicketID = sd.GetInt32(9)
                        End If
                        If Not (sd.IsDBNull(10)) Then
                            lscan.AreaChangeID = sd.GetInt32(10)
                        End If
                        If Not (sd.IsDBNull(11)) Then
                            lscan.ScanDuration_ms = sd.GetInt32(11)
                        End If
                        If Not (sd.IsDBNull(12)) Then
                            lscan.PersonalizationBC = sd.GetString(12)
                        End If
                        If Not (sd.IsDBNull(13)) Then
                            lscan.PersonalizationResult = sd.GetInt32(13)
                        End If
                        If Not (sd.IsDBNull(14)) Then
                            lscan.GreenPassResult = sd.GetInt32(14)
                        End If
                        If Not (sd.IsDBNull(15)) Then
                            lscan.GreenPassData = sd.GetString(15)
                        End If
                        retList.Add(lscan)
                    End While
                    sd.Close()
                End Using
            End Using
        Finally
            GiveBackOwnership(eDBContextOwner.Synchronization)
        End Try

        Return retList

    End Function

    ''' <summary>
    ''' Deletes every scan whose RowID is at or below the server's confirmed watermark. Since
    ''' uploads are taken in ascending RowID order, this removes the uploaded prefix. For example,
    ''' with a watermark of 57, rows up to 57 are removed and row 58 onward stays for the next
    ''' upload.
    ''' </summary>
    Public Overrides Sub MarkScansAsUploadedInternal(tx As List(Of ClientSyncULScanTX), rx As ClientSyncULRX)
        Using c As SqliteCommand = _conn.CreateCommand
            c.CommandText = "DELETE FROM Scan WHERE RowID<=@ProcessedUntil"
            c.Parameters.Add(New SqliteParameter("@ProcessedUntil", rx.uploadSucceededUntilLocalScanID))
            c.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Collects the LocalEventIDs that tickets still reference but that no longer have an Event
    ''' row. These IDs are fed to DeleteTickets. The result is Nothing, not an empty list, when no
    ''' row was read.
    ''' </summary>
    Protected Overrides Function GetEventIDsToDelete() As List(Of Integer)
        Dim ret As List(Of Integer) = Nothing

        RequestOwnership(eDBContextOwner.Synchronization)
        Try
            Using c As SqliteCommand = _conn.CreateCommand
                ' Under standard SQL semantics, a NULL LocalEventID in Event would make NOT IN
                ' match nothing.
                c.CommandText = "SELECT DISTINCT LocalEventID FROM Ticket WHERE LocalEventID NOT IN (SELECT DISTINCT LocalEventID FROM [Event]);"
                Using rdr As SqliteDataReader = c.ExecuteReader
                    While rdr.Read And Not (Shutdown)
                        ' The list is created only once the first row has been read, so Nothing
                        ' means no row was read. The loop also stops on shutdown, which can leave
                        ' the list partial.
                        If ret Is Nothing Then
                            ret = New List(Of Integer)
                        End If
                        If Not (rdr.IsDBNull(0)) Then
                            Dim localEventID As Integer = rdr.GetInt32(0)
                            ret.Add(localEventID)
                        End If
                    End While
                    rdr.Close()
                End Using
            End Using
        Finally
            GiveBackOwnership(eDBContextOwner.Synchronization)
        End Try

        ' Index refresh runs only when there is nothing to delete and no priority action is
        ' waiting.
        If (ret Is Nothing AndAlso Not (PriorityDBActionOngoing)) Then
            RefreshLocalScanIndexes()
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Deletes the data of one orphaned event in stages. Each call runs at most one deleting batch
    ''' and then returns, so the caller has to repeat until all stages report zero. A Nothing or
    ''' empty list does nothing.
    ''' </summary>
    Protected Overrides Sub DeleteTickets(eventIDList As List(Of Integer))
        If (eventIDList Is Nothing) OrElse (eventIDList.Count = 0) Then
            Return
        End If

        RequestOwnership(eDBContextOwner.Synchronization)
        Try
            ' Only the first event ID is handled per call; the remaining IDs wait for later calls.
            Dim localEventID = eventIDList(0)

            _Deleter_BarcodesCmd.Parameters("@LocalEventID").Value = localEventID
            ' Each deleter returns the number of rows its batch deleted. If any were deleted,
            ' the method returns so that a later call continues. The stages run in order:
            ' barcodes, advanced rules, tickets, additional data. Each stage starts only after
            ' the previous one reports zero deleted rows.
            Dim deletedBarcodeRows = CInt(_Deleter_BarcodesCmd.ExecuteScalar)

            If (deletedBarcodeRows > 0) Then
                Return
            End If
            ' Before each further stage, the method yields to a running scan and checks for
            ' shutdown, so a long cleanup never blocks scanning for more than one batch.
            WaitIfScanIsRunning(eDBContextOwner.Synchronization, "DeleteTickets 2")
            If (Me.Shutdown) Then
                Return
            End If

            _Deleter_AdvancedRulesCmd.Parameters("@LocalEventID").Value = localEventID
            Dim deletedRuleRows = CInt(_Deleter_AdvancedRulesCmd.ExecuteScalar)

            If (deletedRuleRows > 0) Then
                Return
            End If
            WaitIfScanIsRunning(eDBContextOwner.Synchronization, "DeleteTickets 3")
            If (Me.Shutdown) Then
                Return
            End If

            _Deleter_TicketsCmd.Parameters("@LocalEventID").Value = localEventID
            Dim deletedTicketRows = CInt(_Deleter_TicketsCmd.ExecuteScalar)

            If (deletedTicketRows > 0) Then
                Return
            End If
            WaitIfScanIsRunning(eDBContextOwner.Synchronization, "DeleteTickets 4")
            If (Me.Shutdown) Then
                Return
            End If

            _Deleter_AdditionalDataCmd.Parameters("@LocalEventID").Value = localEventID
            ' The count returned by the final stage is ignored, because no stage follows it.
            _Deleter_AdditionalDataCmd.ExecuteScalar()
        Finally
            GiveBackOwnership(eDBContextOwner.Synchronization)
        End Try
    End Sub

    ''' <summary>
    ''' Selects the transaction that belongs to the current context owner: the scan transaction for
    ''' Scanning, or the ticket-insert transaction for Synchronization. Any other owner gets
    ''' Nothing.
    ''' </summary>
    Private Function GetCurTrans() As SqliteTransaction
        If Me.CurOwner = eDBContextOwner.Scanning Then
            ' A transaction that is Nothing, or that belongs to another connection, yields
            ' Nothing, so the command runs without a transaction instead of being bound to a
            ' foreign connection.
            If (_CurScanTrans Is Nothing) OrElse Not (_CurScanTrans.Connection.Equals(_conn)) Then
                Return Nothing
            End If

            Return _CurScanTrans
        ElseIf Me.CurOwner = eDBContextOwner.Synchronization Then
            If (_CurrentTicketInsertTransaction Is Nothing) OrElse Not (_CurrentTicketInsertTransaction.Connection.Equals(_conn)) Then
                Return Nothing
            End If

            Return _CurrentTicketInsertTransaction
        Else
            Return Nothing
        End If
    End Function

End Class
