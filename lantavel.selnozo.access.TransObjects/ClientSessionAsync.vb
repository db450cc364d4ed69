Public Class ClientSessionAsync : Inherits ClientSession

    ''' <summary>
    ''' new ClientSessionAsync
    ''' </summary>
    ''' <param name="language">session language, translation filenames are generated automatically</param>
    ''' <param name="debugMode">no translations or empty strings are returned, but logs are generated</param>
    ''' <param name="translationFilePath">base path for language file names</param>
    ''' <remarks>constructor for backwards compatibility to older applications</remarks>
    Public Sub New(ByVal language As TransDef.eLanguage, ByVal debugMode As Boolean, ByVal translationFilePath As String)

        MyBase.New(language, debugMode, translationFilePath)

    End Sub


    ''' <summary>
    ''' new ClientSessionAsync
    ''' </summary>
    ''' <param name="language">session language</param>
    ''' <param name="debugMode">no translations or empty strings are returned, but logs are generated</param>
    ''' <param name="translationFileContentsList">a list of the file(s) contents as translation source</param>
    Public Sub New(ByVal language As TransDef.eLanguage, ByVal debugMode As Boolean, ByVal translationFileContentsList As List(Of String))

        MyBase.New(language, debugMode, translationFileContentsList)

    End Sub

    Public Class TicketInfoResult

        ''' <summary>
        ''' ticket info
        ''' </summary>
        ''' <returns>list(Of TicketInfoTicketRX)</returns>
        Public Property tiList As List(Of TransDef.TicketInfoTicketRX)
        ''' <summary>
        ''' scanner's current AreaChangeCounter
        ''' </summary>
        ''' <returns>Integer</returns>
        Public Property encNonce As Integer

    End Class

    ''' <summary>
    ''' check a release scan ID against $tickets and $barrierstate
    ''' </summary>
    ''' <returns>ScanResult s</returns>
    Public Async Function CheckIDAsync(ByVal id As String) As Task(Of ScanResult)
        If Not IsInitialized Then
            Throw New ApplicationException("Please inititialize session first")
        End If
        Return Await Task.Run(Function() CheckID(id)).ConfigureAwait(False)
    End Function

    ''' <summary>
    ''' get ticket infos
    ''' </summary>
    ''' <param name="bc">ticket barcode</param>
    ''' <returns>TicketInfoResult</returns>
    Public Async Function GetTicketInfoAsync(ByVal bc As String) As Task(Of TicketInfoResult)
        Dim result As New TicketInfoResult
        result.tiList = Await Task.Run(Function() GetTicketInfo(bc, result.encNonce))
        Return result
    End Function


End Class
