' Fixed-layout ticket lookup reply. It holds the event title, area and seat texts as fixed byte
' buffers, the predicted scan result, five embedded ScanInfoRX records, customer data and an
' unknown-barcode flag. Everything is marshalled inline in declaration order, so each nested
' structure adds its full fixed size and reordering fields changes the layout.
Imports System.Runtime.InteropServices
Imports SELNOZO.Access.TransObjects
Imports System.IO.Compression
Imports System.Security.Cryptography
Partial Class TransDef
    Public Structure TicketInfoTicketRX
        Public TicketID As Integer
        ''' <summary>
        ''' Holds the event title or section if section is set. serstr(1,100b)...serstr(1,102b)
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=204)> _
        Public EventTitle() As Byte
        Private _EventDateUTC_OA As Double
        ''' <summary>
        ''' Stored as an OLE Automation double. Zeroed data reads as 1899-12-30, and the Kind is not
        ''' kept.
        ''' </summary>
        Public Property EventDateUTC As DateTime
            Get
                Return DateTime.FromOADate(_EventDateUTC_OA)
            End Get
            Set(value As DateTime)
                _EventDateUTC_OA = value.ToOADate()
            End Set
        End Property
        Public Flags As eTicketFlags
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=42)> _
        Public CurAreaName() As Byte
        Public PriceLevel As Integer

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=52)> _
        Public Scantext() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)> _
        Public TSSeatInfo() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)> _
        Public TSEntryText() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=22)> _
        Public TSAreaText() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> _
        Public TSRow() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=6)> _
        Public TSSeat() As Byte

        Public ScanWouldResultIn As eScanResult
        ''' <summary>
        ''' Five fixed inline slots, the same count LastScanInfo keeps at most.
        ''' </summary>
        Public ScanInfo1 As ScanInfoRX
        Public ScanInfo2 As ScanInfoRX
        Public ScanInfo3 As ScanInfoRX
        Public ScanInfo4 As ScanInfoRX
        Public ScanInfo5 As ScanInfoRX

        ''' <summary>
        ''' Struct from Customer-Data, used in /TickItem/rx
        ''' </summary>
        ''' <remarks>SCON_LASTNAME_STRING_LENGTH 202B, Gender 2B, SCON_FISTNAME_STRING_LENGTH 202B. Total of 406B.</remarks>
        Public CustomerData As CustomerData

        Private _IsUnknownBarcode As Int32
        ''' <summary>
        ''' Any nonzero stored value reads True. Writing True stores -1 and False stores 0, as CInt
        ''' does in Visual Basic.
        ''' </summary>
        Public Property IsUnknownBarcode As Boolean
            Get
                Return CBool(_IsUnknownBarcode)
            End Get
            Set(value As Boolean)
                _IsUnknownBarcode = CInt(value)
            End Set
        End Property
    End Structure
End Class
