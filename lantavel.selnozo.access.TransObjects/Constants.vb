''' <summary>
''' Provides CR, LF, CR+LF and tab strings built from their Unicode code points.
''' </summary>
Module Constants

    Public ReadOnly vbCr As String = Char.ConvertFromUtf32(13)
    Public ReadOnly vbLf As String = Char.ConvertFromUtf32(10)
    Public ReadOnly vbCrlf As String = vbCr & vbLf
    Public ReadOnly vbTab As String = Char.ConvertFromUtf32(9)

End Module
