<Serializable()> _
Public Class AutoReportItem
    Inherits DBDomainItem
    Private _DomainID As Integer
    ''' <summary>
    ''' Defaults to EVENT_IMPORTED (0), not NONE, until a value is set.
    ''' </summary>
    Private _EventType As eAutoReportEventType
    Private _Active As Boolean
    Private _Recipients As String
    Private _Sender As String
    Private _MessageServer As String
    Private _Delay_min As Integer
    ''' <summary>
    ''' Starts as an empty list, but the AutoReportMessages setter accepts Nothing.
    ''' </summary>
    Private _Messages As New List(Of AutoReportMessageItem)
    Private _Username As String
    ''' <summary>
    ''' Password travels with PasswordCryptVersion and PasswordIV. This class only carries the three
    ''' values and does no encryption or decryption itself.
    ''' </summary>
    Private _Password As String
    Private _PasswordCryptVersion As Integer
    Private _PasswordIV As String
    Private _Language As TransDef.eLanguage
    ''' <summary>
    ''' Defaults to sending for all active events, with no date or time-of-day restriction.
    ''' </summary>
    Private _SendForAllActiveEvents As Boolean = True
    Private _RestrictSendDateTime As Boolean = False
    Private _StartDateTimeUTC As Date
    Private _EndDateTimeUTC As Date
    Private _RestrictTimeOfDay As Boolean = False
    Private _StartTimeOfDayLocal As Date
    Private _EndTimeOfDayLocal As Date
    Private _UseTimeOfDayMatrix As Boolean
    Private _CustomScheduleAdded As Boolean
    Private _CustomSubject As String
    ''' <summary>
    ''' Public lists created empty with each instance; they are Nothing only if reassigned.
    ''' </summary>
    Public ScheduledSendingsUTC As New List(Of DateTime)
    Public SendForEvents As New List(Of EventItem)
    Private _ScheduleTimeZone As TimeZoneInfo
    Private _GroupingFlags As eGroupingFlags
    Private _MessageType As eMessageType
    ''' <summary>
    ''' Bit i set means hour i (local time) is selected; the same mask applies to every weekday.
    ''' </summary>
    Private _TimeOfDayMatrixLocal As Integer

    Public Property DomainID As Integer
        Get
            Return Me._DomainID
        End Get
        Set(value As Integer)
            Me._DomainID = value
        End Set
    End Property

    Public Property EventType As eAutoReportEventType
        Get
            Return Me._EventType
        End Get
        Set(value As eAutoReportEventType)
            Me._EventType = value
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
    Public Property Recipients As String
        Get
            Return Me._Recipients
        End Get
        Set(value As String)
            Me._Recipients = value
        End Set
    End Property
    Public Property Sender As String
        Get
            Return Me._Sender
        End Get
        Set(value As String)
            Me._Sender = value
        End Set
    End Property
    Public Property MessageServer As String
        Get
            Return Me._MessageServer
        End Get
        Set(value As String)
            Me._MessageServer = value
        End Set
    End Property
    Public Property Delay_min As Integer
        Get
            Return Me._Delay_min
        End Get
        Set(value As Integer)
            Me._Delay_min = value
        End Set
    End Property
    Public Property AutoReportMessages As List(Of AutoReportMessageItem)
        Get
            Return Me._Messages
        End Get
        Set(value As List(Of AutoReportMessageItem))
            Me._Messages = value
        End Set
    End Property
    Public Property PasswordCryptVersion As Integer
        Get
            Return Me._PasswordCryptVersion
        End Get
        Set(value As Integer)
            Me._PasswordCryptVersion = value
        End Set
    End Property
    Public Property PasswordIV As String
        Get
            Return Me._PasswordIV
        End Get
        Set(value As String)
            Me._PasswordIV = value
        End Set
    End Property
    Public Property Username As String
        Get
            Return Me._Username
        End Get
        Set(value As String)
            Me._Username = value
        End Set
    End Property
    Public Property Password As String
        Get
            Return Me._Password
        End Get
        Set(value As String)
            Me._Password = value
        End Set
    End Property

    ''' <summary>
    ''' Subject and Body will be in this language
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' *********************
    ''' Attention!
    '''   This is the current languague of the user who created the AutoReportItem!
    ''' *********************
    ''' </remarks>
    Public Property Language As TransDef.eLanguage
        Get
            Return Me._Language
        End Get
        Set(value As TransDef.eLanguage)
            Me._Language = value
        End Set
    End Property

    ''' <summary>
    ''' Currently equal to DomainID. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Overrides Property OVDomainID() As Integer
        Get
            ' Shares _DomainID with DomainID, so setting either property changes both.
            Return Me._DomainID
        End Get
        Set(value As Integer)
            Me._DomainID = value
        End Set
    End Property
    ''' <summary>
    ''' Equls to UpdateDateUTC
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>In lantavel.cMSSQL.AutoReportItem_Save(...) a NULL value will be set to DateTime.MinValue</remarks>
    Public Overrides Property OVUpdateDate() As Date
        Get
            Return Me.UpdateDateUTC
        End Get
        Set(value As Date)
            ' A zero-tick value is stored with Kind Utc in the inherited UpdateDateUTC.
            Me.UpdateDateUTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
        End Set
    End Property
    ''' <summary>
    ''' Send this report for all (actually running/created) events.
    ''' If this flag is True, then NOT sub events (SendForEvents) should be defined 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>True as default</remarks>
    Public Property SendForAllActiveEvents As Boolean
        Get
            Return Me._SendForAllActiveEvents
        End Get
        Set(value As Boolean)
            Me._SendForAllActiveEvents = value
        End Set
    End Property
    ''' <summary>
    ''' Current date and time will be checked.
    ''' If False, then the period defined with StartDateTimeUTC and EndDateTimeUTC will not be considered. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>False as default</remarks>
    Public Property RestrictSendDateTime As Boolean
        Get
            Return Me._RestrictSendDateTime
        End Get
        Set(value As Boolean)
            Me._RestrictSendDateTime = value
        End Set
    End Property
    ''' <summary>
    ''' Begin of validity period
    ''' Actually UTC of LocalTime 00:00 of the StartDateLocal userd in AutoReportConfigFormBase
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' Min Value = New DateTime(0, DatetimeKind.UTC) -> The problem here is, that a DateTime(0) can not converted to local time (Invalid Range exception). 
    ''' StartDateUTC creates always a new object (no refern), so you can ToLocalTime etc.. (without changing this property)
    ''' </remarks>
    Public Property StartDateTimeUTC As DateTime
        Get
            Return Me._StartDateTimeUTC
        End Get
        Set(value As DateTime)
            ' Stored as given; unlike the other UTC setters in this file, zero ticks are not
            ' normalized here.
            Me._StartDateTimeUTC = value
        End Set
    End Property
    ''' <summary>
    ''' End of validity period
    ''' Actually UTC of LocalTime 23:59:59 of the EndDateLocal userd in AutoReportConfigForm
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>
    ''' Min Value = New DateTime(0, DatetimeKind.UTC) -> The problem here is, that a DateTime(0) can not converted to local time (Invalid Range exception). 
    ''' EndDateUTC creates always a new object (no refern), so you can ToLocalTime etc.. (without changing this property)
    ''' </remarks>
    Public Property EndDateTimeUTC As DateTime
        Get
            Return Me._EndDateTimeUTC
        End Get
        Set(value As DateTime)
            Me._EndDateTimeUTC = value
        End Set
    End Property
    ''' <summary>
    ''' Current date and time will be checked.
    ''' If False, then the period defined with StartTimeOfDayLocal and EndTimeOfDayLocal will not be considered. 
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>False as default</remarks>
    Public Property RestrictTimeOfDay As Boolean
        Get
            Return Me._RestrictTimeOfDay
        End Get
        Set(value As Boolean)
            Me._RestrictTimeOfDay = value
        End Set
    End Property
    ''' <summary>
    ''' Begin of validety time of day per requested day
    ''' Actually Local DaseTime as TimeOfDay. For UTC using <see cref="lantavel.selnozo.access.TransObjects.TransUTL.JustDateLocal_to_JustTimeOfDayUTC"/>
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property StartTimeOfDayLocal As DateTime
        Get
            Return Me._StartTimeOfDayLocal
        End Get
        Set(value As DateTime)
            Me._StartTimeOfDayLocal = value
        End Set
    End Property
    ''' <summary>
    ''' End of validety time of day per requested day
    ''' Actually Local DaseTime as TimeOfDay. For UTC using <see cref="lantavel.selnozo.access.TransObjects.TransUTL.JustDateLocal_to_JustTimeOfDayUTC"/>
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property EndTimeOfDayLocal As DateTime
        Get
            Return Me._EndTimeOfDayLocal
        End Get
        Set(value As DateTime)
            Me._EndTimeOfDayLocal = value
        End Set
    End Property

    Public Property UseTimeOfDayMatrix As Boolean
        Get
            Return Me._UseTimeOfDayMatrix
        End Get
        Set(value As Boolean)
            Me._UseTimeOfDayMatrix = value
        End Set
    End Property

    Public Property CustomScheduleAdded As Boolean
        Get
            Return Me._CustomScheduleAdded
        End Get
        Set(value As Boolean)
            Me._CustomScheduleAdded = value
        End Set
    End Property

    ''' <summary>
    ''' Only if <see cref="MessageType">MessageType=Smtp</see> will handled as custom.
    ''' Subject will be translated before send if CustomSubject IsNot Nothing
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property CustomSubject As String
        Get
            Return Me._CustomSubject
        End Get
        Set(value As String)
            Me._CustomSubject = value
        End Set
    End Property

    ''' <summary>
    ''' All the UTC times in this object should converted to...
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ScheduleTimeZone As TimeZoneInfo
        Get
            Return Me._ScheduleTimeZone
        End Get
        Set(value As TimeZoneInfo)
            Me._ScheduleTimeZone = value
        End Set
    End Property
    Public Property GroupingFlags As eGroupingFlags
        Get
            Return Me._GroupingFlags
        End Get
        Set(value As eGroupingFlags)
            Me._GroupingFlags = value
        End Set
    End Property

    Public Property MessageType As eMessageType
        Get
            Return Me._MessageType
        End Get
        Set(value As eMessageType)
            Me._MessageType = value
        End Set
    End Property
    ''' <summary>
    ''' True only for SMS_SOD; Mail_SMTP and any other value give False. A new message type needs
    ''' its own case here if it should be compact.
    ''' </summary>
    ReadOnly Property BeCompact As Boolean
        Get
            Select Case Me.MessageType
                Case eMessageType.Mail_SMTP
                    Return False
                Case eMessageType.SMS_SOD
                    Return True
                Case Else
                    Return False
            End Select
        End Get
    End Property
    ''' <summary>
    ''' Same value for Monday to Sunday
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TimeOfDayMatrixLocal As Integer
        Get
            Return Me._TimeOfDayMatrixLocal
        End Get
        Set(value As Integer)
            Me._TimeOfDayMatrixLocal = value
        End Set
    End Property
    ''' <summary>
    ''' Expands the bit mask into hours 0 to 23. For example, mask 5 (binary 101) gives {0, 2}, and
    ''' mask 0 gives an empty list.
    ''' </summary>
    Public Property TimeOfDayMatrixListHours As List(Of Integer)
        Get
            Dim L As New List(Of Integer)
            For i As Integer = 0 To 23
                ' Math.Pow returns Double; CInt gives the exact power of two for every exponent up
                ' to 23.
                If (TimeOfDayMatrixLocal And CInt(Math.Pow(2, i))) = CInt(Math.Pow(2, i)) Then
                    L.Add(i)
                End If
            Next
            Return L
        End Get
        Set(value As List(Of Integer))
            ' Resets the mask before adding, so Nothing or an empty list clears every hour.
            TimeOfDayMatrixLocal = 0
            If value IsNot Nothing Then
                For Each i As Integer In value
                    ' Bits are added, not OR-ed. A repeated hour carries into the next bit: {3, 3}
                    ' gives 16, which reads back as {4}. Hours 24 to 30 set bits the getter never
                    ' reads, and hour 31 or higher overflows Integer.
                    TimeOfDayMatrixLocal += CInt(Math.Pow(2, i))
                Next
            End If
        End Set
    End Property
