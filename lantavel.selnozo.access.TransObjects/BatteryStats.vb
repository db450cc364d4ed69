Partial Public Class TransDef
    ''' <summary>
    ''' Contains ephemeral battery data, contains battery percentage. Use for display and further separation of information.
    ''' </summary>
    Partial Public Structure BatteryStats

        Public ReadOnly Property BatteryFlags As eBatteryFlags
            Get
                Try
                    Return CType(BitConverter.GetBytes(_BatteryStatus)(1), eBatteryFlags)
                Catch ex As Exception
                    Return eBatteryFlags.none
                End Try
            End Get
        End Property

        Public ReadOnly Property OnACPower() As Boolean
            Get
                Return BitConverter.GetBytes(_BatteryStatus)(2)
            End Get
        End Property

        ''' <summary>
        ''' Delivers the battery status as assembled 32Bit.
        ''' </summary>
        Public ReadOnly Property AssembledBatteryStatus() As Int32
            Get
                Return _BatteryStatus
            End Get
        End Property

        Public Sub New(ByVal percentage As Byte, ByVal flags As eBatteryFlags, ByVal onACLine As Boolean)
            ' flags must fit in one byte. CByte(True) is 255, which OnACPower reads as True like
            ' any non-zero byte. Example: 80 percent, no flags, on AC gives {80, 0, 255, 0}, read
            ' as 16711760 on a little-endian machine.
            _BatteryStatus = BitConverter.ToInt32(New Byte() {percentage, flags, CByte(onACLine), 0}, 0)
        End Sub

        ''' <summary>
        ''' Overriden to allow better debugging.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return _BatteryStatus.ToString
        End Function

    End Structure

End Class
