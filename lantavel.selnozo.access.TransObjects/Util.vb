' Wraps Windows CE coredll calls and the desktop kernel32 power query behind shared helpers that
' report memory, system and battery state and set the system clock. The same class also encrypts
' and decrypts strings and byte buffers with Rijndael. Memory text flows from the native
' MEMORYSTATUS through GetGlobalMemoryStatus into GetMemString. Battery queries go by client OS
' type either to the CE extended calls or to the PowerState class. CE battery reads reuse shared
' native buffers and a shared flag: once the EX2 call fails, every later call uses the older EX
' call. A lock-guarded pool of MD5 providers does all hashing here, including the key derivation
' for Ep5, Dp5 and Ep6 and the IV derivation for dP_Light.
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.ComponentModel
Imports System.Security.Cryptography
Imports System.IO
Public Class Util
#Region "CE PK PartnerAPI"

#Region "Nested Type: MEMORYSTATUS"

    ''' <summary>
    ''' Field order mirrors the native structure that GlobalMemoryStatus fills by reference. The
    ''' readers here use only the physical and virtual total and available counts.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Structure MEMORYSTATUS
        Public dwLength As UInteger
        Public dwMemoryLoad As UInteger
        Public dwTotalPhys As UInteger
        Public dwAvailPhys As UInteger
        Public dwTotalPageFile As UInteger
        Public dwAvailPageFile As UInteger
        Public dwTotalVirtual As UInteger
        Public dwAvailVirtual As UInteger
    End Structure

#End Region

#Region "Nested Type: SYSTEM_INFO"

    ''' <summary>
    ''' Filled by GetSystemInfo, with every field declared as a 32-bit UInteger. GetSystemInfoString
    ''' reads only dwOemId and dwProcessorType.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Structure SYSTEM_INFO
        Public dwOemId As UInteger
        Public dwPageSize As UInteger
        Public lpMinimumApplicationAddress As UInteger
        Public lpMaximumApplicationAddress As UInteger
        Public dwActiveProcessorMask As UInteger
        Public dwNumberOfProcessors As UInteger
        Public dwProcessorType As UInteger
        Public dwAllocationGranularity As UInteger
        Public dwProcessorLevel As UInteger
        Public dwProcessorRevision As UInteger
    End Structure

#End Region

#Region "Nested Type: SYSTEM_POWER_STATUS_EX"

    ''' <summary>
    ''' Declared as a class and passed ByVal, so the marshaller hands the native call a reference it
    ''' fills in place. GetCEPowerStatus treats a return of 1 as success.
    ''' </summary>
    <CLSCompliant(False)> _
    Public Class SYSTEM_POWER_STATUS_EX
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As UInteger
        Public BatteryFullLifeTime As UInteger
        Public Reserved2 As Byte
        Public BackupBatteryFlag As Byte
        Public BackupBatteryLifePercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As UInteger
        Public BackupBatteryFullLifeTime As UInteger
    End Class

#End Region

