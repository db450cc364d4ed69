Public Interface IPiggyBackDataProvider
    ''' <summary>
    ''' Checked before the area IDs are read. An Integer property set to Nothing reads as 0.
    ''' </summary>
    ReadOnly Property IsInitialized As Boolean
    ''' <summary>
    ''' return the areachangeID needed for Piggyback data. It can change over time using different areas. Can return 0 or NULL if not set
    ''' </summary>
    ReadOnly Property CurrentAreaChangeID As Integer
    ''' <summary>
    ''' return the SourceAreaID to check for a Piggyback in that area.
    ''' </summary>
    ReadOnly Property CurrentSourceAreaID As Integer
    ''' <summary>
    ''' return the Target/EntranceAreaID the device is scanning in.
    ''' </summary>
    ReadOnly Property CurrentTargetAreaID As Integer
    ''' <summary>
    ''' The device position sent in every request header. Nothing if unknown.
    ''' </summary>
    ReadOnly Property GeoLocation As TransDef.GeoLocation
    ReadOnly Property BatteryStatus As TransDef.BatteryStats
    ReadOnly Property PrimaryConnectionStatus As TransDef.ConnectionStats
    ReadOnly Property SecondaryConnectionStatus As TransDef.ConnectionStats
End Interface
