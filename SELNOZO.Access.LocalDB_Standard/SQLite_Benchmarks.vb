' Load-test harness that runs a ClientSession over a list of barcodes and totals the time spent in
' each scan phase. InitSession builds the settings, logs on, attaches the local SQLite database
' and loads entries. FillBarcodeList supplies the barcodes. PerformFullBenchmark scans each
' barcode with CheckID, calls FinishScan when the result asks for it, and turns the session's
' LastScanBench timestamps into phase durations by subtracting consecutive stamps. The ToString
' methods report the totals in milliseconds, and the session is shut down after the last barcode.
Imports System.Text
Imports lantavel.selnozo.access.TransObjects
Imports Microsoft.Data.Sqlite

Partial Public Class SQLite_Benchmarks

    ''' <summary>
    ''' Each field is a total in ticks of 100 ns. ToString divides by TicksPerMillisecond with
    ''' floating division, so 25,000 ticks prints as 2.5.
    ''' </summary>
    Public Class BenchmarkResults
        Public SampleCount As Integer
        Public PrepTimeTicks As Long
        Public EncNonceTicks As Long
        Public StartTransTicks As Long
        Public TicketInfoFetchingTicks As Long

        Public WriteScanTicks As Long
        Public UpdateTicketTicks As Long
        Public FinishTicks As Long

        Public Overrides Function ToString() As String
            Return "Benchmark results with " & SampleCount & "Samples:" & vbCrLf &
                   "Preptime total: " & (PrepTimeTicks / TimeSpan.TicksPerMillisecond) & vbCrLf &
                   "EncNonceTicks total: " & (EncNonceTicks / TimeSpan.TicksPerMillisecond) & vbCrLf &
                   "StartTransTicks total: " & (StartTransTicks / TimeSpan.TicksPerMillisecond) & vbCrLf &
                   "TicketInfoFetchingTicks total: " & (TicketInfoFetchingTicks / TimeSpan.TicksPerMillisecond) & vbCrLf &
                   "WriteScanTicks total: " & (WriteScanTicks / TimeSpan.TicksPerMillisecond) & vbCrLf &
                   "UpdateTicketTicks total: " & (UpdateTicketTicks / TimeSpan.TicksPerMillisecond) & vbCrLf &
                   "FinishTicks total: " & (FinishTicks / TimeSpan.TicksPerMillisecond) & vbCrLf
        End Function
    End Class
    ''' <summary>
    ''' InternalBench holds summed durations, not the timestamps that LastScanBench carries. The
    ''' PrepTicks line adds the Prep1 and Prep2 totals.
    ''' </summary>
    Public Class FullBenchmarkResults
        Public SampleCount As Integer
        Public OnlineCount As Integer
        Public OfflineCount As Integer
        Public FinishCount As Integer
        Friend InternalBench As New ClientSession.ScanBenchmark

        Public FirstCallTicks As Long
        Public FinishTicks As Long

        Public Overrides Function ToString() As String
            Dim sTmp As String = "Benchmark results with " & SampleCount & "Samples:" & vbCrLf
            sTmp &= "PrepTicks: " & ((InternalBench.Prep1Ticks + InternalBench.Prep2Ticks) / TimeSpan.TicksPerMillisecond) & vbCrLf
            sTmp &= "PreFetchingTicketTicks: " & (InternalBench.PreFetchingTicketTicks / TimeSpan.TicksPerMillisecond) & vbCrLf
            sTmp &= "OnlineScanTicks: " & (InternalBench.OnlineScanTicks / TimeSpan.TicksPerMillisecond) & " for " & OnlineCount & " Samples" & vbCrLf
            sTmp &= "LocalScanTicks: " & (InternalBench.LocalScanTicks / TimeSpan.TicksPerMillisecond) & " for " & OfflineCount & " Samples" & vbCrLf
            sTmp &= "PreparedRXTicks: " & (InternalBench.PreparedRXTicks / TimeSpan.TicksPerMillisecond) & vbCrLf
            sTmp &= "AssembleRXTicks: " & (InternalBench.FinishRXTicks / TimeSpan.TicksPerMillisecond) & vbCrLf

            sTmp &= "--Total PRE--: " & (FirstCallTicks / TimeSpan.TicksPerMillisecond) & vbCrLf
            sTmp &= "Finish_TicketInfo: " & (InternalBench.FinishScanTicketInfoTicks / TimeSpan.TicksPerMillisecond) & " for " & FinishCount & " Samples" & vbCrLf
            sTmp &= "Finish_WriteScan: " & (InternalBench.FinishScanFinishedTicks / TimeSpan.TicksPerMillisecond) & " for " & FinishCount & " Samples" & vbCrLf

            Return sTmp
        End Function
    End Class

    ''' <summary>
    ''' One row from the Barcode table: the barcode string and its area change ID.
    ''' </summary>
    Private Class BC_AreaChangeID
        Public Barcode As String
        Public AreaChangeID As Integer
    End Class


    Private _terminalNo As Integer
    Private _progressIndicator As IProgressIndicator
    Private _delayedWriteBack As Boolean
    Private _InDebugMode As Boolean

    Private _session As ClientSession
    Private _localDB As LocalDB_SQLite

    Private _BarcodeList As New List(Of BC_AreaChangeID)

    Public Sub New(dbPath As String, progressIndicator As IProgressIndicator, dbOptimizationLevel As Integer,
                   useFullBenchmark As Boolean, useDelayedWriteBack As Boolean, syncFrontend As ISyncFrontend)

    End Sub

    ''' <summary>
    ''' The settings are applied before Logon, and UseFileSystemForAdditionalData is set before
    ''' InitDB receives the local database. If any step fails, the session is shut down, any error
    ''' from that shutdown is ignored, and the original exception is rethrown with Throw so its
    ''' stack trace is kept.
    ''' </summary>
    Private Sub InitSession(syncFrontend As ISyncFrontend, dbpath As String, mediaPath As String)
        Try
            _session = New ClientSession(TransDef.eLanguage.de, _InDebugMode, "")

            Dim clientSettings As New ClientSettings With {
                .DeviceInfo = "MobileLoadTest",
                .ClientKind = TransDef.eClientKind.Mobile,
                .ClientOSType = TransDef.eClientOSType.Other,
                .ConnectionCheckTimeout_ms = 10000,
                .EntryStatusVisibility = TransDef.eEntryStatsVisibility.None,
                .LocalDBPath = dbpath,
                .MediaPath = mediaPath,
                .ServerUri = New Uri("http://scanserver.example/accessservice/service.asmx"),
                .UserCredentials = New ClientSession.UserCredential("scanmlt", "<PASSWORD>", _terminalNo)
            }

            _session.InitOrReInitSession(clientSettings)
            _session.ClientSupportsScanFinish = _delayedWriteBack
            _session.Logon(False, Nothing, Nothing, False)

            _localDB.UseFileSystemForAdditionalData = True
            _session.InitDB(syncFrontend, _localDB, True)
            _session.GetEntries()

        Catch ex As Exception
            Try
                _session.Shutdown(Nothing, Nothing)
            Catch ex2 As Exception
            End Try
            Throw
        End Try
    End Sub

    Private Function SetRunningInIDE() As String
        _InDebugMode = True
        Return "Debug mode active"
    End Function

    Public Function PerformFullBenchmark(useTransactions As Boolean) As FullBenchmarkResults
        Dim bnch As New FullBenchmarkResults

        For Each stBC As BC_AreaChangeID In _BarcodeList
            ' Progress is reported before the increment, so it fires at 0, 10, 20 and so on.
            If bnch.SampleCount Mod 10 = 0 Then _progressIndicator.Progress(bnch.SampleCount)
            bnch.SampleCount += 1


            Dim scanStartTicks As Long = DateTime.UtcNow.Ticks
            Dim scRes As ClientSession.ScanResult = _session.CheckID(stBC.Barcode)
            Dim scanFinishTicks As Long = DateTime.UtcNow.Ticks

            If scRes.ScanMustBeFinished Then
                _session.FinishScan(stBC.Barcode)

            End If

            Dim scanFinishEnd As Long = DateTime.UtcNow.Ticks
            ' LastScanBench stores the tick count at which each phase ended. A phase's duration is
            ' its stamp minus the previous one, and Prep1 is measured from scanStartTicks. For
            ' example, start 1000, Prep1 1300 and Prep2 1500 add 300 and 200.
            bnch.InternalBench.Prep1Ticks += _session.LastScanBench.Prep1Ticks - scanStartTicks
            bnch.InternalBench.Prep2Ticks += _session.LastScanBench.Prep2Ticks - _session.LastScanBench.Prep1Ticks
            bnch.InternalBench.PreFetchingTicketTicks += _session.LastScanBench.PreFetchingTicketTicks - _session.LastScanBench.Prep2Ticks

            ' Whichever of the online or local stamps is nonzero selects the branch and the sample
            ' counter. If neither is set, PreparedRX is measured straight from the prefetch stamp.
            If _session.LastScanBench.OnlineScanTicks > 0 Then
                bnch.InternalBench.OnlineScanTicks += _session.LastScanBench.OnlineScanTicks - _session.LastScanBench.PreFetchingTicketTicks
                bnch.InternalBench.PreparedRXTicks += _session.LastScanBench.PreparedRXTicks - _session.LastScanBench.OnlineScanTicks
                bnch.OnlineCount += 1
            ElseIf _session.LastScanBench.LocalScanTicks > 0 Then
                bnch.InternalBench.LocalScanTicks += _session.LastScanBench.LocalScanTicks - _session.LastScanBench.PreFetchingTicketTicks
                bnch.InternalBench.PreparedRXTicks += _session.LastScanBench.PreparedRXTicks - _session.LastScanBench.LocalScanTicks
                bnch.OfflineCount += 1
            Else
                bnch.InternalBench.PreparedRXTicks += _session.LastScanBench.PreparedRXTicks - _session.LastScanBench.PreFetchingTicketTicks
            End If

            bnch.InternalBench.UpdateEntryStatsTicks += _session.LastScanBench.UpdateEntryStatsTicks - _session.LastScanBench.PreparedRXTicks

            bnch.InternalBench.FinishRXTicks += _session.LastScanBench.FinishRXTicks - _session.LastScanBench.UpdateEntryStatsTicks

            ' Finish phases are added only when a finish was both required and recorded.
            ' FinishCount counts those samples.
            If scRes.ScanMustBeFinished AndAlso _session.LastScanBench.FinishScanTicketInfoTicks > 0 Then
                bnch.FinishCount += 1
                bnch.InternalBench.FinishScanStartTicks += _session.LastScanBench.FinishScanStartTicks - _session.LastScanBench.FinishRXTicks
                bnch.InternalBench.FinishScanTicketInfoTicks += _session.LastScanBench.FinishScanTicketInfoTicks - _session.LastScanBench.FinishScanStartTicks
                bnch.InternalBench.FinishScanFinishedTicks += _session.LastScanBench.FinishScanFinishedTicks - _session.LastScanBench.FinishScanTicketInfoTicks
            End If

            ' FirstCallTicks covers only the CheckID call. FinishTicks covers the optional
            ' FinishScan call, so it stays near zero for scans that need no finish.
            bnch.FirstCallTicks += scanFinishTicks - scanStartTicks
            bnch.FinishTicks += scanFinishEnd - scanFinishTicks

        Next

        _session.Shutdown(Nothing, Nothing)

        Return bnch
    End Function

    Public Function PerformDBOnlyBenchmark(useTransactions As Boolean) As BenchmarkResults
        Return New BenchmarkResults
    End Function

    ''' <summary>
    ''' Skips the wait when no local database was created.
    ''' </summary>
    Public Sub ShutdownAndWait()
        If _localDB IsNot Nothing Then
            _localDB.ShutdownAndWait(Nothing)
        End If
    End Sub

    ''' <summary>
    ''' LIMIT caps the number of rows read. Rows are appended, so repeated calls add to the list.
    ''' Column 0 is read as a string and column 1 as Int32.
    ''' </summary>
    Private Sub FillBarcodeList(conn As SqliteConnection, count As Integer)
        Using sqCmd As SqliteCommand = conn.CreateCommand
            sqCmd.CommandText = "SELECT Barcode, AreaChangeID FROM Barcode LIMIT " & count

            Using reader As SqliteDataReader = sqCmd.ExecuteReader
                While reader.Read
                    _BarcodeList.Add(New BC_AreaChangeID With {.Barcode = reader.GetString(0), .AreaChangeID = reader.GetInt32(1)})
                End While
            End Using
        End Using
    End Sub

End Class
