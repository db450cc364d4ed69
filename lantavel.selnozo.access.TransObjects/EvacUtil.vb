Public Class EvacUtil

    ''' <summary>
    ''' returns True if a given question is in the rights set
    ''' </summary>
    ''' <param name="userRights">user rights</param>
    ''' <param name="question">right to be tested</param>
    ''' <returns>True: user has the given rights</returns>
    ''' <remarks>(right as: Right of the user), checks admin rights</remarks>
    Public Shared Function IsEnabledTo(ByVal userRights As Integer, ByVal question As Integer) As Boolean
        Try
            ' admin setzen r:=right r&adminRight=adminRight Then bereits abgedeckt
            If (userRights And TransDef.eUserRights.admin) = TransDef.eUserRights.admin Then
                Return True
            End If
            Return (userRights And question) = question
        Catch e As Exception
            Throw New Exception("@checkRights: " & e.Message)
        End Try
    End Function

#Region "NowAsJavaTimestamp"
    ''' <summary>
    ''' CDate(Now).Milliseconds as it is meant to be
    ''' </summary>
    ''' <returns>CLng(Now).Milliseconds()</returns>
    ''' <remarks>this tends to be useful for dealing with java-based systems</remarks>
    Public Shared ReadOnly Property NowAsJavaTimestamp() As Long
        Get
            Try
                Return CLng((System.DateTime.UtcNow() - New DateTime(1970, 1, 1)).TotalMilliseconds())
            Catch ex As Exception
                Return 0L
            End Try
        End Get
    End Property
#End Region

#Region "IsValidWaveFile"
    ''' <summary>
    ''' return true if the content seems to be a WAV file 
    ''' </summary>
    ''' <param name="blob">WAV file content</param>
    ''' <returns>Boolean</returns>
    Public Shared Function IsValidWaveFile(ByVal blob() As Byte) As Boolean
        If blob.Length < 12 OrElse blob.Length > 20000 Then
            Return False
        End If
        ' check for RIFFxxxxWAVE
        Dim header(3) As Byte
        System.Array.Copy(blob, 0, header, 0, 4)
        If System.Text.Encoding.ASCII.GetString(header) <> "RIFF" Then
            Return False
        End If

        System.Array.Copy(blob, 4, header, 0, 4)
        If ((System.BitConverter.ToUInt32(header, 0) + 8) <> blob.Length) Then
            Return False
        End If
        System.Array.Copy(blob, 8, header, 0, 4)
        If System.Text.Encoding.ASCII.GetString(header) <> "WAVE" Then
            Return False
        End If
        Return True
    End Function
#End Region

#Region "IsValidJPG"
    ''' <summary>
    ''' returns true if the content seems to be a JPEG
    ''' </summary>
    ''' <param name="blob">JPG content byte buffer</param>
    ''' <returns>Boolean</returns>
    Public Shared Function IsValidJPG(ByVal blob() As Byte) As Boolean
        If blob.Length < 10 OrElse blob.Length > 20000 Then
            Return False
        End If
        If blob(0) <> CByte(255) Then
            Return False
        End If
        If blob(1) <> CByte(216) Then
            Return False
        End If
        Return True
    End Function
#End Region

#Region "GetIDs"
    ''' <summary>
    ''' get the ID's of all the Items as int()
    ''' </summary>
    ''' <param name="col">EventItems</param>
    ''' <returns>All id's contained in a given list</returns>
    Public Shared Function GetIDs(ByVal col As List(Of EventItem)) As Integer()
        Dim ids(col.Count - 1) As Integer
        For i As Integer = 0 To col.Count - 1
            ids(i) = col(i).Id
        Next
        Return ids
    End Function

    ''' <summary>
    ''' get the ID's of all the Items as int()
    ''' </summary>
    ''' <param name="col">AreaChangeItems</param>
    ''' <returns>All id's contained in a given list</returns>
    Public Shared Function GetIDs(ByVal col As List(Of AreaChangeItem)) As Integer()
        Dim ids(col.Count - 1) As Integer
        For i As Integer = 0 To col.Count - 1
            ids(i) = col(i).Id
        Next
        Return ids
    End Function

    ''' <summary>
    ''' get the ID's of all the Items as int()
    ''' </summary>
    ''' <param name="col">AreaItems</param>
    ''' <returns>List of ID's contained in a given AreaItem list</returns>
    Public Shared Function GetIDs(ByVal col As List(Of AreaItem)) As Integer()
        Dim ids(col.Count - 1) As Integer
        For i As Integer = 0 To col.Count - 1
            ids(i) = col(i).Id
        Next
        Return ids
    End Function

    ''' <summary>
    ''' get the ID's of all the Items as int()
    ''' </summary>
    ''' <param name="col">TerminalItems</param>
    ''' <returns>List of ID's contained in a given TerminalItem list</returns>
    Public Shared Function GetIDs(ByVal col As List(Of TerminalItem)) As Integer()
        Dim ids(col.Count - 1) As Integer
        For i As Integer = 0 To col.Count - 1
            ids(i) = col(i).Id
        Next
        Return ids
    End Function
#End Region

