' Stores media (WAV and JPG), binary blobs keyed by GUID and green-pass public keys as files under
' one media directory. It also keeps two small marker files: a domain fingerprint with the newest
' media timestamp, and the highest public-key element ID seen so far. Every public method resolves
' its base directory through GetMediaPath, which caches the last directory it checked or created.
' CheckForNewMedia ties the media part together: it fingerprints the logon's domain, wipes the
' media files when the fingerprint changes, writes each media payload of the transaction and then
' stores the new fingerprint and newest timestamp.
Imports System.IO
Imports System.Xml.Serialization
Imports lantavel.selnozo.access.TransObjects.HealthCheck

Public Class MediaHandler

    Private Const _MEDIATIMESTAMPFILENAME As String = "MediaTimestamp.txt"
    Private Const _MEDIAFILEPREFIX As String = "evacMedia_"

    ''' <summary>
    ''' Each directory field ends with this separator, so paths are built by plain concatenation, as
    ''' in "evacMedia" + separator + "BinaryData" + separator.
    ''' </summary>
    Private Shared _DirSep As String = System.IO.Path.DirectorySeparatorChar

    Private _checkedDirectory As String = "evacMedia" & _DirSep
    Private _BinarySubDirectory As String = "BinaryData" & _DirSep
    Private _GPPKSubDirectory As String = "GreenPassPKs" & _DirSep

    Private Const _GPPKELEMENTPOINTERFILENAME = "GreenPassElementPointer.txt"


    Private _directoryChecked As Boolean = False
    Private _PKserializer As New XmlSerializer(GetType(TransDef.GreenPassPublicKeyRX))

    ''' <summary>
    ''' A non-empty path gets a trailing separator and is created and cached when it differs from
    ''' the cached one. An empty path returns the cached directory, which can be an earlier
    ''' non-empty path rather than the default. Only the first call with nothing cached tries the
    ''' relative default "evacMedia". If creating it fails, "" is cached and all later files land
    ''' relative to the current directory.
    ''' </summary>
    Private Function GetMediaPath(mediaPath As String) As String
        If mediaPath <> "" Then
            If Not mediaPath.EndsWith(_DirSep) Then mediaPath = mediaPath & _DirSep
            If Not _directoryChecked OrElse mediaPath <> _checkedDirectory Then
                If Not Directory.Exists(mediaPath) Then Directory.CreateDirectory(mediaPath)
                _checkedDirectory = mediaPath
                _directoryChecked = True
            End If
            Return _checkedDirectory
        End If

        If _directoryChecked Then
            Return _checkedDirectory
        Else
            Try
                If Not Directory.Exists(_checkedDirectory) Then Directory.CreateDirectory(_checkedDirectory)
                _directoryChecked = True
                Return _checkedDirectory
            Catch ex As Exception
                _checkedDirectory = ""
                _directoryChecked = True
                Return ""
            End Try
        End If


    End Function

    Friend Class MediaFileData
        Public DomainData As Byte()
        Public MediaTimestampUTC As DateTime
    End Class

    ''' <summary>
    ''' A missing file gives DomainData Nothing and a timestamp of DateTime.MinValue.
    ''' CheckForNewMedia treats that as a domain change.
    ''' </summary>
    Default Friend Property CurMediaFileData(mediaPath As String) As MediaFileData
        Get
            Dim toRet As New MediaFileData
            Try
                mediaPath = GetMediaPath(mediaPath)
                If File.Exists(mediaPath & _MEDIAFILEPREFIX & _MEDIATIMESTAMPFILENAME) Then
                    Using ins = File.OpenRead(mediaPath & _MEDIAFILEPREFIX & _MEDIATIMESTAMPFILENAME)
                        Using rd As New StreamReader(ins)
                            toRet.DomainData = Convert.FromBase64String(rd.ReadLine)
                            ' The line text becomes a Date through Visual Basic's implicit
                            ' String-to-Date conversion.
                            toRet.MediaTimestampUTC = rd.ReadLine
                        End Using
                    End Using
                End If
            Catch ex As Exception
                ' Any read or parse failure rewrites the file with placeholder lines; errors while
                ' rewriting are ignored and the partly filled object is still returned.
                Try
                    Using outs = File.Create(mediaPath & _MEDIAFILEPREFIX & _MEDIATIMESTAMPFILENAME)
                        Using wr As New StreamWriter(outs)
                            wr.WriteLine("INITIAL")
                            wr.WriteLine(New DateTime(2000, 1, 1).ToString)
                        End Using
                    End Using
                Catch ex2 As Exception
                End Try
            End Try
            Return toRet
        End Get
        Set(value As MediaFileData)
            mediaPath = GetMediaPath(mediaPath)
            Using outs = File.Create(mediaPath & _MEDIAFILEPREFIX & _MEDIATIMESTAMPFILENAME)
                Using wr As New StreamWriter(outs)
                    wr.WriteLine(Convert.ToBase64String(value.DomainData))
                    ' Milliseconds are zero-padded to three digits, so 8 ms is written as ".008".
                    wr.WriteLine(value.MediaTimestampUTC.ToString("s") & "." & value.MediaTimestampUTC.Millisecond.ToString("000"))
                End Using
            End Using
        End Set
    End Property


    ''' <summary>
    ''' Media files from an earlier domain or system are removed before new payloads are written, so
    ''' files never mix across domains.
    ''' </summary>
    Friend Sub CheckForNewMedia(logonRX As TransDef.LoginRX, TrO As Transaction, mediaPath As String)

        ' Hier wird geprüft, ob neue Daten (media-Daten) angekommen sind
        Dim newMFD As New MediaFileData
        ' Fingerprint is the MD5 of the domain ID concatenated with the Base64 text of the system
        ' GUID.
        newMFD.DomainData = Util.MD5Bytes(logonRX.domainID & Convert.ToBase64String(logonRX.SystemGUID))
        ' Nothing is DateTime.MinValue, so the first payload's UpdateDateUTC always becomes the
        ' maximum. With no media payload, MinValue is stored.
        newMFD.MediaTimestampUTC = Nothing

        Dim oldMFD As MediaFileData = Me.CurMediaFileData(mediaPath)
        ' Arrays are compared through their Base64 text, because = on arrays would compare
        ' references.
        If oldMFD.DomainData Is Nothing OrElse
            Convert.ToBase64String(oldMFD.DomainData) <> Convert.ToBase64String(newMFD.DomainData) Then
            DeleteAllMediaFiles(mediaPath)  ' neues Domain -> alles löschen
        End If

        If TrO.containsPayloadType(TransDef.eTransType.mediaBlob) Then
            For Each mediaRX In TrO.getAll(Of TransDef.MediaRX)()
                WriteMediaFile(mediaRX, mediaPath)
                ' Keeps the newest UpdateDateUTC among all payloads, whatever their order.
                If mediaRX.UpdateDateUTC > newMFD.MediaTimestampUTC Then
                    newMFD.MediaTimestampUTC = mediaRX.UpdateDateUTC
                End If
            Next
        End If
        ' Written every time, even when the domain did not change.
        Me.CurMediaFileData(mediaPath) = newMFD
    End Sub

    ''' <summary>
    ''' The file name is the prefix, the media ID and a type suffix; ID 42 as JPG reads
    ''' "evacMedia_42.jpg". Unsupported types and missing files return Nothing.
    ''' </summary>
    Friend Function GetMediaFile(mediaID As Integer, mediaType As TransDef.eMediaType, mediaPath As String) As Byte()
        mediaPath = GetMediaPath(mediaPath)

        Dim suffix As String
        Select Case mediaType

            Case TransDef.eMediaType.Sound_WAV
                suffix = ".wav"
            Case TransDef.eMediaType.Image_JPG
                suffix = ".jpg"
            Case Else
                Return Nothing
        End Select

        If Not File.Exists(mediaPath & _MEDIAFILEPREFIX & mediaID & suffix) Then
            Return Nothing
        Else
            Using ins = File.OpenRead(mediaPath & _MEDIAFILEPREFIX & mediaID & suffix)
                ' The upper bound Length - 1 gives an array of exactly Length bytes, filled by a
                ' single Read call.
                Dim theMedia(ins.Length - 1) As Byte    ' Dateigröße
                ins.Read(theMedia, 0, ins.Length)
                Return theMedia
            End Using

        End If
    End Function

    ''' <summary>
    ''' The pattern "evacMedia_*.*" also matches the timestamp file "evacMedia_MediaTimestamp.txt".
    ''' GetFiles is non-recursive here, so the binary and key subdirectories stay untouched. Every
    ''' error is swallowed, per file and overall.
    ''' </summary>
    Private Sub DeleteAllMediaFiles(mediaPath As String)

        ' alte löschen
        Try
            mediaPath = GetMediaPath(mediaPath)
            Dim di As New DirectoryInfo(mediaPath)
            Dim testFiles = di.GetFiles("evacMedia_*.*")
            For Each fi In testFiles
                Try
                    File.Delete(fi.FullName)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Unsupported media types are skipped without writing anything.
    ''' </summary>
    Private Sub WriteMediaFile(rx As TransDef.MediaRX, mediaPath As String)
        mediaPath = GetMediaPath(mediaPath)

        Dim suffix As String
        Select Case rx.MediaType

            Case TransDef.eMediaType.Sound_WAV
                suffix = ".wav"
            Case TransDef.eMediaType.Image_JPG
                suffix = ".jpg"
            Case Else
                Exit Sub ' not supported
        End Select

        Using outs = File.Open(mediaPath & _MEDIAFILEPREFIX & rx.MediaID & suffix, FileMode.Create)
            ' The first four buffer bytes are skipped, and the length is capped to what the buffer
            ' holds past them. A 104-byte buffer with MediaBufferLength 100 writes bytes 4 to 103;
            ' with MediaBufferLength 120 it still writes 100 bytes.
            outs.Write(rx.MediaBuffer, 4, Math.Min(rx.MediaBufferLength, rx.MediaBuffer.Length - 4))
        End Using

    End Sub

    ''' <summary>
    ''' Files are spread over subdirectories named by the first two characters of the GUID text; a
    ''' GUID starting "3f" goes to BinaryData/3f/&lt;guid&gt;.eed. FileMode.Create overwrites an
    ''' existing file, so insert and update share this path.
    ''' </summary>
    Public Sub InsUpdtBinaryFile(guid As Guid, content As Byte(), mediaPath As String)
        Dim fileName = guid.ToString + ".eed"
        Dim targetDir = GetMediaPath(mediaPath) + _BinarySubDirectory + fileName.Substring(0, 2) + _DirSep
        If Not Directory.Exists(targetDir) Then Directory.CreateDirectory(targetDir)
        Using outs = File.Open(targetDir + fileName, FileMode.Create)
            outs.Write(content, 0, content.Length)
        End Using
    End Sub
    ''' <summary>
    ''' Removes the whole BinaryData tree, including every two-character subdirectory.
    ''' </summary>
    Public Sub DeleteAllBinaryFiles(mediaPath As String)
        Dim targetDir = GetMediaPath(mediaPath) + _BinarySubDirectory
        If Directory.Exists(targetDir) Then
            Directory.Delete(targetDir, True)
        End If
    End Sub
    ''' <summary>
    ''' Uses a fresh random GUID, so the new file gets its own name and the caller needs the
    ''' returned GUID to reach it again.
    ''' </summary>
    Public Function InsertBinaryFile(content As Byte(), mediaPath As String) As Guid
        Dim newGuid = Guid.NewGuid
        InsUpdtBinaryFile(newGuid, content, mediaPath)
        Return newGuid
    End Function
    Public Sub DeleteBinaryFile(guid As Guid, mediaPath As String)
        Dim fileName = guid.ToString + ".eed"
        Dim targetDir As String = GetMediaPath(mediaPath) + _BinarySubDirectory + fileName.Substring(0, 2) + _DirSep
        If File.Exists(targetDir + fileName) Then
            File.Delete(targetDir + fileName)
        End If
    End Sub
    ''' <summary>
    ''' Same path rule as InsUpdtBinaryFile. A missing file returns Nothing.
    ''' </summary>
    Public Function GetBinaryFile(guid As Guid, mediaPath As String) As Byte()
        Dim fileName = guid.ToString + ".eed"
        Dim targetDir As String = GetMediaPath(mediaPath) + _BinarySubDirectory + fileName.Substring(0, 2) + _DirSep
        If File.Exists(targetDir + fileName) Then
            Using fs = File.Open(targetDir + fileName, FileMode.Open)
                Dim theBinary(fs.Length - 1) As Byte
                Dim bytesToRead As Integer = theBinary.Length
                Dim startIndex As Integer = 0
                ' Read may return fewer bytes than asked, so it loops until the array is full. If
                ' the stream ends early, the remaining bytes stay zero.
                While bytesToRead > 0
                    Dim readCount As Integer = fs.Read(theBinary, startIndex, bytesToRead)
                    If readCount = 0 Then Exit While
                    bytesToRead -= readCount
                    startIndex += readCount
                End While
                Return theBinary
            End Using
        Else
            Return Nothing
        End If

    End Function
    Public Sub DeleteAllPublicKeys(mediaPath As String)
        Dim targetDir = GetMediaPath(mediaPath) + _GPPKSubDirectory
        If Directory.Exists(targetDir) Then
            Directory.Delete(targetDir, True)
        End If
    End Sub
    ''' <summary>
    ''' Each key is stored once under issuer/first-character-of-name/name.pk, and existing key files
    ''' are never overwritten. The element pointer is raised to the highest InternalGreenPassID in
    ''' the batch, counting keys already on disk. A Nothing or empty list leaves everything
    ''' unchanged.
    ''' </summary>
    Public Sub InsUpdtPubKeys(pks As List(Of TransDef.GreenPassPublicKeyRX), mediaPath As String)

        If pks Is Nothing OrElse pks.Count = 0 Then Exit Sub
        Dim basisDir = GetMediaPath(mediaPath) + _GPPKSubDirectory
        ' These lists remember directories already ensured in this batch, so Directory.Exists runs
        ' once per issuer and subdirectory.
        Dim written As New List(Of eGreenPassIssuer)
        Dim writtenDirs As New List(Of String)
        Dim curElementID = CurPubKeyElementID(mediaPath)
        For Each pk In pks
            Dim fileName = md5FileName(pk.KeyID) + ".pk"
            Dim targetIssDir = basisDir & _DirSep & pk.Issuer.ToString
            Dim targetDir = targetIssDir + _DirSep + fileName.Substring(0, 1)
            If Not File.Exists(targetDir + _DirSep + fileName) Then

                If Not written.Contains(pk.Issuer) Then
                    If Not Directory.Exists(targetIssDir) Then Directory.CreateDirectory(targetIssDir)
                    written.Add(pk.Issuer)
                End If

                If Not writtenDirs.Contains(targetDir) Then
                    If Not Directory.Exists(targetDir) Then Directory.CreateDirectory(targetDir)
                    writtenDirs.Add(targetDir)
                End If

                If Not File.Exists(targetDir + _DirSep + fileName) Then
                    Using outs = New FileStream(targetDir + _DirSep + fileName, FileMode.Create)
                        _PKserializer.Serialize(outs, pk)
                    End Using
                End If
            End If
            ' Runs for skipped keys as well, so a batch of existing keys can still raise the
            ' pointer.
            If pk.InternalGreenPassID > curElementID Then
                curElementID = pk.InternalGreenPassID
            End If
        Next
        ' The directories were created above only for new keys. If none was new and the
        ' GreenPassPKs directory never existed, this write throws.
        CurPubKeyElementID(mediaPath) = curElementID

        ' Write CurrentElementPointer...
    End Sub

    ''' <summary>
    ''' MD5 Base64 text can contain "/", which would act as a path separator, so it becomes "_". "+"
    ''' and "=" stay as they are.
    ''' </summary>
    Private Shared Function md5FileName(inp As String) As String
        Return Convert.ToBase64String(Util.MD5Bytes(inp)).Replace("/", "_")
    End Function

    ''' <summary>
    ''' The path is derived exactly as in InsUpdtPubKeys. A missing file or XML that does not
    ''' deserialize returns Nothing.
    ''' </summary>
    Public Function GetPubKey(issuer As eGreenPassIssuer, keyID As String, mediaPath As String) As TransDef.GreenPassPublicKeyRX
        Dim basisDir = GetMediaPath(mediaPath) + _GPPKSubDirectory
        Dim fileName = md5FileName(keyID) + ".pk"
        Dim issuerDir = basisDir + _DirSep + issuer.ToString + _DirSep + fileName.Substring(0, 1)
        Dim filePath = issuerDir + _DirSep + fileName
        If Not File.Exists(filePath) Then
            Return Nothing
        End If
        Using keyFile As New FileStream(filePath, FileMode.Open)
            Dim dummy = (New StreamReader(keyFile)).ReadToEnd()
            ' As in LogonDataPersistor, the stream is rewound after the full read so
            ' deserialization starts at the beginning.
            keyFile.Position = 0
            Try
                Return DirectCast(_PKserializer.Deserialize(keyFile), TransDef.GreenPassPublicKeyRX)
            Catch ex As Exception
                Return Nothing
            End Try
        End Using

    End Function
    ''' <summary>
    ''' Collects every .pk file that deserializes, from each first-level subdirectory of the issuer
    ''' directory. Files that cannot be opened or parsed are skipped silently. A missing issuer
    ''' directory gives an empty list, never Nothing.
    ''' </summary>
    Public Function GetPubKeys(issuer As eGreenPassIssuer, mediaPath As String) As List(Of TransDef.GreenPassPublicKeyRX)
        Dim toRet As New List(Of TransDef.GreenPassPublicKeyRX)
        Dim issuerDir = GetMediaPath(mediaPath) + _GPPKSubDirectory + issuer.ToString
        If Not Directory.Exists(issuerDir) Then
            Return toRet
        Else
            Dim di As New DirectoryInfo(issuerDir)
            For Each subDir In di.GetDirectories
                For Each fi In subDir.GetFiles("*.pk")
                    Try
                        Using keyFile As New FileStream(fi.FullName, FileMode.Open)
                            Dim dummy = (New StreamReader(keyFile)).ReadToEnd()
                            keyFile.Position = 0
                            Try
                                toRet.Add(DirectCast(_PKserializer.Deserialize(keyFile), TransDef.GreenPassPublicKeyRX))
                            Catch ex As Exception

                            End Try
                        End Using
                    Catch
                    End Try
                Next
            Next
            Return toRet
        End If
    End Function
#Region "CurPubKeyElementID"

    ''' <summary>
    ''' Holds one line with the highest public-key element ID. A missing file reads as 0.
    ''' </summary>
    Friend Property CurPubKeyElementID(mediaPath As String) As Integer
        Get
            Dim toRet = 0
            Try
                mediaPath = GetMediaPath(mediaPath)
                If File.Exists(mediaPath & _GPPKSubDirectory & _GPPKELEMENTPOINTERFILENAME) Then
                    Using ins = File.OpenRead(mediaPath & _GPPKSubDirectory & _GPPKELEMENTPOINTERFILENAME)
                        Using rd As New StreamReader(ins)
                            ' Implicit String-to-Integer conversion. Text that does not parse
                            ' throws, and the handler below resets the file to "0".
                            toRet = rd.ReadLine
                        End Using
                    End Using
                End If
            Catch ex As Exception
                Try
                    Using outs = File.Create(mediaPath & _GPPKSubDirectory & _GPPKELEMENTPOINTERFILENAME)
                        Using wr As New StreamWriter(outs)
                            wr.WriteLine("0")
                        End Using
                    End Using
                Catch ex2 As Exception
                End Try
            End Try
            Return toRet
        End Get
        Set(value As Integer)
            mediaPath = GetMediaPath(mediaPath)
            Using outs = File.Create(mediaPath & _GPPKSubDirectory & _GPPKELEMENTPOINTERFILENAME)
                Using wr As New StreamWriter(outs)
                    wr.WriteLine(value.ToString)
                End Using
            End Using
        End Set
    End Property

#End Region

End Class
