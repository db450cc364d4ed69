''' <summary>
''' Handles personalization barcodes. Scanned JSON-like text is trimmed to its braces, recognised by
''' a non-empty "vid" field and read field by field into PersonalData with a plain string scanner
''' rather than a JSON parser. CheckPersonalData compares the filled fields with required-field
''' flags; one overload also verifies the phone signature as SHA-1/RSA against a PEM public key.
''' EncryptPersonalizationBC packs a hybrid envelope: a random 32-byte key encrypted with RSA, a
''' random IV, and the barcode encrypted with that key. SplitBlob reads the same layout back. All
''' RSA work shares one provider, cached per PEM and guarded by _RSALock.
''' </summary>
Public Class PersonalizationHelper

    ''' <summary>
    ''' Encrypt Text to be personalized with Publick RSA Key in base64
    ''' </summary>
    Public Shared Function EncryptPlain(text As String, publicKeyPEM As String) As String
        ' The text is converted to UTF-8 and encrypted with RSA, where False selects PKCS#1 v1.5
        ' padding rather than OAEP. The result is base64, so the input length is limited by the
        ' key size.
        Return Convert.ToBase64String(GetRSA(publicKeyPEM).Encrypt(System.Text.Encoding.UTF8.GetBytes(text), False))
    End Function

    ''' <summary>
    ''' One provider is shared by all callers; _LastPEM records which PEM it was imported from, so a
    ''' different PEM replaces it.
    ''' </summary>
    Shared _RSAProvider As System.Security.Cryptography.RSACryptoServiceProvider = Nothing
    Shared _LastPEM As String = ""
    Shared _RSALock As New Object()
    ''' <summary>
    ''' Example: the first call with PEM A imports it and caches it, and later calls with A return
    ''' from the first lock. A call with PEM B clears the cache and imports B, so callers that
    ''' alternate between two keys re-import on every switch.
    ''' </summary>
    Private Shared Function GetRSA(publicKeyPEM As String) As System.Security.Cryptography.RSACryptoServiceProvider
        Dim cachedProvider As System.Security.Cryptography.RSACryptoServiceProvider
        SyncLock _RSALock
            If _LastPEM <> publicKeyPEM Then
                _RSAProvider = Nothing
            End If
            cachedProvider = _RSAProvider
        End SyncLock
        ' Fast path without a second lock once a provider for this PEM exists.
        If cachedProvider IsNot Nothing Then Return cachedProvider
        SyncLock _RSALock
            ' Checked again inside the lock because another thread may have imported a key
            ' meanwhile, this one or another.
            If _RSAProvider IsNot Nothing AndAlso _LastPEM = publicKeyPEM Then Return _RSAProvider
            ' If the import throws, _LastPEM keeps the previous PEM and the cache stays empty, so
            ' the next call tries the import again.
            _RSAProvider = Crypt2018.PEMConverter.ImportPKCS8PublicPEM(publicKeyPEM)
            _LastPEM = publicKeyPEM
            Return _RSAProvider
        End SyncLock
    End Function

    ''' <summary>
    ''' Verify Plaintext With Signature from Scanner against publicKey in PEM format
    ''' </summary>
    Public Shared Function CheckSHA1RSASignature(plainText As String, signature As String, publicKeyPEM As String) As Boolean
        ' The OID 1.3.14.3.2.26 tells VerifyHash that the digest is SHA-1, so a match needs
        ' Crypt2018.Hash to yield the SHA-1 of the UTF-8 text; a signature that is not valid
        ' base64 throws here.
        Dim hash() As Byte = Crypt2018.Hash(Text.Encoding.UTF8.GetBytes(plainText))
        Return GetRSA(publicKeyPEM).VerifyHash(hash, "1.3.14.3.2.26", Convert.FromBase64String(signature))
    End Function

    ''' <summary>
    ''' Check Scanner Phonenumber Signature with PublicKey
    ''' </summary>
    Public Shared Function CheckPhoneNumberSignature(pd As PersonalData, publicKeyPEM As String) As Boolean
        ' Any exception is turned into False, such as a Nothing phone or signature, bad base64 or
        ' an unusable key.
        Try
            If PersonalizationHelper.CheckSHA1RSASignature(pd.Phone, pd.PhoneSignature, publicKeyPEM) Then
                Return True
            End If
        Catch ex As Exception

        End Try
        Return False
    End Function

    ''' <summary>
    ''' The fields mirror the byte layout written by EncryptPersonalizationBC, in the same order.
    ''' </summary>
    Public Class CheckinBlob
        Public KeyID As Integer
        Public EncKeyLength As Integer
        Public EncKey As Byte()
        Public IV() As Byte
        Public EncBCLength As Integer
        Public EncBC() As Byte
    End Class

    ''' <summary>
    ''' Encrypt personalization bc with publickey and keyid
    ''' </summary>
    Public Shared Function EncryptPersonalizationBC(bc As String, publicKeyPEM As String, keyID As String) As String
        ' A Nothing or empty barcode is returned unchanged and is not encrypted.
        If String.IsNullOrEmpty(bc) Then
            Return bc
        End If
        Dim key256() As Byte = Crypt2018.GetRandomBytes(32)
        Dim ivXor() As Byte = Crypt2018.GetRandomBytes(16)
        Dim checkinBlob As New List(Of Byte)

        ' A keyID that cannot be converted to Integer leaves 0 in the blob instead of failing.
        Dim keyIDInt As Integer = 0
        Try
            keyIDInt = CInt(keyID)
        Catch ex As Exception

        End Try

        ' Layout: 4-byte KeyID, 4-byte encrypted-key length, encrypted key, 16-byte IV, 4-byte
        ' ciphertext length, ciphertext, using BitConverter's machine byte order. Example: a
        ' 2048-bit RSA key gives 256 encrypted bytes, so the IV starts at offset 264, the length
        ' at 280 and the ciphertext at 284.
        checkinBlob.AddRange(BitConverter.GetBytes(keyIDInt))
        ' The lock is held across GetRSA and Encrypt so another thread cannot swap the shared
        ' provider for a different PEM in between; SyncLock is re-entrant, so GetRSA's own locks
        ' on the same object do not block.
        SyncLock _RSALock
            Dim encKey() As Byte = GetRSA(publicKeyPEM).Encrypt(key256, False)
            checkinBlob.AddRange(BitConverter.GetBytes(encKey.Length))
            checkinBlob.AddRange(encKey)
        End SyncLock
        checkinBlob.AddRange(ivXor)

        Dim encBC() As Byte = Crypt2018.EncryptPlain(Text.Encoding.UTF8.GetBytes(bc), key256, ivXor)
        ' The ciphertext length is written first so SplitBlob knows how many bytes follow.
        checkinBlob.AddRange(BitConverter.GetBytes(encBC.Length))
        checkinBlob.AddRange(encBC)
        Return Convert.ToBase64String(checkinBlob.ToArray())
    End Function

    ''' <summary>
    ''' split checkin Blob into RSA Key Information and AES Key Information
    ''' </summary>
    Public Shared Function SplitBlob(blob As String) As CheckinBlob
        ' Offsets are read exactly as EncryptPersonalizationBC writes them; a blob shorter than
        ' its length fields claim makes Array.Copy throw.
        Dim cb As New CheckinBlob()
        Dim Bytes() As Byte = Convert.FromBase64String(blob)
        cb.KeyID = BitConverter.ToInt32(Bytes, 0)
        cb.EncKeyLength = BitConverter.ToInt32(Bytes, 4)
        ReDim cb.EncKey(-1 + cb.EncKeyLength)
        Array.Copy(Bytes, 8, cb.EncKey, 0, cb.EncKeyLength)
        ' The IV is always 16 bytes, so it needs no length field.
        ReDim cb.IV(0 + 15)
        Array.Copy(Bytes, 8 + cb.EncKeyLength, cb.IV, 0, 16)
        cb.EncBCLength = BitConverter.ToInt32(Bytes, 8 + cb.EncKeyLength + 16)
        ReDim cb.EncBC(0 + cb.EncBCLength - 1)
        Array.Copy(Bytes, 8 + cb.EncKeyLength + 16 + 4, cb.EncBC, 0, cb.EncBCLength)
        Return cb
    End Function

    ''' <summary>
    ''' check if jsonstring contains at least one of the known fields for lantavel personalization
    ''' </summary>
    Public Shared Function IsPersonalizationBarcode(jsonString As String) As Boolean
        If String.IsNullOrEmpty(jsonString) Then
            Return False
        End If
        ' Text shorter than 30 characters is rejected before any parsing.
        If jsonString.Length < 30 Then Return False
        Try
            ' Drops any text before the first "{" and after the last "}" so prefixed scanner
            ' output can still qualify.
            jsonString = SanitizePersonalizationBC(jsonString)
            If Not jsonString.StartsWith("{") OrElse Not jsonString.EndsWith("}") Then
                Return False
            End If
            ' A non-empty "vid" field is the only criterion for a personalisation barcode.
            Dim vID As String = GetJSONField(jsonString, "vid")
            If Not String.IsNullOrEmpty(vID) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            ' Any parsing exception means "not a personalization barcode".
            Return False
        End Try
    End Function

    ''' <summary>
    ''' MissingFields is only filled when BaseResult is MissingFields; for the other results it
    ''' stays 0.
    ''' </summary>
    Public Class PersonalCheckResult
        Public BaseResult As ePersonalCheckResult
        Public MissingFields As TransDef.ePersonalizationSettings
    End Class

    Public Enum ePersonalCheckResult
        Unset = 0
        Valid = 1
        MissingFields = 2
        InvalidPhoneSignature = 3
    End Enum

    ''' <summary>
    ''' Check Personalizationfields from Scanner against personalization control flags and scanner signature
    ''' </summary>
    Public Shared Function CheckPersonalData(data As PersonalData, settings As TransDef.ePersonalizationSettings, publicKeyPEM As String) As PersonalCheckResult

        ' missing starts at 0 and collects one flag per required but empty field.
        Dim missing As TransDef.ePersonalizationSettings
        ' Example: settings = FirstName_Necessary Or Phone_Necessary, with FirstName "" and Phone
        ' "123", leaves missing = FirstName_Necessary; a field whose flag is not in settings is
        ' ignored even when it is empty.
        AddMissingField(settings, TransDef.ePersonalizationSettings.FirstName_Necessary, String.IsNullOrEmpty(data.FirstName), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.LastName_Necessary, String.IsNullOrEmpty(data.LastName), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.Street_Necessary, String.IsNullOrEmpty(data.Street), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.ZIP_Necessary, String.IsNullOrEmpty(data.ZIP), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.City_Necessary, String.IsNullOrEmpty(data.City), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.Country_Necessary, String.IsNullOrEmpty(data.CountryCode), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.EMail_Necessary, String.IsNullOrEmpty(data.EMail), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.Phone_Necessary, String.IsNullOrEmpty(data.Phone), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.SignedPhone_Necessary, String.IsNullOrEmpty(data.PhoneSignature), missing)

        Dim result As New PersonalCheckResult()
        ' Missing fields are reported before the signature is looked at, so one result never
        ' carries both outcomes.
        If missing <> 0 Then
            result.BaseResult = ePersonalCheckResult.MissingFields
            result.MissingFields = missing
            Return result
        End If
        ' The signature is verified only when settings require a signed phone; any exception
        ' during verification counts as invalid.
        If (settings And TransDef.ePersonalizationSettings.SignedPhone_Necessary) = TransDef.ePersonalizationSettings.SignedPhone_Necessary AndAlso
           Not String.IsNullOrEmpty(data.PhoneSignature) AndAlso
           Not PersonalizationHelper.CheckPhoneNumberSignature(data, publicKeyPEM) Then
            result.BaseResult = ePersonalCheckResult.InvalidPhoneSignature
            Return result
        End If
        result.BaseResult = ePersonalCheckResult.Valid
        Return result
    End Function

    ''' <summary>
    ''' Check Personalizationfields from Scanner against personalization control flags without scanner signature
    ''' </summary>
    Public Shared Function CheckPersonalData(data As PersonalData, settings As TransDef.ePersonalizationSettings) As PersonalCheckResult

        ' Same field rules as the overload above, but SignedPhone_Necessary only demands that a
        ' signature string is present; it is never verified here.
        Dim missing As TransDef.ePersonalizationSettings
        AddMissingField(settings, TransDef.ePersonalizationSettings.FirstName_Necessary, String.IsNullOrEmpty(data.FirstName), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.LastName_Necessary, String.IsNullOrEmpty(data.LastName), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.Street_Necessary, String.IsNullOrEmpty(data.Street), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.ZIP_Necessary, String.IsNullOrEmpty(data.ZIP), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.City_Necessary, String.IsNullOrEmpty(data.City), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.Country_Necessary, String.IsNullOrEmpty(data.CountryCode), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.EMail_Necessary, String.IsNullOrEmpty(data.EMail), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.Phone_Necessary, String.IsNullOrEmpty(data.Phone), missing)
        AddMissingField(settings, TransDef.ePersonalizationSettings.SignedPhone_Necessary, String.IsNullOrEmpty(data.PhoneSignature), missing)

        Dim result As New PersonalCheckResult()
        If missing <> 0 Then
            result.BaseResult = ePersonalCheckResult.MissingFields
            result.MissingFields = missing
            Return result
        End If
        result.BaseResult = ePersonalCheckResult.Valid
        Return result
    End Function

    ''' <summary>
    ''' missings is ByRef so successive calls accumulate into one value; a flag is ORed in only when
    ''' settings require it and the field is missing.
    ''' </summary>
    Private Shared Sub AddMissingField(settings As TransDef.ePersonalizationSettings, flag As TransDef.ePersonalizationSettings, isMissing As Boolean, ByRef missings As TransDef.ePersonalizationSettings)
        If Not Util.HasFlag(settings, flag) Then Exit Sub
        If Not isMissing Then Exit Sub
        missings = missings Or flag
    End Sub

    ''' <summary>
    ''' Keys read: m, p, n, sn, s, z, c, co, sigp and bc; absent keys become "", never Nothing. A
    ''' Nothing input throws in SanitizePersonalizationBC, unlike IsPersonalizationBarcode, which
    ''' returns False first.
    ''' </summary>
    Public Shared Function ParsePersonalizationBarcode(jsonString As String) As PersonalData

        jsonString = SanitizePersonalizationBC(jsonString)
        Dim data As PersonalData = New PersonalData With {
            .OriginalString = jsonString,
            .EMail = GetJSONField(jsonString, "m"),
            .Phone = GetJSONField(jsonString, "p"),
            .FirstName = GetJSONField(jsonString, "n"),
            .LastName = GetJSONField(jsonString, "sn"),
            .Street = GetJSONField(jsonString, "s"),
            .ZIP = GetJSONField(jsonString, "z"),
            .City = GetJSONField(jsonString, "c"),
            .CountryCode = GetJSONField(jsonString, "co"),
            .PhoneSignature = GetJSONField(jsonString, "sigp"),
            .TicketBarcode = GetJSONField(jsonString, "bc")
        }
        ' Replace can run without a check because GetJSONField never returns Nothing.
        SanitizePhoneSignature(data)
        Return data
    End Function

    Private Shared Function SanitizePersonalizationBC(inp As String) As String
        ' Example: "xx{...}yy" becomes "{...}". With no "{" at all the start is left as it is, and
        ' with no "}" the end is left as it is.
        If inp.StartsWith("{") And inp.EndsWith("}") Then Return inp
        If Not inp.StartsWith("{") Then
            If inp.IndexOf("{") >= 0 Then
                ' The loop ends because the IndexOf check guarantees a "{" is reached.
                While Not inp.StartsWith("{")
                    inp = inp.Remove(0, 1)
                End While
            End If
        End If
        If Not inp.EndsWith("}") Then
            If inp.IndexOf("}") >= 0 Then
                While Not inp.EndsWith("}")
                    inp = inp.Remove(inp.Length - 1, 1)
                End While
            End If
        End If
        Return inp
    End Function

    Private Shared Function GetJSONField(fullString As String, fieldName As String) As String

        Try
            If fullString Is Nothing Then Return ""
            ' Line breaks are removed so that multi-line JSON is searched as one line.
            fullString = fullString.Replace(vbCr, "").Replace(vbLf, "")
            If Not fullString.Contains(fieldName) Then
                Return ""
            End If

            ' The search looks for the quoted name followed directly by a colon, so "s" does not
            ' match "sn" or "sigp". A space before the colon, as in "m" : "x", is not found.
            Dim preString As String = """" & fieldName & """:"
            Dim startPos As Integer = fullString.IndexOf(preString)
            If startPos = -1 Then
                Return ""
            End If
            ' valuePos lands on the closing quote of the name: valuePos+1 is the colon and
            ' valuePos+2 is the first character of the value.
            Dim valuePos As Integer = startPos + fieldName.Length + 1
            Dim startQPos As Integer = fullString.IndexOf("""", valuePos + 1)
            ' A value without quotes (a number or null) ends at the next comma or closing brace.
            Dim stopVPos As Integer = fullString.IndexOfAny({","c, "}"c}, valuePos + 1)
            ' Example: {"z":12345,"c":"Town"} for "z" gives valuePos 3, stopVPos 10 (the comma)
            ' and startQPos 11. The comma comes first, so Substring(5, 5) returns "12345". A
            ' literal null becomes "".
            If stopVPos <> -1 AndAlso (startQPos = -1 OrElse stopVPos < startQPos) Then
                Dim plainValue As String = fullString.Substring(valuePos + 2, stopVPos - valuePos - 2).Trim
                Return If(plainValue = "null", "", plainValue)
            End If
            If startQPos = -1 Then
                Return ""
            End If

            Dim stopQPos As Integer = fullString.IndexOf("""", startQPos + 1)
            If stopQPos = -1 Then
                Return ""
            End If

            ' A quoted value ends at the next double quote after the opening one; the quotes are
            ' stripped and the value is trimmed.
            Return fullString.Substring(startQPos, stopQPos - startQPos + 1).Replace("""", "").Trim
        Catch ex As Exception
            Return ""
        End Try

    End Function

    Private Shared Sub SanitizePhoneSignature(ByVal pd As PersonalData)
        pd.PhoneSignature = pd.PhoneSignature.Replace("\/", "/").Replace("\u003d", "=")
    End Sub

End Class
