' Reads and writes the local SQLite ticket store used during scanning. Ticket query rows become
' LocalTicketInfo objects, and tickets whose flags say so can be enriched with advanced-rule rows
' and additional-data rows. RegisterScan inserts a scan row and then updates the ticket row with
' the same timestamp, while RegisterOnlineScan does only the ticket update. Prepared command
' fields are rebound to the current transaction through GetCurTrans before each execution, and all
' dates are stored as DateTime tick counts (Int64). Background work such as the index refresh and
' the sync statistics query takes DB context ownership first and returns it in a Finally block.
Imports System.Runtime.InteropServices
Imports lantavel.selnozo.access.TransObjects

''' <summary>
''' Standard-version, using Microsoft.Data.Sqlite
''' </summary>
Partial Public Class LocalDB_SQLite
    Inherits LocalDB_Base




#Region "Get ticket info section"

    ''' <summary>
    ''' Builds one LocalTicketInfo per reader row that has a non-null first column and whose local
    ''' event ID (column 26) resolves through GetEventByLocalEventID. Rows whose event lookup yields
    ''' LocalEventID &lt;= 0 are skipped and not counted. The reader must return columns 0–34 in the
    ''' order read below. An empty reader gives an empty list.
    ''' </summary>
    Private Function Internal_GetTicketInfo(ByVal rs As Microsoft.Data.Sqlite.SqliteDataReader) As List(Of LocalTicketInfo)
        Dim tis As New List(Of LocalTicketInfo)
        ' Counts only the tickets actually added, so skipped rows cannot trigger the
        ' multiple-ticket flags below.
        Dim tiCnt As Integer = 0
        ' Counts changes of ServerEventID between consecutive added tickets, not distinct IDs.
        ' Because lastServerEvID starts at 0, the first ticket counts once unless its
        ' ServerEventID is 0.
        Dim serverEvCnt As Integer = 0
        Dim lastServerEvID As Integer = 0
        Dim syncElementID As Integer


        Dim lEventID As Integer
        Dim matchingEv As TransDef.ClientSyncDLEventRX
        Dim curTI As LocalTicketInfo

        ' Reading stops at the first row whose column 0 is null, even if later rows follow.
        While rs.Read = True AndAlso rs.IsDBNull(0) = False
            ' Columns 26 and 19 are read before the event check because the lookup needs the local
            ' event ID.
            lEventID = rs.GetInt32(26)
            syncElementID = rs.GetInt32(19)

            'find matching event
            matchingEv = GetEventByLocalEventID(lEventID)

            If matchingEv.LocalEventID <= 0 Then
                Continue While
            End If

            tiCnt += 1
            curTI = New LocalTicketInfo
            curTI.ServerTicketID = rs.GetInt32(0)
            curTI.Barcode = GetBC(rs.GetString(1))
            curTI.curAreaID = rs.GetInt32(2)
            curTI.scanText = rs.GetString(3)
            curTI.ServerEventID = rs.GetInt32(4)
            curTI.LocalTicketID = rs.GetInt32(5)
            If rs.IsDBNull(6) = False Then
                curTI.TSSeatInfo = rs.GetString(6)
            End If
            If rs.IsDBNull(7) = False Then
                curTI.TSEntryText = rs.GetString(7)
            End If
            If rs.IsDBNull(8) = False Then
                curTI.TSAreaText = rs.GetString(8)
            End If
            If rs.IsDBNull(9) = False Then
                curTI.TSRow = rs.GetString(9)
            End If
            If rs.IsDBNull(10) = False Then
                curTI.TSSeat = rs.GetString(10)
            End If
            If rs.IsDBNull(11) = False Then
                curTI.OKImageMediaID = rs.GetInt32(11)
            End If
            If rs.IsDBNull(12) = False Then
                curTI.OKSoundMediaID = rs.GetInt32(12)
            End If
            If rs.IsDBNull(13) = False Then
                curTI.OKSpecialRGB = rs.GetInt32(13)
            End If
            If rs.IsDBNull(14) = False Then
                curTI.NOKImageMediaID = rs.GetInt32(14)
            End If
            If rs.IsDBNull(15) = False Then
                curTI.NOKSoundMediaID = rs.GetInt32(15)
            End If
            If rs.IsDBNull(16) = False Then
                curTI.NOKSpecialRGB = rs.GetInt32(16)
            End If
            If rs.IsDBNull(17) = False Then
                curTI.PriceLevel = rs.GetInt32(17)
            End If

            curTI.Flags = rs.GetInt32(18)
            curTI.SyncElementID = syncElementID
            ' Column 20 has no null check, so the query must always supply a tick value there.
            ' Columns 22 and 23 may be null and then leave the defaults.
            curTI.ServerTicketUpdateDateUTC = New DateTime(rs.GetInt64(20))

            curTI.AreaChangeID = rs.GetInt32(21)
            If rs.IsDBNull(22) = False Then
                curTI.LastEntryArea1UTC = New DateTime(rs.GetInt64(22))
            End If

            If rs.IsDBNull(23) = False Then
                curTI.LastEntryArea2UTC = New DateTime(rs.GetInt64(23))
            End If

            ' A stored interval value of 0 or less means no time-of-day restriction, and the
            ' property keeps its default.
            If rs.GetInt32(24) > 0 Then
                curTI.ValidInTimeOfDayIntervalArea1 = New TransDef.ClientSyncDLTicketRX_164.SmallTimeInterval(rs.GetInt32(24))
            End If
            If rs.GetInt32(25) > 0 Then
                curTI.ValidInTimeOfDayIntervalArea2 = New TransDef.ClientSyncDLTicketRX_164.SmallTimeInterval(rs.GetInt32(25))
            End If

            'get some info from ClientSyncDLEvents table as well
            curTI.IsUpgradeEvent = CBool(matchingEv.IsUpgradeEvent)
            curTI.UpgradeServerEventID = matchingEv.UpgradeServerEventID
            curTI.EventIsActive = matchingEv.ActiveByFlagOrSchedule
            ' The schedule is copied only for an inactive event with both bounds after
            ' _MINPLAUSIBLEDATE. An active event, or one with either bound unset, leaves
            ' EventActiveFromUTC and EventActiveUntilUTC at their defaults.
            If curTI.EventIsActive = False AndAlso
                    matchingEv.ActiveFromUTC > _MINPLAUSIBLEDATE AndAlso
                    matchingEv.ActiveUntilUTC > _MINPLAUSIBLEDATE Then
                'fallback -> get schedule if we have one in ClientSyncDLEvents table
                curTI.EventActiveFromUTC = matchingEv.ActiveFromUTC
                curTI.EventActiveUntilUTC = matchingEv.ActiveUntilUTC
            End If
            curTI.LocalEventID = lEventID

            ' A null or zero-length blob leaves LastScanInfo unset, so later code sees Nothing and
            ' creates a fresh one.
            If rs.IsDBNull(27) = False Then
                Dim LastScanInfoBuffer() As Byte = rs.GetFieldValue(Of Byte())(27)
                If LastScanInfoBuffer IsNot Nothing AndAlso LastScanInfoBuffer.Length > 0 Then
                    curTI.LastScanInfo = New TransDef.LastScanInfo(LastScanInfoBuffer)
                End If
            End If

            If rs.IsDBNull(28) = False Then
                Dim CustomerData_2FactorEnc() As Byte = Nothing
                CustomerData_2FactorEnc = rs.GetFieldValue(Of Byte())(28)
                If CustomerData_2FactorEnc IsNot Nothing AndAlso CustomerData_2FactorEnc.Length > 0 Then
                    curTI.CustomerData_2FactorEnc = New TransDef.ClientSyncDLTicketRX_164.TwoFactorCustomerData(CustomerData_2FactorEnc)
                End If
            End If

            If rs.IsDBNull(29) = False Then
                curTI.Initials = rs.GetString(29)
            End If

            If rs.IsDBNull(30) = False Then
                curTI.PersonalizationStatus = CType(rs.GetInt32(30), TransDef.ePersonalizationStatus)
            End If
            If rs.IsDBNull(31) = False Then
                curTI.PersonalizationSettings = CType(rs.GetInt32(31), TransDef.ePersonalizationSettings)
            End If

            If rs.IsDBNull(32) = False Then
                curTI.GreenPassStatus = CType(rs.GetInt32(32), HealthCheck.eGreenPassStatus)
            End If
            If rs.IsDBNull(33) = False Then
                curTI.GreenPassSettings = CType(rs.GetInt32(33), HealthCheck.eGreenPassSettings)
            End If

            If rs.IsDBNull(34) = False Then
                Dim GreenPassDetails() As Byte = Nothing
                GreenPassDetails = rs.GetFieldValue(Of Byte())(34)
                curTI.GreenPassDetails = HealthCheck.GreenPassDetails.FromBuffer(GreenPassDetails)
            End If

            tis.Add(curTI)
            ' Example: added tickets with ServerEventIDs 5, 5, 7 give serverEvCnt 2. IDs 5, 7, 5
            ' give 3, because each change is counted.
            If curTI.ServerEventID <> lastServerEvID Then
                serverEvCnt += 1
            End If
            lastServerEvID = curTI.ServerEventID
        End While

        ' Flags are only added when at least two tickets were returned. A single result keeps its
        ' stored flags unchanged.
        If tiCnt > 1 Then
            'mark in gui flags that we had a multiple ticket search
            For Each ti As LocalTicketInfo In tis
                ti.Flags = ti.Flags Or TransDef.eTicketFlags.ListWasCreatedThroughBarcode
                ' MultipleSEIDs needs at least two counted event changes. Example: IDs 5, 5 give 1
                ' and the flag is not set; IDs 5, 7 give 2 and it is set.
                If serverEvCnt > 1 Then
                    ti.Flags = ti.Flags Or TransDef.eTicketFlags.MultipleSEIDs
                End If
            Next
        End If
        Return tis
    End Function

    ''' <summary>
    ''' Fills the per-area advanced-rule fields of an already built ticket from one row of the
    ''' advanced-rule query keyed by LocalTicketID. It does nothing unless the ticket flags include
    ''' Client_ContainsAdvancedRules. If no row or a null first column comes back, the fields stay
    ''' unchanged.
    ''' </summary>
    Private Sub Internal_AddAdvancedRuleInfo(ByVal ti As LocalTicketInfo)
        If (ti.Flags And TransDef.eTicketFlags.Client_ContainsAdvancedRules) <> 0 Then
            _AdvRuleSelectCmd.Transaction = Me.GetCurTrans
            _AdvRuleSelectCmd.Parameters("@LocalTicketID").Value = ti.LocalTicketID
            Using adRulersds As Microsoft.Data.Sqlite.SqliteDataReader = _AdvRuleSelectCmd.ExecuteReader
                ' This 100-byte array is replaced by the array GetFieldValue returns, so the
                ' blob's real length is what reaches ScansPerInterval.
                Dim tmpByte(99) As Byte
                If adRulersds.Read = True AndAlso adRulersds.IsDBNull(0) = False Then
                    ' Area 1 uses columns 2–11 and area 2 uses columns 12–21 in the same layout
                    ' shifted by 10. Count, history blob, valid-from, valid-until, max total,
                    ' interval parameters and first entry appear in matching positions.
                    ti.EntriesInArea1 = adRulersds.GetInt32(2)
                    tmpByte = adRulersds.GetFieldValue(Of Byte())(3)
                    ' ScansPerInterval is built from columns 9, 7, the history blob in column 3
                    ' and column 10, in that argument order. Its area 2 twin uses 19, 17, 13 and
                    ' 20.
                    ti.ScanHistoryArea1 = New TransDef.ClientSyncDLTicketRX_164.ScansPerInterval(adRulersds.GetInt32(9), adRulersds.GetInt32(7), tmpByte, adRulersds.GetInt32(10))
                    If adRulersds.IsDBNull(4) = False Then
                        ti.ValidFromArea1UTC = New DateTime(adRulersds.GetInt64(4))
                    End If
                    If adRulersds.IsDBNull(5) = False Then
                        ti.ValidUntilArea1UTC = New DateTime(adRulersds.GetInt64(5))
                    End If
                    ti.MaxTotalScansArea1 = adRulersds.GetInt32(6)
                    ' The minutes value is kept exactly as stored, as the property name's suffix
                    ' marks.
                    ti.ValidAfterFirstScanArea1_min_asInDB = adRulersds.GetInt32(8)
                    If adRulersds.IsDBNull(11) = False Then
                        ti.FirstEntryArea1UTC = New DateTime(adRulersds.GetInt64(11))
                    End If
                    ti.EntriesInArea2 = adRulersds.GetInt32(12)
                    tmpByte = adRulersds.GetFieldValue(Of Byte())(13)
                    ti.ScanHistoryArea2 = New TransDef.ClientSyncDLTicketRX_164.ScansPerInterval(adRulersds.GetInt32(19), adRulersds.GetInt32(17), tmpByte, adRulersds.GetInt32(20))
                    If adRulersds.IsDBNull(14) = False Then
                        ti.ValidFromArea2UTC = New DateTime(adRulersds.GetInt64(14))
                    End If
                    If adRulersds.IsDBNull(15) = False Then
                        ti.ValidUntilArea2UTC = New DateTime(adRulersds.GetInt64(15))
                    End If
                    ti.MaxTotalScansArea2 = adRulersds.GetInt32(16)
                    ti.ValidAfterFirstScanArea2_min_asInDB = adRulersds.GetInt32(18)
                    If adRulersds.IsDBNull(21) = False Then
                        ti.FirstEntryArea2UTC = New DateTime(adRulersds.GetInt64(21))
                    End If
                End If

                adRulersds.Close()
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Columns 2 and 3 hold the lengths of the owner public key (column 4) and the additional
    ''' data. For the additional data the sign selects the source: positive means the blob in
    ''' column 5 is the data; negative means column 5 holds a 16-byte media Guid whose file is
    ''' loaded from _mediaPath; zero clears AdditionalData.
    ''' </summary>
    Private Sub Internal_AddAdditionalData(ByVal ti As LocalTicketInfo)
        ' Only tickets flagged ContainsAdditionalData query the additional-data table. Others keep
        ' their current OwnerPublicKey and AdditionalData.
        If (ti.Flags And TransDef.eTicketFlags.ContainsAdditionalData) <> 0 Then
            Dim ownerPublicKeyLength As Integer = 0
            Dim additionalDataLength As Integer = 0
            _AdditionalDataByServerTicketID.Transaction = Me.GetCurTrans
            _AdditionalDataByServerTicketID.Parameters("@ServerTicketID").Value = ti.ServerTicketID
            Using adReader As Microsoft.Data.Sqlite.SqliteDataReader = _AdditionalDataByServerTicketID.ExecuteReader
                If adReader.Read = True AndAlso adReader.IsDBNull(0) = False Then
                    ownerPublicKeyLength = adReader.GetInt32(2)
                    additionalDataLength = adReader.GetInt32(3)
                    If ownerPublicKeyLength > 0 Then
                        ' The sized array is immediately replaced by the blob from column 4, so
                        ' the stored length only decides whether the blob is read.
                        Dim tmpByte1(ownerPublicKeyLength - 1) As Byte
                        tmpByte1 = adReader.GetFieldValue(Of Byte())(4)
                        ti.OwnerPublicKey = tmpByte1
                    End If

                    If additionalDataLength > 0 Then
                        Dim tmpByte2(additionalDataLength - 1) As Byte
                        tmpByte2 = adReader.GetFieldValue(Of Byte())(5)
                        ti.AdditionalData = tmpByte2
                    ElseIf additionalDataLength < 0 Then
                        ' For the negative-length case, column 5 must hold exactly 16 bytes,
                        ' because the Guid constructor rejects any other length.
                        Dim buff(15) As Byte
                        buff = adReader.GetFieldValue(Of Byte())(5)
                        Dim mediaGuid As New Guid(buff)
                        ti.AdditionalData = _MediaHandler.GetBinaryFile(mediaGuid, Me._mediaPath)
                    Else
                        ti.AdditionalData = Nothing
                    End If
                End If

                adReader.Close()
            End Using
        End If
    End Sub

#End Region


#Region "Write Scan functions"

    ''' <summary>
    ''' Inserts one scan row and returns its new row ID, which the identity command reads after the
    ''' insert. Barcodes go through PrepBC, enums are stored as Int32 and the scan time is stored as
    ''' ticks.
    ''' </summary>
    Public Function WriteScanToLocalDB_Internal(ByVal scanData As LocalScanData, ByVal sessionID As Integer, ByVal instanceName As String, ByVal scanDateUTC As DateTime, ByVal personalDataBC As String, ByVal personalizationResult As TransDef.ePersonalizationStatus, ByVal greenPassResult As HealthCheck.eGreenPassStatus, ByVal greenPassData As String) As Integer
        _insertScanCmd.Transaction = Me.GetCurTrans
        _insertScanCmd.Parameters("@ServerTicketID").Value = scanData.TicketData.ServerTicketID                  'int
        _insertScanCmd.Parameters("@Barcode").Value = PrepBC(scanData.Barcode)                                   'bigint
        _insertScanCmd.Parameters("@WsaID").Value = scanData.WantedSourceAreaID                                  'int
        _insertScanCmd.Parameters("@WtaID").Value = scanData.WantedTargetAreaID                                  'int
        _insertScanCmd.Parameters("@ScanResult").Value = CType(scanData.ScanResult, Int32)                   'smallint
        _insertScanCmd.Parameters("@ScanText").Value = scanData.ScanText                                         'varchar(50)
        _insertScanCmd.Parameters("@ServerEventID").Value = scanData.TicketData.ServerEventID                    'int
        _insertScanCmd.Parameters("@LastKnownPositionAreaID").Value = scanData.TicketData.curAreaID              'int
        _insertScanCmd.Parameters("@AreaChangeID").Value = scanData.TicketData.AreaChangeID                      'int
        _insertScanCmd.Parameters("@InsertDateUTC").Value = scanDateUTC.Ticks                                    'datetime
        _insertScanCmd.Parameters("@PersonalizationBC").Value = personalDataBC                                   'longtext
        _insertScanCmd.Parameters("@PersonalizationResult").Value = CType(personalizationResult, Int32)     'smallint
        _insertScanCmd.Parameters("@GreenPassResult").Value = CType(greenPassResult, Int32)                  'smallint
        _insertScanCmd.Parameters("@GreenPassData").Value = greenPassData                                        'longtext

        _insertScanCmd.ExecuteNonQuery()

        ' The identity query must run on the same connection and transaction directly after the
        ' insert, or it would not return this row's ID.
        _IdentityCmd_ScanTrans.Transaction = Me.GetCurTrans
        Dim id As Integer = CInt(_IdentityCmd_ScanTrans.ExecuteScalar)

        Return id
    End Function

    ''' <summary>
    ''' Applies a scan's effect to the stored ticket row. Every scan refreshes the LastScanInfo
    ''' history. Only an OK scan may also set personalization or green-pass flags, move the ticket
    ''' to NewAreaID with a last-entry time, and update advanced-rule counters for area 1 or area 2.
    ''' </summary>
    Public Sub UpdateLocalTicketRecord_Internal(ByVal scanData As LocalScanData, ByVal sessionID As Integer, ByVal instanceName As String, ByVal scanDateUTC As DateTime, ByVal newPersonalizationStatus As TransDef.ePersonalizationStatus, ByVal newGreenPassStatus As HealthCheck.eGreenPassStatus)

        ' The scan is appended to the history loaded by Internal_GetTicketInfo. A ticket without
        ' stored history starts a new one, so the first scan produces a one-entry history.
        Dim lastScanInfo As TransDef.LastScanInfo = scanData.TicketData.LastScanInfo
        If lastScanInfo Is Nothing Then
            lastScanInfo = New TransDef.LastScanInfo
        End If
        lastScanInfo.AddScan(scanData.TerminalNo, scanDateUTC, scanData.WantedSourceAreaID, scanData.WantedTargetAreaID, scanData.ScanResult)

        ' A non-OK scan writes only the new history and returns, so the personalization and
        ' green-pass results passed in are not stored for it.
        If scanData.ScanResult <> TransDef.eScanResult.OK Then
            'immer LastScanInfo aktualisieren
            _UpdateTicketWithNOKScanCmd.Transaction = Me.GetCurTrans
            _UpdateTicketWithNOKScanCmd.Parameters("@LastScanInfo").Value = lastScanInfo.ToByteArray(1, 0, False)
            _UpdateTicketWithNOKScanCmd.Parameters("@LocalTicketID").Value = scanData.TicketData.LocalTicketID
            _UpdateTicketWithNOKScanCmd.ExecuteNonQuery()

            Return
        End If

        '======= if we get this far, the scan is of type OK

        'If a newPersonalizationResult came up so far, we write this value to the ticket.Flags to mark this ticket as personalized 
        'NOTE: only flags names "ePersonalizationStatus_Stored_xyz" will be stored in the DB
        If newPersonalizationStatus <> 0 Then
            _UpdateTicketWhenOnSitePersonalizedCmd.Transaction = Me.GetCurTrans
            _UpdateTicketWhenOnSitePersonalizedCmd.Parameters("@LocalTicketID").Value = scanData.TicketData.LocalTicketID
            _UpdateTicketWhenOnSitePersonalizedCmd.Parameters("@FlagsToSet").Value = CInt(newPersonalizationStatus)
            _UpdateTicketWhenOnSitePersonalizedCmd.ExecuteNonQuery()
        End If

        If newGreenPassStatus <> 0 Then
            _UpdateTicketWhenGreenPassCheckedCmd.Transaction = Me.GetCurTrans
            _UpdateTicketWhenGreenPassCheckedCmd.Parameters("@LocalTicketID").Value = scanData.TicketData.LocalTicketID
            _UpdateTicketWhenGreenPassCheckedCmd.Parameters("@FlagsToSet").Value = CInt(newGreenPassStatus)
            _UpdateTicketWhenGreenPassCheckedCmd.ExecuteNonQuery()
        End If

        ' True only when every bit of Client_ContainsAdvancedRules is set in the ticket flags. The
        ' flags come from the ticket as loaded, so Internal_AddAdvancedRuleInfo must have filled
        ' the counters for the increments below to build on real values.
        Dim advRuleActive As Boolean = (scanData.TicketData.Flags And TransDef.eTicketFlags.Client_ContainsAdvancedRules) = TransDef.eTicketFlags.Client_ContainsAdvancedRules
        ' Only Area1 and Area2 are handled. For any other direction, an OK scan
        ' writes no area, entry time or LastScanInfo update.
        Select Case scanData.ScanDirection
            Case LocalScanData.eScanDirection.Area1
                _UpdateTicketWithOKScanToArea1Cmd.Transaction = Me.GetCurTrans
                _UpdateTicketWithOKScanToArea1Cmd.Parameters("@LastEntryArea1UTC").Value = scanDateUTC.Ticks
                _UpdateTicketWithOKScanToArea1Cmd.Parameters("@LocalTicketID").Value = scanData.TicketData.LocalTicketID
                _UpdateTicketWithOKScanToArea1Cmd.Parameters("@ResultAreaID").Value = scanData.NewAreaID
                _UpdateTicketWithOKScanToArea1Cmd.Parameters("@LastScanInfo").Value = lastScanInfo.ToByteArray(1, 0, False)
                _UpdateTicketWithOKScanToArea1Cmd.ExecuteNonQuery()

                If advRuleActive Then
                    _UpdateAdvancedRuleArea1Cmd.Transaction = Me.GetCurTrans
                    ' The new count is the loaded count plus one. Example: EntriesInArea1 = 3
                    ' stores 4.
                    _UpdateAdvancedRuleArea1Cmd.Parameters("@EntriesInArea1").Value = scanData.TicketData.EntriesInArea1 + 1

                    ' The history is built from the loaded ScansPerInterval, using the previous
                    ' last-entry time rather than this scan's time. ScanHistoryArea1 must
                    ' therefore be set, which Internal_AddAdvancedRuleInfo does for flagged
                    ' tickets.
                    _UpdateAdvancedRuleArea1Cmd.Parameters("@EntryHistoryArea1").Value = scanData.TicketData.ScanHistoryArea1.GetRawdataAfterScan(scanData.TicketData.LastEntryArea1UTC)

                    ' The first entry is fixed on the first OK scan and then kept. If
                    ' FirstEntryArea1UTC is at or before _MINPLAUSIBLEDATE, this scan's ticks are
                    ' stored; otherwise the existing first-entry ticks are written back.
                    _UpdateAdvancedRuleArea1Cmd.Parameters("@FirstEntryArea1UTC").Value = If(scanData.TicketData.FirstEntryArea1UTC <= _MINPLAUSIBLEDATE, scanDateUTC.Ticks, scanData.TicketData.FirstEntryArea1UTC.Ticks)
                    _UpdateAdvancedRuleArea1Cmd.Parameters("@LocalTicketID").Value = scanData.TicketData.LocalTicketID
                    _UpdateAdvancedRuleArea1Cmd.ExecuteNonQuery()
                End If

            ' Mirrors the area 1 branch with the area 2 commands and fields.
            Case LocalScanData.eScanDirection.Area2
                _UpdateTicketWithOKScanToArea2Cmd.Transaction = Me.GetCurTrans
                _UpdateTicketWithOKScanToArea2Cmd.Parameters("@LastEntryArea2UTC").Value = scanDateUTC.Ticks
                _UpdateTicketWithOKScanToArea2Cmd.Parameters("@LocalTicketID").Value = scanData.TicketData.LocalTicketID
                _UpdateTicketWithOKScanToArea2Cmd.Parameters("@ResultAreaID").Value = scanData.NewAreaID
                _UpdateTicketWithOKScanToArea2Cmd.Parameters("@LastScanInfo").Value = lastScanInfo.ToByteArray(1, 0, False)
                _UpdateTicketWithOKScanToArea2Cmd.ExecuteNonQuery()

                If advRuleActive Then
                    _UpdateAdvancedRuleArea2Cmd.Transaction = Me.GetCurTrans
                    _UpdateAdvancedRuleArea2Cmd.Parameters("@EntriesInArea2").Value = scanData.TicketData.EntriesInArea2 + 1
                    _UpdateAdvancedRuleArea2Cmd.Parameters("@EntryHistoryArea2").Value = scanData.TicketData.ScanHistoryArea2.GetRawdataAfterScan(scanData.TicketData.LastEntryArea2UTC)
                    _UpdateAdvancedRuleArea2Cmd.Parameters("@FirstEntryArea2UTC").Value = If(scanData.TicketData.FirstEntryArea2UTC <= _MINPLAUSIBLEDATE, scanDateUTC.Ticks, scanData.TicketData.FirstEntryArea2UTC.Ticks)
                    _UpdateAdvancedRuleArea2Cmd.Parameters("@LocalTicketID").Value = scanData.TicketData.LocalTicketID
                    _UpdateAdvancedRuleArea2Cmd.ExecuteNonQuery()
                End If

        End Select
    End Sub

    ''' <summary>
    ''' One UtcNow value is used for both steps, so the scan row's InsertDateUTC and the ticket's
    ''' last-entry time and LastScanInfo entry match exactly. The returned value is the row ID from
    ''' WriteScanToLocalDB_Internal.
    ''' </summary>
    Public Overrides Function RegisterScan(scanData As LocalScanData, sessionID As Integer, instanceName As String, personalDataBC As String, personalizationResult As TransDef.ePersonalizationStatus, greenPassResult As HealthCheck.eGreenPassStatus, greenPassData As String) As Integer
        Dim localID As Integer
        Dim utcNow = DateTime.UtcNow

        'write scan entry
        localID = WriteScanToLocalDB_Internal(scanData, sessionID, instanceName, utcNow, personalDataBC, personalizationResult, greenPassResult, greenPassData)

        'update corresponding ticket record
        UpdateLocalTicketRecord_Internal(scanData, sessionID, instanceName, utcNow, personalizationResult, greenPassResult)

        Return localID
    End Function

    Public Overrides Sub SetScanDuration(ByVal terminalNo As Integer, ByVal scanID As Integer, ByVal scanDuration_ms As Integer)
        Me._setScanDurationCmd.Transaction = Me.GetCurTrans
        Me._setScanDurationCmd.Parameters("@RowID").Value = scanID
        Me._setScanDurationCmd.Parameters("@ScanDuration_ms").Value = scanDuration_ms

        Me._setScanDurationCmd.ExecuteNonQuery()
    End Sub


    ''' <summary>
    ''' Records a scan that was decided online. No local scan row is inserted; only the ticket row
    ''' is updated, using the result and the wanted areas taken from the online request and reply.
    ''' </summary>
    Public Overrides Sub RegisterOnlineScan(ByVal terminalNo As Integer, ByVal currentAC As ClientSession.AreaChange, ByVal tx As TransDef.ScanTX, ByVal ti As LocalTicketInfo, ByVal rx As TransDef.ScanRX, ByVal personalizationResult As TransDef.ePersonalizationStatus, ByVal greenPassResult As HealthCheck.eGreenPassStatus)
        Dim utcNow = DateTime.UtcNow

        Dim ls As New LocalScanData
        ls.TicketData = ti
        ls.AreaChange = currentAC
        ls.ScanResult = rx.result
        ls.TerminalNo = terminalNo
        ls.WantedSourceAreaID = tx.sourceAreaID
        ls.WantedTargetAreaID = tx.targetAreaID

        ' Session ID 0 and an empty instance name are passed because
        ' UpdateLocalTicketRecord_Internal does not bind either into its commands.
        UpdateLocalTicketRecord_Internal(ls, 0, "", utcNow, personalizationResult, greenPassResult)
    End Sub


    ''' <summary>
    ''' Runs representative queries and advanced-rule updates in the background so the database
    ''' keeps the statements and indexes used by scanning warm. It runs only when at least one
    ''' minute has passed since _LastLocalScanUTC. It yields to scans between steps and stops on
    ''' Shutdown.
    ''' </summary>
    Protected Sub RefreshLocalScanIndexes()
        Dim cmdText As String

        ' Example: a last local scan at 10:00:00 skips the refresh at 10:00:59 and allows it from
        ' 10:01:00 on.
        If DateTime.Compare(_LastLocalScanUTC.AddMinutes(1), DateTime.UtcNow) <= 0 Then
            ' A timeout of 0 makes the ownership request non-blocking, so a busy database skips
            ' this round instead of waiting.
            If Me.PriorityDBActionOngoing = False AndAlso Me.TryRequestOwnership(eDBContextOwner.Synchronization, 0, Nothing) Then
                Try
                    ' The sample barcode and area change ID are fetched once and cached in fields,
                    ' and later calls reuse them.
                    If _randomACID = 0 OrElse String.IsNullOrEmpty(_randomBC) Then
                        Me.WaitIfScanIsRunning(eDBContextOwner.Synchronization, "RefreshLocalScanIndexes 1")   '12.03.2019
                        If Shutdown Then Return   '16.01.2022


                        ' LIMIT 1 without ORDER BY takes whichever barcode row SQLite returns
                        ' first.
                        cmdText = "SELECT Barcode, AreaChangeID FROM Barcode LIMIT 1;"
                        Using cmd As Microsoft.Data.Sqlite.SqliteCommand = _conn.CreateCommand()
                            cmd.CommandText = cmdText
                            Using rs As Microsoft.Data.Sqlite.SqliteDataReader = cmd.ExecuteReader
                                If rs.Read = True AndAlso rs.IsDBNull(0) = False Then
                                    _randomBC = rs.GetString(0)
                                    _randomACID = rs.GetInt32(1)
                                End If

                                rs.Close()
                            End Using
                        End Using
                    End If

                    ' Each WaitIfScanIsRunning lets a pending scan run first. The Shutdown returns
                    ' still pass through Finally, so ownership is always given back.
                    Me.WaitIfScanIsRunning(eDBContextOwner.Synchronization, "RefreshLocalScanIndexes 1.5")
                    If Shutdown Then Return   '16.01.2022

                    'do a query with valid and invalid tickets enabled ..
                    If Not String.IsNullOrEmpty(_randomBC) AndAlso _randomACID > 0 Then
                        Me.GetTicketInfoByBarcode(0, _randomBC, _randomACID)
                    End If

                    Me.WaitIfScanIsRunning(eDBContextOwner.Synchronization, "RefreshLocalScanIndexes 5")
                    If Shutdown Then Return   '16.01.2022

                    'kickstart index rebuild for Advanced Rule
                    Dim emptyEntryHistory(99) As Byte

                    ' Runs the area 1 advanced-rule update with LocalTicketID -1 and fixed values
                    ' rather than a real ticket, so the statement executes without using a scanned
                    ' ticket's data.
                    _UpdateAdvancedRuleArea1Cmd.Transaction = Me.GetCurTrans
                    _UpdateAdvancedRuleArea1Cmd.Parameters("@EntriesInArea1").Value = -1
                    _UpdateAdvancedRuleArea1Cmd.Parameters("@EntryHistoryArea1").Value = emptyEntryHistory
                    _UpdateAdvancedRuleArea1Cmd.Parameters("@FirstEntryArea1UTC").Value = New DateTime(1980, 1, 31).Ticks
                    _UpdateAdvancedRuleArea1Cmd.Parameters("@LocalTicketID").Value = -1
                    _UpdateAdvancedRuleArea1Cmd.ExecuteNonQuery()

                    Me.WaitIfScanIsRunning(eDBContextOwner.Synchronization, "RefreshLocalScanIndexes 6")
                    If Shutdown Then Return   '16.01.2022

                    _UpdateAdvancedRuleArea2Cmd.Transaction = Me.GetCurTrans
                    _UpdateAdvancedRuleArea2Cmd.Parameters("@EntriesInArea2").Value = -1
                    _UpdateAdvancedRuleArea2Cmd.Parameters("@EntryHistoryArea2").Value = emptyEntryHistory
                    _UpdateAdvancedRuleArea2Cmd.Parameters("@FirstEntryArea2UTC").Value = New DateTime(1980, 1, 31).Ticks
                    _UpdateAdvancedRuleArea2Cmd.Parameters("@LocalTicketID").Value = -1
                    _UpdateAdvancedRuleArea2Cmd.ExecuteNonQuery()


                Finally
                    ' Ownership is released on every exit from the Try block, including exceptions
                    ' and the Shutdown returns.
                    Me.GiveBackOwnership(eDBContextOwner.Synchronization)
                End Try
            End If
        End If

    End Sub

