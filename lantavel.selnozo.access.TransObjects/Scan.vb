''' <summary>
''' local symbologydefinition
''' </summary>
Public Class SymbologyInfo
    ''' <summary>
    ''' Typecode for symbology type
    ''' </summary>
    Public Enum eSymbology
        ''' <summary>
        ''' The Integer constructor casts raw numbers straight to these members, so each number must
        ''' stay as it is. A number outside 0 to 54 is still accepted and becomes an unnamed
        ''' eSymbology value.
        ''' </summary>
        none = 0
        I2of5 = 1
        Code128 = 2
        Datamatrix = 3
        Code39 = 4
        Ean_All = 5
        D2of5 = 6
        Aztec = 7
        Qrcode = 8
        Pdf417 = 9
        Code93 = 10
        Auspostal = 11
        Bookland = 12
        Canpostal = 13
        Chinese2of5 = 14
        Codabar = 15
        Code11 = 16
        Code32 = 17
        CompositeAb = 18
        CompositeC = 19
        Coupon = 20
        DatabarCoupon = 21
        Dutchpostal = 22
        Ean128 = 23
        Ean13 = 24
        Ean8 = 25
        Gs1Databar = 26
        Gs1DatabarExp = 27
        Gs1DatabarLim = 28
        Gs1Datamatrix = 29
        Gs1Qrcode = 30
        Hanxin = 31
        Iata2of5 = 32
        Isbt128 = 33
        Jappostal = 34
        Korean3of5 = 35
        Mailmark = 36
        Matrix2of5 = 37
        Maxicode = 38
        Micropdf = 39
        Microqr = 40
        Msi = 41
        Ocr = 42
        Signature = 43
        Tlc39 = 44
        Trioptic39 = 45
        Ukpostal = 46
        Undefined = 47
        Upca = 48
        Upce0 = 49
        Upce1 = 50
        Us4state = 51
        Us4stateFics = 52
        Usplanet = 53
        Uspostnet = 54
    End Enum

    ''' <summary>
    ''' Leaves the field defaults: symbology none, both lengths 0, disabled.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(symbology As eSymbology, minLength As Integer, maxLength As Integer, enabled As Boolean)
        Me.Symbology = symbology
        Me.MinLength = minLength
        Me.MaxLength = maxLength
        Me.Enabled = enabled
    End Sub

    ''' <summary>
    ''' Chains to the typed constructor; CType does no range check on the number.
    ''' </summary>
    Public Sub New(from_Transdef_eSymbology_Value As Integer, minLength As Integer, maxLength As Integer, enabled As Boolean)
        Me.New(CType(from_Transdef_eSymbology_Value, eSymbology), minLength, maxLength, enabled)
    End Sub

    Public Symbology As eSymbology = eSymbology.none

    ''' <summary>
    ''' Both lengths default to 0, and nothing in this class checks that MinLength &lt;= MaxLength.
    ''' </summary>
    Public MinLength As Integer = 0
    Public MaxLength As Integer = 0
    Public Enabled As Boolean = False
End Class

''' <summary>
''' Additional data that can be used to decrypt a barcode
''' </summary>
Public Interface IAccessAdditionalFlags
    ''' <summary>
    ''' if the AC-Library has to specifig flags/data to decrypt a scanned barcode this function must return True
    ''' </summary>
    Function ExtractDecryptionFlags(barcode As String) As Boolean
End Interface
