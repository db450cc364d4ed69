''' <summary>
''' Measures milliseconds elapsed since construction, using the UTC ticks captured when the field is
''' initialized.
''' </summary>
Public Class Benchmark

    Private startTicks As Long = System.DateTime.UtcNow.Ticks

#Region "GetTickCount"
    Public Shared Function GetTickCount() As Long
        Return CLng(DateTime.Now.Ticks / TimeSpan.TicksPerMillisecond)
    End Function
#End Region

#Region "ElapsedMilliseconds"
    Public Function ElapsedMilliseconds() As Integer
        ' Dividing with / yields a Double, which CInt rounds to the nearest integer.
        Return CInt((DateTime.UtcNow.Ticks - startTicks) / TimeSpan.TicksPerMillisecond)
    End Function
#End Region
End Class
