' Checks and decodes a scanned configuration barcode in XML or JSON form. ImportPublicKey has to
' run first for signatures to be checked. ExtractBarcodeData then picks the format by prefix,
' verifies an RSA/SHA-1 signature over the content without its signature, and either deserializes
' the XML or passes the JSON to ConfigBarcode.FromJSON with fingerprint checking. Barcodes that
' are unsigned or fail verification are accepted only when the caller allows it, and the outcome
' is stored on the result's SignatureChecked.
Imports System.Security.Cryptography
Imports System.Text
Imports System.Xml

Public Class ConfigBarcodeHandler
  Private _cryptoProvider As RSACryptoServiceProvider
  Private _deSerializer As System.Xml.Serialization.XmlSerializer

  Public Sub New()
    ' Built once per handler and reused for every XML barcode.
    _deSerializer = New Xml.Serialization.XmlSerializer(GetType(ConfigBarcode))
  End Sub

  ''' <summary>
  ''' Replaces any earlier key; the text must be a Base64 CSP blob, otherwise the decode or the
  ''' import throws.
  ''' </summary>
  Public Sub ImportPublicKey(base64pubKey As String)
    _cryptoProvider = New RSACryptoServiceProvider()
    _cryptoProvider.ImportCspBlob(Convert.FromBase64String(base64pubKey))
  End Sub

  ''' <summary>
  ''' Empty or null input returns Nothing. Without an imported key, signatureCheckedOk stays False,
  ''' so the call succeeds only when allowUnsignedBarcodes is True. aesKey is used only on the JSON
  ''' path.
  ''' </summary>
  Public Function ExtractBarcodeData(ByVal bcString As String, ByVal allowUnsignedBarcodes As Boolean, ByVal aesKey() As Byte) As ConfigBarcode
    If String.IsNullOrEmpty(bcString) Then Return Nothing
    Dim cbc As ConfigBarcode
    Dim signatureCheckedOk As Boolean

    If CheckXML(bcString) Then
      'Check signature 
      signatureCheckedOk = (_cryptoProvider IsNot Nothing) AndAlso VerifyXMLSignature(bcString)
      If signatureCheckedOk = False AndAlso allowUnsignedBarcodes = False Then Throw New EVACException(EVACException.eErrorCode.CL_signature_verification_failed)
      'Decode config barcode data
      cbc = DeserializeXML(RemoveSignature(bcString))
    ElseIf CheckJSON(bcString) Then
      'Check signature 
      signatureCheckedOk = _cryptoProvider IsNot Nothing AndAlso VerifyJSONSignature(bcString)
      If signatureCheckedOk = False AndAlso allowUnsignedBarcodes = False Then Throw New EVACException(EVACException.eErrorCode.CL_signature_verification_failed)
      'Decode config barcode data
      cbc = New ConfigBarcode
      ' Fingerprint checking is always requested here, so C2 JSON without a matching FP throws
      ' even when unsigned barcodes are allowed.
      cbc.FromJSON(bcString, aesKey, True)
    Else
      Throw New ApplicationException("Unknown barcode format")
    End If
    cbc.SignatureChecked = signatureCheckedOk
    Return cbc

  End Function

  ' Static 
  Public Shared Function CheckConfigBarcode(bc As String) As Boolean 'XML or JSON
    ' Or evaluates both checks; a match on either one counts.
    Return CheckJSON(bc) Or CheckXML(bc)
  End Function

  Public Shared Function CheckPubKey(bc As String) As Boolean
    ' Only 200-character strings are considered, and they must then decode from Base64 and import
    ' as a CSP blob.
    If bc.Length <> 200 Then Return False
    Try
      Dim key = Convert.FromBase64String(bc)
      Using csp As New RSACryptoServiceProvider
        csp.ImportCspBlob((key))
      End Using
    Catch ex As Exception
      Return False
    End Try
    Return True
  End Function

  Public Shared Function CheckWifiCode(bc As String) As Boolean
    Try
      If String.IsNullOrEmpty(bc) Then Return False
      Return CheckWifi(bc)
    Catch ex As Exception
      Return False
    End Try

  End Function

  ''' <summary>
  ''' Whitespace is removed before SE is cut, so the signature is checked against the compact form.
  ''' The Substring stops one character short of the end, so {...,"SE":"abc"} loses ,"SE":"abc" and
  ''' keeps its closing brace.
  ''' </summary>
  Private Function GetPayloadJSON(jsonString As String) As String
    jsonString = RemoveWhiteSpace(jsonString)
    If jsonString.Contains("," + Chr(34) + "SE" + Chr(34) + ":") = False Then Return jsonString 'not yet signed
    Dim startIdx As Integer = jsonString.IndexOf("," + Chr(34) + "SE" + Chr(34) + ":")
    Dim SignString As String
    SignString = jsonString.Substring(startIdx, jsonString.Length - startIdx - 1)
    jsonString = jsonString.Replace(SignString, "")
    Return jsonString
  End Function

  Private Function GetSignatureString(jsonString As String) As String 'Base64string
    If jsonString.Contains("," + Chr(34) + "SE" + Chr(34) + ":") = False Then Return "" 'not yet signed
    Dim startIdx As Integer = jsonString.IndexOf("," + Chr(34) + "SE" + Chr(34) + ":")
    Dim SignString As String
    SignString = jsonString.Substring(startIdx, jsonString.Length - startIdx - 1)
    Return SignString.Replace("," + Chr(34) + "SE" + Chr(34) + ":", "").Replace(Chr(34), "")
  End Function

  Private Function RemoveWhiteSpace(inStr As String) As String
    Return inStr.Replace(" ", "").Replace(vbCr, "").Replace(vbLf, "").Replace(vbTab, "")
  End Function

  Private Function RemoveSignature(ByVal signedString As String) As String
    Dim xd As New XmlDocument
    ' PreserveWhitespace keeps InnerXml in the original formatting apart from the removed element,
    ' which VerifyXMLSignature then hashes; the null resolver stops external resources from being
    ' fetched.
    xd.PreserveWhitespace = True
    xd.XmlResolver = Nothing
    xd.LoadXml(signedString)
    Dim nl As XmlNodeList = xd.GetElementsByTagName("Signature")
    If nl.Count > 0 Then xd.DocumentElement.RemoveChild(DirectCast(nl(0), XmlElement))
    Return xd.InnerXml
  End Function


  Private Function DeserializeXML(BC As String) As ConfigBarcode

    Dim reader As IO.TextReader = New IO.StringReader(BC)
    Return CType(_deSerializer.Deserialize(reader), ConfigBarcode)
  End Function

  Private Function VerifyXMLSignature(ByVal signedString As String) As Boolean
    Dim xd As New XmlDocument
    xd.PreserveWhitespace = True
    xd.XmlResolver = Nothing
    xd.LoadXml(signedString)
    Dim nl As XmlNodeList = xd.GetElementsByTagName("Signature")
    If nl.Count = 0 Then Return False
    ' The first Signature element's text is read as Base64; the signed data is the UTF-8 of the
    ' document with that element removed.
    Dim signature As String = DirectCast(nl(0), XmlElement).InnerText
    Dim origData As Byte() = Encoding.UTF8.GetBytes(RemoveSignature(signedString))
    Dim sigData As Byte() = Convert.FromBase64String(signature)
    'Check the signature on the document data
    Return _cryptoProvider.VerifyData(origData, New SHA1CryptoServiceProvider, sigData)
  End Function

  Private Function VerifyJSONSignature(signedString As String) As Boolean
    Dim signature As String = GetSignatureString(signedString)
    If signature = "" Then Return False
    Dim origData As Byte() = Encoding.UTF8.GetBytes(GetPayloadJSON(signedString))
    Dim sigData As Byte() = Convert.FromBase64String(signature)
    'Check the signature on the document data
    Return _cryptoProvider.VerifyData(origData, New SHA1CryptoServiceProvider, sigData)

  End Function

  Private Function IsSigned(ByVal BC As String) As Boolean
    If BC.Contains("<Signature") OrElse BC.Contains("," + Chr(34) + "SE" + Chr(34) + ":") Then
      Return True
    Else
      Return False
    End If
  End Function

  Private Shared Function CheckXML(BC As String) As Boolean
    ' Detection uses only a prefix and a minimum length, so XML must begin exactly with
    ' <ConfigBarcode>, with no leading declaration or whitespace.
    If BC.Length > 100 AndAlso BC.StartsWith("<ConfigBarcode>") Then
      Return True
    Else
      Return False
    End If
  End Function

  Private Shared Function CheckWifi(BC As String) As Boolean
    If BC.StartsWith("WIFI:") AndAlso BC.EndsWith(";") Then
      Return True
    Else
      Return False
    End If
  End Function

  Private Shared Function CheckJSON(BC As String) As Boolean
    ' JSON must begin exactly with {"BT": with no spaces and be longer than 50 characters.
    If BC.Length > 50 AndAlso BC.StartsWith("{" + Chr(34) + "BT" + Chr(34) + ":") Then
      Return True
    Else
      Return False
    End If
  End Function
End Class
