' Reply record for a communication test, holding a relay-only flag and the server's UTC time.
Imports SELNOZO.Access.TransObjects
Partial Public Class TransDef

''' <summary>
''' The answer for TDEF.Cmd_ComTest
''' </summary>
    Public Structure ComTestRX
        Public OnlyRelayReachable As Int32
        Public FFU1 As Int32
        Private _ServerTimeUTC_OA As Double
        ''' <summary>
        ''' Stored as an OLE Automation double, so the UTC Kind is not kept on reading.
        ''' </summary>
        Public Property ServerTimeUTC As DateTime
            Get
                Return DateTime.FromOADate(_ServerTimeUTC_OA)
            End Get
            Set(value As DateTime)
                _ServerTimeUTC_OA = value.ToOADate()
            End Set
        End Property
    End Structure
End Class
