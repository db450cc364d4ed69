' Checks the transfer-object library on its own, with no server or database. It covers a login
' transaction read back from both reply framings, server error replies and signed configuration
' barcodes. It also covers Crypt2018 hashing and encryption, two-factor keys, scan-history
' counting, personalization barcodes and phone signatures. The helpers build replies and signed
' barcodes in the exact shape the readers expect, and the only shared state is a read-only 32-byte
' key.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports lantavel.selnozo.access.TransObjects
Imports Xunit

Public Class TransObjectsTests

    Private Shared Function LoginTransaction() As Transaction
        Dim tx As New TransDef.loginTX
        tx.SoftLogon = -1
        tx.ClientOSType = TransDef.eClientOSType.Android
        tx.MediaUpdateDateUTC = New DateTime(2026, 5, 1, 12, 0, 0)
        tx.DeviceID = SerDes.serStr("device-7", 250)
        tx.EventUUID = SerDes.serStr("ev-uuid", 50)
        Dim trO As New Transaction(TransDef.eTransType.login, tx)
        trO.Header.direction = TransDef.eDirection.TX
        trO.Header.userName = "gate"
        trO.Header.terminalNr = 12
        Return trO
    End Function

    ''' <summary>
    ''' The binary flag chooses which reply framing the reader expects; the whole body length is
    ''' passed in.
    ''' </summary>
    Private Shared Function ReadReply(body As Byte(), binary As Boolean) As Transaction
        Dim readBack As New Transaction
        readBack.deSerializeFromRawHTTPStream(New MemoryStream(body), body.Length, binary)
        Return readBack
    End Function

    ''' <summary>
    ''' In the text framing, an XML declaration line, a second line and then the payload each end
    ''' with CRLF; error replies carry a marker in the second line and an empty payload.
    ''' </summary>
    Private Shared Function B64Reply(line2 As String, payload As String) As Byte()
        Return Encoding.UTF8.GetBytes("<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf & line2 & vbCrLf & payload & vbCrLf)
    End Function

    <Fact>
    Public Sub LoginTransaction_ReadsBackEqual_InBase64AndBinaryForm()
        Dim trO As Transaction = LoginTransaction()
        Dim compressed As Byte() = trO.serializeAndCompress()

        ' This is standard Base64 with every '+' turned into '-', which the reader has to accept.
        Dim fromB64 As Transaction = ReadReply(B64Reply("<string xmlns=""http://service.example/"">", Convert.ToBase64String(compressed).Replace("+", "-")), False)
        ' The binary framing puts a four-byte Int32 status in front; 0 carries a transaction,
        ' while a nonzero code such as 3 carries error text.
        Dim binaryBody As Byte() = BitConverter.GetBytes(0).Concat(compressed).ToArray()
        Dim fromBinary As Transaction = ReadReply(binaryBody, True)

        For Each readBack As Transaction In {fromB64, fromBinary}
            ' Comparing the serialized forms covers every field, not only the two checked below.
            Assert.Equal(trO.serialize(), readBack.serialize())
            Dim rtx As TransDef.loginTX = readBack.findFirstPayloadType(Of TransDef.loginTX)()
            Assert.Equal("device-7", SerDes.deSerStr(rtx.DeviceID))
            Assert.Equal("gate", readBack.Header.userName)
        Next
    End Sub

    <Fact>
    Public Sub ServerErrorReplies_ThrowTheServerText()
        Dim fatal = Assert.Throws(Of ApplicationException)(Function() ReadReply(B64Reply("[FATAL_ERROR]Message: db down</string>", ""), False))
        ' The text after 'Message:' keeps its leading space, which gives the double space in the
        ' message.
        Assert.Equal("Fatal server exception:  db down", fatal.Message)

        Dim text As Byte() = Encoding.UTF8.GetBytes("terminal locked")
        Dim binaryError = Assert.Throws(Of ApplicationException)(Function() ReadReply(BitConverter.GetBytes(3).Concat(text).ToArray(), True))
        Assert.Equal("terminal locked", binaryError.Message)
    End Sub

    ''' <summary>
    ''' Bytes 1 to 32, used as the key for barcode passwords, Crypt2018 and the two-factor key.
    ''' </summary>
    Private Shared ReadOnly _aesKey As Byte() = Enumerable.Range(1, 32).Select(Function(i) CByte(i)).ToArray()

    Private Shared Function SignedConfigBarcode(signer As RSACryptoServiceProvider) As String
        Dim cbc As New ConfigBarcode(ConfigBarcode.eVersion.C2, "gate", "s3cret", 12, "http://127.0.0.1:8080/service.asmx", _aesKey, False)
        Dim unsigned As String = cbc.GetUnsignedJson(True)
        ' The signature covers the UTF-8 bytes of the unsigned fingerprinted JSON, hashed with
        ' SHA-1.
        Dim signature As Byte() = signer.SignData(Encoding.UTF8.GetBytes(unsigned), SHA1.Create())
        Return cbc.AddSignatureToFingerprintedJSON(Convert.ToBase64String(signature))
    End Function

    <Fact>
    Public Sub ConfigBarcodeHandler_ReadsSignedBarcodeIntoSettings()
        Using signer As New RSACryptoServiceProvider(1024)
            Dim handler As New ConfigBarcodeHandler
            handler.ImportPublicKey(Convert.ToBase64String(signer.ExportCspBlob(False)))

            Dim cbc As ConfigBarcode = handler.ExtractBarcodeData(SignedConfigBarcode(signer), False, _aesKey)

            Assert.True(cbc.SignatureChecked)
            Assert.Equal("gate", cbc.Username)
            Assert.Equal(12, cbc.Terminal)
            Assert.Equal("http://127.0.0.1:8080/service.asmx", cbc.Url)
            ' The password comes back decrypted with the same key used to build the barcode.
            Assert.Equal("s3cret", cbc.DecryptedPassword)

            ' an unsigned code whose user name holds a space keeps its fingerprint
            Dim spaced As New ConfigBarcode(ConfigBarcode.eVersion.C2, "gate keeper", "s3cret", 12, "http://127.0.0.1:8080/service.asmx", _aesKey, False)
            Assert.Equal("gate keeper", handler.ExtractBarcodeData(spaced.GetUnsignedJson(True), True, _aesKey).Username)
        End Using
    End Sub

    <Fact>
    Public Sub ConfigBarcodeHandler_RejectsAlteredBarcode()
        Using signer As New RSACryptoServiceProvider(1024)
            Dim handler As New ConfigBarcodeHandler
            handler.ImportPublicKey(Convert.ToBase64String(signer.ExportCspBlob(False)))
            ' Editing the terminal after signing breaks the signature. The Replace has to match
            ' the JSON text exactly, or nothing changes and no exception is thrown.
            Dim altered As String = SignedConfigBarcode(signer).Replace("""TN"":""12""", """TN"":""13""")

            Dim ex = Assert.Throws(Of EVACException)(Function() handler.ExtractBarcodeData(altered, False, _aesKey))
            Assert.Equal(EVACException.eErrorCode.CL_signature_verification_failed, ex.errorCode)
        End Using
    End Sub

    <Fact>
    Public Sub Crypt2018_HashesAndRoundTrips()
        ' A fixed expected value pins the hash output, so any change in algorithm or encoding
        ' fails here.
        Assert.Equal("qZk+NkcGgWq6PiVxeFDCbJzQ2J0=", Crypt2018.Hash("abc"))

        Dim iv As Byte() = Crypt2018.GetRandomBytes(16)
        Dim plain As Byte() = Encoding.UTF8.GetBytes("personal data")
        Assert.Equal(plain, Crypt2018.DecryptPlain(Crypt2018.EncryptPlain(plain, _aesKey, iv), _aesKey, iv))

        ' The two-argument form carries its own IV, as the two-factor key relies on.
        Dim key As New TwoFactorKey(4711, 12, 99L, Crypt2018.GetRandomBytes(32), _aesKey)
        Dim read As New TwoFactorKey(key.ToString())
        ' Parsing the text form from ToString must keep the identifier, and the user id 4711 is
        ' read back with the key.
        Assert.Equal(key.Identifier, read.Identifier)
        Assert.Equal(4711, read.GetUserID(_aesKey))

        ' The server's Base64 public key encrypts for the server's private key.
        Using server As RSA = RSA.Create(2048)
            Dim rsaInstance As New Crypt2018.RSAInstance(Convert.ToBase64String(server.ExportSubjectPublicKeyInfo()), False)
            ' Decrypting with PKCS#1 v1.5 padding shows that EncryptData uses that padding with
            ' the Base64 SubjectPublicKeyInfo key.
            Assert.Equal(plain, server.Decrypt(rsaInstance.EncryptData(plain), RSAEncryptionPadding.Pkcs1))
        End Using
    End Sub

    <Theory>
    <InlineData(TransDef.eScanIntervalUnit.N, -1)>
    Public Sub ScanHistory_WithoutElapsedIntervals_KeepsOnlyTheNewScan(unit As TransDef.eScanIntervalUnit, lastEntryHoursFromNow As Integer)
        Dim history As New TransDef.ClientSyncDLTicketRX_164.ScansPerInterval(10, 5, Enumerable.Repeat(CByte(1), 100).ToArray(), unit)

        ' Every slot holds 1 before the scan and the last entry was an hour back, yet the result
        ' sums to 1: old counts are dropped and only the new scan sits in slot 0.
        Dim raw As Byte() = history.GetRawdataAfterScan(DateTime.UtcNow.AddHours(lastEntryHoursFromNow))

        Assert.Equal(1, raw.Sum(Function(b) CInt(b)))
        Assert.Equal(CByte(1), raw(0))
    End Sub

    <Fact>
    Public Sub ScanHistory_ScansOfTheLastEntryStillInTheWindow_CountAgainstTheLimit()
        Dim raw(99) As Byte
        raw(0) = 2
        Dim history As New TransDef.ClientSyncDLTicketRX_164.ScansPerInterval(5, 2, raw, TransDef.eScanIntervalUnit.h)

        ' Two scans sit in slot 0 and the last entry was 3 hours ago in hour units, so one more
        ' scan counts as exceeding.
        Assert.True(history.ScanWouldExceedMaxScansPerInterval(DateTime.UtcNow.AddHours(-3)))
    End Sub

    <Fact>
    Public Sub PersonalizationBarcode_NumberAndNullValues_AreReadAsTheirOwnFields()
        ' The number 8000 becomes the text "8000", and a JSON null becomes an empty string rather
        ' than Nothing.
        Dim pd As PersonalData = PersonalizationHelper.ParsePersonalizationBarcode("{""vid"":""V-17"",""z"":8000,""m"":null,""n"":""Jo"",""sn"":""Weber""}")

        Assert.Equal("8000", pd.ZIP)
        Assert.Equal("", pd.EMail)
        Assert.Equal("Jo", pd.FirstName)
    End Sub

    <Fact>
    Public Sub PhoneSignature_IsCheckedAsSha1RsaWithThePemKey()
        Using rsa As RSA = RSA.Create(2048)
            Dim pem As String = rsa.ExportSubjectPublicKeyInfoPem()
            Dim signature As String = Convert.ToBase64String(rsa.SignData(Encoding.UTF8.GetBytes("+41790000000"), HashAlgorithmName.SHA1, RSASignaturePadding.Pkcs1))

            Assert.True(PersonalizationHelper.CheckSHA1RSASignature("+41790000000", signature, pem))
            ' Changing one digit of the signed number makes the check fail.
            Assert.False(PersonalizationHelper.CheckSHA1RSASignature("+41790000001", signature, pem))
        End Using
    End Sub
End Class
