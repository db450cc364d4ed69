Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Hashing, random bytes and AES/RSA helpers. Hashes are SHA-1, because signatures over them are
''' checked with the SHA-1 OID. Symmetric encryption is AES-CBC with PKCS7 padding.
''' </summary>
Public Class Crypt2018
    Private Const _IVLENGTH As Integer = 16

    ''' <summary>
    ''' Base64 of the SHA-1 hash of the UTF-8 bytes of the text.
    ''' </summary>
    Public Shared Function Hash(text As String) As String
        Return Convert.ToBase64String(Hash(Encoding.UTF8.GetBytes(If(text, ""))))
    End Function

    ''' <summary>
    ''' The 20-byte SHA-1 hash of the data.
    ''' </summary>
    Public Shared Function Hash(data As Byte()) As Byte()
        Using sha As SHA1 = SHA1.Create()
            Return sha.ComputeHash(data)
        End Using
    End Function

    Public Shared Function GetRandomBytes(count As Integer) As Byte()
        Return RandomNumberGenerator.GetBytes(count)
    End Function

    ''' <summary>
    ''' A fresh random IV is written in front of the cipher text, so DecryptPlain needs only the
    ''' key.
    ''' </summary>
    Public Shared Function EncryptPlain(data As Byte(), key As Byte()) As Byte()
        Dim iv As Byte() = GetRandomBytes(_IVLENGTH)
        Dim enc As Byte() = EncryptPlain(data, key, iv)
        Dim ret(-1 + _IVLENGTH + enc.Length) As Byte
        Array.Copy(iv, 0, ret, 0, _IVLENGTH)
        Array.Copy(enc, 0, ret, _IVLENGTH, enc.Length)
        Return ret
    End Function

    ''' <summary>
    ''' Reads the IV from the first 16 bytes, as written by EncryptPlain(data, key).
    ''' </summary>
    Public Shared Function DecryptPlain(data As Byte(), key As Byte()) As Byte()
        Dim iv(-1 + _IVLENGTH) As Byte
        Array.Copy(data, 0, iv, 0, _IVLENGTH)
        Dim enc(-1 + data.Length - _IVLENGTH) As Byte
        Array.Copy(data, _IVLENGTH, enc, 0, enc.Length)
        Return DecryptPlain(enc, key, iv)
    End Function

    Public Shared Function EncryptPlain(data As Byte(), key As Byte(), iv As Byte()) As Byte()
        Return TransformPlain(data, key, iv, True)
    End Function

    Public Shared Function DecryptPlain(data As Byte(), key As Byte(), iv As Byte()) As Byte()
        Return TransformPlain(data, key, iv, False)
    End Function

    Private Shared Function TransformPlain(data As Byte(), key As Byte(), iv As Byte(), encrypt As Boolean) As Byte()
        Using aesAlg As Aes = Aes.Create()
            Using t As ICryptoTransform = If(encrypt, aesAlg.CreateEncryptor(key, iv), aesAlg.CreateDecryptor(key, iv))
                Return t.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' An RSA public key given as Base64 of its DER SubjectPublicKeyInfo.
    ''' </summary>
    Public Class RSAInstance
        Private ReadOnly _rsa As RSA
        Private ReadOnly _useOAEP As Boolean

        ''' <param name="useOAEP">False selects PKCS#1 v1.5 padding, True OAEP with SHA-1.</param>
        Public Sub New(base64PublicKey As String, useOAEP As Boolean)
            _rsa = RSA.Create()
            _rsa.ImportParameters(PEMConverter.ReadSubjectPublicKeyInfo(Convert.FromBase64String(base64PublicKey)))
            _useOAEP = useOAEP
        End Sub

        Public Function EncryptData(data As Byte()) As Byte()
            Return _rsa.Encrypt(data, If(_useOAEP, RSAEncryptionPadding.OaepSHA1, RSAEncryptionPadding.Pkcs1))
        End Function
    End Class

    Public Class PEMConverter
        ''' <summary>
        ''' Reads a "PUBLIC KEY" PEM. Text without PEM armour is taken as the Base64 of the same DER
        ''' key.
        ''' </summary>
        Public Shared Function ImportPKCS8PublicPEM(pem As String) As RSACryptoServiceProvider
            Dim b64 As New StringBuilder
            For Each line As String In pem.Split(New Char() {ChrW(13), ChrW(10)}, StringSplitOptions.RemoveEmptyEntries)
                If Not line.StartsWith("-----") Then b64.Append(line.Trim())
            Next
            Dim rsa As New RSACryptoServiceProvider()
            rsa.ImportParameters(ReadSubjectPublicKeyInfo(Convert.FromBase64String(b64.ToString())))
            Return rsa
        End Function

        ''' <summary>
        ''' SEQUENCE { SEQUENCE { rsaEncryption OID, NULL }, BIT STRING { SEQUENCE { n, e } } }
        ''' </summary>
        Friend Shared Function ReadSubjectPublicKeyInfo(der As Byte()) As RSAParameters
            Dim spki As System.Formats.Asn1.AsnReader = New System.Formats.Asn1.AsnReader(New ReadOnlyMemory(Of Byte)(der), System.Formats.Asn1.AsnEncodingRules.DER).ReadSequence()
            spki.ReadSequence()
            Dim unusedBits As Integer
            Dim keyBits As Byte() = spki.ReadBitString(unusedBits)
            Dim rsaKey As System.Formats.Asn1.AsnReader = New System.Formats.Asn1.AsnReader(New ReadOnlyMemory(Of Byte)(keyBits), System.Formats.Asn1.AsnEncodingRules.DER).ReadSequence()
            Return New RSAParameters With {
                .Modulus = UnsignedBytes(rsaKey.ReadIntegerBytes().ToArray()),
                .Exponent = UnsignedBytes(rsaKey.ReadIntegerBytes().ToArray())
            }
        End Function

        ''' <summary>
        ''' DER integers carry a leading zero byte when the top bit is set; RSAParameters has none.
        ''' </summary>
        Private Shared Function UnsignedBytes(bytes As Byte()) As Byte()
            If bytes.Length > 1 AndAlso bytes(0) = 0 Then
                Dim ret(-1 + bytes.Length - 1) As Byte
                Array.Copy(bytes, 1, ret, 0, ret.Length)
                Return ret
            End If
            Return bytes
        End Function
    End Class
End Class
