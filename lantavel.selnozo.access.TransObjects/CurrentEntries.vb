''' <summary>
''' Holds entry-count figures for an area as plain read/write properties with no logic of their own.
''' The figures are a total ticket count, a count of tickets in the area, a percentage, a visibility
''' setting and two flags. Nothing here derives Percentage from the two counts or links the flags to
''' the numbers, so whoever fills an instance must keep them consistent.
''' </summary>
Public Class CurrentEntries
    Private _ZeroOfZero As Boolean
    Private _Allowance As TransDef.eEntryStatsVisibility
    ''' <summary>
    ''' All three start at 0 until set, and both Boolean flags start as False.
    ''' </summary>
    Private _TotalTickets, _TicketsInArea, _Percentage As Integer
    Private _CouldNotGetData As Boolean

    Public Property CouldNotGetData As Boolean
        Get
            Return _CouldNotGetData
        End Get
        Set(ByVal value As Boolean)
            _CouldNotGetData = value
        End Set
    End Property


    Public Property ZeroOfZero As Boolean
        Get
            Return _ZeroOfZero
        End Get
        Set(ByVal value As Boolean)
            _ZeroOfZero = value
        End Set
    End Property

    Public Property Allowance As TransDef.eEntryStatsVisibility
        Get
            Return _Allowance
        End Get
        Set(ByVal value As TransDef.eEntryStatsVisibility)
            _Allowance = value
        End Set
    End Property

    Public Property TotalTickets As Integer
        Get
            Return _TotalTickets
        End Get
        Set(ByVal value As Integer)
            _TotalTickets = value
        End Set
    End Property

    Public Property TicketsInArea As Integer
        Get
            Return _TicketsInArea
        End Get
        Set(ByVal value As Integer)
            _TicketsInArea = value
        End Set
    End Property

    Public Property Percentage As Integer
        Get
            Return _Percentage
        End Get
        Set(ByVal value As Integer)
            _Percentage = value
        End Set
    End Property
End Class
