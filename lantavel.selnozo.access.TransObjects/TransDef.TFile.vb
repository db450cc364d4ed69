' Pairs a file's descriptor with its content bytes.
Imports SELNOZO.Access.TransObjects

Partial Public Class TransDef
    Public Structure TFile
        Public FileRX As FileRX
        ''' <summary>
        ''' File content. Not serialized!
        ''' </summary>
        Public buffer() As Byte

        ''' <summary>
        ''' Only the descriptor is filled: SerDes pads the names to fixed lengths, run becomes -1 or
        ''' 0, and buffer stays Nothing.
        ''' </summary>
        Public Sub New(ByVal filename As String, ByVal relPath As String, ByVal run As Boolean, ByVal MD5 As Byte())
            With FileRX
                .fileName = SerDes.serStr(filename, 100)
                .MD5 = MD5
                .run = CInt(run)
                .relativeFilePath = SerDes.serStr(relPath, TransDef.SCON_EVENTTITLE_LENGTH)
            End With
        End Sub
    End Structure
End Class
