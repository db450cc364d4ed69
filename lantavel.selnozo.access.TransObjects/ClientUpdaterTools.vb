Imports System.IO
Imports System.Linq
Imports System.Security.Cryptography

Public Class ClientUpdaterTools

    ''' <summary>
    ''' List of all files including their MD5-hashes in Relative directory 
    ''' </summary>
    ''' <param name="baseDir">base of the installation directory of the mobiticket-application.
    '''   only files under base dir will be returned</param>
    ''' <param name="relativeDirectory">altered directory; 
    '''         directory that is processed and element of baseDir, but different from base Dir
    ''' </param>
    ''' <returns>List of TransDef.FileTX-files contained in path</returns>
    ''' <remarks>directory and files may not exist in Relative path as copy of what reqested is 
    '''    returned</remarks>
    Public Shared Sub GetClientFileInfo(ByVal baseDir As String, relativeDirectory As String, ByVal foundFiles As List(Of TransDef.FileTX))
        GetClientFileInfo(New IO.DirectoryInfo(baseDir), relativeDirectory, foundFiles)
    End Sub

    Public Shared Sub GetClientFileInfo(ByVal baseDirectory As IO.DirectoryInfo, relativeDirectory As String, ByVal foundFiles As List(Of TransDef.FileTX))
        Dim files() As IO.FileInfo = baseDirectory.GetFiles("*.*")
        Dim subDirs() As IO.DirectoryInfo
        Dim tmpXFileTX As TransDef.FileTX
        Dim md5Hasher As New MD5CryptoServiceProvider

        For Each fileInfo As IO.FileInfo In files
            'don't include datadase files for updating
            If fileInfo.Extension <> ".sdf" AndAlso fileInfo.Extension <> ".sqlite" AndAlso fileInfo.Extension <> ".sqlite-wal" _
                    Then
                Try
                    tmpXFileTX = New TransDef.FileTX
                    tmpXFileTX.MD5 = md5Hasher.ComputeHash(IO.File.ReadAllBytes(fileInfo.FullName))
                    tmpXFileTX.relativeFilePath = SerDes.serStr(relativeDirectory, 200)
                    tmpXFileTX.fileName = SerDes.serStr(fileInfo.Name, 100)
                    foundFiles.Add(tmpXFileTX)
                Catch ex As Exception
                    'Ignore non accessable files for updating (e.g. files locked by another process)
                End Try
            End If
        Next
        md5Hasher.Dispose()
        subDirs = baseDirectory.GetDirectories()
        If (Not subDirs Is Nothing) Then
            'RECURSIVE!!!
            For Each subDir As IO.DirectoryInfo In subDirs
                ' dis-regard the Media directory and the client log directory
                If subDir.Name <> "ClientLog" AndAlso subDir.Name <> "Media" Then GetClientFileInfo(subDir, relativeDirectory + "\" + subDir.Name, foundFiles)
            Next
        End If
    End Sub


    ''' <summary>
    ''' returns true if any file has been updated
    ''' </summary>
    ''' <param name="updateBaseDir"></param>
    ''' <param name="fileList"></param>
    ''' <returns></returns>
    Public Shared Function UpdateClientFiles(updateBaseDir As String, ByVal fileList As List(Of TransDef.TFile)) As Boolean
        Dim MBicketEXE As String
        Dim targetDir As String
        Dim updateDone As Boolean = False
        For Each updateFile As TransDef.TFile In fileList
            targetDir = updateBaseDir + If(updateFile.FileRX.relativeFilePath.Length > 0, SerDes.deSerStr(updateFile.FileRX.relativeFilePath) + "\", "")
            MBicketEXE = targetDir + SerDes.deSerStr(updateFile.FileRX.fileName)
            If (Not IsInsideDirectory(updateBaseDir, MBicketEXE)) Then Continue For
            If (Not Directory.Exists(targetDir)) Then
                Directory.CreateDirectory(targetDir)
            End If
            If (File.Exists(MBicketEXE)) Then File.Delete(MBicketEXE)
            Using strm As New FileStream(MBicketEXE, IO.FileMode.Create)
                strm.Write(updateFile.buffer, 0, updateFile.buffer.Length)
            End Using
            updateDone = True
        Next
        Return (updateDone)
    End Function

    Private Shared Function IsInsideDirectory(baseDir As String, target As String) As Boolean
        Dim fullBase As String = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar
        Dim fullTarget As String = Path.GetFullPath(target)
        Return fullTarget.StartsWith(fullBase, System.StringComparison.OrdinalIgnoreCase)
    End Function

End Class
