''' <summary>
''' Set of flags for action triggered via IModelProvider
''' </summary>
Public Class ModelActionArgs
    ''' <summary>
    ''' Read only for EventItem saves. ApplyMappingsNow is read only for cancellation mapping saves
    ''' and deletes.
    ''' </summary>
    Public Property FetchEventsNow() As Boolean
    Public Property ApplyMappingsNow() As Boolean
End Class
