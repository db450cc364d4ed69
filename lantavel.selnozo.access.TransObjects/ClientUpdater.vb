' Brings the client up to date with the server. It sends an MD5 hash, relative path and name for
' each local file under the working path. It writes whatever files come back into an update
' folder. A delivered copy of the updater executable replaces the installed one, with the old copy
' moved to a backup folder. DoUpdate then starts the updater with the paths, this process id and
' the language, and exits. All paths come from the constructor, which falls back to the assembly
' directory and default executable names when values are empty.
Imports System
Imports System.Collections.Generic
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading

Class ClientUpdater

#Region "private decl"

    Private _workingPath As String
    Private _Client As ClientCom_Base
    Private _CallbackExecutableName As String
    Private _language As TransDef.eLanguage
    Private _UpdaterPath As String
    Private _UpdaterFileName As String

#End Region

#Region "private functions"

    ''' <summary>
    ''' Directory of the executing assembly; ClientDataPersistor also uses it for its default file.
    ''' </summary>
    Friend Shared ReadOnly Property appPath() As String
        Get
            Return Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        End Get
    End Property


#End Region

#Region "public functions"

    Friend Sub New(ByVal client As ClientCom_Base, ByVal lang As TransDef.eLanguage, callbackExeName As String, workingPath As String, updaterPath As String, updaterFileName As String)
        _Client = client
        _language = lang
        _CallbackExecutableName = callbackExeName
        _workingPath = workingPath
        _UpdaterPath = updaterPath
        _UpdaterFileName = updaterFileName

        ' Each empty or Nothing argument is replaced with a default, so every later path
        ' concatenation has a value.
        If _workingPath Is Nothing OrElse _workingPath = "" Then
            _workingPath = appPath
        End If

        If _UpdaterPath Is Nothing OrElse _UpdaterPath = "" Then
            _UpdaterPath = appPath
        End If

        If _UpdaterFileName Is Nothing OrElse _UpdaterFileName = "" Then
            _UpdaterFileName = "mobileclientupdater.exe"
        End If

        If _CallbackExecutableName Is Nothing OrElse _CallbackExecutableName = "" Then
            _CallbackExecutableName = "mobileclient.exe"
        End If
    End Sub

    Public Function DoUpdate() As Boolean
        If (CheckForUpdate()) Then
            Thread.Sleep(1000)
            ' Arguments passed are the quoted callback executable path under appPath, the quoted
            ' update folder, this process id and the language as a number. With updater path
            ' C:\app and the defaults, the program run is C:\app\mobileclientupdater.exe.
            Dim startInfo As New ProcessStartInfo(Me._UpdaterPath + "\" & _UpdaterFileName, """" & appPath + "\" & _CallbackExecutableName & """ """ & UpdateBaseDir & """ " & Process.GetCurrentProcess.Id.ToString & " " & CInt(_language).ToString)
            ' Starts the executable directly rather than through the shell.
            startInfo.UseShellExecute = False
            Process.Start(startInfo)
            ' Ends this process right after the updater starts.
            Environment.Exit(0)
            Return (True)
        Else
            Return (False)
        End If
    End Function

    ''' <summary>
    ''' loads all mobileClient-relevant files 
    '''   downloads files that deviate (files with same path and filename, but different hash 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckForUpdate() As Boolean

        'in BackupBaseDir replaced files are stored 
        'in _updateBaseDir updated files are stored before they are moved to the final location
        If (Not IO.Directory.Exists(BackupBaseDir)) Then IO.Directory.CreateDirectory(BackupBaseDir)
        ' Both folders must exist before files are written into them or moved into them.
        If (Not IO.Directory.Exists(UpdateBaseDir)) Then IO.Directory.CreateDirectory(UpdateBaseDir)

        Dim TrO As New Transaction
        TrO.Header.transactionType = TransDef.eTransType.fileUpdate

        Dim files As New List(Of TransDef.FileTX)

        ' Walks the working path recursively, starting with an empty relative directory.
        ClientUpdaterTools.GetClientFileInfo(_workingPath, "", files)

        For Each tmpXFile As TransDef.FileTX In files
            TrO.addPayLoad(TransDef.eTransType.fileUpdate, tmpXFile)
        Next

        ' The same transaction is passed to Communicate, and the received files are then taken
        ' from it.
        _Client.Communicate(TrO)

        Dim TRXFiles = Blobs.getFiles(TrO)

        ' True only if at least one file was written; only then is the updater swapped.
        If (ClientUpdaterTools.UpdateClientFiles(UpdateBaseDir, TRXFiles)) Then
            UpdateUpdater()
            Return (True)
        End If
        Return (False)

    End Function

    Public ReadOnly Property UpdateBaseDir() As String
        Get
            Return (_workingPath + "\update")
        End Get
    End Property

    Public ReadOnly Property BackupBaseDir() As String
        Get
            Return (_workingPath + "\backup")
        End Get
    End Property

    ''' <summary>
    ''' if the updater is part of the update list, then it has to be moved to the production updater dir
    ''' the update dir is retained 
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateUpdater()
        ' Acts only when the server delivered a new updater into the update folder.
        If (IO.File.Exists(UpdateBaseDir + "\" & _UpdaterFileName)) Then
            If (IO.File.Exists(_UpdaterPath + "\" & _UpdaterFileName)) Then
                'Alte Version nach backupverschieben
                If (IO.File.Exists(BackupBaseDir + "\" & _UpdaterFileName)) Then
                    ' File.Move fails if the destination exists, so an older backup is removed
                    ' first.
                    IO.File.Delete(BackupBaseDir + "\" & _UpdaterFileName)
                End If
                ' Moving the installed updater away frees its name for the new copy.
                IO.File.Move(_UpdaterPath + "\" & _UpdaterFileName, BackupBaseDir + "\" & _UpdaterFileName)
            End If
            'Updateversion auf Ziel verschieben und UpdateKopie löschen
            IO.File.Move(Me.UpdateBaseDir + "\" & _UpdaterFileName, _UpdaterPath + "\" & _UpdaterFileName)
        End If
    End Sub

#End Region

End Class
