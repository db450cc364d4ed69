' Keeps a short history of ticket scans in compact binary form and expands it for handheld
' display. LastScanInfo holds CompactScanInfo entries newest first, and each entry stores its time
' only as an offset from one shared reference date, so list and date must change together.
' ToByteArray and the byte-array constructor share one layout: version, count, two zero bytes,
' reference timestamp, then one fixed-size record per scan. GetScanInfoRX expands an entry,
' looking up area names in a caller-supplied dictionary.
Imports SELNOZO.Access.TransObjects
Imports System.IO
Imports System.Text
Partial Public Class TransDef
    ''' <summary>
    ''' Display-ready form of one scan, with area names as fixed 42-byte buffers instead of IDs and
    ''' a real DateTime.
    ''' </summary>
    Public Structure ScanInfoRX
        Public TerminalNo As Integer

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                           SizeConst:=42)> _
        Public WantedSourceAreaName() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                           SizeConst:=42)> _
        Public WantedTargetAreaName() As Byte

        Private _ScanDateUTC_OA As Double
        ''' <summary>
        ''' Stored as an OLE Automation double, so the UTC Kind is lost when read back.
        ''' </summary>
        Public Property ScanDateUTC As DateTime
            Get
                Return DateTime.FromOADate(_ScanDateUTC_OA)
            End Get
            Set(value As DateTime)
                _ScanDateUTC_OA = value.ToOADate()
            End Set
        End Property

        Public ScanResult As eScanResult

    End Structure

#Region "LastScanInfo TX-Buffer structure"

    Public Class LastScanInfo
        ''' <summary>
        ''' List is sorted with latest scan as first element.
        ''' </summary>
        Private Const _MAXITEMCOUNT As Integer = 5

        ''' <summary>
        ''' The byte-array constructor overwrites this with the buffer's first byte, even for
        ''' versions it can't read. ToByteArray writes its own parameter, not this field.
        ''' </summary>
        Public StructureVersion As Byte = 1

        ''' <summary>
        ''' secs since 2020-01-01
        ''' </summary>
        Private _ReferenceDateTimestamp As Integer
        ''' <summary>
        ''' Newest scan first. AddScan keeps at most _MAXITEMCOUNT entries, but the byte-array
        ''' constructor loads as many as the count byte allows.
        ''' </summary>
        Public ScanList As LinkedList(Of CompactScanInfo) = New LinkedList(Of CompactScanInfo)
        ''' <summary>
        ''' Timestamp 0 maps to this instant, so an instance whose reference was never set reports
        ''' midnight 2020-01-01 UTC.
        ''' </summary>
        Private Shared ReadOnly _RefBaseDate As DateTime = New DateTime(2020, 1, 1, 0, 0, 0, DateTimeKind.Utc)

        Public Sub New()
            ' Starting at now gives later scans positive offsets, and an earlier scan triggers
            ' AdjustReferenceDateIfNeeded.
            ReferenceDateUTC = DateTime.UtcNow
        End Sub

        Public Sub AddScan(ByVal terminalNo As Integer, ByVal scanDateUTC As Date, ByVal wantedSourceAreaID As Integer, ByVal wantedTargetAreaID As Integer, ByVal scanResult As TransDef.eScanResult)
            ' Must run before the entry is built, because the entry encodes its time against the
            ' reference as it stands after adjustment.
            AdjustReferenceDateIfNeeded(scanDateUTC)
            ScanList.AddFirst(New CompactScanInfo(terminalNo, wantedSourceAreaID, wantedTargetAreaID, ReferenceDateUTC, scanDateUTC, scanResult))
            ' Drops the oldest entry at the end. A sixth AddScan removes the scan added five calls
            ' earlier.
            If ScanCount > _MAXITEMCOUNT Then
                ScanList.RemoveLast()
            End If
        End Sub

        ''' <summary>
        ''' Offsets are clamped to at least one second, so a scan before the reference can't be
        ''' stored. Every existing entry is first re-encoded from the old reference to the new,
        ''' earlier one, and only then is the reference moved. Swapping the steps would decode
        ''' entries against the wrong date.
        ''' </summary>
        Private Sub AdjustReferenceDateIfNeeded(ByVal scanDateUTC As DateTime)
            If scanDateUTC < ReferenceDateUTC Then
                For Each csi As CompactScanInfo In ScanList
                    csi.UpdateReferenceDate(ReferenceDateUTC, scanDateUTC)
                Next
                ReferenceDateUTC = scanDateUTC
            End If
        End Sub

        ''' <summary>
        ''' scanNumber is 1-based, and 1 is the newest scan. Numbers above ScanCount return Nothing.
        ''' </summary>
        Public Function GetScan(ByVal scanNumber As Integer) As CompactScanInfo
            If scanNumber > ScanCount Then
                Return Nothing
            Else
                Return ScanList(scanNumber - 1)
            End If
        End Function

        ''' <summary>
        ''' Convert a scan into a structure that a HHT-App can use.
        ''' </summary>
        Public Function GetScanInfoRX(ByVal scanNumber As Integer, ByVal areaDict As Dictionary(Of Integer, String)) As TransDef.ScanInfoRX
            Dim compactScan As CompactScanInfo = GetScan(scanNumber)
            If compactScan Is Nothing Then
                ' Returning Nothing from a structure function yields a ScanInfoRX with every field
                ' at its default, not a null.
                Return Nothing
            Else
                Return compactScan.ToScanInfoRX(ReferenceDateUTC, areaDict)
            End If
        End Function

        ''' <summary>
        ''' Call with GetBytes from a serialized Basket-Object.
        ''' </summary>
        Public Sub New(ByVal inBuffer() As Byte)
            'Check for availibility of information.
            If inBuffer Is Nothing OrElse inBuffer.Length < 2 Then
                ' Nothing, fewer than two bytes, a zero count or an unknown version all leave an
                ' empty list and a zero timestamp, which means a reference of 2020-01-01 UTC.
                Return
            End If

            'Pull values from the stream
            Dim tmpStructureVersion As Byte = inBuffer(0)
            Me.StructureVersion = tmpStructureVersion

            'Version check.
            Select Case tmpStructureVersion
                Case 1
                    'Pull values from the tmpScanHistoryStream
                    Dim tmpScanCount As Byte = inBuffer(1)
                    ' Bytes 2 and 3 are padding. With a zero count the timestamp is never read.
                    If tmpScanCount > 0 Then
                        'refTimeStamp starts at position 4 and is int32.
                        _ReferenceDateTimestamp = BitConverter.ToInt32(inBuffer, 4)
                        'Loop to read scans, starting at pos 8 for first scan, increasing by MD5ByteLength per scan.
                        For i As Integer = 1 To CInt(tmpScanCount)
                            ' With count 2, the second record is read only if the buffer holds at
                            ' least 8 + 2 × SCON_MD5BYTE_LENGTH bytes. A shorter buffer keeps the
                            ' first scan and stops.
                            If inBuffer.Length < 8 + SCON_MD5BYTE_LENGTH * i Then
                                'Enough room for reading compact info data?
                                Exit For
                            End If
                            'CompactScanInfo starts at diff-&flags. size of CompactScanInfo = MD5ByteLength.
                            Me.ScanList.AddLast(New CompactScanInfo(inBuffer, 8 + SCON_MD5BYTE_LENGTH * (i - 1)))
                        Next
                    End If
                Case Else
                    'Do nothing, state is default (empty).
            End Select
        End Sub

        ''' <summary>
        ''' Use for transmission. FixedLength may be used for a fill length. nullIfEmpty can be used for transmission purposes to save a bit of traffic. 
        ''' </summary>
        Public Function ToByteArray(Optional ByVal structureVersion As Byte = 1, Optional ByVal fixedLength As Integer = 0, Optional ByVal nullIfEmpty As Boolean = False) As Byte()
            ' Without nullIfEmpty, an empty history still produces the 8-byte header.
            If ScanCount = 0 AndAlso nullIfEmpty = True Then
                Return Nothing
            End If

            Dim tmpStreamData() As Byte
            Using tmpScanHistoryStream As MemoryStream = New MemoryStream
                ' The header is the version byte, the count byte and two zero bytes, then the
                ' Int32 timestamp at offset 4, matching what the byte-array constructor reads.
                tmpScanHistoryStream.WriteByte(structureVersion)
                tmpScanHistoryStream.WriteByte(ScanCount)
                tmpScanHistoryStream.WriteByte(0)
                tmpScanHistoryStream.WriteByte(0)

                'refTimeStamp to stream
                tmpScanHistoryStream.Write(BitConverter.GetBytes(_ReferenceDateTimestamp), 0, 4)
                ' Written newest first. The reader appends in the same order, so a round trip
                ' keeps the ordering.
                For Each csi As CompactScanInfo In ScanList
                    Dim tmpbytes() As Byte = csi.ToArray()
                    tmpScanHistoryStream.Write(tmpbytes, 0, tmpbytes.Length)
                Next
                tmpStreamData = tmpScanHistoryStream.ToArray
            End Using

            ' An 8-byte stream with fixedLength 64 returns 64 bytes with a zeroed tail. Any
            ' nonzero fixedLength below the stream length throws.
            If fixedLength = 0 Then
                'no padding wanted.
                Return tmpStreamData
            ElseIf fixedLength >= tmpStreamData.Length Then
                'pad
                Dim tmpReturnData(fixedLength - 1) As Byte
                Array.Copy(tmpStreamData, 0, tmpReturnData, 0, tmpStreamData.Length)
                Return tmpReturnData
            Else
                'Fixed length smaller than required length.
                Throw New ArgumentException("ScanHistory array is larger than " & fixedLength & "B!")
            End If
        End Function

        Public ReadOnly Property ScanCount() As Byte
            Get
                ' The conversion to Byte throws if the list ever holds more than 255 entries.
                Return CType(ScanList.Count, Byte)
            End Get
        End Property

        ''' <summary>
        ''' Adapts the property to increase usage ease. UTC date is returned to avoid confusion with serverside code.
        ''' </summary>
        Public Property ReferenceDateUTC() As Date
            Get
                ' The result carries DateTimeKind.Utc, taken from the base date.
                Return _RefBaseDate.AddSeconds(_ReferenceDateTimestamp)
            End Get
            Set(ByVal Value As Date)
                ' Subtraction ignores DateTimeKind, so the value must already be UTC. Seconds
                ' round to the nearest whole one, so 60.6 s after the base gives 61. Values past
                ' Int32.MaxValue are clamped, and a value below Int32.MinValue throws in the
                ' conversion and is swallowed. Existing entries are not re-encoded here.
                Try
                    'Convert the date to a timespan between base date and UTC date.
                    Dim tSeconds As Long = CType((Value - _RefBaseDate).TotalSeconds, Long)
                    'Convert the timespan in seconds to an Int32.
                    If tSeconds <= Int32.MaxValue Then
                        _ReferenceDateTimestamp = CType(tSeconds, Int32)
                    Else
                        _ReferenceDateTimestamp = Int32.MaxValue
                    End If
                Catch ex As Exception
                    'Well, the date / time is off. Nothing to do here. Leave it unchanged.
                End Try
            End Set
        End Property

        ''' <summary>
        ''' Exceptions are appended to the text instead of escaping, so the output shows how far it
        ''' got.
        ''' </summary>
        Public Function GetDebugInfo() As String
            Dim sb As New StringBuilder
            Try
                sb.AppendLine("Debugging LastScanInfo")
                sb.AppendLine("RawData: ")
                sb.AppendLine(SerDes.HexDump(Me.ToByteArray, SCON_MD5BYTE_LENGTH))
                sb.AppendLine("RefTimestamp: " & _ReferenceDateTimestamp)
                sb.AppendLine("Ref date: " & ReferenceDateUTC.ToString("o"))
                sb.AppendLine("Scan list count: " & ScanList.Count)

                For i As Integer = 1 To ScanCount
                    sb.AppendLine(" --- Debugging CompactScanInfo " & i & " ---")
                    Me.GetScan(i).GetDebugInfo(sb, ReferenceDateUTC)
                Next
            Catch ex As Exception
                sb.Append("Encountered an exception: " & ex.ToString)
            End Try
            Return sb.ToString
        End Function

    End Class

    ''' <summary>
    ''' One scan in 16 encoded bytes: terminal number, source and target area IDs, and an Int32
    ''' whose LeftShort holds the scan result and whose Rightshort holds the time offset. The
    ''' offset's top two bits pick the unit: none for seconds, &amp;H4000 for tens, &amp;H8000 for
    ''' hundreds, &amp;HC000 for thousands. A value of 0 means no date.
    ''' </summary>
    Public Class CompactScanInfo
        Public TerminalNo As Integer
        Public WantedSourceAreaID As Int32
        Public WantedTargetAreaID As Int32
        ''' <summary>
        ''' The most significant two bytes are used for scan date. Least significant is Dateunit and Overflow flag.
        ''' </summary>
        Private _ScanDateDiffAndScanResult As IntToUInt16AndBack

        ''' <summary>
        ''' For debugging.
        ''' </summary>
        Friend Sub GetDebugInfo(ByVal sb As StringBuilder, ByVal refDateUTC As DateTime)
            ' Repeats the decoding branches of GetScanDateUTC to print each step, so both must
            ' change together.
            Try
                sb.AppendLine("Terminal " & Me.TerminalNo)
                sb.AppendLine("wantedSourceAreaID " & Me.WantedSourceAreaID)
                sb.AppendLine("wantedTargetAreaID " & Me.WantedTargetAreaID)
                sb.AppendLine("full ScanDateDiffAndScanResult " & Me._ScanDateDiffAndScanResult.IntValue)
                sb.AppendLine("left ScanDateDiffAndScanResult " & Me._ScanDateDiffAndScanResult.LeftShort)
                sb.AppendLine("right ScanDateDiffAndScanResult " & Me._ScanDateDiffAndScanResult.Rightshort)

                If Me._ScanDateDiffAndScanResult.Rightshort = 0 Then
                    sb.AppendLine("No Date set, rightshort is 0")
                End If

                If Me._ScanDateDiffAndScanResult.Rightshort = _ScanDateOverflow Then
                    sb.AppendLine("_rightshort catched overflow")
                End If

                'Check whether 2 highest bits == 0b11, vaule per value = 1000s
                If (Me._ScanDateDiffAndScanResult.Rightshort And &HC000) = &HC000 Then
                    sb.AppendLine("ScanDateUnit is thousand seconds")
                    Dim diffvalue As Long = 1000 * CType(CType(Me._ScanDateDiffAndScanResult.Rightshort - &HC000, UInt16), Long)
                    sb.AppendLine("diffvalue is " & diffvalue)
                ElseIf (Me._ScanDateDiffAndScanResult.Rightshort And &H8000) = &H8000 Then
                    sb.AppendLine("ScanDateUnit is hundred seconds")
                    Dim diffvalue As Long = 100 * CType(CType(Me._ScanDateDiffAndScanResult.Rightshort - &H8000, UInt16), Long)
                    sb.AppendLine("diffvalue is " & diffvalue)
                ElseIf (Me._ScanDateDiffAndScanResult.Rightshort And &H4000) = &H4000 Then
                    sb.AppendLine("ScanDateUnit is ten seconds")
                    Dim diffvalue As Long = 10 * CType(CType(Me._ScanDateDiffAndScanResult.Rightshort - &H4000, UInt16), Long)
                    sb.AppendLine("diffvalue is " & diffvalue)
                Else
                    Dim diffvalue As Long = CType(Me._ScanDateDiffAndScanResult.Rightshort, Long)
                    sb.AppendLine("diffvalue is " & diffvalue)
                End If

                sb.AppendLine("GetScanDateUTC results in: " & GetScanDateUTC(refDateUTC))

            Catch ex As Exception
                sb.Append("Encountered an exception: " & ex.ToString)
            End Try
        End Sub

        ''' <summary>
        ''' The result goes into LeftShort and SetScanDateUTC writes only Rightshort, so the halves
        ''' don't disturb each other.
        ''' </summary>
        Public Sub New(ByVal terminalNo As Integer, ByVal wantedSourceAreaID As Integer, ByVal wantedTargetAreaID As Integer, ByVal referenceDateUTC As Date, ByVal scanDateUTC As Date, ByVal scanResult As eScanResult)
            Me.TerminalNo = terminalNo
            Me.WantedSourceAreaID = wantedSourceAreaID
            Me.WantedTargetAreaID = wantedTargetAreaID

            Me._ScanDateDiffAndScanResult.LeftShort = scanResult

            SetScanDateUTC(scanDateUTC, referenceDateUTC)
        End Sub

        ''' <summary>
        ''' Offsets of zero or below become 1, keeping 0 free to mean no date. The cascade stores
        ''' the finest unit whose count fits _ScanDateMaxResolution, else the overflow marker. The
        ''' decoder reads the top two bits as the unit, so a count only round-trips while below
        ''' &amp;H4000.
        ''' </summary>
        Private Sub SetScanDateUTC(ByVal scanDateUTC As DateTime, ByVal referenceDateUTC As DateTime)
            'Calc
            Dim tbasediff As Long = CType((scanDateUTC - referenceDateUTC).TotalSeconds, Long)

            'Check non-0 and smaller than overflow.
            If tbasediff <= 0 Then tbasediff = 1

            ' The divisions use floating-point /, so counts are rounded rather than truncated. For
            ' example, 12345 s stored in tens becomes 1234 (1234.5 rounds to even) and decodes to
            ' 12340 s.
            If tbasediff <= _ScanDateMaxResolution Then
                _ScanDateDiffAndScanResult.Rightshort = CType(tbasediff, UInt16)
            ElseIf CType(tbasediff / 10, Long) <= _ScanDateMaxResolution Then
                _ScanDateDiffAndScanResult.Rightshort = CType(tbasediff / 10, UInt16) + &H4000
            ElseIf CType(tbasediff / 100, Long) <= _ScanDateMaxResolution Then
                _ScanDateDiffAndScanResult.Rightshort = CType(tbasediff / 100, UInt16) + &H8000
            ElseIf CType(tbasediff / 1000, Long) <= _ScanDateMaxResolution Then
                _ScanDateDiffAndScanResult.Rightshort = CType(tbasediff / 1000, UInt16) + &HC000
            Else
                ' Too large for any unit. GetScanDateUTC tests this marker before looking at the
                ' unit bits.
                _ScanDateDiffAndScanResult.Rightshort = _ScanDateOverflow
            End If
        End Sub

        ''' <summary>
        ''' Decodes against the old reference and re-encodes against the new one. The unit may
        ''' change, so an offset held in seconds can move to tens and lose its last digit.
        ''' </summary>
        Friend Sub UpdateReferenceDate(ByVal oldReferenceDateUTC As DateTime, ByVal newReferenceDateUTC As DateTime)
            'Extract old date.
            Dim tOldScanDateUTC As DateTime = GetScanDateUTC(oldReferenceDateUTC)

            'Update object
            SetScanDateUTC(tOldScanDateUTC, newReferenceDateUTC)
        End Sub

        ''' <summary>
        ''' Convert the scan into a structure, that the HHT-app HHT-App can read. WantesSource and WantedTarget Area are added as Name.
        ''' </summary>
        Public Function ToScanInfoRX(ByVal referenceDateUTC As Date, ByVal areaDict As Dictionary(Of Integer, String)) As TransDef.ScanInfoRX
            ' areaDict must not be Nothing. IDs missing from it are shown as Unknown instead of
            ' failing.
            Dim scanInfo As New TransDef.ScanInfoRX
            scanInfo.TerminalNo = Me.TerminalNo
            scanInfo.ScanDateUTC = GetScanDateUTC(referenceDateUTC)
            scanInfo.ScanResult = ScanResult


            If areaDict.ContainsKey(Me.WantedSourceAreaID) Then
                scanInfo.WantedSourceAreaName = SerDes.serStr(areaDict.Item(Me.WantedSourceAreaID), TransDef.SCON_AREA_LENGTH_122)
            Else
                scanInfo.WantedSourceAreaName = SerDes.serStr("Unknown", TransDef.SCON_AREA_LENGTH_122)
            End If


            If areaDict.ContainsKey(Me.WantedTargetAreaID) Then
                scanInfo.WantedTargetAreaName = SerDes.serStr(areaDict.Item(Me.WantedTargetAreaID), TransDef.SCON_AREA_LENGTH_122)
            Else
                scanInfo.WantedTargetAreaName = SerDes.serStr("Unknown", TransDef.SCON_AREA_LENGTH_122)
            End If

            Return scanInfo
        End Function


        ''' <summary>
        ''' Call with GetBytes from a serialized Basket-Object.
        ''' </summary>
        Public Sub New(ByVal buffer() As Byte, ByVal start As Integer)
            'Destructure data.
            Me.TerminalNo = BitConverter.ToInt32(buffer, start)
            ' Reads Int32 values at start, +4, +8 and +12 in machine byte order, so start + 16
            ' must not exceed the buffer length. The layout matches ToArray.
            Me.WantedSourceAreaID = BitConverter.ToInt32(buffer, start + 4)
            Me.WantedTargetAreaID = BitConverter.ToInt32(buffer, start + 8)
            Me._ScanDateDiffAndScanResult = New IntToUInt16AndBack
            Me._ScanDateDiffAndScanResult.IntValue = BitConverter.ToInt32(buffer, start + 12)
        End Sub

        Public Function ToArray() As Byte()
            ' The record is SCON_MD5BYTE_LENGTH bytes, the stride the container uses. Only the
            ' first 16 are written, and any bytes past them stay zero.
            Dim ret(SCON_MD5BYTE_LENGTH - 1) As Byte

            'Encode data.
            Array.Copy(BitConverter.GetBytes(Me.TerminalNo), 0, ret, 0, 4)
            Array.Copy(BitConverter.GetBytes(Me.WantedSourceAreaID), 0, ret, 4, 4)
            Array.Copy(BitConverter.GetBytes(Me.WantedTargetAreaID), 0, ret, 8, 4)

            Array.Copy(BitConverter.GetBytes(Me._ScanDateDiffAndScanResult.IntValue), 0, ret, 12, 4)

            Return ret
        End Function

        ''' <summary>
        ''' Retrieves the original scan date from the serialized data.
        ''' </summary>
        Public Function GetScanDateUTC(ByVal referenceDateUTC As Date) As DateTime
            ' Returns Nothing, meaning DateTime.MinValue, when no date is stored or decoding
            ' throws. The overflow marker yields a fixed placeholder date instead.
            Try
                If Me._ScanDateDiffAndScanResult.Rightshort = 0 Then
                    Return Nothing
                End If

                If Me._ScanDateDiffAndScanResult.Rightshort = _ScanDateOverflow Then
                    'this is for older versions of app
                    Return New DateTime(1999, 1, 1)
                End If

                'Check whether 2 highest bits == 0b11, vaule per value = 1000s
                If (Me._ScanDateDiffAndScanResult.Rightshort And &HC000) = &HC000 Then
                    ' Rightshort &HC003 leaves 3 once the flags are removed, placing the scan 3000
                    ' s after the reference.
                    Dim diffvalue As Long = 1000 * CType(CType(Me._ScanDateDiffAndScanResult.Rightshort - &HC000, UInt16), Long)
                    Return referenceDateUTC.AddSeconds(diffvalue)
                ElseIf (Me._ScanDateDiffAndScanResult.Rightshort And &H8000) = &H8000 Then
                    Dim diffvalue As Long = 100 * CType(CType(Me._ScanDateDiffAndScanResult.Rightshort - &H8000, UInt16), Long)
                    Return referenceDateUTC.AddSeconds(diffvalue)
                ElseIf (Me._ScanDateDiffAndScanResult.Rightshort And &H4000) = &H4000 Then
                    ' &H4005 matches neither higher pattern and leaves 5, which decodes to 50 s
                    ' after the reference.
                    Dim diffvalue As Long = 10 * CType(CType(Me._ScanDateDiffAndScanResult.Rightshort - &H4000, UInt16), Long)
                    Return referenceDateUTC.AddSeconds(diffvalue)
                Else
                    Dim diffvalue As Long = CType(Me._ScanDateDiffAndScanResult.Rightshort, Long)
                    Return referenceDateUTC.AddSeconds(diffvalue)
                End If
            Catch ex As Exception
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' Holds ScanResult in the highest bits (bit 17)
        ''' </summary>
        Public ReadOnly Property ScanResult() As eScanResult
            Get
                ' Read back from LeftShort exactly as the constructor stored it.
                Return CType(_ScanDateDiffAndScanResult.LeftShort, eScanResult)
            End Get
        End Property
    End Class
#End Region

End Class
