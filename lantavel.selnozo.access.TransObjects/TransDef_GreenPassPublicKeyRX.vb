' Wraps the GreenPassPublicKeyRX storage in properties. Byte arrays go into fixed-capacity buffers
' paired with a used-length count, and strings pass through SerDes.serStr and SerDes.deSerStr with
' a size argument for each field. Setters always rebuild the buffer, and getters hand back only
' the used bytes.
Partial Public Class TransDef
    Partial Public Structure GreenPassPublicKeyRX

        Public Property RestrictedToTypeOfProof As HealthCheck.eGreenPassTypeOfProof
            Get
                Return _restrictedToTypeOfProof
            End Get
            Set(value As HealthCheck.eGreenPassTypeOfProof)
                _restrictedToTypeOfProof = value
            End Set
        End Property

        ''' <summary>
        ''' The setter replaces _SymKey with a fresh 64-byte buffer and resets the length before
        ''' checking the input, so a key over 64 bytes throws and also leaves the property empty.
        ''' Nothing or an empty array reads back as Nothing. A 32-byte key reads back as a new
        ''' 32-byte copy, so changing that copy leaves the stored key unchanged, while bytes 32 to
        ''' 63 of the buffer stay zero.
        ''' </summary>
        Public Property SymKey As Byte()
            Get
                If _SymKeyLength = 0 Then Return Nothing
                Dim ret(_SymKeyLength - 1) As Byte
                Array.Copy(_SymKey, 0, ret, 0, _SymKeyLength)
                Return ret
            End Get
            Set(value As Byte())
                ReDim _SymKey(63)
                _SymKeyLength = 0
                If value IsNot Nothing AndAlso value.Length <> 0 Then
                    If value.Length > 64 Then Throw New ApplicationException("Can't handle green pass sym keys > " & 64 & "B")
                    _SymKeyLength = value.Length
                    Array.Copy(value, 0, _SymKey, 0, _SymKeyLength)
                End If
            End Set
        End Property

        ''' <summary>
        ''' The stored field holds whatever SerDes.serStr returns for the value with size argument
        ''' 4094, and reading goes back through SerDes.deSerStr.
        ''' </summary>
        Public Property RSAPublicKey As String
            Get
                Return SerDes.deSerStr(_RSAPublicKey)
            End Get
            Set(value As String)
                _RSAPublicKey = SerDes.serStr(value, 4094)
            End Set
        End Property

        ''' <summary>
        ''' Same scheme as SymKey with a 256-byte buffer, since ReDim 255 gives indexes 0 to 255.
        ''' ECDSA_Y below follows it exactly.
        ''' </summary>
        Public Property ECDSA_X As Byte()
            Get
                If _ECDSA_X_Length = 0 Then Return Nothing
                Dim ret(_ECDSA_X_Length - 1) As Byte
                Array.Copy(_ECDSA_X, 0, ret, 0, _ECDSA_X_Length)
                Return ret
            End Get
            Set(value As Byte())
                ReDim _ECDSA_X(255)
                _ECDSA_X_Length = 0
                If value IsNot Nothing AndAlso value.Length <> 0 Then
                    If value.Length > 256 Then Throw New ApplicationException("Can't handle green pass ECDSA keys > " & 256 & "B")
                    _ECDSA_X_Length = value.Length
                    Array.Copy(value, 0, _ECDSA_X, 0, _ECDSA_X_Length)
                End If
            End Set
        End Property

        Public Property ECDSA_Y As Byte()
            Get
                If _ECDSA_Y_Length = 0 Then Return Nothing
                Dim ret(_ECDSA_Y_Length - 1) As Byte
                Array.Copy(_ECDSA_Y, 0, ret, 0, _ECDSA_Y_Length)
                Return ret
            End Get
            Set(value As Byte())
                ReDim _ECDSA_Y(255)
                _ECDSA_Y_Length = 0
                If value IsNot Nothing AndAlso value.Length <> 0 Then
                    If value.Length > 256 Then Throw New ApplicationException("Can't handle green pass ECDSA keys > " & 256 & "B")
                    _ECDSA_Y_Length = value.Length
                    Array.Copy(value, 0, _ECDSA_Y, 0, _ECDSA_Y_Length)
                End If
            End Set
        End Property

        Public Property ECCurve As String
            Get
                Return SerDes.deSerStr(_ECCurve)
            End Get
            Set(value As String)
                _ECCurve = SerDes.serStr(value, 50)
            End Set
        End Property

        Public Property County_ISO2 As String
            Get
                Return SerDes.deSerStr(_Country_ISO2)
            End Get
            Set(value As String)
                _Country_ISO2 = SerDes.serStr(value, 2)
            End Set
        End Property

    End Structure
End Class
