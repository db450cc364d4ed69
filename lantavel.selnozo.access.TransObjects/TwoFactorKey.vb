''' <summary>
''' 2-Factor-Key for offline access
''' </summary>
Public Class TwoFactorKey
    ''' <summary>
    ''' 33 symbols: the digits and the letters without I, O and Q. They serve as base-33 digits,
    ''' least significant first.
    ''' </summary>
    Private Const _CHARS As String = "0123456789ABCDEFGHJKLMNPRSTUVWXYZ"

    ''' <summary>
    ''' The 64-byte payload holds bytes 0-31 raw key, 32 userID, 36 terminalNo, 40 terminalKey (8
    ''' bytes), 48 UTC creation ticks and 56 eight random bytes, and it is then encrypted with
    ''' encAES. A Nothing or empty rawKey leaves the key without identifier or payload; a rawKey
    ''' under 32 bytes makes Array.Copy throw.
    ''' </summary>
    Sub New(userID As Integer, terminalNo As Integer, terminalKey As Long, rawKey() As Byte, encAES() As Byte)
        If rawKey Is Nothing OrElse rawKey.Length = 0 Then
            Exit Sub
        End If
        _Identifier = BitConverter.ToInt32(Crypt2018.Hash(rawKey), 0)
        Dim payload(-1 + 64) As Byte
        Array.Copy(rawKey, 0, payload, 0, 32)
        Array.Copy(BitConverter.GetBytes(userID), 0, payload, 32, 4)
        Array.Copy(BitConverter.GetBytes(terminalNo), 0, payload, 36, 4)
        Array.Copy(BitConverter.GetBytes(terminalKey), 0, payload, 40, 8)
        Array.Copy(BitConverter.GetBytes(DateTime.UtcNow.Ticks), 0, payload, 48, 8)
        Array.Copy(Crypt2018.GetRandomBytes(8), 0, payload, 56, 8)
        _EncPayload = Crypt2018.EncryptPlain(payload, encAES)
    End Sub

    Public Const KEYHEADER As String = "e2fk0001"
    ''' <summary>
    ''' Only checks the header and a length over 30; it does not parse the key.
    ''' </summary>
    Public Shared Function Couldbe2FKey(candidate As String) As Boolean
        If String.IsNullOrEmpty(candidate) Then Return False
        If candidate.StartsWith(KEYHEADER) AndAlso candidate.Length > 30 Then Return True
        Return False
    End Function

    Public Overrides Function ToString() As String
        ' Format: header, a dash, the base-33 identifier, a dash, then the base64 payload, which
        ' is the layout the string constructor reads back.
        Return "e2fk0001-" & ToAlphaNumeric(_Identifier) & "-" & Convert.ToBase64String(_EncPayload)
    End Function

    Sub New(readKey As String)
        If String.IsNullOrEmpty(readKey) Then Exit Sub
        ' Whitespace and line breaks are removed so a wrapped or spaced key still parses.
        Dim saneKey As String = readKey.Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "").Replace(" ", "")
        If String.IsNullOrEmpty(saneKey) Then Exit Sub
        If Not saneKey.StartsWith(KEYHEADER) Then
            Throw New ArgumentException("No valid key")
        End If
        ' The last dash splits off the payload, since base64 never contains "-". Example:
        ' "e2fk0001-ABC-xyz" gives payloadPos 12, so the identifier is Substring(9, 3) = "ABC".
        Dim payloadPos As Integer = saneKey.LastIndexOf("-"c)
        ' A last dash at or before position 8 means there is no dash after the header.
        If payloadPos <= KEYHEADER.Length Then
            Throw New ArgumentException("No valid key")
        End If
        _Identifier = ToNumeric(saneKey.Substring(KEYHEADER.Length + 1, payloadPos - (KEYHEADER.Length + 1)))
        Dim b64 As String = saneKey.Substring(payloadPos + 1)
        Try
            _EncPayload = Convert.FromBase64String(b64)
        Catch ex As Exception
            Throw New ArgumentException("No valid key - B64 payload decode error")
        End Try
    End Sub

    Private _Identifier As Integer
    Public ReadOnly Property Identifier As Integer
        Get
            Return _Identifier
        End Get
    End Property
    Public ReadOnly Property StringIdentifier As String
        Get
            Return ToAlphaNumeric(_Identifier)
        End Get
    End Property

    Private _EncPayload() As Byte
    Private Function GetDecryptedPayload(aesKey() As Byte) As Byte()
        Return Crypt2018.DecryptPlain(_EncPayload, aesKey)
    End Function

    ''' <summary>
    ''' Each getter decrypts the whole payload again and needs the same AES key that was used at
    ''' construction.
    ''' </summary>
    Public Function Get2FKey(aesKey() As Byte) As Byte()
        Dim karr(-1 + 32) As Byte
        Array.Copy(Me.GetDecryptedPayload(aesKey), karr, 32)
        Return karr
    End Function
    Public Function GetUserID(aesKey() As Byte) As Integer
        Return BitConverter.ToInt32(Me.GetDecryptedPayload(aesKey), 32)
    End Function
    Public Function GetTerminalNo(aesKey() As Byte) As Integer
        Return BitConverter.ToInt32(Me.GetDecryptedPayload(aesKey), 36)
    End Function
    Public Function GetTerminalKey(aesKey() As Byte) As Long
        Return BitConverter.ToInt64(Me.GetDecryptedPayload(aesKey), 40)
    End Function
    Public Function GetCreationDateUTC(aesKey() As Byte) As DateTime
        Return New Date(BitConverter.ToInt64(Me.GetDecryptedPayload(aesKey), 48), DateTimeKind.Utc)
    End Function

    ''' <summary>
    ''' The Int32 bits are reread as UInt32 so negative identifiers still convert. Example: 34 gives
    ''' digit 1 then 1, so "11", and 35 gives "21"; 0 gives "".
    ''' </summary>
    Friend Shared Function ToAlphaNumeric(inp As Integer) As String
        Dim uinp As UInt32 = BitConverter.ToUInt32(BitConverter.GetBytes(inp), 0)
        Dim out As String = ""
        While (uinp > 0)
            out &= _CHARS.Substring(uinp Mod _CHARS.Length, 1)
            uinp = Math.Floor(uinp / _CHARS.Length)
        End While
        Return out
    End Function
    ''' <summary>
    ''' Inverse of ToAlphaNumeric, with character i weighted 33^i; for example "21" gives 2 + 1*33 =
    ''' 35. A character outside _CHARS, lowercase included, makes IndexOf return -1, and CUInt of
    ''' the negative product throws OverflowException.
    ''' </summary>
    Friend Shared Function ToNumeric(inp As String) As Integer
        Dim num As UInt32
        For i As Integer = 0 To inp.Length - 1
            num += CUInt(_CHARS.IndexOf(inp(i)) * Math.Pow(_CHARS.Length, i))
        Next
        Return BitConverter.ToInt32(BitConverter.GetBytes(num), 0)
    End Function
End Class