#Region "Nested Classes"
    <Serializable()>
    Public Class AutoReportMessageItem
        Inherits DBItem
        Implements ObjectReflector.IDoNotReflect
        Private _AutoReportID As Integer
        Private _Subject As String
        Private _Body As String
        Private _Sender As String
        Private _recipients As String
        Private _Exception As String
        Private _MessageServer As String
        Private _SendDate_UTC As Date
        Private _OVUpdateDate As Date
        Private _MessageType As eMessageType

        Public Property AutoReportID As Integer
            Get
                Return Me._AutoReportID
            End Get
            Set(value As Integer)
                Me._AutoReportID = value
            End Set
        End Property
        Public Property Subject As String
            Get
                Return Me._Subject
            End Get
            Set(value As String)
                Me._Subject = value
            End Set
        End Property
        Public Property Body As String
            Get
                Return Me._Body
            End Get
            Set(value As String)
                Me._Body = value
            End Set
        End Property
        Public Property Sender As String
            Get
                Return Me._Sender
            End Get
            Set(value As String)
                Me._Sender = value
            End Set
        End Property
        Public Property Recipients As String
            Get
                Return Me._recipients
            End Get
            Set(value As String)
                Me._recipients = value
            End Set
        End Property
        Public Property [Exception] As String
            Get
                Return Me._Exception
            End Get
            Set(value As String)
                Me._Exception = value
            End Set
        End Property
        Public Property MessageServer As String
            Get
                Return Me._MessageServer
            End Get
            Set(value As String)
                Me._MessageServer = value
            End Set
        End Property
        ''' <summary>
        ''' Map to sql smalldatetime
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Property SendDateUTC As Date
            Get
                Return Me._SendDate_UTC
            End Get
            Set(value As Date)
                ' A zero-tick send date is stored with Kind Utc; other values are stored
                ' unchanged.
                Me._SendDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
            End Set
        End Property
