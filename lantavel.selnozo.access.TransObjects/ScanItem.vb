Imports System.Xml.Serialization

<Serializable()>
Public Class ScanItem
    Inherits DBItem

    Public DomainID As Integer
    Public EventID As Integer
    Public EventTitle As String
    Public TerminalNr As Integer
    Public Barcode As String
    Public WantedSourceAreaID As Integer
    Public WantedTargetAreaID As Integer
    Public ResultSourceAreaID As Integer
    Public ResultTargetAreaID As Integer

    Public scanResultString As String
    Public scanText As String
    Public ScanResult As TransDef.eScanResult
    ''' <summary>
    ''' The ScanDateUTC setter keeps this obsolete local copy in step. Direct writes here only
    ''' show through ScanDateUTC while _ScanDate_UTC has zero ticks.
    ''' </summary>
    <Obsolete>
    Public scanDate As DateTime

    ''' <summary>
    ''' Scan date in UTC
    ''' </summary>
    Private _ScanDate_UTC As DateTime
    Public userName As String
    Public WantedSourceAreaDisplayName As String
    Public WantedTargetAreaDisplayName As String
    Public ResultSourceAreaDisplayName As String
    Public ResultTargetAreaDisplayName As String

    ''' <summary>
    ''' domain time of the item
    ''' </summary>
    Private _OVUpdateDate As DateTime

    ''' <summary>
    ''' Print at home code
    ''' </summary>
    Private _PrintAtHomeCode As String

    ''' <summary>
    ''' Order barcode
    ''' </summary>
    Private _OrderBarcode As String

    ''' <summary>
    ''' Holds Wristband
    ''' </summary>
    Private _RFID As String

    ''' <summary>
    ''' Holds Fancard Barcode BC 2D or 1D
    ''' </summary>
    Private _FancardBarcode As String

    ''' <summary>
    ''' Holds ScanInstance
    ''' </summary>
    Private _ScanInstance As String

    ''' <summary>
    ''' duration of the scan request in ms
    ''' </summary>
    Private _ScanDuration_ms As Integer

    ''' <summary>
    ''' Gibt oder setzt die Scandate in UTC.
    ''' </summary>
    ''' <value>
    ''' Die Scandate in UTC.
    ''' </value>
    Public Property ScanDateUTC() As DateTime
        Get
            ' This falls back to the legacy local scanDate only while the UTC field is unset
            ' and scanDate holds a value. ToUniversalTime treats that value as local time.
            If Me._ScanDate_UTC.Ticks = 0 AndAlso Me.scanDate.Ticks > 0 Then
                Return scanDate.ToUniversalTime()
            Else
                ' The same ticks are always returned as Kind Utc, whatever Kind was assigned.
                ' A Local 10:00 passed to the setter comes back as 10:00 UTC, so values must
                ' be assigned in UTC.
                Return New DateTime(_ScanDate_UTC.Ticks, DateTimeKind.Utc)
            End If

        End Get
        Set(value As DateTime)
            ' Zero ticks clears both fields. Any other value goes to the UTC field as passed,
            ' and its local equivalent goes to scanDate.
            Me._ScanDate_UTC = If(value.Ticks = (0), New DateTime(0, DateTimeKind.Utc), value)
            Me.scanDate = If(value.Ticks = (0), New DateTime(), value.ToLocalTime())
        End Set
    End Property

    ''' <summary>
    ''' Updatedate of the Transobject
    ''' </summary>
    ''' <value>
    ''' Updatedate of the Transobject
    ''' </value>
    Public Overrides Property OVUpdateDate() As DateTime
        Get
            Return _OVUpdateDate
        End Get
        Set(value As DateTime)
            _OVUpdateDate = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the print at home code.
    ''' </summary>
    ''' <value>
    ''' The print at home code.
    ''' </value>
    Public Property PrintAtHomeCode() As String
        Get
            Return _PrintAtHomeCode
        End Get
        Set(value As String)
            _PrintAtHomeCode = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Order Barcode.
    ''' </summary>
    ''' <value>
    ''' The OrderBarcode .
    ''' </value>
    Public Property OrderBarcode() As String
        Get
            Return _OrderBarcode
        End Get
        Set(value As String)
            _OrderBarcode = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the Wristband.
    ''' </summary>
    ''' <value>
    ''' The RFID .
    ''' </value>
    Public Property RFID() As String
        Get
            Return _RFID
        End Get
        Set(value As String)
            _RFID = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Fancard BC or QR.
    ''' </summary>
    ''' <value>
    ''' The FancardBarcode.
    ''' </value>
    Public Property FancardBarcode() As String
        Get
            Return _FancardBarcode
        End Get
        Set(value As String)
            _FancardBarcode = value
        End Set
    End Property

    ''' <summary>
    ''' Gets ScanInstance.
    ''' </summary>
    ''' <value>
    ''' The ScanInstance.
    ''' </value>
    Public Property ScanInstance() As String
        Get
            Return _ScanInstance
        End Get
        Set(value As String)
            _ScanInstance = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the Duration of the Scan.
    ''' </summary>
    ''' <value>The duration im ms</value>
    Public Property ScanDuration_ms() As Integer
        Get
            Return _ScanDuration_ms
        End Get
        Set(value As Integer)
            _ScanDuration_ms = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the scan user name. Alias for userName. May go away eventually
    ''' </summary>
    ''' <value>
    ''' The ScanUserName.
    ''' </value>
    ReadOnly Property ScanUserName() As String
        Get
            ' This is a read-only view of the public userName field. Writes must go to
            ' userName.
            Return userName
        End Get
    End Property

    ''' <summary>
    ''' Gets the PrimaryScanResult. Alias for ScanResult. Only for compatibility
    ''' </summary>
    ''' <value>
    ''' The PrimaryScanResult.
    ''' </value>
    ReadOnly Property PrimaryScanResult() As String
        Get
            ' This is derived from ScanResult, not from scanResultString, and the two are not
            ' synchronized here. A value without a named enum member gives its number as text.
            Return ScanResult.ToString()
        End Get
    End Property

    ''' <summary>
    ''' Gets the TerminalNo. Alias for TerminalNr. Only for compatibility
    ''' </summary>
    ''' <value>
    ''' The TerminalNo.
    ''' </value>
    ReadOnly Property TerminalNo() As Integer
        Get
            Return TerminalNr
        End Get
    End Property


    ''' <summary>
    ''' Gets the WantedSourceArea. Alias for WantedSourceAreaDisplayName. Only for compatibility
    ''' </summary>
    ''' <value>
    ''' The WantedSourceArea.
    ''' </value>
    ReadOnly Property WantedSourceArea() As String
        Get
            Return WantedSourceAreaDisplayName
        End Get
    End Property

    ''' <summary>
    ''' Gets the WantedTargetArea. Alias for WantedTargetAreaDisplayName. Only for compatibility
    ''' </summary>
    ''' <value>
    ''' The WantedTargetArea.
    ''' </value>
    ReadOnly Property WantedTargetArea() As String
        Get
            Return WantedTargetAreaDisplayName
        End Get
    End Property

    ''' <summary>
    ''' Gets the ResultSourceArea. Alias for ResultSourceAreaDisplayName. Only for compatibility
    ''' </summary>
    ''' <value>
    ''' The ResultSourceArea.
    ''' </value>
    ReadOnly Property ResultSourceArea() As String
        Get
            Return ResultSourceAreaDisplayName
        End Get
    End Property

    ''' <summary>
    ''' Gets the ResultTargetArea. Alias for ResultTargetAreaDisplayName. Only for compatibility
    ''' </summary>
    ''' <value>
    ''' The ResultTargetArea.
    ''' </value>
    ReadOnly Property ResultTargetArea() As String
        Get
            Return ResultTargetAreaDisplayName
        End Get
    End Property


    ''' <summary>
    ''' Gets the BarcodeValue. Alias for Barcode. Only for compatibility
    ''' </summary>
    ''' <value>
    ''' The Barcode.
    ''' </value>
    ReadOnly Property BC() As String
        Get
            ' This is a read-only view of the public Barcode field. Writes must go to Barcode.
            Return Barcode
        End Get
    End Property
End Class
