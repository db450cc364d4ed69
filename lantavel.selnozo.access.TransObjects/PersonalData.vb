''' <summary>
''' Values come from the barcode JSON keys n, sn, s, z, c, co, m, p, sigp and bc. A key that is
''' absent yields "" rather than Nothing.
''' </summary>
Public Class PersonalData
    ''' <summary>
    ''' Firstname
    ''' </summary>
    Public Property FirstName As String
    ''' <summary>
    ''' Lastname
    ''' </summary>
    Public Property LastName As String
    ''' <summary>
    ''' Streetname of visitor
    ''' </summary>
    Public Property Street As String

    ''' <summary>
    ''' Visitor country
    ''' </summary>
    Public Property CountryCode As String

    ''' <summary>
    ''' Zip from visitor city
    ''' </summary>
    Public Property ZIP As String

    ''' <summary>
    ''' City of visitor
    ''' </summary>
    Public Property City As String

    Private _Email As String
    ''' <summary>
    ''' Visitors emailadress
    ''' </summary>
    Public Property EMail As String
        Get
            Return _Email
        End Get
        Set(value As String)
            _Email = value
        End Set
    End Property

    Private _Phone As String
    ''' <summary>
    ''' Visitors phonenumber
    ''' </summary>
    Public Property Phone As String
        Get
            Return _Phone
        End Get
        Set(value As String)
            _Phone = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the Base64 signature over Phone with the JSON escapes already undone by
    ''' ParsePersonalizationBarcode.
    ''' </summary>
    Private _PhoneSignature As String
    ''' <summary>
    ''' Signature over Phonenumber made by the scanner
    ''' </summary>
    Public Property PhoneSignature As String
        Get
            Return _PhoneSignature
        End Get
        Set(value As String)
            _PhoneSignature = value
        End Set
    End Property

    ''' <summary>
    ''' Original String from Check
    ''' </summary>
    Public Property OriginalString As String

    ''' <summary>
    ''' Original Barcode under which the visitor redeemed the number
    ''' </summary>
    Public Property TicketBarcode As String
End Class
