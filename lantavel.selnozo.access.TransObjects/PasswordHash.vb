Public Class PasswordHash

#Region "CreateHash"
    ''' <summary>
    ''' Hash the password and salt. Perform two extra iterations to be compliant with oldskool EVACS passwords and BASE64-encode the binary output always as String.
    ''' </summary>
    ''' <param name="stringToHash">the String to be hashed (UTF16 Unicode).</param>
    ''' <param name="salt">case salt = '0' : returns the given password as it appeared without hashing for backward compatibilty</param>
    ''' <param name="hashVersion">set in defined client (eg.cash)</param>
    ''' <returns>the hashed string</returns>
    ''' <remarks>this method is used to save a password, it should never be used to create a password.</remarks>
    Public Shared Function CreateHash(ByVal stringToHash As String, ByVal salt As String, ByVal hashVersion As Integer) As String
        If salt = "0" Then
            Return stringToHash
        Else
            If stringToHash.Length < 4 Then
                stringToHash &= "2!g."
            End If
            Dim l As Integer = stringToHash.Length - 2
            Dim r As String
            Select Case hashVersion
                Case 0
                    r = stringToHash.Substring(0, l) & salt & stringToHash.Substring(l - 2, 2)
                Case 1
                    r = stringToHash.Substring(0, l) & salt & stringToHash.Substring(l, 2)
                Case Else
                    Throw New ApplicationException("Illegal hash version (" & hashVersion & ")")
            End Select

            Dim encoder As System.Text.UnicodeEncoding = New System.Text.UnicodeEncoding()
            Dim sha1 As System.Security.Cryptography.SHA1Managed = New System.Security.Cryptography.SHA1Managed()
            Return Convert.ToBase64String(sha1.ComputeHash(encoder.GetBytes(r)))
        End If
    End Function
#End Region

#Region "GenerateSalt"
    ''' <summary>
    ''' generate a random salt
    ''' </summary>
    ''' <returns>salt a base64 coded string</returns>
    ''' <remarks>generate a new random salt each time a user changes the password. be aware that this could take more than one secs on a pocket PC.</remarks>
    Public Shared Function GenerateSalt() As String
        Dim m = New System.Security.Cryptography.RijndaelManaged
        Dim s = New System.Security.Cryptography.MD5CryptoServiceProvider
        Return Convert.ToBase64String(s.ComputeHash(m.Key))
    End Function
#End Region

#Region "GetHashVersion"
    ''' <summary>
    ''' the hash version is dependent on the server version (at download)
    ''' </summary>
    ''' <returns>0: login with EC or 32 char MD5, backward compabilities for server version >=1.2.3.7, 1: PreSalt (CashSalt, eviction, etc) </returns>
    Public Shared Function GetHashVersion(ByVal serverInfo As TransDef.ServerInfoRX) As Integer
        Dim serverVersion As New Version(serverInfo.version)
        If serverVersion.CompareTo(New Version(1, 2, 3, 7)) < 0 Then Return 0 Else Return 1
    End Function
#End Region

#Region "IsValidPassword"
    ''' <summary>
    ''' use this function to check the passwords validity
    ''' </summary>
    ''' <param name="user">Selected user (ID and hash and salt)</param>
    ''' <param name="password">typed in password</param>
    ''' <returns>true if the hash(salt-password) matches the stored hash</returns>
    Public Shared Function IsValidPassword(ByVal user As UserItem, ByVal password As String) As Boolean
        Return user.PassHash = CreateHash(password, user.PassHashSalt, user.HashVersion)
    End Function
#End Region

End Class
