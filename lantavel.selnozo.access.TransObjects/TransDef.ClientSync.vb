Imports System.Runtime.InteropServices


Partial Public Class TransDef

    ''' <summary>
    ''' Fields are marshalled sequentially, and the byte layout is fixed by their order and every
    ''' SizeConst. Adding, removing or reordering fields, including the FFU placeholders and the
    ''' private backing fields, shifts every later offset. Every array field must hold exactly its
    ''' SizeConst bytes before marshalling.
    ''' </summary>
    Public Structure ClientSyncDLTicketRX_164

        Public ElementID As Integer '//int                // server element id not to be confused with FE Element ID
        Public TicketID As Integer '//int                 // Server internal access ticket ID not to be confused with Selnozo Ticket ID
        Public AreaChangeID As Integer ' shall be incremented when Area close happens on server
        Public EventID As Integer '//int                  // internal server event ID
        Public Flags As eTicketFlags  '//int                    // bitcoded ticket flags
        Public CurAreaID As Integer '//int               // current/last known area location ID for ticket
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=102)> Public barcode_142 As Byte()  ' I-block representation
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> Public Scantext As Byte() '//char[LEN_BARC] ,           // ticket identifier (currently I-Block)
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public FFU9 As Byte()
        Public PriceLevel As Integer '//int          // price level of ticket

        ''' <summary>
        ''' Dates are carried as OLE Automation doubles, so each one takes 8 bytes in the layout. A
        ''' stored 0 reads back as 30 Dec 1899.
        ''' </summary>
        Private _LastEntryToArea2_OA As Double
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)> Public TSSeatInfo As Byte() '//char[22],
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)> Public TSEntryText As Byte() '      // entry text of e-ticket
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)> Public TSAreaText As Byte() '        // area text
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Public TSRow As Byte() '       // text description of seat
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> Public TSSeat As Byte() '       // text description
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)> Public FFU10 As Byte() '           // previously for running scantext, not needed anymore
        Public OKImageMediaID As Integer '//int     // ID of image to be displayed for postive ticket validation
        Public OKSoundMediaID As Integer '//int                // sound to play on positive validation
        Public OKSpecialRGB As Integer '//int                  // special color for fulscreen
        Public NOKImageMediaID As Integer '' Image to display for ticket rejection
        Public NOKSoundMediaID As Integer '// sound to be played after ticket rejection
        Public NOKSpecialRGB As Integer 'special color for ticket rejection
        Public FFU1 As Integer '//int                       // date of sale, yymmdd
        Public FFU2 As Integer '//int                    // date of last update
        Public FFU3 As Integer '//int              // lock on
        Public FFU4 As Integer '//int             // lock off
        ''' <summary>
        ''' The following fields are used for Card Access to Customer Records maintained in TS. If Animation = 1
        ''' Must be set in ticketstore
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> Public FancardBarcode As Byte() '				// max len = 52
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> Public OrderBarcode As Byte() '	// max len = 52
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> Public PrintAtHomeCode As Byte() '	// max len = 52
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> Public RFID As Byte()

        'multi entries only following
        Public ValidAfterFirstScanArea2_min As Integer '//int
        Public FFU5 As Integer '//int
        Public FFU6 As Integer '//int
        Public MaxTotalScansArea2 As Integer '//int
        Public FFU7 As Integer '//int
        Public FFU8 As Integer '//int
        ' implementing partial entries
        Public EntriesInArea1 As Integer  '//'' Typically, when using ME pass, anytime scanning ME in area2/3, also Area1 got scanned
        Public EntriesInArea2 As Integer '' Normally it represents the scanned Areas (areas allowing ME scans), when AreaChangeId is used, it solely represents only the number of Area2 entries
        ''' <summary>
        ''' Holds a packed hour/minute pair for each end of the window, see SmallTimeInterval.
        ''' </summary>
        Public ValidInTimeOfDayIntervalArea2 As SmallTimeInterval
        Public FFU11 As Integer
        ' // these three times below are time, not date and time
        Private _TicketUpdateDateUTC_OA As Double '//DateTime  this serves as the reference for all scan history intervals
        Private _AllowedFromArea2UTC As Double  '//DateTime          // ticket is valid for area entry from
        Private _AllowedUntilArea2UTC As Double '//DateTime           // ticket is valid for area entry until
        Private _FirstEntryArea2UTC As Double '//DateTime             // most recent 1st entrxy (MostRecent, has nothign to do with CurrentlyInAreaID)
        Private _LastEntryArea2UTC As Double '//DateTime              // last entry to given area
        Public ScanHistoryArea2 As ScansPerInterval

        Public ValidAfterFirstScanArea1_min As Integer '//int
        Public MaxTotalScansArea1 As Integer '//int
        Public ValidInTimeOfDayIntervalArea1 As SmallTimeInterval
        Public FFU12 As Integer
        ' // these three times below are time,not date and time
        Private _AllowedFromArea1UTC_OA As Double '//DateTime          // ticket is valid for area entry from
        Private _AllowedUntilArea1UTC_OA As Double '//DateTime           // ticket is valid for area entry until
        Private _FirstEntryArea1UTC_OA As Double '//DateTime             // most recent 1st entry (MostRecent, has nothign to do with CurrentlyInAreaID)
        Private _LastEntryArea1UTC_OA As Double '//DateTime              // most recent 1st entry (MostRecent, has nothign to do with CurrentlyInAreaID)
        Public ScanHistoryArea1 As ScansPerInterval


        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=88)> Private LastScanInfoBytesInternal As Byte()
        Public CustomerData As CustomerData '//char[200]           // Data for ticket personalization


        Public Structure TwoFactorCustomerData
            ' Legacy notes for 1.19.0: this construct is legacy and isn't used anymore because also CustomerData Contains unencrypted data that has back compatibility modifications and is not fixed length anymore.
            ' //All related items are made obsolete by minor version increase in 1.19.0
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Private Header As Byte()
            Public KeyIdentifier As Integer
            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=92)> Public EncData As Byte()

            Public Sub New(keyIdentifier As Integer, encArray As Byte(), firstNameLength As Integer)
                ' EncData is fixed at 92 bytes, so longer input is refused. firstNameLength must
                ' fit the single header byte. A negative value makes CByte throw.
                If encArray.Length > 92 Then Throw New ArgumentException("Can't transmit arrays>256B")
                If firstNameLength > 255 Then Throw New ArgumentException("Can't transmit firstnamelengths>256B")
                ' Header layout is: byte 0 set to 1, byte 1 the encrypted length, byte 2 the
                ' first-name length, and byte 3 left zero.
                ReDim Header(3)
                Header(0) = 1
                ' Header(1) is the only record of how many EncData bytes are meaningful. The rest
                ' of EncData is zero padding.
                Header(1) = CByte(encArray.Length)
                Header(2) = CByte(firstNameLength)
                Me.KeyIdentifier = keyIdentifier
                ReDim EncData(91)
                Array.Copy(encArray, 0, Me.EncData, 0, encArray.Length)
            End Sub

            Public ReadOnly Property FirstnameLength As Integer
                Get
                    Return CInt(Header(2))
                End Get
            End Property
            Public ReadOnly Property EncArray As Byte()
                Get
                    ' The array length comes from Header(1), so a header length of 40 returns the
                    ' first 40 bytes of EncData.
                    Dim res = New Byte(Header(1) - 1) {}
                    Array.Copy(EncData, 0, res, 0, res.Length)
                    Return res
                End Get
            End Property

            ''' <summary>
            ''' Payload layout is 4 header bytes, then a 4-byte KeyIdentifier in BitConverter order,
            ''' then Header(1) encrypted bytes. Nothing or an empty payload leaves a zeroed header,
            ''' so ContainsData is False.
            ''' </summary>
            Public Sub New(payloadBytes As Byte())
                ReDim Header(3)
                ReDim EncData(91)
                If payloadBytes Is Nothing OrElse payloadBytes.Length = 0 Then Exit Sub
                Array.Copy(payloadBytes, 0, Me.Header, 0, 4)
                Me.KeyIdentifier = BitConverter.ToInt32(payloadBytes, 4)
                ' The payload must hold at least 8 + Header(1) bytes. With a header length of 40
                ' that means 48 bytes.
                Array.Copy(payloadBytes, 8, Me.EncData, 0, Me.Header(1))
            End Sub
            Public ReadOnly Property PayloadBytes As Byte()
                Get
                    If ContainsData = False Then Return Nothing
                    ' The size mirrors the payload constructor: a header length of 40 gives a
                    ' 48-byte result.
                    Dim res = New Byte(0 To 8 + Me.Header(1) - 1) {}
                    Array.Copy(Me.Header, 0, res, 0, 4)
                    Array.Copy(BitConverter.GetBytes(Me.KeyIdentifier), 0, res, 4, 4)
                    Array.Copy(Me.EncArray, 0, res, 8, Me.EncArray.Length)
                    Return res
                End Get
            End Property
            Public ReadOnly Property ContainsData As Boolean
                Get
                    ' A default-initialised structure has no header and reports no data.
                    If Me.Header Is Nothing Then Return False
                    Return Me.Header(1) > 0
                End Get
            End Property
        End Structure

        Public TwoFactorEncCustomerData As TwoFactorCustomerData '	// Data for ticket personalization, two factor encrypted.

        Private _TicketIsPersonalized As Integer
        Public PersonalizationStatus As ePersonalizationStatus '//char 1byte
        Public PersonalizationSettings As ePersonalizationSettings '        char bitfield
        Public GreenPassStatus As HealthCheck.eGreenPassStatus '''// see definitions in HealthCheck class
        Public GreenPassSettings As HealthCheck.eGreenPassSettings '''// see definitions in HealthCheck class
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _GreenPassDetails() As Byte '''// see definitions in HealthCheck class


        ''' <summary>
        ''' Unlike the Area2 UTC setters, this setter and the Area1 setters store any value as
        ''' given, without mapping early dates to _UTCNULL.
        ''' </summary>
        Public Property LastEntryToArea2() As DateTime
            Get
                Return DateTime.FromOADate(_LastEntryToArea2_OA)
            End Get
            Set(value As DateTime)
                _LastEntryToArea2_OA = value.ToOADate
            End Set
        End Property

        Public Property AllowedFromArea1UTC() As DateTime
            Get
                Return DateTime.FromOADate(_AllowedFromArea1UTC_OA)
            End Get
            Set(value As DateTime)
                _AllowedFromArea1UTC_OA = value.ToOADate
            End Set
        End Property

        Public Property AllowedUntilArea1UTC() As DateTime
            Get
                Return DateTime.FromOADate(_AllowedUntilArea1UTC_OA)
            End Get
            Set(value As DateTime)
                _AllowedUntilArea1UTC_OA = value.ToOADate
            End Set
        End Property

        Public Property FirstEntryArea1UTC() As DateTime
            Get
                Return DateTime.FromOADate(_FirstEntryArea1UTC_OA)
            End Get
            Set(value As DateTime)
                _FirstEntryArea1UTC_OA = value.ToOADate
            End Set
        End Property

        Public Property LastEntryArea1UTC() As DateTime
            Get
                Return DateTime.FromOADate(_LastEntryArea1UTC_OA)
            End Get
            Set(value As DateTime)
                _LastEntryArea1UTC_OA = value.ToOADate
            End Set
        End Property

        Public Property TicketIsPersonalized As Boolean
            Get
                Return _TicketIsPersonalized <> 0
            End Get
            Set(value As Boolean)
                ' CInt(True) is -1 in Visual Basic, so a personalized ticket stores -1. The getter
                ' tests for non-zero only.
                _TicketIsPersonalized = CInt(value)
            End Set
        End Property
        Public Property GreenPassDetails() As HealthCheck.GreenPassDetails
            Get
                Return HealthCheck.GreenPassDetails.FromBuffer(Me._GreenPassDetails)
            End Get
            Set(value As HealthCheck.GreenPassDetails)
                ' Nothing leaves the previous 64-byte buffer unchanged rather than clearing it.
                If value Is Nothing Then Exit Property
                Me._GreenPassDetails = value.ToBlob(64)
            End Set
        End Property

        Public Property TicketUpdateDateUTC() As DateTime
            Get
                Return DateTime.FromOADate(_TicketUpdateDateUTC_OA)
            End Get
            Set(value As DateTime)
                _TicketUpdateDateUTC_OA = value.ToOADate
            End Set
        End Property


        ''' <summary>
        ''' Returns the most recent LastScanInfo if present. Will be replaced by ScanHistoryArea2Data.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks>
        ''' LastScanInfoBytesInternal
        ''' </remarks>
        Public Property LastScanInfoBytes() As Byte()
            Get
                ' The slot counts as empty when its first four bytes read as Int32 zero. In that
                ' case Nothing is returned, even if later bytes are non-zero.
                If LastScanInfoBytesInternal Is Nothing OrElse LastScanInfoBytesInternal.Length < 4 _
                    OrElse BitConverter.ToInt32(LastScanInfoBytesInternal, 0) = 0 Then Return Nothing
                Return LastScanInfoBytesInternal
            End Get
            Set(value As Byte())
                ' Nothing, empty or longer-than-88 input clears the slot to 88 zero bytes. Shorter
                ' input is zero-padded to 88 bytes. Input of exactly 88 bytes is kept as the same
                ' array instance.
                If value Is Nothing OrElse value.Length = 0 OrElse value.Length > 88 Then
                    ReDim LastScanInfoBytesInternal(87)
                ElseIf value.Length > 0 AndAlso value.Length < 88 Then
                    ReDim LastScanInfoBytesInternal(87)
                    Array.Copy(value, 0, LastScanInfoBytesInternal, 0, value.Length)
                Else
                    LastScanInfoBytesInternal = value
                End If
            End Set
        End Property
        Public Property LastScanInfo() As LastScanInfo
            Get
                If LastScanInfoBytes Is Nothing OrElse LastScanInfoBytes.Length = 0 Then Return Nothing
                Return New LastScanInfo(LastScanInfoBytes)
            End Get
            Set(value As TransDef.LastScanInfo)
                Me.LastScanInfoBytes = value.ToByteArray(1, 88, False)
            End Set
        End Property

        Public Property FirstEntryArea2UTC() As DateTime
            Get
                Return DateTime.FromOADate(_FirstEntryArea2UTC)
            End Get
            Set(value As DateTime)
                ' Any value on or before _1999 is stored as _UTCNULL, so "not set" has a single
                ' representation in the layout.
                _FirstEntryArea2UTC = (If(value <= _1999, TransDef._UTCNULL, value)).ToOADate
            End Set
        End Property

        Public Property AllowedUntilArea2UTC() As DateTime
            Get
                Return DateTime.FromOADate(_AllowedUntilArea2UTC)
            End Get
            Set(value As DateTime)
                _AllowedUntilArea2UTC = (If(value <= _1999, TransDef._UTCNULL, value)).ToOADate
            End Set
        End Property

        Public Property AllowedFromArea2UTC() As DateTime
            Get
                Return DateTime.FromOADate(_AllowedFromArea2UTC)
            End Get
            Set(value As DateTime)
                _AllowedFromArea2UTC = (If(value <= _1999, TransDef._UTCNULL, value)).ToOADate
            End Set
        End Property

        Public Property LastEntryArea2UTC() As DateTime
            Get
                Return DateTime.FromOADate(_LastEntryArea2UTC)
            End Get
            Set(value As DateTime)
                _LastEntryArea2UTC = (If(value <= _1999, TransDef._UTCNULL, value)).ToOADate
            End Set
        End Property


        Public Structure ScansPerInterval


            <MarshalAs(UnmanagedType.ByValArray, SizeConst:=100)> Public RawData As Byte()
            Public ScanIntervalUnit As eScanIntervalUnit  ' //ScanIntervalUnit: 's','m','h','d','orig'
            Public IntervalLength As Integer '//int
            Public MaxScansPerInterval As Integer

            Public Sub New(intervalLenght As Integer, maxScansPerInterval As Integer, scanHistory() As Byte, unit As eScanIntervalUnit)
                Me.RawData = scanHistory
                Me.ScanIntervalUnit = unit
                Me.IntervalLength = intervalLenght
                Me.MaxScansPerInterval = maxScansPerInterval
            End Sub

            Public Sub New(intervalLenght As Integer, maxScansPerInterval As Integer, scanHistory() As Byte, hms As String)
                Me.RawData = scanHistory
                Me.ScanIntervalUnit = ScanIntervalUnitStringToUnit(hms)
                Me.IntervalLength = intervalLenght
                Me.MaxScansPerInterval = maxScansPerInterval
            End Sub
            Public Sub New(intervalLenght As Integer, maxScansPerInterval As Integer, scanHistory() As Byte, hms As Integer)
                Me.RawData = scanHistory
                Me.ScanIntervalUnit = CType(hms, eScanIntervalUnit)
                Me.IntervalLength = intervalLenght
                Me.MaxScansPerInterval = maxScansPerInterval
            End Sub
            ''' <summary>
            ''' returns true if  at least same extension a currently active intervals
            ''' </summary>
            ''' <param name="lastKnownEntryDateUTC"></param>
            ''' <returns></returns>
            ''' <remarks></remarks>
            Public Function ScanWouldExceedMaxScansPerInterval(lastKnownEntryDateUTC As DateTime) As Boolean
                ' A MaxScansPerInterval of 0 or less means no per-interval limit. With a limit of
                ' 3 and 3 scans already counted, 3 + 1 > 3 gives True.
                If Me.MaxScansPerInterval < 1 Then Return False
                Return GetCurrentIntervalScanCountPerNow(lastKnownEntryDateUTC) + 1 > Me.MaxScansPerInterval
            End Function

            Public Function GetCurrentIntervalScanCountPerNow(lastKnownEntryDateUTC As DateTime) As Integer
                ' A last entry before _1999 means there is no previous entry, so no scans count.
                If lastKnownEntryDateUTC < _1999 Then Return 0
                Dim intervalDiff = IntervalDiffToNow(lastKnownEntryDateUTC)
                ' Returns 0 when the last entry lies further back than the interval window. It
                ' also returns 0 for a negative difference, which covers a future date and the -1
                ' that IntervalDiffToNow gives for an unhandled unit.
                If intervalDiff > Me.IntervalLength _
                        OrElse intervalDiff < 0 Then
                    Return 0
                End If

                Dim scans = CInt(intervalDiff)
                Dim count As Integer
                ' RawData(0) is the last entry's interval, so the window up to now holds RawData(0)
                ' through RawData(IntervalLength - intervalDiff), as GetRawdataAfterScan shifts them.
                ' With IntervalLength 10 and a last entry 4 units ago, the count is RawData(0)
                ' through RawData(6). IntervalLength must stay at or below 99, because RawData
                ' holds 100 buckets.
                For t = 0 To Me.IntervalLength - scans
                    count += Me.RawData(t)
                Next
                Return count

            End Function

            Private Function IntervalDiffToNow(toTest As DateTime) As Long
                Select Case Me.ScanIntervalUnit
                    Case Is = eScanIntervalUnit.d
                        ' CLng rounds the fractional difference to the nearest whole unit, with
                        ' ties going to even. 1.5 hours gives 2 and 2.5 hours also gives 2. A scan
                        ' can therefore fall into a neighbouring bucket.
                        Return CLng((DateTime.UtcNow - toTest).TotalDays)
                    Case Is = eScanIntervalUnit.h
                        Return CLng((DateTime.UtcNow - toTest).TotalHours)
                    Case Is = eScanIntervalUnit.m
                        Return CLng((DateTime.UtcNow - toTest).TotalMinutes)
                    Case Is = eScanIntervalUnit.s
                        Return CLng((DateTime.UtcNow - toTest).TotalSeconds)
                    ' Every unit other than d, h, m or s gives -1, so such a history never counts
                    ' scans.
                    Case Else
                        Return -1
                End Select
            End Function

            Public Function GetRawdataAfterScan(lastKnownEntryDateUTC As DateTime) As Byte()
                Dim resRaw(99) As Byte
                ' The new scan always lands in the current bucket. When intervalDiff is 0 the old
                ' count is added to it, so 2 earlier scans give resRaw(0) = 3.
                resRaw(0) = 1
                Dim intervalDiff = Me.IntervalDiffToNow(lastKnownEntryDateUTC)
                ' If more than 99 intervals have passed, or the difference is negative (unit N or
                ' a last entry in the future), the old history is dropped and only the new scan
                ' remains.
                If intervalDiff > 99 OrElse intervalDiff < 0 Then Return resRaw
                ' Index 0 of the result is the current interval, and the old history moves back by
                ' the number of elapsed intervals. With a last entry 3 units ago, old RawData(0) =
                ' 2 ends up in resRaw(3) = 2. Buckets shifted past index 99 are dropped.
                For t = 0 To 99 - CInt(intervalDiff)
                    resRaw(CInt(intervalDiff) + t) += Me.RawData(t)
                Next
                Return resRaw

            End Function
            Public Overrides Function Equals(obj As Object) As Boolean

                ' RawData is compared byte by byte, so two copies with equal content are equal
                ' even when they are different arrays.
                If TypeOf obj IsNot ScansPerInterval Then Return False
                Dim other As ScansPerInterval = CType(obj, ScansPerInterval)
                If Me.ScanIntervalUnit <> other.ScanIntervalUnit Then Return False
                If Me.IntervalLength <> other.IntervalLength Then Return False
                If Me.MaxScansPerInterval <> other.MaxScansPerInterval Then Return False
                If Me.RawData.Length <> other.RawData.Length Then Return False
                For t = 0 To Me.RawData.Length - 1
                    If Me.RawData(t) <> other.RawData(t) Then Return False
                Next
                Return True

            End Function

        End Structure

        Public Structure SmallTimeInterval
            Private _IntValue As Integer
            Public Sub New(intValue As Integer)
                Me._IntValue = intValue
            End Sub
            Public Property IntValue() As Integer
                Get
                    Return Me._IntValue
                End Get
                Set(value As Integer)
                    Me._IntValue = value
                End Set
            End Property
            ''' <summary>
            ''' Packs the window into four bytes in BitConverter order: from-hour, from-minute,
            ''' until-hour, until-minute. The window 08:30 to 17:45 is stored as bytes {8, 30, 17,
            ''' 45}. Seconds and dates are discarded.
            ''' </summary>
            Public Sub New(from As DateTime, until As DateTime)
                Me._IntValue = BitConverter.ToInt32(New Byte() _
                    {CByte(from.Hour), CByte(from.Minute), CByte(until.Hour), CByte(until.Minute)}, 0)
            End Sub
            Public ReadOnly Property TimeFrom As DateTime
                Get
                    ' The window is anchored on today's local date, not on a UTC date. When the
                    ' window crosses midnight, TimeUntil comes out earlier than TimeFrom, and
                    ' callers have to handle that.
                    Dim tmp = DateTime.Now.Date
                    tmp = tmp.AddHours(BitConverter.GetBytes(_IntValue)(0))
                    tmp = tmp.AddMinutes(BitConverter.GetBytes(_IntValue)(1))
                    Return tmp
                End Get
            End Property
            Public ReadOnly Property TimeUntil As DateTime
                Get
                    Dim tmp = DateTime.Now.Date
                    tmp = tmp.AddHours(BitConverter.GetBytes(_IntValue)(2))
                    tmp = tmp.AddMinutes(BitConverter.GetBytes(_IntValue)(3))
                    Return tmp
                End Get
            End Property
        End Structure

        Public Function To132RX() As ClientSyncDLTicketRX
            Dim res As New ClientSyncDLTicketRX
            ' Each flag bit becomes -1, the Visual Basic integer value of True. A cleared bit
            ' leaves the default 0.
            If (Me.Flags And eTicketFlags.Cancelled) = eTicketFlags.Cancelled Then res.isCancelled = -1
            res.curAreaID = Me.CurAreaID
            res.scantext = Me.Scantext
            res.eventID = Me.EventID
            If (Me.Flags And eTicketFlags.RuleAllowsMultipleEntriesToArea2) = eTicketFlags.RuleAllowsMultipleEntriesToArea2 Then res.multipleEntries = -1
            res.elementID = Me.ElementID
            ' The stored values come back from FromOADate with an unspecified kind, and
            ' ToLocalTime treats them as UTC.
            res.allowedFrom = Me.AllowedFromArea2UTC.ToLocalTime
            res.allowedUntil = Me.AllowedUntilArea2UTC.ToLocalTime
            res.TicketID = Me.TicketID
            If (Me.Flags And eTicketFlags.SharedMediumFlag) = eTicketFlags.SharedMediumFlag Then res.SharedMediumFlag = -1
            If (Me.Flags And eTicketFlags.MultiEventFlag) = eTicketFlags.MultiEventFlag Then res.MultiEventFlag = -1
            res.AreaChangeID = Me.AreaChangeID
            res.FancardBarcode = Me.FancardBarcode
            res.OrderBarcode = Me.OrderBarcode
            res.PrintAtHomeCode = Me.PrintAtHomeCode
            res.RFID = Me.RFID
            ' Only the Area2 multi-entry limits are carried over. The Area1 limits have no
            ' counterpart here.
            res.MEValidAfterFirstScan_min = Me.ValidAfterFirstScanArea2_min
            res.MEScansPerInterval = Me.ScanHistoryArea2.MaxScansPerInterval
            res.MEInterval_min = Me.ScanHistoryArea2.IntervalLength
            res.MEScansAbsolute = Me.MaxTotalScansArea2

            res.barcode_142 = Me.barcode_142
            res.TSSeatInfo = Me.TSSeatInfo
            res.TSEntryText = Me.TSEntryText
            res.TSAreaText = Me.TSAreaText
            res.TSRow = Me.TSRow
            res.TSSeat = Me.TSSeat
            If (Me.Flags And eTicketFlags.TreatAsDiscounted) = eTicketFlags.TreatAsDiscounted Then res.TreatAsDiscounted = -1
            res.OKImageMediaID = Me.OKImageMediaID
            res.OKSoundMediaID = Me.OKSoundMediaID
            res.OKSpecialRGB = Me.OKSpecialRGB
            res.NOKImageMediaID = Me.NOKImageMediaID
            res.NOKSoundMediaID = Me.NOKSoundMediaID
            res.NOKSpecialRGB = Me.NOKSpecialRGB
            If (Me.Flags And eTicketFlags.DemandConfirmation) = eTicketFlags.DemandConfirmation Then res.DemandConfirmation = -1
            If (Me.Flags And eTicketFlags.DemandSamePL) = eTicketFlags.DemandSamePL Then res.DemandSamePL = -1
            res.PriceLevel = Me.PriceLevel

            res.LastEntry = Me.LastEntryArea2UTC.ToLocalTime
            If (Me.Flags And eTicketFlags.Reprinted) = eTicketFlags.Reprinted Then res.IsReprint = -1
            If (Me.Flags And eTicketFlags.Reseated) = eTicketFlags.Reseated Then res.IsReseat = -1
            Return res
        End Function

    End Structure

    Public Structure ClientSyncDLEventRX
        Public ServerEventID As Integer '//int         // Internal Server ID of given event (Ignored at client side)
        Public ActiveFlag As Integer '//int '//char          // determines wether ticket is active or not
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> Public EventUUID As Byte() '//char[52]     // Selnozo internal Event ID
        Public IsUpgradeEvent As Integer '' its a multi event Pass
        Public UpgradeServerEventID As Integer
        Public DomainID As Integer

        Private _ActiveFromUTC_OA As Double
        Private _ActiveUntilUTC_OA As Double

        Public Property ActiveFromUTC() As DateTime
            Get
                Return DateTime.FromOADate(_ActiveFromUTC_OA)
            End Get
            Set(value As DateTime)
                Me._ActiveFromUTC_OA = value.ToOADate
            End Set
        End Property

        Public Property ActiveUntilUTC() As DateTime
            Get
                Return DateTime.FromOADate(_ActiveUntilUTC_OA)
            End Get
            Set(value As DateTime)
                Me._ActiveUntilUTC_OA = value.ToOADate
            End Set
        End Property

        Public ReadOnly Property ActiveByFlagOrSchedule As Boolean
            Get
                ' The schedule takes precedence only when both bounds lie after _2001. Otherwise
                ' ActiveFlag decides. Both bounds are inclusive and compared against the current
                ' UTC time.
                If Me.ActiveFromUTC > _2001 AndAlso Me.ActiveUntilUTC > _2001 Then
                    Return Me.ActiveFromUTC <= DateTime.UtcNow AndAlso Me.ActiveUntilUTC >= DateTime.UtcNow
                Else
                    Return Me.ActiveFlag <> 0
                End If
            End Get
        End Property

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=204)> Public EventTitle As Byte() '//char[MAXBUFLEN_59]

        ''' <summary>
        ''' We use now the SubChannel as Authentification source hence we reduce the
        ''' Key identifier to 16bit
        ''' </summary>
        Public TwoFactorKeyIdentifier As Integer ' //as the 3 byte front COULD be 0-padded and because this member is of type INT32 166   3 FE Server Version (string of 3-chars, 3rd padded by 0)
        Private _EventDateUTC_OA As Double '//DateTime                       // nullDate if the date is only valid for period
        Public MinSyncElementID As Integer '//int            // used for sync prio of minimig client
        Public LocalEventID As Integer '//int '//char      // Internal Ticketstore event identifier             

        Public OwnerPublicKeyLength As Integer '//int
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=512)> Private _OwnerPublicKey As Byte() '//char[512/FFU2]

        Public AdditionalDataBlobListID As Integer  '//int

        Public AdditionalDataLength As Integer  '//int
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)> Public AdditionalData As Byte() '//char[4]



        Public Property EventDateUTC() As DateTime
            Get
                Return DateTime.FromOADate(_EventDateUTC_OA)
            End Get
            Set(value As DateTime)
                Me._EventDateUTC_OA = value.ToOADate
            End Set
        End Property

        Public Property OwnerPublicKey() As Byte()
            Get
                ' A length of 0 or less returns Nothing. Only the first OwnerPublicKeyLength bytes
                ' of the fixed buffer are returned.
                If Me.OwnerPublicKeyLength > 0 Then
                    Dim tmp = New Byte(Me.OwnerPublicKeyLength - 1) {}
                    Array.Copy(Me._OwnerPublicKey, 0, tmp, 0, Me.OwnerPublicKeyLength)
                    Return tmp
                Else
                    Return Nothing
                End If
            End Get

            Set(value As Byte())
                ' value must not be Nothing and must fit within BCON_PUBKEY_LENGTH bytes,
                ' otherwise Array.Copy throws. The buffer is always reallocated at full length, so
                ' the marshalled size stays constant.
                Me.OwnerPublicKeyLength = value.Length
                ReDim Me._OwnerPublicKey(BCON_PUBKEY_LENGTH - 1)
                Array.Copy(value, Me._OwnerPublicKey, value.Length)
            End Set
        End Property

        ''' <summary>
        ''' Visual Basic structures cannot declare a parameterless constructor, so the dummy
        ''' argument is the way to get the fixed-size arrays allocated.
        ''' </summary>
        Public Sub New(dummy As Integer)
            ReDim _OwnerPublicKey(BCON_PUBKEY_LENGTH - 1)
            ReDim AdditionalData(3)
        End Sub

        ''' <summary>
        ''' TwoFactorKeyIdentifier, AdditionalDataBlobListID and the AdditionalData bytes do not
        ''' take part in equality. Only AdditionalDataLength is compared.
        ''' </summary>
        Public Shared Operator =(item1 As ClientSyncDLEventRX, item2 As ClientSyncDLEventRX) As Boolean
            If item1.ServerEventID <> item2.ServerEventID Then Return False
            If item1.ActiveFlag <> item2.ActiveFlag Then Return False
            If deSerStr(item1.EventUUID) <> deSerStr(item2.EventUUID) Then Return False
            If item1.IsUpgradeEvent <> item2.IsUpgradeEvent Then Return False
            If item1.UpgradeServerEventID <> item2.UpgradeServerEventID Then Return False
            If item1.DomainID <> item2.DomainID Then Return False
            If item1.ActiveFromUTC <> item2.ActiveFromUTC Then Return False
            If item1.ActiveUntilUTC <> item2.ActiveUntilUTC Then Return False
            If deSerStr(item1.EventTitle) <> deSerStr(item2.EventTitle) Then Return False
            If item1.EventDateUTC <> item2.EventDateUTC Then Return False
            If item1.MinSyncElementID <> item2.MinSyncElementID Then Return False
            If item1.LocalEventID <> item2.LocalEventID Then Return False
            If item1.OwnerPublicKeyLength <> item2.OwnerPublicKeyLength Then Return False
            If item1.AdditionalDataLength <> item2.AdditionalDataLength Then Return False
            ' Both keys being absent counts as equal. Otherwise the keys must be present on both
            ' sides with identical bytes.
            If item1.OwnerPublicKey Is Nothing AndAlso item2.OwnerPublicKey Is Nothing Then Return True
            If item1.OwnerPublicKey IsNot Nothing AndAlso item2.OwnerPublicKey IsNot Nothing AndAlso
                item1.OwnerPublicKey.SequenceEqual(item2.OwnerPublicKey) Then Return True
            Return False
        End Operator

        Public Shared Operator <>(item1 As ClientSyncDLEventRX, item2 As ClientSyncDLEventRX) As Boolean
            Return Not item1 = item2
        End Operator

    End Structure


    Public Structure ClientSyncULTX

        Public FFU1 As Integer ' FE Element ID removed in 1.19
        Public FFU2 As Integer '//int         // added for 160 FE Server Version
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> Public EventUUID As Byte() '//as string 52;         // used to determine availabilty of event and competenceEventID at FE Level 
        Private _CurClientDateUTC As Double '//DateTime          // fully qualified date of system date at time 
        Public ContainsMultipleTerminals As Integer

        Public Property CurClientDateUTC() As DateTime '//DateTime          // fully qualified date of system date at time 
            Get
                Return DateTime.FromOADate(_CurClientDateUTC)
            End Get
            Set(value As DateTime)
                ' Any value on or before _1999 is stored as _UTCNULL, as with the ticket dates.
                _CurClientDateUTC = (If(value <= _1999, TransDef._UTCNULL, value)).ToOADate
            End Set
        End Property

    End Structure

    ''' <summary>
    ''' Note: because of complicate growth of magnitude every member has the depreciated name FFUx
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure ClientSyncULScanTX

        Public localScanID As Integer '//int  // local Scan-ID assigned by Client
        Public ServerTicketID As Integer '//int    // internal server ID of ticket sent to client at sync-time
        Public FFU1 As Integer ' FE Element ID removed in 1.19
        Public FFU2 As Integer '//int
        Public eventID As Integer '//int            //not used yet
        Public lastKnownPositionAreaID As Integer '//int      //added for 1.1 ticket store client, needed to determine area used for exit- scans
        Public AreaChangeID As Integer '//int//char
        Public TerminalNo As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=44)> Public FFU As Byte() '//char[44]// ensure memory tightness to avoid
        Public sourceAreaID As Integer
        Public targetAreaID As Integer
        Public FFU3 As Integer ' Barcode length removed in 1.19


        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=102)> Public Barcode_142 As Byte()
        Public result As eScanResult '//char helps to distinguish sucessful scans from rejected area close etc etcetc
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> Public scanText As Byte() '//char [as string 52]   // added due to new regexp barcodes
        Private _ScanDateUTC As Double '//DateTime             // actual scan date at location --> Time difference !!!---

        '''''''''''''''''''''''''''''''''''''' NEW PAYLOAD INFORMATION '''''''''''''''''''''''''''''''''''''
#Region " Scan info - to be moved to payload in API140 "
        ' - ensure 0-padding, if adding strings
        ' - ensure memory tightness to avoid
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> Public ScanInstance As Byte() '//char[52]             // 1.0 client is able to track the communication-type used for up-transmission of the scan, submitted by the device. Can be: "ONLINE" (scan results relayed online); "OFFLINE" (scan results backloaded via WLAN); "RETRANSFER" (scan data retransferred by another device via bluetooth)

        Public ScanDuration_ms As Integer '//int '' transaction-time [ms] spent locally on the scanning device, until an answer was given to user. meaning: a strong OK/Positive or NOK/Negative response by the device is entirely ready
        '''''''''''''''''''''''''''''''''''''' Persnlzn info '''''''''''''''''''''''''''''''''''''
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2048)> Private _PerzonalizationBC As Byte()

        Public PersonalizationResult As ePersonalizationStatus '//char
        Public GreenPassResult As HealthCheck.eGreenPassStatus

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2048)> Private _GreenPassData As Byte()

        Public Property ScanDateUTC() As DateTime '//DateTime             // actual scan date at location --> Time difference !!!---
            Get
                Return DateTime.FromOADate(_ScanDateUTC)
            End Get
            Set(value As DateTime)
                ' Any value on or before _1999 is stored as _UTCNULL, so an unset clock does not
                ' produce an early scan date.
                _ScanDateUTC = (If(value <= _1999, TransDef._UTCNULL, value)).ToOADate
            End Set
        End Property
        Public Property PersonalizationBC As String
            Get
                Return deSerStr(_PerzonalizationBC)
            End Get
            Set(value As String)
                _PerzonalizationBC = serStr(value, 2046)
            End Set
        End Property

        Public Property GreenPassData As String
            Get
                Return deSerStr(_GreenPassData)
            End Get
            Set(value As String)
                _GreenPassData = serStr(value, 2046)
            End Set
        End Property
#End Region

    End Structure

    <Serializable()> _
    Public Structure GeoLocation
        Public Latitude As Single
        Public Longitude As Single
        Private _TimeStampUTC As Double
        Public Property TimeStampUTC() As DateTime
            Get
                Return DateTime.FromOADate(_TimeStampUTC)
            End Get
            Set(value As DateTime)
                _TimeStampUTC = (If(value <= _1999, TransDef._UTCNULL, value)).ToOADate
            End Set
        End Property

        Public Overrides Function ToString() As String
            ' Single-to-string conversion follows the current culture, so the decimal separator
            ' can be a comma. Parsers of this text must use the same culture.
            Return Latitude & " " & Longitude
        End Function

    End Structure

    <Serializable()> Partial Public Structure BatteryStats
        Private _BatteryStatus As Integer

        ''' <summary>
        ''' returns the integer equivalent of the bytes 
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property BatteryPercentage As Byte
            Get
                ' Only the lowest-order byte of the status integer is used. A status of &H155
                ' gives &H55, which is 85. The upper bytes are ignored.
                Return BitConverter.GetBytes(Me._BatteryStatus)(0)
            End Get
        End Property

    End Structure


End Class
