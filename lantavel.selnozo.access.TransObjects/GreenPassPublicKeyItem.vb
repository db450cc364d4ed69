' A stored public key for green-pass checks. It holds the issuer, a key ID, an optional
' restriction on the type of proof, the country, RSA material, and ECDSA point coordinates with a
' curve name. ToRX maps it one to one onto the transfer type TransDef.GreenPassPublicKeyRX.
' OVUpdateDate turns zero-tick dates into UTC ones.
Imports lantavel.selnozo.access.TransObjects.HealthCheck

Public Class GreenPassPublicKeyItem
    Inherits DBItem

    ''' <summary>
    ''' Certificate, that has been in the list, goes to "History", so set NotInListSince to a value other than MinDate
    ''' </summary>
    Public Property NotInListSinceUTC As Date

    Public Property Issuer As eGreenPassIssuer

    ''' <summary>
    ''' bytes[4]
    ''' </summary>
    Public Property KeyID As String  ' bytes[4]

    Public Property TypeOfProofRestriction As eGreenPassTypeOfProof

    ''' <summary>
    ''' Key to decrypt the RSA key in the database
    ''' </summary>
    Public Property SymKey As Byte()

    Public Property RSAPublicKey As String ' encrypted by systemkey

    Public Property ECDSA_X As Byte()
    Public Property ECDSA_Y As Byte()

    Public Property ECCurve As String ' encrypted by systemkey

    Public Property Country_ISO2 As String
    ''' <summary>
    ''' Each field is copied across. The DB Id fills both GreenPassPublicKeyID and
    ''' InternalGreenPassID, and Country_ISO2 goes to the RX property County_ISO2.
    ''' </summary>
    Public Function ToRX() As TransDef.GreenPassPublicKeyRX
        Return New TransDef.GreenPassPublicKeyRX With {.ECDSA_X = Me.ECDSA_X, _
                                                       .ECDSA_Y = Me.ECDSA_Y, _
                                                       .GreenPassPublicKeyID = Id, _
                                                       .Issuer = Me.Issuer, _
                                                       .KeyID = Me.KeyID, _
                                                       .NotInListSinceUTC = Me.NotInListSinceUTC, _
                                                       .RestrictedToTypeOfProof = Me.TypeOfProofRestriction, _
                                                       .RSAPublicKey = Me.RSAPublicKey, _
                                                       .SymKey = Me.SymKey, _
                                                       .ECCurve = Me.ECCurve, _
                                                       .County_ISO2 = Me.Country_ISO2, _
                                                       .InternalGreenPassID = Id}
    End Function

#Region "Domain Members"
    Public Overrides Property OVUpdateDate As Date
        Get
            Return UpdateDateUTC
        End Get
        Set(value As Date)
            ' A zero-tick date of any Kind is stored as zero ticks with Kind Utc; any other value
            ' is stored as given.
            If value.Ticks = 0 Then
                UpdateDateUTC = New Date(0, DateTimeKind.Utc)
            Else
                UpdateDateUTC = value
            End If
        End Set
    End Property
#End Region

End Class