#Region "Nested Type: SYSTEM_POWER_STATUS_EX2"

    'This class extends the original SYSTEM_POWER_STATUS_EX; that is,
    'it has the same data as SYSTEM_POWER_STATUS_EX and adds more fields.
    <CLSCompliant(False)> _
    Public Class SYSTEM_POWER_STATUS_EX2
        ' SYSTEM_POWER_STATUS_EX2 Fields
        Public ACLineStatus As Byte
        Public BatteryFlag As Byte
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As UInteger
        Public BatteryFullLifeTime As UInteger
        Public Reserved2 As Byte
        Public BackupBatteryFlag As Byte
        Public BackupBatteryLifePercent As Byte
        Public Reserved3 As Byte
        Public BackupBatteryLifeTime As UInteger
        Public BackupBatteryFullLifeTime As UInteger
        Public BatteryVoltage As UInteger
        Public BatteryCurrent As UInteger
        Public BatteryAverageCurrent As UInteger
        Public BatteryAverageInterval As UInteger
        Public BatterymAHourConsumed As UInteger
        Public BatteryTemperature As UInteger
        Public BackupBatteryVoltage As UInteger
        ''' <summary>
        ''' GetCEPowerStatus sends Marshal.SizeOf of this class as dwLen and requires the call to
        ''' return exactly that size, so adding, removing or reordering fields changes what counts
        ''' as success.
        ''' </summary>
        Public BatteryChemistry As Byte
    End Class

#End Region

#Region "Nested Type: SystemTime"

    ''' <summary>
    ''' Sequential layout of eight 16-bit fields, passed ByRef to SetSystemTime and SetLocalTime.
    ''' setTime fills it from a DateTime.
    ''' </summary>
    <CLSCompliant(False), StructLayout(LayoutKind.Sequential)> _
    Friend Structure SYSTEMTIME
        Friend wYear As UShort
        Friend wMonth As UShort
        Friend wDayOfWeek As UShort
        Friend wDay As UShort
        Friend wHour As UShort
        Friend wMinute As UShort
        Friend wSecond As UShort
        Friend wMilliseconds As UShort
    End Structure

#End Region

#Region "Private, constants"
    ''' <summary>
    ''' Passed as uiAction to SystemParametersInfo by GetPlatformName and GetOEMName to request text
    ''' into a StringBuilder buffer.
    ''' </summary>
    Private Const SPI_GETPLATFORMTYPE As Integer = 257
    Private Const SPI_GETOEMTYPE As Integer = 258

#End Region

#Region "Helperfunctions from CE PK"

    ''' <summary>
    ''' setTime calls this and does not inspect the returned value.
    ''' </summary>
    <DllImport("coredll.dll", EntryPoint:="SetSystemTime", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    <CLSCompliant(False)> _
    Friend Shared Function SetSystemTime(ByRef lpSystemTime As SYSTEMTIME) As UInteger
    End Function

    <DllImport("coredll.dll", EntryPoint:="SetLocalTime", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    <CLSCompliant(False)> _
    Friend Shared Function SetLocalTime(ByRef lpSystemTime As SYSTEMTIME) As UInteger
    End Function

    <DllImport("coredll.dll", EntryPoint:="GlobalMemoryStatus", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)> _
    Private Shared Function GlobalMemoryStatus(ByRef lpBuffer As MEMORYSTATUS) As Integer
    End Function

    <DllImport("coredll")> _
    Private Shared Sub GetSystemInfo(ByRef sysInfo As SYSTEM_INFO)
    End Sub

    ''' <summary>
    ''' pvParam is a StringBuilder so the native side can write text into its buffer. Callers pass
    ''' that buffer's capacity as uiParam.
    ''' </summary>
    <DllImport("coredll.dll")> _
    Private Shared Function SystemParametersInfo(ByVal uiAction As UInteger, _
                                                ByVal uiParam As UInteger, _
                                                ByVal pvParam As StringBuilder, _
                                                ByVal fWinIni As UInteger) As Integer
    End Function

    <DllImport("coredll")> _
    Private Shared Function GetSystemPowerStatusEx(ByVal lpSystemPowerStatus As SYSTEM_POWER_STATUS_EX, _
                                                   ByVal fUpdate As Boolean) As UInteger
    End Function

    ''' <summary>
    ''' dwLen carries the managed size of the structure. GetCEPowerStatus compares the returned
    ''' value with that same size.
    ''' </summary>
    <DllImport("coredll")> _
    Private Shared Function GetSystemPowerStatusEx2(ByVal lpSystemPowerStatus As SYSTEM_POWER_STATUS_EX2, _
                                                    ByVal dwLen As UInteger, _
                                                    ByVal fUpdate As Boolean) As UInteger
    End Function

#End Region

#End Region
#Region "HelperFunctions"

    ''' <summary>
    ''' True only when every bit set in question is also set in flags. For example, flags 6 (binary
    ''' 110) with question 2 gives 2 = 2, so True; with question 3 it gives 2 ≠ 3, so False. A
    ''' question of 0 is always True.
    ''' </summary>
    Public Shared Function HasFlag(ByVal flags As Integer, ByVal question As Integer) As Boolean
        Try
            Return ((flags And question) = question)
        Catch ex As Exception
            Throw New Exception("@HasFlag: " + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Copies each DateTime component into a UShort field. DayOfWeek maps Sunday to 0.
    ''' SetSystemTime reads the structure as UTC, and the DateTime's Kind is not checked, so callers
    ''' must pass a UTC value.
    ''' </summary>
    Friend Shared Sub setTime(ByVal utcTime As DateTime)
        Dim winTime As SYSTEMTIME
        With winTime
            .wYear = Convert.ToUInt16(utcTime.Year)
            .wMonth = Convert.ToUInt16(utcTime.Month)
            .wDayOfWeek = Convert.ToUInt16(utcTime.DayOfWeek)
            .wDay = Convert.ToUInt16(utcTime.Day)
            .wHour = Convert.ToUInt16(utcTime.Hour)
            .wMinute = Convert.ToUInt16(utcTime.Minute)
            .wSecond = Convert.ToUInt16(utcTime.Second)
            .wMilliseconds = Convert.ToUInt16(utcTime.Millisecond)
        End With
        SetSystemTime(winTime)
    End Sub

    ''' <summary>
    ''' Gets a few global memory stats, recent & total Memory in phys and virtual
    ''' </summary>
    ''' <remarks>Windows Memory vs Physical RAM!</remarks>
    <CLSCompliant(False)> _
    Public Shared Sub GetGlobalMemoryStatus(ByRef dwTotal As UInteger, _
                                          ByRef dwAvail As UInteger, _
                                          ByRef dwProcTotal As UInteger, _
                                          ByRef dwProcAvail As UInteger)
        ' Any exception is swallowed, which leaves the ByRef outputs as the caller passed them.
        ' GetMemString passes zeros, so a failure shows up there as zero values.
        Try
            Dim curStatus As MEMORYSTATUS = New MEMORYSTATUS()
            GlobalMemoryStatus(curStatus)
            dwTotal = curStatus.dwTotalPhys
            dwAvail = curStatus.dwAvailPhys
            dwProcTotal = curStatus.dwTotalVirtual
            dwProcAvail = curStatus.dwAvailVirtual
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Converts byte counts to megabytes rounded to digits places and reports used as total minus
    ''' available. For example, a total of 134217728 and 50331648 available gives 128 and 48, so the
    ''' result is "80 of 128MB RAM used". A digits value outside the range Math.Round accepts throws
    ''' inside the Try, and the function returns "".
    ''' </summary>
    Public Shared Function GetMemString(ByVal digits As Integer) As String
        Try
            Dim dwT As UInteger = 0
            Dim dwA As UInteger = 0
            Dim dwPT As UInteger = 0
            Dim dwPA As UInteger = 0
            GetGlobalMemoryStatus(dwT, dwA, dwPT, dwPA)
            Dim maxRam As Single = System.Math.Round(CType(dwT, Single) / (1024 * 1024), digits)
            Dim usedRam As Single = maxRam - System.Math.Round(CType(dwA, Single) / (1024 * 1024), digits)
            Return "" & usedRam & " of " & maxRam & "MB RAM used"
        Catch ex As Exception
            'n/a
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Defaults to four decimal places.
    ''' </summary>
    Public Shared Function GetMemString() As String
        Return GetMemString(4)
    End Function

    ''' <summary>
    ''' Builds a 32-byte key from the MD5 of _k51 in bytes 0 to 15 and the MD5 of _k52 in bytes 16
    ''' to 31. DK6 swaps the order and appends a suffix to each passphrase before hashing, so the
    ''' two keys differ.
    ''' </summary>
    Private Shared Function DK5() As Byte()
        Dim dk(0 To 31) As Byte
        Array.Copy(MD5Bytes(_k51), 0, dk, 0, 16)
        Array.Copy(MD5Bytes(_k52), 0, dk, 16, 16)
        Return dk
    End Function
    Private Shared Function DK6() As Byte()
        Dim dk(0 To 31) As Byte
        Array.Copy(MD5Bytes(_k52 & "k52"), 0, dk, 0, 16)
        Array.Copy(MD5Bytes(_k51 & "k51"), 0, dk, 16, 16)
        Return dk
    End Function

    ''' <summary>
    ''' Each call derives the key again through the pooled MD5 providers instead of caching it.
    ''' </summary>
    Public Shared Function Ep5(ByVal inBuffer() As Byte) As Byte()
        Return Crypt2018.EncryptPlain(inBuffer, DK5)
    End Function
    Public Shared Function Dp5(ByVal inBuffer() As Byte) As Byte()
        Return Crypt2018.DecryptPlain(inBuffer, DK5)
    End Function
    Public Shared Function Ep6(ByVal inBuffer() As Byte) As Byte()
        Return Crypt2018.EncryptPlain(inBuffer, DK6)
    End Function

    ''' <summary>
    ''' Text goes through a StreamWriter into a write-mode CryptoStream over msIn. IV and key sizes
    ''' must be valid for Rijndael (a 16-byte IV at the default block size; a 16, 24 or 32-byte
    ''' key), or the property setters throw.
    ''' </summary>
    Public Shared Function AesEnc(ByVal inStr As String, ByVal iv As Byte(), ByVal key As Byte()) As String
        Using msIn As New MemoryStream()
            Using rmCrypto As New RijndaelManaged()
                rmCrypto.Padding = PaddingMode.PKCS7

                rmCrypto.IV = iv
                rmCrypto.Key = key

                ' Create an encryptor to perform the stream transform.
                Dim encryptor As ICryptoTransform = rmCrypto.CreateEncryptor()

                ' Create the streams used for encryption.
                Using csIn As New CryptoStream(msIn, encryptor, CryptoStreamMode.Write)
                    Using swIn As New StreamWriter(csIn)
                        swIn.Write(inStr)
                    End Using

                    ' Runs only after the writer's Using has ended: disposing the writer closes
                    ' the CryptoStream, which writes the final PKCS7-padded block. Reading msIn
                    ' earlier would miss that block.
                    Return Convert.ToBase64String(msIn.ToArray)
                End Using
            End Using
        End Using
    End Function
    ''' <summary>
    ''' VB string equality treats Nothing as "", so both empty and Nothing input return "" without
    ''' decrypting. Input that is not Base64 throws FormatException. A wrong key or IV, or damaged
    ''' data, normally fails the padding check with a CryptographicException, and nothing here
    ''' catches it.
    ''' </summary>
    Public Shared Function AesDec(ByVal inStr As String, ByVal iv As Byte(), ByVal key As Byte()) As String
        If (inStr = "") Then Return ""

        Using rmCrypto As New RijndaelManaged()
            ' + Padding
            rmCrypto.Padding = PaddingMode.PKCS7

            rmCrypto.IV = iv
            rmCrypto.Key = key

            ' Create a decryptor to perform the stream transform.
            Dim decryptor As ICryptoTransform = rmCrypto.CreateDecryptor()

            ' Create the streams used for decryption.
            Using msDecrypt As New MemoryStream(Convert.FromBase64String(inStr)), _
                  csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read), _
                  srDecrypt As New StreamReader(csDecrypt)

                ' Read the decrypted bytes from the decrypting stream
                ' and place them in a string.
                Return srDecrypt.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Key and IV shared by eP and dP. The key bytes come from ASCII text, so its length in bytes
    ''' equals its character count and must be a valid Rijndael key size.
    ''' </summary>
    Private Shared ReadOnly _sK As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes("REPLACE_WITH_32_CHAR_AES_KEY____")
    Private Shared ReadOnly _sV As Byte() = Convert.FromBase64String("AAAAAAAAAAAAAAAAAAAAAA==")
    Private Shared ReadOnly _cbK As Byte() = Convert.FromBase64String("AAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAA=")
    ''' <summary>
    ''' Passphrases hashed by DK5 and DK6 to build the 32-byte keys.
    ''' </summary>
    Private Shared ReadOnly _k51 As String = "REPLACE_WITH_KEY_PASSPHRASE_1"
    Private Shared ReadOnly _k52 As String = "REPLACE_WITH_KEY_PASSPHRASE_2"
    ''' <summary>
    ''' Encrypts the string with the built-in key
    ''' </summary>
    Public Shared Function eP(ByVal inStr As String) As String
        ' Same pipeline as AesEnc but with the fixed _sV and _sK. Output decrypts only through dP
        ' or through AesDec given the same key and IV.
        Using msIn As New MemoryStream()
            Using rmCrypto As New RijndaelManaged()
                rmCrypto.Padding = PaddingMode.PKCS7

                rmCrypto.IV = _sV
                rmCrypto.Key = _sK

                ' Create a encryptor to perform the stream transform.
                Dim encryptor As ICryptoTransform = rmCrypto.CreateEncryptor()

                ' Create the streams used for encryption.
                Using csIn As New CryptoStream(msIn, encryptor, CryptoStreamMode.Write)
                    Using swIn As New StreamWriter(csIn)
                        swIn.Write(inStr)
                    End Using

                    Return Convert.ToBase64String(msIn.ToArray)
                End Using
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Decrypts the string encrypted with the built-in key
    ''' </summary>
    Public Shared Function dP(ByVal inStr As String) As String
        If (inStr = "") Then Return ""

        Using rmCrypto As New RijndaelManaged()
            'aes+ with padding
            rmCrypto.Padding = PaddingMode.PKCS7

            rmCrypto.IV = _sV
            rmCrypto.Key = _sK

            ' Create a decryptor to perform the stream transform.
            Dim decryptor As ICryptoTransform = rmCrypto.CreateDecryptor(_sK, _sV)

            ' Create the streams used for decryption.
            Using msDecrypt As New MemoryStream(Convert.FromBase64String(inStr)), _
                  csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read), _
                  srDecrypt As New StreamReader(csDecrypt)

                ' Read the decrypted bytes from the decrypting stream
                ' and place them in a string.
                Return srDecrypt.ReadToEnd()
            End Using
        End Using
    End Function
    ''' <summary>
    ''' The IV depends on terminalNo, so text decrypts only with the terminal number used when it
    ''' was encrypted. Decryption writes ciphertext through a write-mode CryptoStream into a
    ''' MemoryStream and decodes the result as UTF-8.
    ''' </summary>
    Public Shared Function dP_Light(ByVal inStr As String, terminalNo As Integer) As String
        If inStr = "" Then Return ""
        Using dec = New RijndaelManaged()
            dec.IV = Util.DeriveIV(terminalNo)
            dec.Key = Convert.FromBase64String("AAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAA=")


            Dim encryptedBytes As Byte() = Convert.FromBase64String(inStr)
            Dim decryptedBytes As Byte()
            Using ms = New MemoryStream()
                Dim decryptor As ICryptoTransform = dec.CreateDecryptor()
                Using cs = New CryptoStream(ms, decryptor, CryptoStreamMode.Write)
                    cs.Write(encryptedBytes, 0, encryptedBytes.Length)
                    ' Must run before ms.ToArray: it transforms the last buffered block and strips
                    ' its padding, without which the final bytes would be missing.
                    cs.FlushFinalBlock()
                    decryptedBytes = ms.ToArray()
                End Using
            End Using
            Return Encoding.UTF8.GetString(decryptedBytes, 0, decryptedBytes.Length)
        End Using
    End Function
    ''' <summary>
    ''' MD5 yields 16 bytes, the IV length for a 128-bit block. The text form of terminalNo plus a
    ''' salt is hashed once, then rehashed terminalNo Mod 23 more times. For example, 47 gives 1
    ''' extra pass (two hashes) and 23 gives none. For a negative number, VB Mod gives a negative
    ''' count, so the loop does not run.
    ''' </summary>
    Private Shared Function DeriveIV(ByVal terminalNo As Integer) As Byte()
        Dim hasher = New MD5CryptoServiceProvider()
        Dim inStr As String = terminalNo.ToString() & "REPLACE_WITH_IV_SALT"
        Dim bb As Byte() = System.Text.Encoding.UTF8.GetBytes(inStr)
        Dim bb2 As Byte() = hasher.ComputeHash(bb)
        Dim iterations As Integer = terminalNo Mod 23
        For i As Integer = 1 To iterations
            bb2 = hasher.ComputeHash(bb2)
        Next
        Return bb2
    End Function

    ''' <summary>
    ''' A single HashAlgorithm instance must not hash on two threads at once, so each caller takes
    ''' its own provider from this pool. The pool grows to the peak number of concurrent callers and
    ''' is never trimmed here.
    ''' </summary>
    Private Shared ReadOnly _MD5Lock As New Object
    Private Shared _MD5Providers As New Generic.Queue(Of MD5CryptoServiceProvider)
    ''' <summary>
    ''' Nothing is treated as an empty array. The provider is taken under the lock but hashes
    ''' outside it, and the Finally block returns it to the pool even if hashing throws.
    ''' </summary>
    Friend Shared Function MD5(ByVal inp As Byte()) As Byte()
        If (inp Is Nothing) Then inp = New Byte() {}
        Dim provider As MD5CryptoServiceProvider
        SyncLock _MD5Lock
            If (_MD5Providers.Count = 0) Then
                provider = New MD5CryptoServiceProvider
            Else
                provider = _MD5Providers.Dequeue
            End If
        End SyncLock
        Try
            Return provider.ComputeHash(inp)
        Finally
            SyncLock _MD5Lock
                _MD5Providers.Enqueue(provider)
            End SyncLock
        End Try
    End Function
    ''' <summary>
    ''' Base64 text of the 16-byte digest, which is always 24 characters.
    ''' </summary>
    Friend Shared Function MD5(ByVal inp As String) As String
        Return Convert.ToBase64String(MD5Bytes(inp))
    End Function
    ''' <summary>
    ''' Hashes the UTF-8 bytes of the text. A Nothing string makes Encoding.GetBytes throw instead
    ''' of hashing empty input.
    ''' </summary>
    Friend Shared Function MD5Bytes(ByVal inp As String) As Byte()
        Return MD5(System.Text.Encoding.UTF8.GetBytes(inp))
    End Function

    ''' <summary>
    ''' Set once the EX2 call fails and never reset here, so for the rest of the process
    ''' GetCEPowerStatus uses only the older EX call.
    ''' </summary>
    Private Shared _V2Failed As Boolean = False
    ''' <summary>
    ''' Holds the most recent CE result; the two structures below are reused as native buffers on
    ''' every call.
    ''' </summary>
    Private Shared _CurBatteryStats As TransDef.BatteryStats = New TransDef.BatteryStats
    Private Shared _SysPowerStatus As SYSTEM_POWER_STATUS_EX = New SYSTEM_POWER_STATUS_EX
    Private Shared _SysPowerStatus2 As SYSTEM_POWER_STATUS_EX2 = New SYSTEM_POWER_STATUS_EX2

    ''' <summary>
    ''' Bit 1 must be set for any text. After that, the first of bits 2, 4, 32 and 16 found, checked
    ''' in that order, picks the text. For example, 35 (1+2+32) gives Successful, and 49 (1+16+32)
    ''' gives PartialOverride because 32 is tested before 16.
    ''' </summary>
    Public Shared Function GetGreenPassResultString(ByVal session As ClientSession, ByVal result As TransObjects.HealthCheck.eGreenPassStatus) As String
        If (result = 0) Then Return String.Empty
        If ((result And 1) = 0) Then Return String.Empty

        If ((result And 2) = 2) Then
            Return session.trlt("HealthCheckStatus", "Successful")
        ElseIf ((result And 4) = 4) Then
            Return session.trlt("HealthCheckStatus", "FullOverride")
        ElseIf ((result And 32) = 32) Then
            Return session.trlt("HealthCheckStatus", "PartialOverride")
        ElseIf ((result And 16) = 16) Then
            Return session.trlt("HealthCheckStatus", "APIFailureOverride")
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' Any exception, including the ApplicationException from PowerState, yields a default
    ''' BatteryStats, as does any OS type not listed.
    ''' </summary>
    Friend Shared Function GetBatteryStats(ByVal osType As TransDef.eClientOSType) As TransDef.BatteryStats
        Try
            Select Case osType
                Case TransDef.eClientOSType.WindowsMobile, TransDef.eClientOSType.WindowsCE
                    Return GetCEPowerStatus()
                Case TransDef.eClientOSType.WindowsX86X64
                    Return GetX86PowerStatus()
                Case Else
                    Return New TransDef.BatteryStats
            End Select
        Catch ex As Exception
            Return New TransDef.BatteryStats
        End Try
    End Function
    ''' <summary>
    ''' Online is the only AC state reported as plugged in; Offline and Unknown both count as not
    ''' online.
    ''' </summary>
    Private Shared Function GetX86PowerStatus() As TransDef.BatteryStats
        Dim pwrStatus As PowerState = PowerState.GetPowerState()
        Return New TransDef.BatteryStats(pwrStatus.BatteryLifePercent, pwrStatus.BatteryFlag, pwrStatus.ACLineStatus = Util.ACLineStatus.Online)
    End Function
    ''' <summary>
    ''' Tries EX2 first and accepts it only when the returned value equals the marshalled size. A
    ''' BatteryFlag of 255 is mapped to 0 before the cast. If both calls fail, the result has
    ''' lifePercent 0, flags 0 and AC offline.
    ''' </summary>
    Private Shared Function GetCEPowerStatus() As TransDef.BatteryStats
        Dim lifePercent As Byte
        Dim acOnline As Boolean = False
        Dim flags As TransDef.eBatteryFlags

        If (_V2Failed = False) Then
            Dim result2 = System.Convert.ToInt32(Util.GetSystemPowerStatusEx2(_SysPowerStatus2, Convert.ToUInt32(Marshal.SizeOf(_SysPowerStatus2)), False))
            If result2 = Marshal.SizeOf(_SysPowerStatus2) Then
                lifePercent = _SysPowerStatus2.BatteryLifePercent
                If (_SysPowerStatus2.ACLineStatus = 1) Then acOnline = True
                If (_SysPowerStatus2.BatteryFlag = 255) Then
                    _SysPowerStatus2.BatteryFlag = 0
                End If
                Try
                    flags = CType(_SysPowerStatus2.BatteryFlag, TransDef.eBatteryFlags)
                Catch ex As Exception
                    flags = TransDef.eBatteryFlags.none
                End Try
            Else
                _V2Failed = True
            End If
        End If
        ' Checked after the EX2 block, so the same call that first sets _V2Failed falls through to
        ' the EX call instead of returning empty data.
        If (_V2Failed = True) Then
            Dim result = System.Convert.ToInt32(Util.GetSystemPowerStatusEx(_SysPowerStatus, False))
            If result = 1 Then
                lifePercent = _SysPowerStatus.BatteryLifePercent
                If (_SysPowerStatus.ACLineStatus = 1) Then acOnline = True
                If (_SysPowerStatus.BatteryFlag = 255) Then
                    _SysPowerStatus.BatteryFlag = 0
                End If
                Try
                    flags = CType(_SysPowerStatus.BatteryFlag, TransDef.eBatteryFlags)
                Catch ex As Exception
                    flags = TransDef.eBatteryFlags.none
                End Try
            End If
        End If
        ' Stored in the shared cache and also returned to the caller.
        _CurBatteryStats = New TransDef.BatteryStats(lifePercent, flags, acOnline)
        Return _CurBatteryStats
    End Function

    ''' <summary>
    ''' Joins OEM name, OEM id, platform name, processor type and total physical memory in
    ''' megabytes. For example, 268435456 bytes gives 256MB. CType to Long rounds any fraction. Any
    ''' exception returns the fallback text.
    ''' </summary>
    Public Shared Function GetSystemInfoString() As String
        Try
            Dim si As SYSTEM_INFO = New SYSTEM_INFO()
            Dim mem As MEMORYSTATUS = New MEMORYSTATUS()
            GetSystemInfo(si)
            GlobalMemoryStatus(mem)
            Return Util.GetOEMName & " " & "(" & si.dwOemId & ")" & " on " & Util.GetPlatformName() & ", CPUType: " & si.dwProcessorType & ", " & CType(mem.dwTotalPhys / (1024 * 1024), Long) & "MB RAM"
        Catch
            Return "No SystInfo available"
        End Try
    End Function
#Region "PowerState Class"
    ''' <summary>
    ''' Sequential layout mirrors the native power status structure. It is passed ByVal as a class,
    ''' so the native call fills the instance in place. The private constructor means only
    ''' GetPowerState creates instances.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Class PowerState
        ''' <summary>
        ''' The Byte-backed enum keeps this first field one byte wide, as the native layout needs.
        ''' </summary>
        Public ACLineStatus As ACLineStatus
        Public BatteryFlag As TransDef.eBatteryFlags
        Public BatteryLifePercent As Byte
        Public Reserved1 As Byte
        Public BatteryLifeTime As Int32
        Public BatteryFullLifeTime As Int32
        Private Sub New()
        End Sub
        <DllImport("Kernel32", EntryPoint:="GetSystemPowerStatus")> _
        Private Shared Function GetSystemPowerStatusRef(ByVal sps As PowerState) As Boolean
        End Function
        ''' <summary>
        ''' Returns the filled instance. A False result from the native call throws, and
        ''' GetBatteryStats turns that into default stats.
        ''' </summary>
        Public Shared Function GetPowerState() As PowerState
            Dim sps As New PowerState
            If GetSystemPowerStatusRef(sps) Then
                Return sps
            Else
                Throw New ApplicationException("Unable to get power state")
            End If
        End Function
    End Class
    ''' <summary>
    ''' Byte values match the native AC line status: 0 offline, 1 online, 255 unknown.
    ''' </summary>
    Public Enum ACLineStatus As Byte
        Offline = &H0
        Online = &H1
        Unknown = &HFF
    End Enum
#End Region
    ''' <summary>
    ''' Requests the text into a 256-character buffer. A zero result, or any exception including a
    ''' failure to load the native library, returns "".
    ''' </summary>
    Private Shared Function GetPlatformName() As String
        Try
            Dim vBuffer As StringBuilder = New StringBuilder(256)
            If SystemParametersInfo(SPI_GETPLATFORMTYPE, vBuffer.Capacity, vBuffer, 0) <> 0 Then
                Return vBuffer.ToString()
            End If
        Catch
            Return ""
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Same pattern as GetPlatformName with the OEM request code.
    ''' </summary>
    Private Shared Function GetOEMName() As String
        Try
            Dim vBuffer As StringBuilder = New StringBuilder(256)
            If SystemParametersInfo(SPI_GETOEMTYPE, vBuffer.Capacity, vBuffer, 0) <> 0 Then
                Return vBuffer.ToString()
            End If
        Catch
            Return ""
        End Try
        Return ""
    End Function
#End Region
End Class
