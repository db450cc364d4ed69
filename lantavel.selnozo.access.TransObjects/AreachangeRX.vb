' Fixed-layout area-change record of two 42-byte name buffers, area and domain IDs and Int32
' flags, marshalled in declaration order.
Imports System.Runtime.InteropServices

Partial Public Class TransDef

    Public Structure AreachangeRX
        Public AreaChangeID As Int32

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=42)> _
        Public Area1DisplayName() As Byte

        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=42)> _
        Public Area2DisplayName() As Byte

        Public Area1ID As Int32
        Public Area2ID As Int32
        Public DomainID As Int32
        Public TargetAreaID As Int32

        Private _ffuDate_OA As Double
        ''' <summary>
        ''' Kept as an OLE Automation double. A zeroed record reads as 1899-12-30, and DateTimeKind
        ''' is lost.
        ''' </summary>
        Public Property ffuDate As DateTime
            Get
                Return DateTime.FromOADate(_ffuDate_OA)
            End Get
            Set(value As DateTime)
                _ffuDate_OA = value.ToOADate()
            End Set
        End Property

        Public IsDefaultAreaChange As Int32
        Public FFU2 As Int32
        Public SwitchDirection As Int32
        Public FFU3 As Int32
    End Structure
End Class
