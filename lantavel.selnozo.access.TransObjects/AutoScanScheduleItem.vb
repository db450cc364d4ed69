''' <summary>
''' A TransObject which defines the automatic auto scan. 
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class AutoScanScheduleItem
    Inherits DBDomainItem

    ''' <summary>
    ''' Mirrored by OVDomainID, which reads and writes this same field, so setting either property
    ''' changes both.
    ''' </summary>
    Private _DomainID As Integer
    Private _EventID As Integer
    Private _RunTerminalID As Integer
    ''' <summary>
    ''' Backing field for RunUserID; keep the spelling as it stands.
    ''' </summary>
    Private _RunUserOD As Integer
    Private _SourceAreaID As Integer
    Private _TargetAreaID As Integer
    Private _Active As Boolean
    Private _InsertUserID As Integer
    Private _InsertDate As Date
    Private _InsertDate_UTC As Date
    Private _ScheduledExecution_UTC As Date
    Private _InstantAutoScan As Boolean
    ''' <summary>
    ''' RunTerminal, RunUser, SourceArea and TargetArea are filled separately from the matching ID
    ''' properties and are never synchronised with them. The *Name properties read only these
    ''' objects.
    ''' </summary>
    Public RunTerminal As TerminalItem
    Public RunUser As UserItem
    Public SourceArea As AreaItem
    Public TargetArea As AreaItem
    ''' <summary>
    ''' Created empty with the item, so callers can add results without a null check.
    ''' </summary>
    Public ResultList As New List(Of AutoScanResultItem)()

    Public Property DomainID As Integer
        Get
            Return Me._DomainID
        End Get
        Set(value As Integer)
            Me._DomainID = value
        End Set
    End Property
    Public Property EventID As Integer
        Get
            Return Me._EventID
        End Get
        Set(value As Integer)
            Me._EventID = value
        End Set
    End Property
    Public Property RunTerminalID As Integer
        Get
            Return Me._RunTerminalID
        End Get
        Set(value As Integer)
            Me._RunTerminalID = value
        End Set
    End Property
    Public Property RunUserID As Integer
        Get
            Return Me._RunUserOD
        End Get
        Set(value As Integer)
            Me._RunUserOD = value
        End Set
    End Property
    Public Property SourceAreaID As Integer
        Get
            Return Me._SourceAreaID
        End Get
        Set(value As Integer)
            Me._SourceAreaID = value
        End Set
    End Property
    Public Property TargetAreaID As Integer
        Get
            Return Me._TargetAreaID
        End Get
        Set(value As Integer)
            Me._TargetAreaID = value
        End Set
    End Property
    Public Property Active As Boolean
        Get
            Return Me._Active
        End Get
        Set(value As Boolean)
            Me._Active = value
        End Set
    End Property
    Public Property InsertUserID As Integer
        Get
            Return Me._InsertUserID
        End Get
        Set(value As Integer)
            Me._InsertUserID = value
        End Set
    End Property

    ''' <summary>
    ''' Local-time companion of InsertDateUTC. The InsertDateUTC setter overwrites it, and the
    ''' InsertDateUTC getter falls back to it.
    ''' </summary>
    <Obsolete>
    Public Property InsertDate As Date
        Get
            Return Me._InsertDate
        End Get
        Set(value As Date)
            Me._InsertDate = value
        End Set
    End Property
    Public Property InsertDateUTC As Date
        Get
            ' Fallback for items that only have the local value set. For example, if
            ' _InsertDate_UTC has 0 ticks and _InsertDate is 10:00 on a UTC+2 machine, the getter
            ' returns 08:00 UTC. ToUniversalTime treats an Unspecified kind as local.
            If Me._InsertDate_UTC.Ticks = 0 AndAlso Me._InsertDate.Ticks > 0 Then
                Return Me._InsertDate.ToUniversalTime
            Else
                Return Me._InsertDate_UTC
            End If
        End Get
        Set(value As Date)
            ' A zero-tick value is replaced by an explicit Utc-kind zero, so the stored value
            ' never carries an Unspecified or Local kind.
            Me._InsertDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
            ' Keeps the obsolete local field in step. A non-zero UTC value is converted to local
            ' time; zero gives a zero local date. After this setter, the getter always returns
            ' _InsertDate_UTC directly.
            Me._InsertDate = If(value.Ticks <> 0, value.ToLocalTime, New Date)
        End Set
    End Property

    Public Property ScheduledExecutionUTC As Date
        Get
            Return Me._ScheduledExecution_UTC
        End Get
        Set(value As Date)
            ' Same zero-tick normalisation as InsertDateUTC, so an unset schedule time reads back
            ' as Utc-kind DateTime zero.
            Me._ScheduledExecution_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
        End Set
    End Property

    Public Property InstantAutoScan As Boolean
        Get
            Return Me._InstantAutoScan
        End Get
        Set(value As Boolean)
            Me._InstantAutoScan = value
        End Set
    End Property

    ''' <summary>
    ''' Name of Terminal, which should run the automatic auto scan
    ''' </summary>
    Public ReadOnly Property RunTerminalName() As String
        Get
            ' Returns an empty string rather than Nothing when the terminal object is not
            ' attached, even if RunTerminalID is set.
            If Me.RunTerminal IsNot Nothing Then
                Return Me.RunTerminal.Name
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Name of the User, which is related to the automatic auto scan
    ''' </summary>
    Public ReadOnly Property RunUserName() As String
        Get
            ' Empty string when RunUser is not attached; RunUserID is not consulted.
            If Me.RunUser IsNot Nothing Then
                Return Me.RunUser.Name
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Name of the related source area
    ''' </summary>
    Public ReadOnly Property SourceAreaName() As String
        Get
            ' Uses DisplayName of the attached area; without a SourceArea object the result is ""
            ' regardless of SourceAreaID.
            If Me.SourceArea IsNot Nothing Then
                Return Me.SourceArea.DisplayName
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Name of the related target area
    ''' </summary>
    Public ReadOnly Property TargetAreaName() As String
        Get
            ' Same rule as SourceAreaName: the name comes only from the attached TargetArea
            ' object.
            If Me.TargetArea IsNot Nothing Then
                Return Me.TargetArea.DisplayName
            Else
                Return ""
            End If
        End Get
    End Property

#Region "IVirtualDomainItem Imp"

    ''' <summary>
    ''' Shares _DomainID with DomainID, so both properties always return the same value.
    ''' </summary>
    Public Overrides Property OVDomainID As Integer
        Get
            Return _DomainID
        End Get
        Set(value As Integer)
            _DomainID = value
        End Set
    End Property

    Public Overrides Property OVUpdateDate As Date
        Get
            Return Me.UpdateDateUTC
        End Get
        Set(value As Date)
            ' Stored in the base class UpdateDateUTC with zero-tick values normalised to Utc kind,
            ' so OVUpdateDate and UpdateDateUTC are the same value on this type.
            Me.UpdateDateUTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
        End Set
    End Property
