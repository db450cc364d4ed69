' Caches entry statistics per area change ID, holding one EntryStatsCacheElement per ID with
' ticket counts for the database's currently active local events. Elements are built on first
' request. EventListChanged brings every cached element in line with a new active-event list: it
' loads events that are not yet fully initialized and invalidates events that are no longer
' active. Every dictionary access happens under _MainLock.
Imports Microsoft.Data.Sqlite

Partial Public Class EntryStatsCache
    Private _EntryStatsCache As New Dictionary(Of Integer, EntryStatsCacheElement)
    Private ReadOnly _MainLock As New Object
    Private _db As LocalDB_Base

    Public Sub New(db As LocalDB_Base)
        _db = db

    End Sub

    ''' <summary>
    ''' The active event IDs are queried before the lock is taken, so this database call does not
    ''' hold up lookups running on other threads.
    ''' </summary>
    Public Sub EventListChanged()
        Dim eventIDs As List(Of Integer) = _db.GetCurrentActiveLocalEventIDs
        SyncLock _MainLock
        For Each cacheElement As EntryStatsCacheElement In _EntryStatsCache.Values
            ReInitEventsForCacheElement(cacheElement, eventIDs)
        Next

        'Invalidate Elements in cache. Ignore if something causes an error.
        Try
            For Each cacheElement As EntryStatsCacheElement In _EntryStatsCache.Values
                For Each eventID As Integer In cacheElement.GetInitializedEventIDs
                    If Not eventIDs.Contains(eventID) Then
                        cacheElement.InvalidateEvent(eventID)
                    End If
                Next
            Next
        Catch ex As Exception
        End Try
        End SyncLock

    End Sub

    Public Function GetEntryStatsCacheForAreaChangeID(areaChangeID As Integer) As EntryStatsCacheElement

        SyncLock _MainLock
            ' With forceReInit False, an element that already exists is returned unchanged, so it
            ' only picks up newly active events through EventListChanged.
            InitializeCacheElement(areaChangeID, False)

            Return _EntryStatsCache(areaChangeID)
        End SyncLock
    End Function

    Public Sub ClearEntryStatsCache()
        SyncLock _MainLock
            _EntryStatsCache.Clear()
        End SyncLock
    End Sub

    Private Sub InitializeCacheElement(areaChangeID As Integer, forceReInit As Boolean)
        Dim bexisting As Boolean = _EntryStatsCache.ContainsKey(areaChangeID)

        If forceReInit OrElse (Not bexisting) Then
            If bexisting Then _EntryStatsCache.Remove(areaChangeID)

            Dim statElem As New EntryStatsCacheElement(areaChangeID)
            ReInitEventsForCacheElement(statElem, _db.GetCurrentActiveLocalEventIDs)
            _EntryStatsCache.Add(areaChangeID, statElem)
        End If
    End Sub

    Private Sub ReInitEventsForCacheElement(cacheElement As EntryStatsCacheElement, activeLocalEventIDs As List(Of Integer))
        'Reinit all events in  eventIDs which are not yet initialized (checkedCount gt 0)
        For Each eventID As Integer In activeLocalEventIDs
            If Not cacheElement.GetEventFullyInitialized(eventID) Then
                Dim ticketsPerArea As Dictionary(Of Integer, Integer) = _db.GetTicketCountPerEventInAreaChange(cacheElement.AreaChangeID, eventID)

                ' Sum of the per-area counts, e.g. {1:120, 2:30} gives 150. Overflows past
                ' Int32.MaxValue with OverflowException.
                Dim ticketCount As Integer = 0

                'Calculate TicketCount from the per-area counts
                For Each count As Integer In ticketsPerArea.Values
                    ticketCount += count
                Next

                cacheElement.ReInitializeEvent(eventID, ticketCount, ticketsPerArea)
            End If
        Next


        ' Invalidation runs in a separate loop so the element is not changed while its initialized
        ' IDs are being enumerated. The Contains check adds each ID only once.
        Dim invalidatedEvents As New List(Of Integer)

        'Deinit all events which are no longer in eventids

        For Each eventID As Integer In cacheElement.GetInitializedEventIDs
            If Not activeLocalEventIDs.Contains(eventID) AndAlso Not invalidatedEvents.Contains(eventID) Then
                invalidatedEvents.Add(eventID)
            End If
        Next

        For Each eventID As Integer In invalidatedEvents
            cacheElement.InvalidateEvent(eventID)
        Next

    End Sub

End Class
