' Packs link statistics into one Int32 so they travel as a single value. Bytes 0–1 hold the
' average duration in ms, byte 2 the sample count and byte 3 the loss count, all split and joined
' by BitConverter in machine byte order. The getters unpack from that integer, and
' SetConnectionStats and the three-value constructor pack it.
Imports System.Runtime.InteropServices
Partial Class TransDef
    ''' <summary>
    ''' Contains ephemeral data, contains average latency and packet loss statistics. Use for display and further separation of information.
    ''' </summary>
    <Serializable()> _
    Public Structure ConnectionStats
        Private _ConnectionStatus As Int32

        Public ReadOnly Property SampleCount() As Byte
            Get
                Return BitConverter.GetBytes(_ConnectionStatus)(2)
            End Get
        End Property
        Public ReadOnly Property PackageLossCount() As Byte
            Get
                Return BitConverter.GetBytes(_ConnectionStatus)(3)
            End Get
        End Property
        Public ReadOnly Property AverageDuration_ms() As Int16
            Get
                Return BitConverter.ToInt16(BitConverter.GetBytes(_ConnectionStatus), 0)
            End Get
        End Property

        ''' <summary>
        ''' On a little-endian machine, 3 samples, 1 lost and 250 ms give bytes {250,0,3,1}, which
        ''' is 16974074 as an Int32.
        ''' </summary>
        Public Sub SetConnectionStats(ByVal sampleCount As Byte, ByVal plCount As Byte, ByVal averageDuration_ms As Short)
            Dim byAverageduration_ms() As Byte = BitConverter.GetBytes(averageDuration_ms)
            _ConnectionStatus = BitConverter.ToInt32(New Byte() {byAverageduration_ms(0), byAverageduration_ms(1), sampleCount, plCount}, 0)
        End Sub

        Public Sub New(ByVal sampleCount As Byte, ByVal plCount As Byte, ByVal averageDuration_ms As Short)
            SetConnectionStats(sampleCount, plCount, averageDuration_ms)
        End Sub

        ''' <summary>
        ''' Takes an already packed value unchanged, the inverse of GetAssembledConnectionStatus.
        ''' </summary>
        Public Sub New(ByVal status As Int32)
            _ConnectionStatus = status
        End Sub

        ''' <summary>
        ''' Delivers the connection status as assembled 32Bit.
        ''' </summary>
        Public Function GetAssembledConnectionStatus() As Int32
            Return _ConnectionStatus
        End Function

        ''' <summary>
        ''' Overriden to allow better debugging.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _ConnectionStatus.ToString
        End Function

    End Structure
End Class