#End Region
#Region "AutScanResultItem"
    ''' <summary>
    ''' An auto scan result when ran automatic for a related event (defined by a auto scan schedule). 
    ''' If auto scan ran manuall (from Capo-Client), then this information are not stored on server and returned by the web service call (Here in AutoScanResponseItem)
    ''' </summary>
    ''' <remarks></remarks>
    <Serializable()> _
    Public Class AutoScanResultItem
        Inherits DBItem

        Private _AutoScanScheduleID As Integer
        Private _StartDate_UTC As DateTime
        Private _EndDate_UTC As DateTime
        Private _SuccessCount As Integer
        Private _ErrorCount As Integer
        Private _Info As String
        Private _OVUpdateDate As DateTime

        Public Property AutoScanScheduleID As Integer
            Get
                Return Me._AutoScanScheduleID
            End Get
            Set(value As Integer)
                Me._AutoScanScheduleID = value
            End Set
        End Property
        Public Property StartDateUTC As DateTime
            Get
                Return Me._StartDate_UTC
            End Get
            Set(value As DateTime)
                ' Zero-tick input becomes a Utc-kind zero, matching the schedule's date
                ' normalisation.
                Me._StartDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
            End Set
        End Property
        Public Property EndDateUTC As DateTime
            Get
                Return Me._EndDate_UTC
            End Get
            Set(value As DateTime)
                ' Same normalisation as StartDateUTC. An end time that was never set reads back as
                ' Utc-kind zero, not as a local date.
                Me._EndDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
            End Set
        End Property
        Public Property SuccessCount As Integer
            Get
                Return Me._SuccessCount
            End Get
            Set(value As Integer)
                Me._SuccessCount = value
            End Set
        End Property
        Public Property ErrorCount As Integer
            Get
                Return Me._ErrorCount
            End Get
            Set(value As Integer)
                Me._ErrorCount = value
            End Set
        End Property
        Public Property Info As String
            Get
                Return Me._Info
            End Get
            Set(value As String)
                Me._Info = value
            End Set
        End Property

        ''' <summary>
        ''' Unlike the outer class, this is kept in its own field. OVUpdateDate and the base
        ''' UpdateDateUTC are independent on result items.
        ''' </summary>
        Public Overrides Property OVUpdateDate As Date
            Get
                Return Me._OVUpdateDate
            End Get
            Set(value As Date)
                Me._OVUpdateDate = value
            End Set
        End Property

    End Class

#End Region

End Class
