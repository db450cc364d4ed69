''' <summary>
''' Tracks capacity and occupancy per area in memory and reports changes to an optional
''' ICapacityFrontend. GetCurrentCapacity creates entries lazily with Capacity -1 until
''' UpdateCapacityInfo supplies values. RegisterScan moves one count from a source area to a target
''' area. Counts are updated even before SetCapacityFrontend is called, but callbacks are sent only
''' once a frontend is set.
''' </summary>
Public Class CapacityCache
    Private _CurrentCapacity As New Dictionary(Of Integer, CapacityInfo)
    Private _CapFE As ICapacityFrontend
    ''' <summary>
    ''' This MUST be called once after instanciation
    ''' </summary>
    Public Sub SetCapacityFrontend(ByVal capFE As ICapacityFrontend)
        _CapFE = capFE
    End Sub

    Friend Function GetCurrentCapacity(ByVal areaID As Integer) As CapacityInfo
        If (Not _CurrentCapacity.ContainsKey(areaID)) Then
            ' An area that is not yet stored gets Capacity -1 and CurrentlyIn 0, so callers always
            ' get back a stored object they can change in place.
            _CurrentCapacity.Add(areaID, New CapacityInfo() With {.Capacity = -1})
        End If
        Return _CurrentCapacity(areaID)
    End Function
    Friend Sub UpdateCapacityInfo(ByVal areaID As Integer, ByVal capacity As Integer, ByVal currentlyIn As Integer, ByVal countMultipleEntries As Boolean)
        Dim info As CapacityInfo = GetCurrentCapacity(areaID)
        Dim changed As Boolean = False
        ' The change check runs before the overwrite and ignores CountMultipleEntries. For
        ' example, 100/40 replaced by 100/40 with the flag flipped sends no callback.
        If info.Capacity <> capacity OrElse info.CurrentlyIn <> currentlyIn Then changed = True
        info.Capacity = capacity
        info.CurrentlyIn = currentlyIn
        info.CountMultipleEntries = countMultipleEntries
        If _CapFE IsNot Nothing Then
            If changed Then _CapFE.CapacityInfoChanged(areaID, info.Capacity, info.CurrentlyIn)
        End If
    End Sub
    Friend Sub RegisterScan(ByVal sourceAreaID As Integer, ByVal targetAreaID As Integer, ByVal newInTargetArea As Boolean)
        Dim sourceInfo As CapacityInfo = GetCurrentCapacity(sourceAreaID)
        Dim targetInfo As CapacityInfo = GetCurrentCapacity(targetAreaID)
        ' A scan counts only when the person is new to the target or the target counts repeat
        ' entries. For example, source 5 and target 3 become 4 and 4, while a source at 0 stays 0
        ' as the target still rises. If the source and target are the same area, both variables
        ' hold one object, so the count ends unchanged.
        If newInTargetArea OrElse targetInfo.CountMultipleEntries Then
            If sourceInfo.CurrentlyIn > 0 Then sourceInfo.CurrentlyIn -= 1
            targetInfo.CurrentlyIn += 1
            If _CapFE IsNot Nothing Then
                _CapFE.CapacityInfoChangedByScan(sourceAreaID, sourceInfo.Capacity, sourceInfo.CurrentlyIn, targetAreaID, targetInfo.Capacity, targetInfo.CurrentlyIn)
            End If
        End If
    End Sub
End Class

Public Class CapacityInfo
    Public Capacity As Integer
    Public CurrentlyIn As Integer
    Public CountMultipleEntries As Boolean
End Class
