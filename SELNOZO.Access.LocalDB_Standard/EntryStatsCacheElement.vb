''' <summary>
''' Keeps in-memory ticket counts per event and per area. It also records the last area a scan
''' assigned to each server ticket. Sync and scan callbacks change the counts through private
''' increment and decrement helpers; increments create missing entries and decrements ignore them.
''' ReInitializeEvent replaces an event's counts after InvalidateEvent drops them. One lock guards
''' the count dictionaries and a second guards the per-ticket area register; where both are held,
''' the count lock is taken first.
''' </summary>
Public Class EntryStatsCacheElement

    ''' <summary>
    ''' Sums the totals of every stored event and returns 0 when no event is stored.
    ''' </summary>
    Public Function GetTotalTickets() As Integer
        Dim ret As Integer = 0
        SyncLock _TicketCountCacheLock
            For Each val As Integer In _TotalTicketsPerEvent.Values
                ret += val
            Next
        End SyncLock
        Return ret
    End Function

    ''' <summary>
    ''' Adds this area's count from each event that has it. For example, event 1 {5:3} and event 2
    ''' {5:2, 6:1} give 5 for area 5, and events without the area add nothing.
    ''' </summary>
    Public Function GetTicketsInArea(areaID As Integer) As Integer
        Dim ret As Integer = 0
        SyncLock _TicketCountCacheLock
            For Each eventDict As Dictionary(Of Integer, Integer) In _TicketsPerEventIDAndAreaID.Values
                If eventDict.ContainsKey(areaID) Then
                    ret += eventDict(areaID)
                End If
            Next
        End SyncLock
        Return ret
    End Function
    ''' <summary>
    ''' Both counts change under one lock, so readers never see the total updated without the area
    ''' count.
    ''' </summary>
    Public Sub AddNewSyncTicket(localEventID As Integer, areaID As Integer)
        SyncLock _TicketCountCacheLock
            Call IncrementTotalTickets(localEventID)
            Call IncrementTicketsInArea(areaID, localEventID)
        End SyncLock

    End Sub
    ''' <summary>
    ''' Decrements leave absent events or areas untouched, so removing an unknown ticket changes
    ''' nothing.
    ''' </summary>
    Public Sub RemoveSyncTicket(localEventID As Integer, areaID As Integer)
        SyncLock _TicketCountCacheLock
            Call DecrementTotalTickets(localEventID)
            Call DecrementTicketsInArea(areaID, localEventID)
        End SyncLock
    End Sub
    Public Sub TicketAreaUpdatedBySync(localEventID As Integer, serverTicketID As Integer, oldAreaID As Integer, newAreaID As Integer)
        ' If the last area a scan recorded for this ticket already equals newAreaID, the scan has
        ' already moved the counts, and applying the sync would count the move twice. Unknown
        ' tickets read as 0, so a sync to area 0 for them is also skipped.
        If newAreaID = GetLastKnownAreaID(localEventID, serverTicketID) Then
            Return
        End If
        SyncLock _TicketCountCacheLock
            call DecrementTicketsInArea(oldAreaID, localEventID)
            call IncrementTicketsInArea(newAreaID, localEventID)
        End SyncLock
    End Sub
    Public Sub TicketAreaUpdatedByScan(localEventID As Integer, serverTicketID As Integer, oldAreaID As Integer, newAreaID As Integer)
        ' Non-positive event IDs are ignored entirely: nothing is counted or registered.
        If localEventID <= 0
            Return
        End If
        SyncLock _TicketCountCacheLock
            call DecrementTicketsInArea(oldAreaID,localEventID)
            call IncrementTicketsInArea(newAreaID,localEventID)
        End SyncLock
        ' Recorded after the counts move, outside the count lock, so a later sync reporting the
        ' same area is skipped.
        call SetLastKnownAreaID(localEventID,serverTicketID,newAreaID)
    End Sub

    Private _areaChangeID   As Integer
    Private _TotalTicketsPerEvent   As New Dictionary(Of Integer,Integer)
    ''' <summary>
    ''' Maps event ID to area ID to ticket count.
    ''' </summary>
    Private _TicketsPerEventIDAndAreaID As New Dictionary(Of Integer,Dictionary(Of Integer,Integer))
    Private ReadOnly _TicketCountCacheLock as New object

    ''' <summary>
    ''' Maps event ID to server ticket ID to the area last set by a scan; _AreaRegisterLock guards
    ''' it, not the count lock.
    ''' </summary>
    Private _LastRegisteredArea as New Dictionary(Of Integer, Dictionary(Of Integer,Integer))
    private ReadOnly _AreaRegisterLock as New object


    Friend Sub New(areaChangeID As Integer)
        _areaChangeID = areaChangeID
    End Sub
    Friend ReadOnly Property AreaChangeID As Integer
        Get
            Return _areaChangeID
        End Get
    End Property

    ''' <summary>
    ''' True only when the event has both a total and an area map, which is what ReInitializeEvent
    ''' stores.
    ''' </summary>
    Friend Function GetEventFullyInitialized(localEventID As Integer) As Boolean
        Return _TotalTicketsPerEvent.ContainsKey(localEventID) AndAlso _TicketsPerEventIDAndAreaID.ContainsKey(localEventID)
    End Function
    ''' <summary>
    ''' Returns the union of event IDs across all three dictionaries, deduplicated with
    ''' List.Contains, so an event with only a registered scan area is included.
    ''' </summary>
    Friend Function GetInitializedEventIDs() As List(Of Integer)
        Dim ret as New List(Of Integer)
        SyncLock _TicketCountCacheLock
            For Each val as Integer In _TotalTicketsPerEvent.Keys
                If Not ret.contains(val) then
                    ret.add(val)
                End If
            Next
            For Each val as Integer In _TicketsPerEventIDAndAreaID.Keys
                If Not ret.contains(val) then
                    ret.add(val)
                End If
            Next
            SyncLock _AreaRegisterLock
                For each val as Integer in _LastRegisteredArea.keys
                    If Not ret.contains(val) then
                        ret.add(val)
                    End If
                Next
            End SyncLock
        End SyncLock
        Return ret
    End Function

    Friend Sub ReInitializeEvent(localEventID as Integer,totalTickets as Integer,ticketsPerArea as Dictionary(Of Integer,Integer))
        SyncLock _TicketCountCacheLock
            ' Clearing first keeps the Add calls below from throwing on an existing key, and it
            ' also drops the event's registered scan areas.
            call InvalidateEvent(localEventID)
            _TotalTicketsPerEvent.Add(localEventID,totalTickets)
            ' Stores the caller's dictionary instance, so later increments and decrements change
            ' that same object.
            _TicketsPerEventIDAndAreaID.Add(localEventID,ticketsPerArea)
        End SyncLock
    End Sub

    Friend Sub InvalidateEvent(localEventID as Integer)
        SyncLock _TicketCountCacheLock
            ' Locks nest in the same order as in GetInitializedEventIDs: count lock outside,
            ' area-register lock inside.
            SyncLock _AreaRegisterLock
                If _LastRegisteredArea.ContainsKey(localEventID)
                    _LastRegisteredArea.Remove(localEventID)
                End If
            End SyncLock
            If _TotalTicketsPerEvent.ContainsKey(localEventID)
                _TotalTicketsPerEvent.Remove(localEventID)
            End If
            If _TicketsPerEventIDAndAreaID.ContainsKey(localEventID) Then
                _TicketsPerEventIDAndAreaID.Remove(localEventID)
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Callers already hold _TicketCountCacheLock; these helpers take no lock themselves.
    ''' </summary>
    Private Sub IncrementTotalTickets(localEventID as Integer)
        If Not _TotalTicketsPerEvent.ContainsKey(localEventID) Then
            _TotalTicketsPerEvent.Add(localEventID, 0)
        End If
        _TotalTicketsPerEvent(localEventID) += 1
    End Sub

    Private Sub DecrementTotalTickets(localEventID as Integer)
        If _TotalTicketsPerEvent.ContainsKey(localEventID) Then
            _TotalTicketsPerEvent(localEventID) -= 1
        End If
    End Sub

    Private Sub IncrementTicketsInArea(areaID as Integer,localEventID As Integer)
        If Not _TicketsPerEventIDAndAreaID.ContainsKey(localEventID) Then
            _TicketsPerEventIDAndAreaID.Add(localEventID, New Dictionary(Of Integer,Integer))
        End If
        If Not _TicketsPerEventIDAndAreaID(localEventID).ContainsKey(areaID) Then
            _TicketsPerEventIDAndAreaID(localEventID).Add(areaID, 0)
        End If
        _TicketsPerEventIDAndAreaID(localEventID)(areaID) += 1
    End Sub

    Private Sub DecrementTicketsInArea(areaID as Integer, localEventID As Integer)
        If _TicketsPerEventIDAndAreaID.ContainsKey(localEventID) AndAlso _TicketsPerEventIDAndAreaID(localEventID).ContainsKey(areaID) Then
            _TicketsPerEventIDAndAreaID(localEventID)(areaID) -= 1
        End If
    End Sub

    Private Function GetLastKnownAreaID(localEventID as Integer, ticketID As Integer) As Integer
        ' Zero IDs return without taking the lock; 0 is also the not-found result below.
        If localEventID = 0 OrElse ticketID = 0 Then
            Return 0
        End If
        SyncLock _AreaRegisterLock
            If Not _LastRegisteredArea.ContainsKey(localEventID) Then
                Return 0
            End If
            If Not _LastRegisteredArea(localEventID).ContainsKey(ticketID) Then
                Return 0
            End If
            Return _LastRegisteredArea(localEventID)(ticketID)
        End SyncLock
    End Function
    Private Sub SetLastKnownAreaID(localEventID as integer, serverTicketID As Integer, areaID As Integer)
        ' Non-positive IDs are never stored, so GetLastKnownAreaID returns 0 for them.
        If localEventID <= 0 OrElse serverTicketID <= 0 Then
            Return
        End If
        SyncLock _AreaRegisterLock
            If Not _LastRegisteredArea.ContainsKey(localEventID)
                _LastRegisteredArea.Add(localEventID,new Dictionary(Of Integer,Integer))
            End If
            If Not _LastRegisteredArea(localEventID).ContainsKey(serverTicketID)
                _LastRegisteredArea(localEventID).Add(serverTicketID,areaID)
            Else
                _LastRegisteredArea(localEventID)(serverTicketID)=areaID
            End If
        End SyncLock
    End Sub
End Class
