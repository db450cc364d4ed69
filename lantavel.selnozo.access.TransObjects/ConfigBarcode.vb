' Models a terminal configuration barcode and converts it to and from compact JSON text, using
' string concatenation and index searches rather than a JSON library. The constructors fill the
' fields and encrypt the login password, plus the WiFi password for C2. The legacy routine is used
' for C1 and AES for C2, under a caller-supplied 32-byte key and a fresh random IV.
' GetUnsignedJson writes the members in a fixed order and can append an SHA-1 fingerprint, and
' AddSignatureToFingerprintedJSON adds a signature made elsewhere. On reading, FromJSON parses the
' shared members, and its three-argument overload also checks the fingerprint and decrypts the C2
' secrets, so writer and reader must build the fingerprinted text the same way.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.RegularExpressions
<Serializable()>
Public Class ConfigBarcode

  ''' <summary>
  ''' Written to the WT member by name through ToString, not by number.
  ''' </summary>
  Public Enum eWIFIAuthType As Integer
    nopass = 0
    WPA = 1
    WEP = 2
  End Enum

  Public Enum eVersion As Integer
    C1 = 0 'Legacy, single key password encryption
    C2 = 1 'Current version with renewable tenant keys
  End Enum

  ''' <summary>
  ''' These two fields are set only by the three-argument FromJSON, for C2 text that carries an IV;
  ''' the constructors do not fill them.
  ''' </summary>
  Public DecryptedPassword As String
  Public DecryptedWifiPassword As String

  Private _Version As eVersion
  Private _username As String
  Private _V1EncryptedPassword As String
  Private _terminal As Int32
  Private _url As String
  Private _signatureChecked As Boolean
  Private _wifiAuthType As eWIFIAuthType
  Private _wifiSSID As String
  Private _wifiEncryptedPassword As String
  Private _IV As String
  Private _V2EncryptedPassword As String
  Private _EventRestriction As String
  Private _BarcodeValidUntil As Long
  Private _ConfigValidUntil As Long

  Private _Fingerprint As String
  ''' <summary>
  ''' Appended to the compact JSON before SHA-1 hashing, both when GetUnsignedJson writes FP and
  ''' when FromJSON checks it; both sides must use the same value or every C2 fingerprint check
  ''' fails.
  ''' </summary>
  Private _fps As String = "FINGERPRINT_SALT_PLACEHOLDER"

  Public Enum eDataFormat As Integer
    Xml = 0
    JSON = 1
  End Enum
  Public Enum eSymbology As Integer
    QRCode = 0
    Datamatrix = 1
  End Enum

  'https://docs.oracle.com/javase/7/docs/api/java/util/package-tree.html
  Public Shared Function JavaTimestampToUTCDate(timestamp As Long) As DateTime
    ' Reads timestamp as milliseconds since 1970-01-01, so 86400000 gives 1970-01-02 00:00; the
    ' result's Kind is Unspecified.
    Return (New DateTime(1970, 1, 1)).AddMilliseconds(timestamp)
  End Function

  Public Shared Function UTCDateToJavaTimestamp(dt As DateTime) As Long
    ' Inverse of JavaTimestampToUTCDate; the Kind of dt is not looked at, so a local time is not
    ' shifted to UTC, and the conversion to Long rounds fractional milliseconds.
    Return CType((dt - New DateTime(1970, 1, 1)).TotalMilliseconds, Long)
  End Function

  ''' <summary>
  ''' The fingerprint is computed over the text exactly as assembled here, so it covers every member
  ''' written before FP; any change to keys, order or value formatting changes the hash.
  ''' </summary>
  Public Function GetUnsignedJson(includeFingerprint As Boolean) As String
    Dim jsonString As String = ""

    jsonString = "{"
    jsonString += Chr(34) + "BT" + Chr(34) + ":" + Chr(34) + Version.ToString + Chr(34) 'BT:C1 or C2
    jsonString += "," + Chr(34) + "UN" + Chr(34) + ":" + Chr(34) + Username + Chr(34) 'UN:username
    ' PW is present for C1, and for C2 only when built with previousVersionCompatibility, so a C2
    ' barcode can also carry the legacy-encrypted password.
    If (Not String.IsNullOrEmpty(V1EncryptedPassword)) Then
      jsonString += "," + Chr(34) + "PW" + Chr(34) + ":" + Chr(34) + V1EncryptedPassword + Chr(34) 'PW for C1 AES with fixed key
    End If
    jsonString += "," + Chr(34) + "TN" + Chr(34) + ":" + Chr(34) + Terminal.ToString + Chr(34) 'TerminalNR
    jsonString += "," + Chr(34) + "URL" + Chr(34) + ":" + Chr(34) + Url + Chr(34) 'URL
    If (Not String.IsNullOrEmpty(IV)) Then
      jsonString += "," + Chr(34) + "IV" + Chr(34) + ":" + Chr(34) + IV + Chr(34) 'IV for AES
    End If
    If (Not String.IsNullOrEmpty(V2EncryptedPassword)) Then
      jsonString += "," + Chr(34) + "P2" + Chr(34) + ":" + Chr(34) + V2EncryptedPassword + Chr(34) 'PW for AES with tenant keys
    End If
    ' WT and WP are written only when an SSID is present, so a barcode without WS never carries
    ' WiFi auth or password members.
    If (Not String.IsNullOrEmpty(WIFIssid)) Then
      jsonString += "," + Chr(34) + "WS" + Chr(34) + ":" + Chr(34) + WIFIssid + Chr(34) 'SSID
      jsonString += "," + Chr(34) + "WT" + Chr(34) + ":" + Chr(34) + WIFIAuthType.ToString + Chr(34) 'Auth type
      If (Not String.IsNullOrEmpty(WIFIEncryptedPassword)) Then
        jsonString += "," + Chr(34) + "WP" + Chr(34) + ":" + Chr(34) + WIFIEncryptedPassword + Chr(34) 'WIFIencrypted pwd with terminal AES to scan as text 
      End If
    End If
    If (Not String.IsNullOrEmpty(EventRestriction)) Then
      jsonString += "," + Chr(34) + "ED" + Chr(34) + ":" + Chr(34) + EventRestriction + Chr(34) 'ED
    End If
    ' Zero means no limit and omits the key; otherwise the value is milliseconds since 1970-01-01,
    ' written as a quoted decimal string.
    If (BarcodeValidUntil <> 0) Then
      jsonString += "," + Chr(34) + "BV" + Chr(34) + ":" + Chr(34) + BarcodeValidUntil.ToString + Chr(34) 'Reference to the UTC time (Should be 1970-01-01)
    End If
    If (ConfigValidUntil <> 0) Then
      jsonString += "," + Chr(34) + "CV" + Chr(34) + ":" + Chr(34) + ConfigValidUntil.ToString + Chr(34) 'Reference to the UTC time (Should be 1970-01-01)
    End If
    If (includeFingerprint) Then
      ' The fingerprint input is the JSON closed with }, stripped of spaces, CR, LF and tabs, with
      ' the SSID's own spaces restored; e.g. SSID "My Net" is hashed as "My Net" while spaces
      ' elsewhere are dropped.
      Dim ToToBeSigned As String = RemoveWhiteSpace(jsonString + "}")
      ToToBeSigned = FixWiFiSsidIfNeeded(ToToBeSigned)
      Dim sha1 As New SHA1CryptoServiceProvider
      ' SHA-1 yields 20 bytes, which Base64 turns into a 28-character FP value placed just before
      ' the closing brace.
      Dim hash As Byte() = sha1.ComputeHash(System.Text.Encoding.UTF8.GetBytes(ToToBeSigned + _fps))
      Dim base64hash = Convert.ToBase64String(hash)
      jsonString += "," + Chr(34) + "FP" + Chr(34) + ":" + Chr(34) + base64hash + Chr(34)
    End If
    'Do not add signature here, used later, when signing reading data
    jsonString += "}"
    Return jsonString
  End Function

  ''' <summary>
  ''' After whitespace stripping, finds the WS value (e.g. "MyNet") and replaces it with the stored
  ''' WIFIssid ("My Net"). Any exception returns the input unchanged, so the hash then covers the
  ''' stripped SSID.
  ''' </summary>
  Private Function FixWiFiSsidIfNeeded(jsonString As String) As String
    Try
      Dim startIdx As Integer = jsonString.IndexOf("," + Chr(34) + "WS" + Chr(34) + ":")
      If startIdx > -1 Then
        Dim EndIDX As Integer
        ' Searching from startIdx + 8 skips the six-character ,"WS": prefix, the opening quote and
        ' the first value character, so the next quote found closes the value.
        EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
        Dim SSID As String
        SSID = jsonString.Substring(startIdx, EndIDX - startIdx)
        SSID = SSID.Replace("," + Chr(34) + "WS" + Chr(34) + ":", "").Replace(Chr(34), "")
        jsonString = jsonString.Replace(SSID, WIFIssid)
      End If
      Return jsonString
    Catch ex As Exception
      Return jsonString
    End Try
  End Function

  ''' <summary>
  ''' Rebuilds the fingerprinted JSON, drops its final } and appends SE. ConfigBarcodeHandler later
  ''' verifies SE as an RSA signature over the compact text before SE, so FP is part of the signed
  ''' data.
  ''' </summary>
  Public Function AddSignatureToFingerprintedJSON(signature As String) As String
    'called again only with fingerprinted json
    Dim json As String = GetUnsignedJson(True)
    Dim jsonString As String = json.Remove(json.Length - 1, 1) + "," + Chr(34) + "SE" + Chr(34) + ":" + Chr(34) + signature + Chr(34)
    jsonString += "}"
    Return jsonString
  End Function

  ''' <summary>
  ''' When FP or SE is missing, its getter returns an empty string and the Replace looks for an
  ''' empty-valued member, which normally leaves the text unchanged.
  ''' </summary>
  Private Function GetPayloadString(fullString As String) As String
    Dim jsonString As String
    jsonString = fullString.Replace("," + Chr(34) + "FP" + Chr(34) + ":" + Chr(34) + GetFingerprint(fullString) + Chr(34), "")
    jsonString = jsonString.Replace("," + Chr(34) + "SE" + Chr(34) + ":" + Chr(34) + GetSignature(fullString) + Chr(34), "")
    Return jsonString
  End Function

  Private Function GetSignature(jsonString As String) As String
    Dim signature As String
    ' Uses the same +8 offset scheme as FixWiFiSsidIfNeeded; returns an empty string when there is
    ' no SE member.
    Dim startIdx As Integer = jsonString.IndexOf("," + Chr(34) + "SE" + Chr(34) + ":")
    If startIdx > -1 Then
      Dim EndIDX As Integer
      EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
      Dim SignString As String
      SignString = jsonString.Substring(startIdx, EndIDX - startIdx)
      signature = SignString.Replace("," + Chr(34) + "SE" + Chr(34) + ":", "").Replace(Chr(34), "")
    Else
      signature = ""
    End If
    Return signature
  End Function

  Private Function GetFingerprint(jsonString As String) As String
    Dim fingerprint As String
    ' Same scheme as GetSignature, for the FP member; returns an empty string when FP is absent.
    Dim startIdx As Integer = jsonString.IndexOf("," + Chr(34) + "FP" + Chr(34) + ":")
    If startIdx > -1 Then
      Dim EndIDX As Integer
      EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
      Dim FPstring As String
      FPstring = jsonString.Substring(startIdx, EndIDX - startIdx)
      fingerprint = FPstring.Replace("," + Chr(34) + "FP" + Chr(34) + ":", "").Replace(Chr(34), "")
    Else
      fingerprint = ""
    End If
    Return fingerprint
  End Function

  Private Function RemoveWhiteSpace(inStr As String) As String
    ' Only space, CR, LF and tab are removed, including inside values, which is why the SSID has
    ' to be put back before hashing.
    Return inStr.Replace(" ", "").Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "")
  End Function

  ''' <summary>
  ''' BT, UN, TN and URL are read without presence checks, so the text must contain them. PW, ED, BV
  ''' and CV are optional and leave their fields untouched when missing, and a BT other than C1 or
  ''' C2 leaves Version as it was.
  ''' </summary>
  Public Sub FromJSON(jsonString As String)
    'BC is valid JSON already parsed by CheckJSON(BC)
    ' version
    Dim startIdx As Integer = jsonString.IndexOf(Chr(34) + "BT" + Chr(34) + ":")
    ' BT follows { with no comma, so its prefix "BT": is five characters; the opening quote is at
    ' +5 and C2 fills +6 and +7, making +8 exactly the closing quote.
    Dim EndIDX As Integer = jsonString.IndexOf(Chr(34), startIdx + 8)
    Dim VersionString As String
    VersionString = jsonString.Substring(startIdx, EndIDX - startIdx)
    VersionString = VersionString.Replace(Chr(34) + "BT" + Chr(34) + ":", "").Replace(Chr(34), "").Trim()
    If VersionString = "C1" Then Version = eVersion.C1
    If VersionString = "C2" Then Version = eVersion.C2
    ' username 
    startIdx = jsonString.IndexOf("," + Chr(34) + "UN" + Chr(34) + ":")
    EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
    Username = jsonString.Substring(startIdx, EndIDX - startIdx)
    Username = Username.Replace("," + Chr(34) + "UN" + Chr(34) + ":", "").Replace(Chr(34), "").TrimStart()

    ' PW for V1
    startIdx = jsonString.IndexOf("," + Chr(34) + "PW" + Chr(34) + ":")
    If startIdx > -1 Then
      EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
      V1EncryptedPassword = jsonString.Substring(startIdx, EndIDX - startIdx)
      V1EncryptedPassword = V1EncryptedPassword.Replace("," + Chr(34) + "PW" + Chr(34) + ":", "").Replace(Chr(34), "").TrimStart()
    End If

    ' terminal
    startIdx = jsonString.IndexOf("," + Chr(34) + "TN" + Chr(34) + ":")
    EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
    Dim TerminalStr As String
    TerminalStr = jsonString.Substring(startIdx, EndIDX - startIdx)
    TerminalStr = TerminalStr.Replace("," + Chr(34) + "TN" + Chr(34) + ":", "").Replace(Chr(34), "")
    ' Only digits survive, so a TN value of "0 12" becomes "012" and then 12.
    Terminal = GetIntOnly(TerminalStr)

    ' URL
    startIdx = jsonString.IndexOf("," + Chr(34) + "URL" + Chr(34) + ":")
    ' The ,"URL": prefix is seven characters, one longer than the others, hence +9 instead of +8.
    EndIDX = jsonString.IndexOf(Chr(34), startIdx + 9)
    Url = jsonString.Substring(startIdx, EndIDX - startIdx)
    Url = Url.Replace("," + Chr(34) + "URL" + Chr(34) + ":", "").Replace(Chr(34), "").TrimStart()

    ' ED
    startIdx = jsonString.IndexOf("," + Chr(34) + "ED" + Chr(34) + ":")
    If startIdx > -1 Then
      EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
      EventRestriction = jsonString.Substring(startIdx, EndIDX - startIdx)
      EventRestriction = EventRestriction.Replace("," + Chr(34) + "ED" + Chr(34) + ":", "").Replace(Chr(34), "").TrimStart()
    End If

    ' Any failure while parsing BV or CV, such as a value with no digits, is rethrown as one
    ' ApplicationException without the original cause.
    Try
      ' BV
      startIdx = jsonString.IndexOf("," + Chr(34) + "BV" + Chr(34) + ":")
      If startIdx > -1 Then
        EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
        Dim BVstring As String = jsonString.Substring(startIdx, EndIDX - startIdx)
        BVstring = BVstring.Replace("," + Chr(34) + "BV" + Chr(34) + ":", "").Replace(Chr(34), "")
        _BarcodeValidUntil = GetLongOnly(BVstring)
      End If

      'CV
      startIdx = jsonString.IndexOf("," + Chr(34) + "CV" + Chr(34) + ":")
      If startIdx > -1 Then
        EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
        Dim CVstring As String = jsonString.Substring(startIdx, EndIDX - startIdx)
        CVstring = CVstring.Replace("," + Chr(34) + "CV" + Chr(34) + ":", "").Replace(Chr(34), "")
        _ConfigValidUntil = GetLongOnly(CVstring)
      End If
    Catch ex As Exception
      Throw New ApplicationException("Could not parse BV and CV values.")
    End Try

  End Sub

  ''' <summary>
  ''' Concatenates every digit run and converts the result, so "T-0042" gives "0042" and then 42,
  ''' losing signs and separators. With no digits, Convert.ToInt32 gets an empty string and throws
  ''' FormatException; more than ten digits can overflow.
  ''' </summary>
  Private Shared Function GetIntOnly(value As String) As Int32
    Dim result As String = String.Empty
    For Each m As Match In Regex.Matches(value, "\d+")
      result += m.ToString()
    Next
    Return Convert.ToInt32(result)
  End Function

  ''' <summary>
  ''' Same digit extraction as GetIntOnly; an empty result makes CLng throw InvalidCastException,
  ''' which FromJSON turns into its BV/CV ApplicationException.
  ''' </summary>
  Private Shared Function GetLongOnly(value As String) As Long
    Dim result As String = String.Empty
    For Each m As Match In Regex.Matches(value, "\d+")
      result += m.ToString()
    Next
    Return CLng(result)
  End Function

  ''' <summary>
  ''' Runs the shared parse first; everything after it happens only for C2, so for C1 the key and
  ''' checkFingerprint are ignored.
  ''' </summary>
  Public Sub FromJSON(jsonString As String, aesKey32B As Byte(), checkFingerprint As Boolean)
    'BC is valid JSON already parsed by CheckJSON(BC)
    'Same as from xml - version, user terminal, url
    FromJSON(jsonString)
    'Now special items if version C2:
    Dim startIdx As Integer
    Dim EndIDX As Integer = 0

    If Version = eVersion.C2 Then
      ' FP
      If checkFingerprint Then
        Dim rcvFingerprint = GetFingerprint(jsonString)
        Dim payloadString As String
        ' Rebuilds the input the way GetUnsignedJson did: drop FP and SE, strip whitespace, then
        ' put the received SSID's spaces back, e.g. "MyNet" is replaced by "My Net".
        payloadString = GetPayloadString(jsonString)
        Dim rcvSsid As String = ""
        Dim wsIdx As Integer = payloadString.IndexOf("," + Chr(34) + "WS" + Chr(34) + ":")
        If wsIdx > -1 Then
          rcvSsid = payloadString.Substring(wsIdx, payloadString.IndexOf(Chr(34), wsIdx + 8) - wsIdx).Replace("," + Chr(34) + "WS" + Chr(34) + ":", "").Replace(Chr(34), "")
        End If
        payloadString = RemoveWhiteSpace(payloadString)
        If RemoveWhiteSpace(rcvSsid) <> "" Then payloadString = payloadString.Replace(RemoveWhiteSpace(rcvSsid), rcvSsid)

        Dim sha1 As New SHA1CryptoServiceProvider
        Dim hash As Byte() = sha1.ComputeHash(System.Text.Encoding.UTF8.GetBytes(payloadString + _fps))
        Dim calcFingerprint = Convert.ToBase64String(hash)
        ' A mismatch throws before anything is decrypted.
        If rcvFingerprint <> calcFingerprint Then Throw New ApplicationException("Config barcode fingerprint mismatch")
      End If
      ' PW for V2
      startIdx = jsonString.IndexOf("," + Chr(34) + "P2" + Chr(34) + ":")
      If startIdx > -1 Then
        EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
        V2EncryptedPassword = jsonString.Substring(startIdx, EndIDX - startIdx)
        V2EncryptedPassword = V2EncryptedPassword.Replace("," + Chr(34) + "P2" + Chr(34) + ":", "").Replace(Chr(34), "")
      End If

      ' Everything down to the end of this block depends on IV: without it no password is
      ' decrypted and WiFi, ED, BV and CV are not re-read here; ED, BV and CV still hold what the
      ' shared parse set.
      startIdx = jsonString.IndexOf("," + Chr(34) + "IV" + Chr(34) + ":")
      If startIdx > -1 Then
        EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
        IV = jsonString.Substring(startIdx, EndIDX - startIdx)
        IV = IV.Replace("," + Chr(34) + "IV" + Chr(34) + ":", "").Replace(Chr(34), "")
        ' IV is stored as Base64; the login and WiFi passwords share this IV and key, as in the
        ' constructors, which reuse one IV for both.
        Me.DecryptedPassword = Util.AesDec(V2EncryptedPassword, System.Convert.FromBase64String(Me.IV), aesKey32B)

        'IV exists
        ' new extension for wifi
        ' WIFI 
        ' SSID
        startIdx = jsonString.IndexOf("," + Chr(34) + "WS" + Chr(34) + ":")
        If startIdx > -1 Then
          EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
          WIFIssid = jsonString.Substring(startIdx, EndIDX - startIdx)
          WIFIssid = WIFIssid.Replace("," + Chr(34) + "WS" + Chr(34) + ":", "").Replace(Chr(34), "")
          ' WT
          startIdx = jsonString.IndexOf("," + Chr(34) + "WT" + Chr(34) + ":")
          If startIdx > -1 Then
            EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
            Dim AuthString As String = jsonString.Substring(startIdx, EndIDX - startIdx).Replace("," + Chr(34) + "WT" + Chr(34) + ":", "").Replace(Chr(34), "")
            ' Only WPA and WEP are mapped back; "nopass" or any other text leaves WIFIAuthType at
            ' its prior value, nopass on a new instance.
            If AuthString = "WPA" Then WIFIAuthType = eWIFIAuthType.WPA
            If AuthString = "WEP" Then WIFIAuthType = eWIFIAuthType.WEP
            ' WP
            startIdx = jsonString.IndexOf("," + Chr(34) + "WP" + Chr(34) + ":")
            If startIdx > -1 Then
              EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
              WIFIEncryptedPassword = jsonString.Substring(startIdx, EndIDX - startIdx)
              WIFIEncryptedPassword = WIFIEncryptedPassword.Replace("," + Chr(34) + "WP" + Chr(34) + ":", "").Replace(Chr(34), "")
              ' decrypt WIFI password
              Me.DecryptedWifiPassword = Util.AesDec(WIFIEncryptedPassword, System.Convert.FromBase64String(Me.IV), aesKey32B)
            End If
          End If
        End If

        ' ED
        startIdx = jsonString.IndexOf("," + Chr(34) + "ED" + Chr(34) + ":")
        If startIdx > -1 Then
          EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
          ' Read again without TrimStart, so this value replaces the trimmed one set by the shared
          ' parse.
          EventRestriction = jsonString.Substring(startIdx, EndIDX - startIdx)
          EventRestriction = EventRestriction.Replace("," + Chr(34) + "ED" + Chr(34) + ":", "").Replace(Chr(34), "")
        End If

        Try
          ' BV
          startIdx = jsonString.IndexOf("," + Chr(34) + "BV" + Chr(34) + ":")
          If startIdx > -1 Then
            EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
            Dim BVstring As String
            BVstring = jsonString.Substring(startIdx, EndIDX - startIdx)
            BVstring = BVstring.Replace("," + Chr(34) + "BV" + Chr(34) + ":", "").Replace(Chr(34), "")
            _BarcodeValidUntil = GetLongOnly(BVstring)
          End If

          'CV
          startIdx = jsonString.IndexOf("," + Chr(34) + "CV" + Chr(34) + ":")
          If startIdx > -1 Then
            EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
            Dim CVstring As String
            CVstring = jsonString.Substring(startIdx, EndIDX - startIdx)
            CVstring = CVstring.Replace("," + Chr(34) + "CV" + Chr(34) + ":", "").Replace(Chr(34), "")
            _ConfigValidUntil = GetLongOnly(CVstring)
          End If
        Catch ex As Exception
          Throw New ApplicationException("Could not parse BV and CV values.")
        End Try
      End If

      ' FP
      startIdx = jsonString.IndexOf("," + Chr(34) + "FP" + Chr(34) + ":")
      ' Fingerprint is stored only for C2 text; for C1 it stays unset.
      If startIdx > -1 Then
        EndIDX = jsonString.IndexOf(Chr(34), startIdx + 8)
        Fingerprint = jsonString.Substring(startIdx, EndIDX - startIdx)
        Fingerprint = Fingerprint.Replace("," + Chr(34) + "FP" + Chr(34) + ":", "").Replace(Chr(34), "")
      End If
    End If

  End Sub

  Public Sub New()
  End Sub

  ''' <summary>
  ''' Produces no IV or P2; the password is kept only in the legacy Util.eP form.
  ''' </summary>
  Public Sub New(user As String, plaintextPassword As String, terminalNr As Int32, url As String)
    'This creates the traditional C1 barcode
    Me.Url = url
    Version = eVersion.C1
    Username = user
    Terminal = terminalNr
    V1EncryptedPassword = Util.eP(plaintextPassword) 'encrypted with legacy single password
  End Sub

  ''' <summary>
  ''' For C2, a new random 16-byte IV is drawn for each instance and stored as Base64, and P2 is
  ''' AES-encrypted under aesKey32B. With previousVersionCompatibility, PW is also written, so the
  ''' JSON carries both forms. aesKey32B is not used for C1.
  ''' </summary>
  Public Sub New(version As eVersion,
                 user As String,
                 plaintextPassword As String,
                 terminalNr As Int32,
                 url As String,
                 aesKey32B As Byte(),
                 previousVersionCompatibility As Boolean)

    Me.Url = url
    Me.Version = version
    Username = user
    Terminal = terminalNr

    Select Case version
      Case eVersion.C1
        V1EncryptedPassword = Util.eP(plaintextPassword) 'encrypted with fixed AES key
      Case eVersion.C2
        If previousVersionCompatibility Then V1EncryptedPassword = Util.eP(plaintextPassword) 'encrypted with fixed AES key
        Dim ivb As Byte() = Crypt2018.GetRandomBytes(16)
        Me.IV = Convert.ToBase64String(ivb)
        V2EncryptedPassword = Util.AesEnc(plaintextPassword, ivb, aesKey32B) 'encrypted with terminal AES keys
    End Select
  End Sub

  ''' <summary>
  ''' WiFi data is added only for C2, encrypting the WiFi password with the IV already created by
  ''' the base constructor; for C1 the WiFi arguments are ignored.
  ''' </summary>
  Public Sub New(version As eVersion,
                 user As String,
                 plaintextPassword As String,
                 terminalNr As Int32,
                 url As String,
                 aesKey32B As Byte(),
                 wifiSSID As String,
                 wifiPlaintextPassword As String,
                 wifiAuthType As eWIFIAuthType,
                 previousVersionCompatibility As Boolean)

    Me.New(version, user, plaintextPassword, terminalNr, url, aesKey32B, previousVersionCompatibility)

    Select Case version
      Case eVersion.C2
        Me.WIFIAuthType = wifiAuthType
        Me.WIFIssid = wifiSSID
        Dim ivb As Byte() = Convert.FromBase64String(Me.IV)
        WIFIEncryptedPassword = Util.AesEnc(wifiPlaintextPassword, ivb, aesKey32B) 'encrypted with terminal AES keys
    End Select

  End Sub


  ''' <summary>
  ''' Like the WiFi constructor, but also sets the event restriction and validity limits, again only
  ''' for C2.
  ''' </summary>
  Public Sub New(version As eVersion,
                 user As String,
                 plaintextPassword As String,
                 terminalNr As Int32,
                 url As String,
                 aesKey32B As Byte(),
                 wifiSSID As String,
                 wifiPlaintextPassword As String,
                 wifiAuthType As eWIFIAuthType,
                 eventRestriction As String,
                 barcodeValidUntilUTC As Date,
                 configValidUntilUTC As Date,
                 previousVersionCompatibility As Boolean)

    Me.New(version, user, plaintextPassword, terminalNr, url, aesKey32B, previousVersionCompatibility)

    Select Case version
      Case eVersion.C2
        Me.WIFIAuthType = wifiAuthType
        Me.WIFIssid = wifiSSID
        Dim ivb As Byte() = Convert.FromBase64String(Me.IV)
        WIFIEncryptedPassword = Util.AesEnc(wifiPlaintextPassword, ivb, aesKey32B) 'encrypted with terminal AES keys
        Me.EventRestriction = eventRestriction
        ' A Date compared with Nothing is compared with Date.MinValue, so a default Date keeps the
        ' limit at zero and out of the JSON; 1970-01-02 00:00 would store 86400000.
        If barcodeValidUntilUTC > Nothing Then BarcodeValidUntil = UTCDateToJavaTimestamp(barcodeValidUntilUTC)
        If configValidUntilUTC > Nothing Then ConfigValidUntil = UTCDateToJavaTimestamp(configValidUntilUTC)
    End Select

  End Sub

    Public Property Fingerprint() As String
        Get
            Return _Fingerprint
        End Get
        Set(ByVal Value As String)
            _Fingerprint = Value
        End Set
    End Property

    Public Property EventRestriction() As String
        Get
            Return _EventRestriction
        End Get
        Set(ByVal Value As String)
            _EventRestriction = Value
        End Set
    End Property

    Public Property BarcodeValidUntil() As Long
        Get
            Return _BarcodeValidUntil
        End Get
        Set(ByVal Value As Long)
            _BarcodeValidUntil = Value
        End Set
    End Property

    Public Property ConfigValidUntil() As Long
        Get
            Return _ConfigValidUntil
        End Get
        Set(ByVal Value As Long)
            _ConfigValidUntil = Value
        End Set
    End Property

    Public ReadOnly Property ConfigValidUntilUTC() As Date
        Get
            ' Zero maps to Nothing, which for Date is Date.MinValue, matching the zero test
            ' GetUnsignedJson uses to omit the key.
            If (_ConfigValidUntil = 0) Then
                Return Nothing
            Else
                Return JavaTimestampToUTCDate(_ConfigValidUntil)
            End If
        End Get
    End Property

    Public ReadOnly Property BarcodeValidUntilUTC() As Date
        Get
            ' Same zero-to-Nothing rule as ConfigValidUntilUTC.
            If (_BarcodeValidUntil = 0) Then
                Return Nothing
            Else
                Return JavaTimestampToUTCDate(_BarcodeValidUntil)
            End If
        End Get
    End Property

    Public Property Version() As eVersion
        Get
            Return _Version
        End Get
        Set(ByVal Value As eVersion)
            _Version = Value
        End Set
    End Property

    Public Property Username() As String
        Get
            Return _username
        End Get
        Set(ByVal Value As String)
            _username = Value
        End Set
    End Property

    Public Property V1EncryptedPassword() As String
        Get
            Return _V1EncryptedPassword
        End Get
        Set(ByVal Value As String)
            _V1EncryptedPassword = Value
        End Set
    End Property

    Public Property V2EncryptedPassword() As String
        Get
            Return _V2EncryptedPassword
        End Get
        Set(ByVal Value As String)
            _V2EncryptedPassword = Value
        End Set
    End Property

    Public Property Terminal() As Int32
        Get
            Return _terminal
        End Get
        Set(ByVal Value As Int32)
            _terminal = Value
        End Set
    End Property

  Public Property Url() As String
    Get
      Return _url
    End Get
    Set(ByVal Value As String)
      _url = Value
    End Set
  End Property


    Public Property WIFIAuthType() As eWIFIAuthType
        Get
            Return _wifiAuthType
        End Get
        Set(ByVal Value As eWIFIAuthType)
            _wifiAuthType = Value
        End Set
    End Property

    Public Property WIFIssid() As String
    Get
      Return _wifiSSID
    End Get
    Set(ByVal Value As String)
      _wifiSSID = Value
    End Set
  End Property

    Public Property WIFIEncryptedPassword() As String
        Get
            Return _wifiEncryptedPassword
        End Get
        Set(ByVal Value As String)
            _wifiEncryptedPassword = Value
        End Set
    End Property

    Public Property IV() As String
        Get
            Return _IV
        End Get
        Set(ByVal Value As String)
            _IV = Value
        End Set
    End Property

    ''' <summary>
    ''' XmlIgnore keeps this out of XML serialization, so XML barcode text cannot supply it;
    ''' ExtractBarcodeData sets it from its own check.
    ''' </summary>
    <System.Xml.Serialization.XmlIgnore()> _
    Public Property SignatureChecked() As Boolean
    Get
      Return _signatureChecked
    End Get
    Set(ByVal Value As Boolean)
      _signatureChecked = Value
    End Set
  End Property

End Class