#Region "GetAreaChangeDisplayString"
    ''' <summary>
    ''' returns a display string for an AreaChangeItem
    ''' </summary>
    ''' <param name="curACItem">AreaChangeItem</param>
    ''' <returns>String</returns>
    Public Shared Function GetAreaChangeDisplayString(ByVal curACItem As AreaChangeItem) As String
        Return GetAreaChangeDisplayString(curACItem.Id, curACItem.Area1DisplayName, curACItem.Area2DisplayName)
    End Function

    ''' <summary>
    ''' returns a display string for given locarionstrings and idconfig
    ''' </summary>
    ''' <param name="areachangeId">areachange ID value</param>
    ''' <param name="displayString1">Area 1 name(id)</param>
    ''' <param name="displayString2">Area 2 name(id)</param>
    ''' <returns>"id... displayString1 &lt;-&gt; displayString2"</returns>
    Public Shared Function GetAreaChangeDisplayString(ByVal areachangeId As Integer, ByVal displayString1 As String, ByVal displayString2 As String) As String
        Return areachangeId & "... " & displayString1 & " <-> " & displayString2
    End Function
#End Region

    ''' <summary>
    ''' returns a display string (translation) for a given right
    ''' </summary>
    ''' <param name="session">Client session for translating</param>
    ''' <param name="userRights">selected user right</param>
    ''' <returns>translataed string</returns>
    Public Shared Function ParseUserRights(ByVal session As ClientSession, ByVal userRights As TransDef.eUserRights) As String
        Select Case userRights
            Case TransDef.eUserRights.adminEvents
                Return session.trlt("ActivateDeactivateEvents")
            Case TransDef.eUserRights.addDeleteEvents
                Return session.trlt("AddDeleteEvents")
            Case TransDef.eUserRights.admin
                Return session.trlt("Administrator")
            Case TransDef.eUserRights.adminUsers
                Return session.trlt("AdminUsers")
            Case TransDef.eUserRights.adminSynchronisation
                Return session.trlt("AdminSync")
            Case TransDef.eUserRights.adminLocalEvents
                Return session.trlt("AdminLocalEvents")
            Case TransDef.eUserRights.scan
                Return session.trlt("Scan")
            Case TransDef.eUserRights.reporting
                Return session.trlt("CreateReport")
            Case TransDef.eUserRights.seeEventHistory
                Return session.trlt("SeeEventHistory")
            Case TransDef.eUserRights.seeEvents
                Return session.trlt("SeeEvents")
            Case TransDef.eUserRights.switchDir
                Return session.trlt("AreaChangeSwitchable")
            Case TransDef.eUserRights.adminAreaChange
                Return session.trlt("AdminAreaChanges")
            Case TransDef.eUserRights.adminRuleSets
                Return session.trlt("AdminRulesets")
            Case TransDef.eUserRights.adminBlockList
                Return session.trlt("AdminBlockList")
            Case TransDef.eUserRights.adminPersonalizationSettings
                Return session.trlt("AdminPersonalizationSettings")
            Case Else
                Return session.trlt("UnknownRight")
        End Select
    End Function

#Region "ParseEventHistoryAction"
    ''' <summary>
    ''' translate event history action code to displaystring
    ''' </summary>
    ''' <param name="session">ClientSession for translating</param>
    ''' <param name="action">selected history action</param>
    ''' <returns>translated string</returns>
    Public Shared Function ParseEventHistoryAction(ByVal session As ClientSession, ByVal action As String) As String
        Select Case action
            Case "ADD"
                Return session.trlt("Added")
            Case "ACTIVATE"
                Return session.trlt("Activated")
            Case "DEACTIVATE"
                Return session.trlt("Deactivated")
            Case "DELETE"
                Return session.trlt("Deleted")
            Case Else
                Return action
        End Select
    End Function
#End Region

    ''' <summary>
    ''' get string out of datetime, regarding NewDate as "not set"
    ''' </summary>
    ''' <param name="dt">DateTime value</param>
    ''' <returns>"" if NewDate, else dt.ToString()</returns>
    ''' <remarks>handle default datetime as not given/null/undefined, so do not display it</remarks>
    Public Shared Function GetDateStringNewDateNull(ByVal dt As DateTime) As String
        If dt.Equals(New DateTime) Then Return ""
        Return dt.ToString()
    End Function

    ''' <summary>
    ''' parse boolean to "yes" or "no" based on given language
    ''' </summary>
    ''' <param name="session">Clientsession for translation</param>
    ''' <param name="value">value to be parsed</param>
    ''' <returns>translated string</returns>
    Public Shared Function ParseBoolean(ByVal session As ClientSession, ByVal value As Boolean) As String
        If value Then Return session.trlt("Yes") Else Return session.trlt("No")
    End Function

    ''' <summary>
    ''' returns a deep copy of object. 
    ''' </summary>
    ''' <param name="itm">object to copy</param>
    ''' <returns>copied object</returns>
    ''' <remarks>itm must be marked as so be serializable to work</remarks>
    Public Shared Function Deepcopy(Of T)(ByVal itm As T) As T
        Dim fmt = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        Dim strm As New System.IO.MemoryStream
        fmt.Serialize(strm, itm)
        strm.Position = 0
        Return CType(fmt.Deserialize(strm), T)
    End Function


End Class
