Imports SELNOZO.Access.TransObjects

Partial Public Class TransDef

    ''' <summary>
    ''' Field order and array sizes form the marshalled layout.
    ''' </summary>
    Public Structure DomainAreaRX
        ''' <summary>
        ''' To identify the area later on.
        ''' </summary>
        Public AreaID As Int32

        ''' <summary>
        ''' The short name for the area.
        ''' </summary>
        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, _
                                           SizeConst:=42)> _
        Private _AreaDisplayName() As Byte

        ''' <summary>
        ''' The maximum amount of people allowed by license. May be increased via SET_LICENSE message
        ''' </summary>
        Public TotalCapacity As Int32
        ''' <summary>
        ''' Number of people that currently should be inside according to SCANNER
        ''' </summary>
        Public CurrentlyIn As Int32
        ''' <summary>
        ''' If this is 0, then each ticket can only be entered once (and if the ticket was scanned in multiple times you may lose track
        ''' of the number of people), if this value is -1 then multiple ticket entries will even be seen as single ticket entries
        ''' </summary>
        Private _CountMultpleEntriesAsDistinctEntries As Int32
        ''' <summary>
        ''' Kept as Int32 for a fixed 4-byte field. Setting True stores -1, matching the -1 rule
        ''' above; any non-zero value reads as True.
        ''' </summary>
        Public Property CountMultpleEntriesAsDistinctEntries As Boolean
            Get
                Return (_CountMultpleEntriesAsDistinctEntries <> 0)
            End Get
            Set(value As Boolean)
                _CountMultpleEntriesAsDistinctEntries = CType(value, Int32)
            End Set
        End Property

        Public Property AreaDisplayName As String
            Get
                Return SerDes.deSerStr(_AreaDisplayName)
            End Get
            Set(value As String)
                ' The array serStr builds with SCON_AREA_LENGTH_122 has to fit the 42-byte
                ' marshalled field.
                _AreaDisplayName = SerDes.serStr(value, TransDef.SCON_AREA_LENGTH_122)
            End Set
        End Property
    End Structure
End Class