#Region "IVirtualDomainItem Imp"

        ''' <summary>
        ''' Equals to created
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Property OVUpdateDate As Date
            Get
                ' Own field, separate from the inherited UpdateDateUTC.
                Return Me._OVUpdateDate
            End Get
            Set(value As Date)
                Me._OVUpdateDate = value
            End Set
        End Property
#End Region
        Public Property MessageType As eMessageType
            Get
                Return Me._MessageType
            End Get
            Set(value As eMessageType)
                Me._MessageType = value
            End Set
        End Property
    End Class
#End Region

    ''' <summary>
    ''' Values are explicit and not grouped by kind: EVENT_UPDATED and SCHEDULED follow NONE.
    ''' Compare members by name, not by numeric range.
    ''' </summary>
    Public Enum eAutoReportEventType As Integer
        EVENT_IMPORTED = 0
        EVENT_DELETED = 1
        EVENT_ACTIVATED = 2
        EVENT_DEACTIVATED = 3
        AUTOSCAN_COMPLETED = 4
        SCANNING_ENDED = 5
        SCANNING_STATUS = 6
        NONE = 7
        EVENT_UPDATED = 8
        SCHEDULED = 9
    End Enum

    ''' <summary>
    ''' Values are powers of two and can be combined with Or; TotalsOnly (0) means no grouping bit
    ''' is set. The enum has no Flags attribute, so ToString of a combined value such as Day Or
    ''' TargetArea gives "3".
    ''' </summary>
    Public Enum eGroupingFlags As Integer
        TotalsOnly = 0
        Day = 1
        TargetArea = 2
        TicketType = 4
        [Event] = 8
    End Enum

    ''' <summary>
    ''' Mail_SMTP is 0, so a new item defaults to SMTP until MessageType is set.
    ''' </summary>
    Public Enum eMessageType As Integer
        Mail_SMTP = 0
        SMS_SOD = 1
    End Enum
End Class
