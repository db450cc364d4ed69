''' <summary>
''' Interface which must be implemented by application to be notified of changed capacity (TotalCapacity and Size Usage)
''' </summary>
Public Interface ICapacityFrontend
    ''' <summary>
    ''' Sent if Capacityinfos have been updated
    ''' </summary>
    ''' <param name="totalCapacity">Capacity of your entrancearea</param>
    ''' <param name="currentlyIn">Current size of your entrancearea</param>
    Sub CapacityInfoChanged(areaID As Integer, totalCapacity As Integer, currentlyIn As Integer)
    ''' <summary>
    ''' Reports two areas in one call, each with its own ID, capacity and current count, so both can
    ''' be updated from a single scan.
    ''' </summary>
    Sub CapacityInfoChangedByScan(areaID1 As Integer, totalCapacity1 As Integer, currentlyIn1 As Integer, areaID2 As Integer, totalCapacity2 As Integer, currentlyIn2 As Integer)
End Interface

''' <summary>
''' Interface which must be implemented by application to recieve changed location- and batterystate
''' </summary>
Public Interface IDeviceInfoDataProvider
    ''' <summary>
    ''' Data Provider which returns Batteryvoltage and Batteryload. Used to display the state to the Accessuser and send it to the server.
    ''' </summary>
    Function GetBatteryStats() As TransDef.BatteryStats
    ''' <summary>
    ''' Dataprovider for the devicelocation.
    ''' </summary>
    ''' <returns>a GeoLocation object if location is known else Nothing</returns>
    Function GetGeoLocation() As TransDef.GeoLocation
End Interface
