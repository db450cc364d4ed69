Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices



Partial Public Class TransDef

  ''' <summary>
  ''' Contains same information as licTypeX but is extended to cover more  licensing details. <br></br>
  ''' Using licTypeX at appropriate places to ensure compatibility with older server  
  ''' </summary>
  Partial Public Structure LoginRX

    ''' <summary>
    ''' VB structures are laid out sequentially in declaration order, and each ByValArray has a
    ''' fixed size. Reordering, inserting or resizing any field in these structures changes the
    ''' byte layout both sides must share.
    ''' </summary>
    ''' <summary>
    ''' The path/complete path and filename of the client update(s) see <see cref="UpdateChecker"/>
    ''' </summary>
    Public Property ClientUpdateURL As String
      Get
        Return SerDes.deSerStr(_ClientUpdateURL)
      End Get
      Set(value As String)
        ' The length passed to serStr is two below SizeConst throughout these structures. Keep
        ' both numbers in step when resizing a field.
        _ClientUpdateURL = SerDes.serStr(value, 510)
      End Set
    End Property


    ''' <summary>
    ''' Base64 coded publickey, which must be used as information for personalization key encryption 
    ''' </summary>
    Public Property PersonalizationBarcodeEncryptionKey As String
      Get
        Return SerDes.deSerStr(_PersonalizationBarcodeEncryptionKey)
      End Get
      Set(value As String)
        _PersonalizationBarcodeEncryptionKey = SerDes.serStr(value, 4094)
      End Set
    End Property



    Public Property PersonalizationBarcodeEncryptionKeyID As String
      Get
        Return SerDes.deSerStr(_PersonalizationBarcodeEncryptionKeyID)
      End Get
      Set(value As String)
        _PersonalizationBarcodeEncryptionKeyID = SerDes.serStr(value, 510)
      End Set
    End Property

    ''' <summary>
    ''' Base64 coded Servers public key to identify the server's origin  
    ''' </summary>
    Public Property ServerIdentifierPublicKey As String
      Get
        Return SerDes.deSerStr(_ServerIdentifierPublicKey)
      End Get
      Set(value As String)
        _ServerIdentifierPublicKey = SerDes.serStr(value, 4094)
      End Set
    End Property

    ''' <summary>
    ''' Packs a "set" marker and a signed minute offset into one Integer, so the structure keeps a
    ''' single 4-byte slot. Byte 0 is the marker, byte 1 is unused and bytes 2-3 hold the offset
    ''' as Int16.
    ''' </summary>
    Public Structure ServerTimeUTCOffset
      Private _IntValue As Integer

      Public ReadOnly Property ServerOffsetSet As Boolean
        Get
          ' Only byte 0 is checked, so the default _IntValue of zero reads as not set, with an
          ' offset of 0.
          Return BitConverter.GetBytes(_IntValue)(0) <> 0
        End Get
      End Property
      Public ReadOnly Property ServerUTCOffset_min As Integer
        Get
          ' Reads bytes 2-3 back as signed, so negative offsets survive. BitConverter is used
          ' for packing and unpacking, so the round trip holds on either byte order.
          Return BitConverter.ToInt16(BitConverter.GetBytes(_IntValue), 2)
        End Get
      End Property

      Public Sub New(offset_min As Short)
        Dim offsetBytes() As Byte
        Dim valueBytes() As Byte
        offsetBytes = BitConverter.GetBytes(offset_min)
        ' Byte 0 = &HFF marks the offset as set. For +60 min on a little-endian machine the
        ' bytes FF 00 3C 00 give _IntValue &H003C00FF = 3932415. For -60 min the bytes are FF 00
        ' C4 FF, a negative Integer.
        valueBytes = New Byte() {&HFF, &H0, offsetBytes(0), offsetBytes(1)}
        _IntValue = BitConverter.ToInt32(valueBytes, 0)
      End Sub
      ''' <summary>
      ''' Takes an already packed value as received. Nothing checks that byte 0 or byte 1 follow
      ''' the layout of the other constructor.
      ''' </summary>
      Public Sub New(intValue As Integer)
        _IntValue = intValue
      End Sub
    End Structure

  End Structure


  ''' <summary>
  ''' Contains todays configuration of a particular terminal
  ''' </summary>
  Partial Public Structure TerminalConfigRX ' 08.04.2021 Version struct MODIFIED (added Personalization config)
    ''' <summary>
    ''' Obsolete! Please use GUI-Languages!
    ''' </summary>
    Public Language As eLanguage
    ''' <summary>
    ''' Booleans are kept as Integer fields, so each one fills a fixed 4-byte slot in the layout.
    ''' </summary>
    Public AutoLogin As Integer 'Boolean
    Public SyncInterval_s As Integer
    Public Syncmode As ClientSession.eSyncMode
    Public AreaSwitchable As Integer 'Boolean
    Public AreaSwitchablePerDoubleclick As Integer 'Boolean
    Public AcousticResponse As Integer 'Boolean
    Public VisibleFeedbackBoost As Integer 'Boolean
    Public DoubleScanTrapTime_s As Integer
    Public DisableAllOtherSymbologies As Integer 'Boolean
    Public ConnectionCheckerTimeout_s As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=102)>
    Public LockTerminalMagic() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=102)>
    Public SwitchAreasMagic() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=202)>
    Public AutoLogonUser() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=202)>
    Public AutoLogonPass() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=258)>
    Public DatabasePath() As Byte

    <Obsolete>
    Public ScanLocallyFirst As Integer 'Boolean
    Public IdleRGB As Integer
    ''' <summary>
    ''' Boolean
    ''' </summary>
    Public HIDModeAsDefault As Integer
    Public DisableHIDSwitch As Integer 'Boolean
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public EventUUID() As Byte
    ''' <summary>
    ''' The number of ms a OK scanResult light will be on 
    ''' </summary>
    Public FlickerDuration_ms As Integer
    Public UseMobilePrinter As Integer 'Boolean
    Public UsedEncryptionVersion As Integer
    Public EntryStatsVisibility As eEntryStatsVisibility ' 07.02.2020  ADDED
    Public ScanMode As eScanMode ' 12.08.2019  ADDED
    Public ScanEngine As eScanEngine
    Public DoubleScanWarningTimeout_s As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=102)>
    Public Name() As Byte


    Public DomainDefault As Integer ' 25.10.2019  ADDED
    Public InfoModeAllowance As eInfoModeAllowance 'obsolete ' 01.04.2020   ADDED

    Public AreasReverted As Integer '21.08.2019 ADDED
    Public WaitForCommit As Integer '21.08.2019 ADDED
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=102)>
    Public TurnstileConfigString() As Byte '21.08.2019 ADDED
    Public ResultFadeout_s As Integer ' 26.09.2019  ADDED

    Public ScanCommitTimeout_s As Integer '06.11.2019 ADDED
    Public SettingPIN As Integer '10.02.2021  ADDED
    Public Flags As eTerminalConfigFlags ' 06.01.2022  ADDED

    ''' <summary>
    ''' Sets the defaults custom barcode to be used for counting<br></br>
    ''' This Barcode can be scanned to open custom counting lists.<br></br>
    ''' Please configure this barcode to get no invalid assingments
    ''' </summary>
    Public Property CountingBarcode As String
      Get
        Return SerDes.deSerStr(_CountingBarcode)
      End Get
      Set(value As String)
        _CountingBarcode = SerDes.serStr(value, 100)
      End Set
    End Property
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=102)>
    Private _CountingBarcode() As Byte


    Public DomainGreenPassSettings As HealthCheck.eGreenPassSettings '05.09.2022 ADDED


    ''' <summary>
    ''' For each domain a green pass server may be configured <br></br>
    ''' Can be set here, or later via barcode
    ''' </summary>
    Public Property DomainGreenPassDetails As HealthCheck.GreenPassDetails
      Get
        Return HealthCheck.GreenPassDetails.FromBuffer(_DomainGreenPassDetails)
      End Get
      Set(value As HealthCheck.GreenPassDetails)
        ' Nothing clears all 64 bytes. ToBlob is given the same 64, so the buffer always matches
        ' SizeConst.
        If value Is Nothing Then
          _DomainGreenPassDetails = New Byte(63) {}
        Else
          _DomainGreenPassDetails = value.ToBlob(64)
        End If
      End Set
    End Property
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Private _DomainGreenPassDetails() As Byte

  End Structure

  ''' <summary>
  ''' Holds the full information of an mediaset
  ''' </summary>
  Partial Public Structure MediaRX '  changes  19.03.2014 
    Public MediaID As Integer
    Public FFU1 As Integer
    ''' <summary>
    ''' OA dates are days since 30 Dec 1899 held as a Double. For example, 1.5 is noon on 31 Dec
    ''' 1899.
    ''' </summary>
    Public UpdateDateUTC_OA As Double
    Public MediaType As eMediaType ' 05.05.2016  MODIFIED
    ''' <summary>
    ''' MediaBuffer always occupies 65540 bytes in the layout, whatever MediaBufferLength holds.
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=65540)>
    Public MediaBuffer() As Byte ' byte limit
    Public MediaBufferLength As Integer
    Public FFU2 As Integer ' else as size limiter

    Public Property UpdateDateUTC As Date
      Get
        Return Date.FromOADate(UpdateDateUTC_OA)
      End Get
      Set(value As Date)
        UpdateDateUTC_OA = value.ToOADate
      End Set
    End Property


  End Structure

  ''' <summary>
  ''' Sends a repeat info to client  '25.09.2019 ADDED
  ''' </summary>
  Partial Public Structure ReLoginRX
    Private _RepeatTransaction As Integer
    Public Property RepeatTransaction As Boolean
      Get
        Return _RepeatTransaction <> 0
      End Get
      Set(value As Boolean)
        ' -1 is the Integer value of VB True. Any non-zero value reads back as True.
        _RepeatTransaction = If(value, -1, 0)
      End Set
    End Property
  End Structure

  ''' <summary>
  ''' This are the individual values that are necessary to answer GUIs needs depending on the scanentry
  ''' </summary>
  Partial Public Structure ScanRX 'Copy modified 23.11.2016 changes
    Public result As eScanResult
    ''' <summary> non-unique identifier of entry </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public scanText() As Byte ' was ffubarcode until 23.11.2016 
    Public scanFlags As eScanFlags 'MODIFIED 23.11.2016 
    Public ServerScanID As Integer
    <Obsolete>
    Private _dtFrom_OA As Double
    <Obsolete>
    Private _dtUntil_OA As Double

    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)>
    Public TSSeatInfo() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)>
    Public TSEntryText() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)>
    Public TSAreaText() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
    Public TSRow() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
    Public TSSeat() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2)>
    Public FFU1() As Byte

    Public OKImageMediaID As Integer
    Public OKSoundMediaID As Integer
    Public OKSpecialRGB As Integer ' 28.03.2018 ADDED

    Public NOKImageMediaID As Integer
    Public NOKSoundMediaID As Integer
    Public NOKSpecialRGB As Integer ' 28.03.2018 ADDED
    Public PL As Integer
    Public ServerTimeout_ms As Integer

    Private _dtFromUTC_OrLocalTimeOfDay As Double '06. 02.2020 MsgDefMOD
    Public Property DTFromUTC_OrLocalTimeOfDay As DateTime
      Get
        Return DateTime.FromOADate(_dtFromUTC_OrLocalTimeOfDay)
      End Get
      Set(value As DateTime)
        ' Values on or before _1999 are stored as _UTCNULL instead of their own OA value.
        _dtFromUTC_OrLocalTimeOfDay = If(value <= _1999, _UTCNULL, value).ToOADate
      End Set
    End Property

    Private _DTUntilUTC_OrLocalTime As Double  '06. 02.2020 MsgDefMOD
    Public Property DTUntilUTC_OrLocalTime As DateTime
      Get
        Return DateTime.FromOADate(_DTUntilUTC_OrLocalTime)
      End Get
      Set(value As DateTime)
        _DTUntilUTC_OrLocalTime = If(value <= _1999, _UTCNULL, value).ToOADate
      End Set
    End Property


    Public NewInTargetArea As Integer
    Public EventID As Integer  ' 26.11.2014  ADDED
    ''' <summary>
    ''' On To server, indicates which ticket at server to scan.<br></br>
    ''' On from server notifies which ticketID was used for the scan-<br></br>
    ''' Every scan process must gurantee sending a allocating ServerTicketID
    ''' </summary>
    Public ServerTicketID As Integer
    Public OwnerPublicKeyLength As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
    Public OwnerPublicKey() As Byte
    Public AdditionalDataLength As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4)>
    Public AdditionalData() As Byte '07.02.2017  ADDED


    Public CustomerData As CustomerData  ' 04.01.2019  ADDED

    Public PersonalizationSettings As ePersonalizationSettings '08.04.2021  ADDED


    Public GreenPassSettings As HealthCheck.eGreenPassSettings '05.09.2022 ADDED 
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)>
    Private _GreenPassDetails() As Byte '05.09.2022 ADDED 


    Public Property dtFrom As DateTime
      Get
        Return DateTime.FromOADate(_dtFrom_OA)
      End Get
      Set(value As Date)
        ' Unlike the DTFromUTC_OrLocalTimeOfDay and DTUntilUTC_OrLocalTime setters, these write
        ' the OA value without the _1999 clamp.
        _dtFrom_OA = value.ToOADate
      End Set
    End Property

    Public Property dtUntil As DateTime
      Get
        Return DateTime.FromOADate(_dtUntil_OA)
      End Get
      Set(value As Date)
        _dtUntil_OA = value.ToOADate
      End Set
    End Property

    Public Property GreenPassDetails As HealthCheck.GreenPassDetails
      Get
        Return HealthCheck.GreenPassDetails.FromBuffer(_GreenPassDetails)
      End Get
      Set(value As HealthCheck.GreenPassDetails)
        ' Nothing clears all 64 bytes, as DomainGreenPassDetails in TerminalConfigRX does.
        If value IsNot Nothing Then
          _GreenPassDetails = value.ToBlob(64)
        Else
          _GreenPassDetails = New Byte(63) {}
        End If
      End Set
    End Property

  End Structure

  ''' <summary>
  ''' Delivers scan result information to be stored at server
  ''' </summary>
  ''' <remarks>Aggregated info from <see cref="ScanRX"/> referenced with <seealso cref="ScanID"/></remarks>
  Partial Public Structure CommitScanTX
    Public ScanID As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2048)>
    Private _PersonalizationBCData() As Byte
    Public PersonalizationResult As ePersonalizationStatus ' 08.04.2021  ADDED
    Public GreenPassResult As HealthCheck.eGreenPassStatus '05.09.2022 ADDED
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=2048)>
    Private _GreenPassData() As Byte

    Public Property PersonalizationBC As String
      Get
        Return SerDes.deSerStr(_PersonalizationBCData)
      End Get
      Set(value As String)
        _PersonalizationBCData = SerDes.serStr(value, 2046)
      End Set
    End Property

    Public Property GreenPassData As String
      Get
        Return SerDes.deSerStr(_GreenPassData)
      End Get
      Set(value As String)
        _GreenPassData = SerDes.serStr(value, 2046)
      End Set
    End Property

  End Structure

  ''' <summary>
  ''' Holder of a Ticketdefinition, that is shared in a single scan-medium <br></br>
  ''' The contents contain data from Table [TSharedMediumData]
  ''' </summary>
  Partial Public Structure SharedMediumElementRX
    Implements IComparable(Of SharedMediumElementRX)
    ''' <summary>
    ''' Correlates with <see cref="AreaEntryRight.ServerTicketID"/>
    ''' </summary>
    ''' <remarks>Is cleared whenever a ticket is fully utilized</remarks>
    Public ServerTicketID As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public Tickettype() As Byte ' was TicketTypeCode until 27.11.2016 
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public ffuBarcode() As Byte ' was FFUBarcode until 23.11.2016 

    Public sourceAreaID As Integer
    Public targetAreaID As Integer

    ''' <summary> Specifies how to go for the <seealso cref="ScanTX"/></summary>
    Public ScanAction As eScanAction
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=102)>
    Public Barcode_142() As Byte
    Public result As eScanResult
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public scanText() As Byte 'Holds the result scantext

    Public scanFlags As eScanFlags
    Public ServerScanID As Integer ' 23.11.2016  ADDED
    Public FFU1 As Integer
    Public FFU2 As Integer
    Public FFU3 As Integer
    Public FFU4 As Integer

    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)>
    Public TSSeatInfo() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)>
    Public TSEntryText() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)>
    Public TSAreaText() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
    Public TSRow() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
    Public TSSeat() As Byte

    Public UserID As Integer
    Public TerminalID As Integer ' 04.12.2016  ADDED
    Public DomainID As Integer
    Public FFU5 As Integer
    Public FFU6 As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public EventUUID() As Byte


    Public OKImageMediaID As Integer
    Public OKSoundMediaID As Integer
    Public OKSpecialRGB As Integer ' 28.03.2018 ADDED

    Public NOKImageMediaID As Integer
    Public NOKSoundMediaID As Integer
    Public NOKSpecialRGB As Integer ' 28.03.2018 ADDED
    Private _dtFromUTC As Double
    Public Property dtFromUTC As DateTime
      Get
        Return DateTime.FromOADate(_dtFromUTC)
      End Get
      Set(value As Date)
        _dtFromUTC = If(value <= _1999, _UTCNULL, value).ToOADate
      End Set
    End Property

    Private _dtUntilUTC As Double
    Public Property dtUntilUTC As DateTime
      Get
        Return DateTime.FromOADate(_dtUntilUTC)
      End Get
      Set(value As Date)
        _dtUntilUTC = If(value <= _1999, _UTCNULL, value).ToOADate
      End Set
    End Property

    Private _LastScanDateUTC As Double
    Public Property LastScanDateUTC As DateTime
      Get
        Return Date.FromOADate(_LastScanDateUTC)
      End Get
      Set(value As Date)
        _LastScanDateUTC = If(value <= _1999, _UTCNULL, value).ToOADate
      End Set
    End Property

    Public PL As Integer
    Public CustomerData As CustomerData  ' 04.01.2019  ADDED
    Private _EncNonce As Integer


    ''' <summary>
    ''' Sorts by result descending, then by Tickettype text ascending, so result 2 comes before
    ''' result 1. String.CompareTo uses the current culture, so entries with equal results can
    ''' order differently under another culture.
    ''' </summary>
    Friend Overloads Function CompareTo(other As SharedMediumElementRX) As Integer Implements IComparable(Of SharedMediumElementRX).CompareTo
      If Me.result > other.result Then Return -1
      If Me.result < other.result Then Return 1
      Return SerDes.deSerStr(Me.Tickettype).CompareTo(SerDes.deSerStr(other.Tickettype))
    End Function

    ''' <summary>
    ''' Converts the entry a ScanRX for further processing / answering.<br></br>
    ''' All required data will be enclosed - other data is obsolete
    ''' </summary>
    Public Function GetScanRX() As TransDef.ScanRX
      ' Byte arrays are assigned, not cloned. The returned ScanRX shares them with this entry,
      ' and a write into one shows in the other. Only CustomerData passes through DeepCopy.
      Dim myRX As New TransDef.ScanRX
      ' The ScanRX setters apply the _1999 clamp again on the way through.
      myRX.DTFromUTC_OrLocalTimeOfDay = dtFromUTC
      myRX.DTUntilUTC_OrLocalTime = dtUntilUTC
      myRX.OKImageMediaID = Me.OKImageMediaID
      myRX.OKSoundMediaID = Me.OKSoundMediaID
      myRX.OKSpecialRGB = Me.OKSpecialRGB
      myRX.NOKImageMediaID = NOKImageMediaID
      myRX.NOKSoundMediaID = NOKSoundMediaID
      myRX.NOKSpecialRGB = Me.NOKSpecialRGB
      myRX.result = result
      myRX.scanFlags = scanFlags
      myRX.ServerScanID = Me.ServerScanID
      myRX.scanText = Me.scanText
      myRX.TSAreaText = Me.TSAreaText
      myRX.TSEntryText = Me.TSEntryText
      myRX.TSRow = Me.TSRow
      myRX.TSSeat = Me.TSSeat
      myRX.TSSeatInfo = Me.TSSeatInfo
      myRX.PL = Me.PL
      myRX.ServerTicketID = ServerTicketID
      myRX.CustomerData = Me.CustomerData.DeepCopy
      Return myRX
    End Function

    ''' <summary>
    ''' Generates a new ScanTX from the internally stored values
    ''' The result just needs a Pincode and is ready to send, if you haven't changed it'S contents 
    ''' </summary>
    Public Function GetScanTX() As TransDef.ScanTX
      ' Takes only the request-side fields. None of the result fields written by
      ' TakeValuesFromRX go into the ScanTX.
      Dim myTX As New TransDef.ScanTX
      myTX.Barcode_142 = Me.Barcode_142
      myTX.EventUUID = Me.EventUUID
      myTX.ffuBarcode = Me.ffuBarcode
      myTX.ScanAction = ScanAction
      myTX.sourceAreaID = Me.sourceAreaID
      myTX.targetAreaID = Me.targetAreaID
      ' _EncNonce is private, and in this file only TakeValuesFromTX sets it.
      myTX.EncNonce = Me._EncNonce
      Return myTX
    End Function

    ''' <summary>
    ''' Mirror of GetScanRX. The byte arrays are again shared by reference, not copied.
    ''' </summary>
    Public Sub TakeValuesFromRX(scanRX As TransDef.ScanRX)
      Me.dtFromUTC = scanRX.DTFromUTC_OrLocalTimeOfDay
      Me.dtUntilUTC = scanRX.DTUntilUTC_OrLocalTime
      Me.OKImageMediaID = scanRX.OKImageMediaID
      Me.OKSoundMediaID = scanRX.OKSoundMediaID
      Me.OKSpecialRGB = scanRX.OKSpecialRGB
      Me.NOKImageMediaID = scanRX.NOKImageMediaID
      Me.NOKSoundMediaID = scanRX.NOKSoundMediaID
      Me.NOKSpecialRGB = scanRX.NOKSpecialRGB

      Me.result = scanRX.result
      Me.scanFlags = scanRX.scanFlags
      Me.ServerScanID = scanRX.ServerScanID
      Me.scanText = scanRX.scanText
      Me.TSAreaText = scanRX.TSAreaText
      Me.TSEntryText = scanRX.TSEntryText
      Me.TSRow = scanRX.TSRow
      Me.TSSeat = scanRX.TSSeat
      Me.TSSeatInfo = scanRX.TSSeatInfo
      Me.PL = scanRX.PL
      Me.ServerTicketID = scanRX.ServerTicketID
      Me.CustomerData = scanRX.CustomerData.DeepCopy
    End Sub

    ''' <summary>
    ''' Just to ensure, that necessary fields are not overwriten by accidence ... might be re-organised in future
    ''' </summary>
    Public Sub TakeValuesFromTX(scanTX As TransDef.ScanTX)
      ' Counterpart of GetScanTX. It copies exactly the fields GetScanTX writes, so the two
      ' methods must change together.
      Me.Barcode_142 = scanTX.Barcode_142
      Me.EventUUID = scanTX.EventUUID
      Me.ffuBarcode = scanTX.ffuBarcode
      Me.ScanAction = scanTX.ScanAction
      Me.sourceAreaID = scanTX.sourceAreaID
      Me.targetAreaID = scanTX.targetAreaID
      Me._EncNonce = scanTX.EncNonce
    End Sub
  End Structure

  ''' <summary>
  ''' Publickey in tx
  ''' </summary>
  Partial Public Structure PublicKeyTX ' added 23.01.2015
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=4096)>
    Private PublicKey_Internal() As Byte
    Public Property PublicKey As String
      Get
        ' A default structure has no array yet, so the getter returns Nothing before deSerStr
        ' sees it. An empty array is handled the same way.
        If PublicKey_Internal Is Nothing OrElse PublicKey_Internal.Length = 0 Then Return Nothing
        Return SerDes.deSerStr(PublicKey_Internal)
      End Get
      Set(value As String)
        PublicKey_Internal = SerDes.serStr(value, 4094)
      End Set
    End Property
  End Structure


  ''' <summary>
  ''' Notifies the client about which elements to recieve via the tickets-objects from server
  ''' </summary>
  Partial Public Structure ClientSyncDLRX

    Public newElementID As Integer
    ''' <summary>
    ''' indicates, that the client should set the elementID to zero - truncate the database and start from scratch. It might also indicate, that the eventList has changed
    ''' </summary>
    Public fullRefresh As Integer
    ''' <summary>
    ''' Indicates, how much of the syncronization in percent is done
    ''' </summary>
    Public FillPercentage As Single
    Public RecordCount As Integer
    Public absoluteRecords As Integer
    ''' <summary>
    ''' The number of records, where the client knows the status - hopefully.
    ''' </summary>
    Public syncronizedRecords As Integer
    Public Used164RXes As Integer '<returns>Will be zero, if client submitted a knowledge on records</returns>
    ''' <summary>
    ''' only used for sending a message. This number can be used to identify lost (maybe duplicate) messages from server
    ''' </summary>
    Public OldElementID As Integer
    ''' <summary>
    ''' Tells the Client how much more data need to be processed. Can be used to show syncRemaining
    ''' </summary>
    Public NotifyAboutEmptyDBOnly_Registered As Integer
    ''' <summary>
    ''' MD5 of Unified eventList
    ''' </summary>
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=28)>
    Public EventListMD5() As Byte
    Public AdditionalDataEnabled As Integer ' correlates to AdditionalData on ScanRX/TX  '07.02.2017  ADDED
    Public EncryptionVersion As Integer '07.02.2017  ADDED
    Public EncryptedKeyLength As Integer '07.02.2017  ADDED
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=256)>
    Private _EncryptedKey() As Byte '07.02.2017  ADDED
    Private _IgnoreEventList As Integer '09.02.2017  ADDED
    Public Property IgnoreEventList As Boolean
      Get
        Return _IgnoreEventList <> 0
      End Get
      Set(value As Boolean)
        ' Stored as -1/0 like ReLoginRX.RepeatTransaction. Any non-zero value reads as True.
        _IgnoreEventList = If(value, -1, 0)
      End Set
    End Property

    ''' <summary>
    ''' Only the first EncryptedKeyLength bytes of the 256-byte buffer count. A length of zero or
    ''' less yields Nothing rather than an empty array.
    ''' </summary>
    Public Property EncryptedKey As Byte()
      Get
        If EncryptedKeyLength > 0 Then
          Dim myKey() As Byte = New Byte(EncryptedKeyLength - 1) {}
          Array.Copy(_EncryptedKey, 0, myKey, 0, EncryptedKeyLength)
          Return myKey
        End If
        Return Nothing
      End Get
      Set(value As Byte())
        ' The key may be at most 256 bytes. A longer key makes Array.Copy throw after
        ' EncryptedKeyLength has already been updated. Nothing throws on value.Length.
        EncryptedKeyLength = value.Length
        ' A fresh zeroed buffer is made on every set, so bytes from a longer previous key do not
        ' remain past the new length. The 255 upper bound gives 256 bytes, matching SizeConst.
        _EncryptedKey = New Byte(255) {}
        Array.Copy(value, _EncryptedKey, value.Length)
      End Set
    End Property

  End Structure

  ''' <summary>
  ''' Holds the sync-Information to be reported for TicketInfo_164
  ''' </summary>
  Partial Public Structure ClientSyncDLTicketRX ' 08.04.2021 Version struct MODIFIED 

    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public ffubarcode() As Byte ' 48 Byte
    Public isCancelled As Integer ' reports, wether the entry is cancelled
    Public curAreaID As Integer ' 8 Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public scantext() As Byte  '   64 Byte

    Public eventID As Integer
    Private _ffu_OA As Double
    Public multipleEntries As Integer

    Public elementID As Integer

    ' new results 16
    Private _allowedFrom_OA As Double
    Private _allowedUntil_OA As Double
    Public TicketID As Integer ' 8 Byte

    ' new results 12   160 Byte ...
    Public SharedMediumFlag As Integer ' read as bool
    Public MultiEventFlag As Integer ' read as bool
    Public AreaChangeID As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public FancardBarcode() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public OrderBarcode() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public PrintAtHomeCode() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)>
    Public RFID() As Byte

    Public MEValidAfterFirstScan_min As Integer
    Public MEScansPerInterval As Integer
    Public MEInterval_min As Integer
    Public MEScansAbsolute As Integer
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=102)>
    Public barcode_142() As Byte

    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)>
    Public TSSeatInfo() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)>
    Public TSEntryText() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)>
    Public TSAreaText() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
    Public TSRow() As Byte
    <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)>
    Public TSSeat() As Byte

    Public TreatAsDiscounted As Integer
    Public OKImageMediaID As Integer
    Public OKSoundMediaID As Integer
    Public OKSpecialRGB As Integer
    Public NOKImageMediaID As Integer
    Public NOKSoundMediaID As Integer
    Public NOKSpecialRGB As Integer

    Public DemandConfirmation As Integer
    Public DemandSamePL As Integer

    Public PriceLevel As Integer

    Private _LastEntry_OA As Double
    Public IsReprint As Integer
    Public IsReseat As Integer ' old behaviour  09.09.2014 


    Public Property ffu As Date
      Get
        Return Date.FromOADate(_ffu_OA)
      End Get
      Set(value As Date)
        _ffu_OA = value.ToOADate
      End Set
    End Property

    Public Property allowedFrom As Date
      Get
        Return Date.FromOADate(_allowedFrom_OA)
      End Get
      Set(value As Date)
        _allowedFrom_OA = value.ToOADate
      End Set
    End Property

    Public Property allowedUntil As Date
      Get
        Return Date.FromOADate(_allowedUntil_OA)

      End Get
      Set(value As Date)
        _allowedUntil_OA = value.ToOADate
      End Set
    End Property

    Public Property LastEntry As Date
      Get
        Return Date.FromOADate(_LastEntry_OA)
      End Get
      Set(value As Date)
        _LastEntry_OA = value.ToOADate
      End Set
    End Property

    ''' <summary>
    ''' Folds the Integer booleans into eTicketFlags bits. Each source field counts as true when
    ''' it is non-zero.
    ''' </summary>
    Public Function To164RX() As ClientSyncDLTicketRX_164
      Dim myRX As New ClientSyncDLTicketRX_164
      If Me.isCancelled <> 0 Then myRX.Flags = myRX.Flags _
        Or eTicketFlags.Cancelled
      myRX.CurAreaID = Me.curAreaID
      myRX.Scantext = Me.scantext
      myRX.EventID = Me.eventID
      ' A single multiple-entries rule sets the flag for both area 1 and area 2.
      If multipleEntries <> 0 Then myRX.Flags = myRX.Flags _
        Or eTicketFlags.RuleAllowsMultipleEntriesToArea1 _
        Or eTicketFlags.RuleAllowsMultipleEntriesToArea2
      myRX.ElementID = Me.elementID
      ' FromOADate returns Kind Unspecified, which ToUniversalTime treats as local time. At
      ' UTC+1, for example, 10:00 becomes 09:00 UTC. The same window is written for both areas.
      myRX.AllowedFromArea1UTC = allowedFrom.ToUniversalTime
      myRX.AllowedUntilArea1UTC = allowedUntil.ToUniversalTime
      myRX.AllowedFromArea2UTC = allowedFrom.ToUniversalTime
      myRX.AllowedUntilArea2UTC = allowedUntil.ToUniversalTime
      myRX.TicketID = TicketID
      If SharedMediumFlag <> 0 Then myRX.Flags = myRX.Flags Or eTicketFlags.SharedMediumFlag
      If MultiEventFlag <> 0 Then myRX.Flags = myRX.Flags Or eTicketFlags.MultiEventFlag
      myRX.AreaChangeID = AreaChangeID
      myRX.FancardBarcode = Me.FancardBarcode
      myRX.OrderBarcode = Me.OrderBarcode
      myRX.PrintAtHomeCode = Me.PrintAtHomeCode
      myRX.RFID = Me.RFID
      ' The ME* limits are mapped to area 2 only. Area 1 receives no scan limits here.
      myRX.ValidAfterFirstScanArea2_min = MEValidAfterFirstScan_min
      myRX.ScanHistoryArea2.MaxScansPerInterval = MEScansPerInterval
      myRX.ScanHistoryArea2.IntervalLength = MEInterval_min
      myRX.MaxTotalScansArea2 = MEScansAbsolute
      myRX.barcode_142 = Me.barcode_142
      myRX.TSSeatInfo = Me.TSSeatInfo
      myRX.TSEntryText = Me.TSEntryText
      myRX.TSAreaText = Me.TSAreaText
      myRX.TSRow = Me.TSRow
      myRX.TSSeat = Me.TSSeat
      If Me.TreatAsDiscounted <> 0 Then myRX.Flags = myRX.Flags Or eTicketFlags.TreatAsDiscounted
      myRX.OKImageMediaID = Me.OKImageMediaID
      myRX.OKSoundMediaID = Me.OKSoundMediaID
      myRX.OKSpecialRGB = Me.OKSpecialRGB

      myRX.NOKImageMediaID = Me.NOKImageMediaID
      myRX.NOKSoundMediaID = Me.NOKSoundMediaID
      myRX.NOKSpecialRGB = Me.NOKSpecialRGB

      If Me.DemandConfirmation <> 0 Then myRX.Flags = myRX.Flags Or eTicketFlags.DemandConfirmation
      If Me.DemandSamePL <> 0 Then myRX.Flags = myRX.Flags Or eTicketFlags.DemandSamePL

      myRX.PriceLevel = Me.PriceLevel
      If Me.IsReprint <> 0 Then myRX.Flags = myRX.Flags Or eTicketFlags.Reprinted
      If Me.IsReseat <> 0 Then myRX.Flags = myRX.Flags Or eTicketFlags.Reseated
      ' ffu and LastEntry are not carried into the 164 record.
      Return myRX
    End Function

  End Structure

End Class