#End Region



    ''' <summary>
    ''' Returns the insert/update throughput of the last sync and the counts of valid and invalid
    ''' tickets. Throughput is computed only when both the record count and the duration are
    ''' positive, which also avoids dividing by zero.
    ''' </summary>
    Public Overrides Function GetSyncStats() As SyncStats
        Dim ret As New SyncStats

        If _syncRecords > 0 AndAlso _syncDuration > 0 Then
            ' The factor 10,000 × 1,000 equals TimeSpan ticks per second, so _syncDuration is
            ' treated as ticks. Example: 5,000 records in 20,000,000 ticks (2 s) give 2,500
            ' records per second. Results above Int32.MaxValue are clamped.
            Dim recordsPerSecond As Int64 = CLng(_syncRecords * 10000L * 1000L / _syncDuration)
            If recordsPerSecond > Int32.MaxValue Then
                recordsPerSecond = Int32.MaxValue
            End If

            ret.InsUpdRecordsPerSecond_LocalDB = CInt(recordsPerSecond)
        End If

        ' Unlike the index refresh, this waits until ownership is granted.
        Me.RequestOwnership(eDBContextOwner.Other)
        Try

            Using cmd As Microsoft.Data.Sqlite.SqliteCommand = _conn.CreateCommand()
                cmd.CommandType = CommandType.Text

                ' Bit 1 of the ticket flags marks a ticket as invalid; all other tickets count as
                ' valid. On an empty table both SUMs are NULL, which the IsDBNull checks below
                ' leave at their defaults.
                cmd.CommandText = "SELECT SUM(CASE WHEN t.flags&1=1 THEN 0 ELSE 1 END) AS ValidTickets, SUM(CASE WHEN t.flags&1=1 THEN 1 ELSE 0 END) AS InvalidTickets FROM Ticket t;"

                Using rs As Microsoft.Data.Sqlite.SqliteDataReader = cmd.ExecuteReader
                    Try
                        If rs.Read Then
                            If rs.IsDBNull(0) = False Then
                                ret.ValidTickets = rs.GetInt32(0)
                            End If
                            If rs.IsDBNull(1) = False Then
                                ret.InvalidTickets = rs.GetInt32(1)
                            End If
                        End If

                    Finally
                        rs.Close()
                    End Try
                End Using
            End Using
        Finally
            Me.GiveBackOwnership(eDBContextOwner.Other)
        End Try

        Return ret
    End Function


    ''' <summary>
    ''' Accepts tickets in the older reply format and converts each with To164RX, keeping the list
    ''' order. It then delegates to the InsertTickets overload for ClientSyncDLTicketRX_164 lists.
    ''' </summary>
    Public Overloads Overrides Function InsertTickets(ByVal fullList As List(Of TransDef.ClientSyncDLTicketRX), ByVal newID As Integer) As Integer

        Dim newList As New List(Of TransDef.ClientSyncDLTicketRX_164)
        For Each tickRX1 In fullList
            newList.Add(tickRX1.To164RX)
        Next

        ' The count returned is whatever the _164 overload returns for the converted list.
        Return Me.InsertTickets(newList, newID)
    End Function
End Class
