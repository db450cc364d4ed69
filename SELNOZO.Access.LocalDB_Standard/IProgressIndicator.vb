''' <summary>
''' Callback contract for reporting progress as an integer counter.
''' </summary>
Public Interface IProgressIndicator
    sub Progress (ctr as Integer)
End Interface
