' Fixed-layout request and reply records for fetching green-pass public keys. The request names an
' issuer, a key ID and the last internal ID held. The reply carries key material in fixed buffers
' of 64, 4096, 256, 256 and 52 bytes plus a 4-byte country field, so its marshalled size never
' depends on the key. Strings pass through SerDes into fixed buffers, and dates are kept as OLE
' Automation doubles.
Imports System.Runtime.InteropServices
Imports SELNOZO.Access.TransObjects
Imports lantavel.selnozo.access.TransObjects.HealthCheck

Partial Class TransDef
#Region "BCON_GET_GREENPASS_PUBKEY_ID"
    Public Structure GreenPassPublicKeyTX
        Public LastInternalGreenPassID As Int32
        Public Issuer As eGreenPassIssuer
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                            SizeConst:=256)> _
        Private _KeyID() As Byte   'SerStr
        ''' <summary>
        ''' The getter decodes the stored bytes with SerDes. The setter re-encodes to
        ''' SCON_GREENPASSKEYID_LENGTH and replaces the array rather than writing into it.
        ''' </summary>
        Public Property KeyID() As String
            Get
                Return SerDes.deSerStr(Me._KeyID)
            End Get
            Set(ByVal value As String)
                Me._KeyID = SerDes.serStr(value, SCON_GREENPASSKEYID_LENGTH)
            End Set
        End Property
    End Structure

    Partial Public Structure GreenPassPublicKeyRX
        Public GreenPassPublicKeyID As Int32 ' follow pattern tdef.basketposid
        Private _NotInListSinceUTC_OA As Double
        ''' <summary>
        ''' A zeroed record reads as 1899-12-30, and DateTimeKind does not survive the double.
        ''' </summary>
        Public Property NotInListSinceUTC As DateTime
            Get
                Return DateTime.FromOADate(_NotInListSinceUTC_OA)
            End Get
            Set(value As DateTime)
                _NotInListSinceUTC_OA = value.ToOADate()
            End Set
        End Property

        Public Issuer As eGreenPassIssuer

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                            SizeConst:=256)> _
        Private _KeyID() As Byte   'SerStr
        Public Property KeyID() As String
            Get
                Return SerDes.deSerStr(Me._KeyID)
            End Get
            Set(ByVal value As String)
                Me._KeyID = SerDes.serStr(value, SCON_GREENPASSKEYID_LENGTH)
            End Set
        End Property

        Private _restrictedToTypeOfProof As Int32 'null, 1 (EU-COVID DCC), 2 (WHO ISSUER)
        Private _SymKeyLength As Int32

        ''' <summary>
        ''' SizeConst fixes these buffers whatever the key size. Changing any SizeConst or the field
        ''' order changes the wire layout.
        ''' </summary>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                           SizeConst:=64)> _
        Private _SymKey() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                           SizeConst:=4096)> _
        Private _RSAPublicKey() As Byte

        Private _ECDSA_X_Length As Int32

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                           SizeConst:=256)> _
        Private _ECDSA_X() As Byte

        Private _ECDSA_Y_Length As Int32

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                           SizeConst:=256)> _
        Private _ECDSA_Y() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                           SizeConst:=52)> _
        Private _ECCurve() As Byte

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                            SizeConst:=4)> _
        Private _Country_ISO2() As Byte


        Public InternalGreenPassID As Int32
    End Structure
#End Region
End Class
