Option Explicit On
Option Strict On


Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Text

''' <summary>
''' Class to return event data to the retail side
''' </summary>
''' <remarks>
''' This Class will be serialized, if you add properties, make sure, they are assinged in 
''' property Eventdata.Event of the wsRetail
''' </remarks>
<System.Serializable>
Public Class EventItem
    Inherits DBDomainItem

    Public Sub New()
        MyBase.New()
        Me.TZIndex = -1
        Me.TimeZone = TimeZoneInfo.Local
    End Sub

    ''' <summary>
    ''' maximale Größe Hintergrund Selnozo.APP
    ''' </summary>
    Public Const BACKGROUNDIMAGEMAXSIZE_B As Integer = 4194304
    Public Const CUSTOMLOGOMAXSIZE_B As Integer = 524288

    Private _domainID As Integer
    Private _tsID As Integer
    Private _tsEventID As Integer
    Private _title As String
    Private _date As Date
    Private _venueCode As String
    Private _activeFlag As Boolean
    Private _tSShortName As String
    Private _eventInfo As String
    Private _searchTerm As String
    Private _venueName As String
    Private _promoterNr As Integer
    Private _promoterName As String
    Private _serviceMandatorNr As Integer
    Private _serviceMandatorName As String
    Private _tourName As String
    Private _updateFlag As Boolean
    Private _ruleSetID As Integer
    Private _ruleSetName As String
    Private _validBarcodesImported As Integer
    Private _scheduledActivation As Boolean
    Private _activationStartDate As Date
    Private _activationEndDate As Date
    Private _ticketDirectBarcodes As Integer
    Public Property TicketsystemFiscalCode As String
    Public Property TicketsystemOwnerCode As String
    Public Property OrganizerFiscalCode As String
    Public Property VenueFiscalCode As String
    Public Property Genre As String
    Public Property SupportingMediumIdentifiers As String
    Public ReadOnly Property NominativeEvent As Boolean
        Get
            Return Util.HasFlag(CInt(PersonalizationFlags), TransDef.ePersonalizationSettings.NominativeEvent)
        End Get
    End Property

    Private _LastDeactivation_UTC As Date
    ''' <summary>
    ''' can be set once to 1970.1.1 00:00 UTC. Represents "never" to avoid a new column on the DB
    ''' </summary>
    Public Property LastDeactivationUTC As Date
        Get
            Return _LastDeactivation_UTC
        End Get
        Set(ByVal value As Date)
            If value.Ticks = 0 Then
                _LastDeactivation_UTC = New Date(0, DateTimeKind.Utc)
            Else
                _LastDeactivation_UTC = value
            End If
        End Set
    End Property
    Property EventUUID As String
    Property IsUpgradeEvent As Boolean
    Property UpgradeEventID As Integer
    Private _EventDate_UTC As Date

    ''' <summary>
    ''' Will return _date.ToUniversalTime if EventDateUTC = 0 and _date.Ticks > 0. Will not update the underlying field.
    ''' If the value is 0, _date is set to 0
    ''' </summary>
    ''' <returns></returns>
    Public Property EventDateUTC As Date
        Get
            If _EventDate_UTC.Ticks = 0 AndAlso _date.Ticks > 0 Then
                Return _date.ToUniversalTime
            Else
                Return _EventDate_UTC
            End If
        End Get
        Set(ByVal value As Date)
            _EventDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
            _date = If(value.Ticks = 0, Nothing, value.ToLocalTime)
        End Set
    End Property


    Enum eAutoActivationMode
        Classic = 0
        FixedTimes = 1
        HoursBeforeAndAfterEventDate = 2
    End Enum

    Public Property AutoActivationMode As eAutoActivationMode
    Public Property AdjustManualActivationTimeWhenEventTimeChanges As Boolean
    Public Property AdjustManualActivationDateWhenEventDateChanges As Boolean
    Public Property OverrideManualActivationWhenServerSetActivationIsSet As Boolean


    Private _TSDoorsOpen_UTC As Date
    Property TSDoorsOpenUTC As Date
        Get
            Return _TSDoorsOpen_UTC
        End Get
        Set(ByVal value As Date)
            _TSDoorsOpen_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
        End Set
    End Property

    Private _TSDoorsClose_UTC As Date
    Property TSDoorsCloseUTC As Date
        Get
            Return _TSDoorsClose_UTC
        End Get
        Set(ByVal value As Date)
            _TSDoorsClose_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
        End Set
    End Property

    Public Property DomainID() As Integer
        Get
            Return _domainID
        End Get
        Set(ByVal value As Integer)
            _domainID = value
        End Set
    End Property
    Public Property TSID() As Integer
        Get
            Return _tsID
        End Get
        Set(ByVal value As Integer)
            _tsID = value
        End Set
    End Property
    Public Property TSEventID() As Integer
        Get
            Return _tsEventID
        End Get
        Set(ByVal value As Integer)
            _tsEventID = value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            _title = value
        End Set
    End Property
    Private _activationStartDate_UTC As Date
    Private _activationEndDate_UTC As Date

    Public Property VenueCode() As String
        Get
            Return _venueCode
        End Get
        Set(ByVal value As String)
            _venueCode = value
        End Set
    End Property
    Public Property ActiveFlag() As Boolean
        Get
            Return _activeFlag
        End Get
        Set(ByVal value As Boolean)
            _activeFlag = value
        End Set
    End Property
    Public Property TSShortName() As String
        Get
            Return _tSShortName
        End Get
        Set(ByVal value As String)
            _tSShortName = value
        End Set
    End Property

    Public Property EventInfo() As String
        Get
            Return _eventInfo
        End Get
        Set(ByVal value As String)
            _eventInfo = value
        End Set
    End Property
    Public Property SearchTerm() As String
        Get
            Return _searchTerm
        End Get
        Set(ByVal value As String)
            _searchTerm = value
        End Set
    End Property
    Public Property VenueName() As String
        Get
            Return _venueName
        End Get
        Set(ByVal value As String)
            _venueName = value
        End Set
    End Property
    Public Property PromoterNr() As Integer
        Get
            Return _promoterNr
        End Get
        Set(ByVal value As Integer)
            _promoterNr = value
        End Set
    End Property
    Public Property PromoterName() As String
        Get
            Return _promoterName
        End Get
        Set(ByVal value As String)
            _promoterName = value
        End Set
    End Property
    Public Property ServiceMandatorNr() As Integer
        Get
            Return _serviceMandatorNr
        End Get
        Set(ByVal value As Integer)
            _serviceMandatorNr = value
        End Set
    End Property
    Public Property ServiceMandatorName() As String
        Get
            Return _serviceMandatorName
        End Get
        Set(ByVal value As String)
            _serviceMandatorName = value
        End Set
    End Property
    Public Property TourName() As String
        Get
            Return _tourName
        End Get
        Set(ByVal value As String)
            _tourName = value
        End Set
    End Property
    Public Property UpdateFlag() As Boolean
        Get
            Return _updateFlag
        End Get
        Set(ByVal value As Boolean)
            _updateFlag = value
        End Set
    End Property
    Public Property RuleSetID() As Integer
        Get
            Return _ruleSetID
        End Get
        Set(ByVal value As Integer)
            _ruleSetID = value
        End Set
    End Property
    Public Property RuleSetName() As String
        Get
            Return _ruleSetName
        End Get
        Set(ByVal value As String)
            _ruleSetName = value
        End Set
    End Property
    Public Property ValidBarcodesImported() As Integer
        Get
            Return _validBarcodesImported
        End Get
        Set(ByVal value As Integer)
            _validBarcodesImported = value
        End Set
    End Property
    Public Property ScheduledActivation() As Boolean
        Get
            Return _scheduledActivation
        End Get
        Set(ByVal value As Boolean)
            _scheduledActivation = value
        End Set
    End Property

    <Obsolete>
    Public Property ActivationStartDate() As Date
        Get
            Return _activationStartDate
        End Get
        Set(ByVal value As Date)
            _activationStartDate = value
        End Set
    End Property

    Public Property ActivationStartDateUTC As Date
        Get
            Return If(_ActivationStartDate_UTC.Ticks = 0 AndAlso _activationStartDate.Ticks > 0, _activationStartDate.ToUniversalTime, _ActivationStartDate_UTC)
        End Get
        Set(ByVal value As Date)
            _ActivationStartDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
            _activationStartDate = If(value.Ticks = 0, Nothing, value.ToLocalTime)
        End Set
    End Property

    <Obsolete>
    Public Property ActivationEndDate() As Date
        Get
            Return _activationEndDate
        End Get
        Set(ByVal value As Date)
            _activationEndDate = value
        End Set
    End Property

    Public Property ActivationEndDateUTC As Date
        Get
            Return If(_ActivationEndDate_UTC.Ticks = 0 AndAlso _activationEndDate.Ticks > 0, _activationEndDate.ToUniversalTime, _ActivationEndDate_UTC)
        End Get
        Set(ByVal value As Date)
            _ActivationEndDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
            _activationEndDate = If(value.Ticks = 0, Nothing, value.ToLocalTime)
        End Set
    End Property

    ''' <summary>
    ''' converts the activationStartDateUTC to the event timezone. Do not use this property except the calling code cannot be changed
    ''' </summary>
    ''' <returns></returns>
    Public Property ActivationStartDate_EventTZ As Date
        Get
            Return ToEventTZDate(ActivationStartDateUTC).DateTime
        End Get
        Set(value As Date)
            ActivationStartDateUTC = ToUTC(value).DateTime
        End Set
    End Property

    Public Property ActivationEndDate_EventTZ As Date
        Get
            Return ToEventTZDate(ActivationEndDateUTC).DateTime
        End Get
        Set(value As Date)
            ActivationEndDateUTC = ToUTC(value).DateTime
        End Set
    End Property

    <Obsolete>
    ReadOnly Property DateString() As String
        Get
            If _date.Equals(Nothing) Then
                Return ""
            Else
                Return _date.ToString("G")
            End If
        End Get
    End Property

    ReadOnly Property DateStringWithTimeZone() As String
        Get
            If EventDateUTC = Nothing Then
                Return ""
            Else
                Return ToEventTZDate(EventDateUTC).ToString("G") & TimeZoneOffsetWithLeadingSpaceIfSet
            End If
        End Get
    End Property

    ReadOnly Property DoorsOpenDateStringWithTimeZone() As String
        Get
            If TSDoorsOpenUTC = Nothing Then
                Return ""
            Else
                Return ToEventTZDate(TSDoorsOpenUTC).ToString("G") & TimeZoneOffsetWithLeadingSpaceIfSet
            End If
        End Get
    End Property

    ReadOnly Property DoorsCloseDateStringWithTimeZone() As String
        Get
            If TSDoorsCloseUTC = Nothing Then
                Return ""
            Else
                Return ToEventTZDate(TSDoorsCloseUTC).ToString("G") & TimeZoneOffsetWithLeadingSpaceIfSet
            End If
        End Get
    End Property

    ReadOnly Property TimeZoneOffsetWithLeadingSpaceIfSet As String
        Get
            If Me.TimeZone Is Nothing Then
                Return ""
            ElseIf Me.EventDateUTC = Nothing Then
                Return ""
            ElseIf Me.TimeZone.Id = TimeZoneInfo.Local.Id Then
                Return ""
            Else
                Return " " & ToEventTZDate(EventDateUTC).ToString("zzz")
            End If
        End Get
    End Property

    Public Function ToEventTZDate(ByVal utcDate As Date) As DateTimeOffset
        If utcDate = Nothing Then
            Return Nothing
        ElseIf TimeZone Is Nothing Then
            Return utcDate.ToLocalTime
        Else
            Return TimeZoneInfo.ConvertTime(New DateTimeOffset(utcDate, TimeSpan.Zero), TimeZone)
        End If
    End Function

    Public Function ToUTC(ByVal eventTZDate As Date) As DateTimeOffset
        If eventTZDate = Nothing Then
            Return Nothing
        ElseIf TimeZone Is Nothing Then
            Return eventTZDate.ToUniversalTime
        Else
            Dim offsetTime As New DateTimeOffset(eventTZDate, TimeZone.GetUtcOffset(eventTZDate))
            Return offsetTime.ToUniversalTime
        End If
    End Function

    Public ReadOnly Property EventDate_EventTZ As DateTimeOffset
        Get
            Return ToEventTZDate(EventDateUTC)
        End Get
    End Property

    Public ReadOnly Property EventDate_EventTZ_DateOnly As Date
        Get
            Return ToEventTZDate(EventDateUTC).DateTime
        End Get
    End Property
    ReadOnly Property ActivationStartDateString() As String
        Get
            If ActivationStartDateUTC = New Date(0, DateTimeKind.Utc) Then
                Return ""
            ElseIf TimeZone Is Nothing OrElse TimeZone.Id = TimeZoneInfo.Local.Id Then
                Return ToEventTZDate(ActivationStartDateUTC).ToString("G")
            Else
                Return ToEventTZDate(ActivationStartDateUTC).ToString("G") & " " & ToEventTZDate(ActivationStartDateUTC).ToString("zzz")
            End If
        End Get
    End Property
    ReadOnly Property ActivationEndDateString() As String
        Get
            If ActivationEndDateUTC = New Date(0, DateTimeKind.Utc) Then
                Return ""
            ElseIf TimeZone Is Nothing OrElse TimeZone.Id = TimeZoneInfo.Local.Id Then
                Return ToEventTZDate(ActivationEndDateUTC).ToString("G")
            Else
                Return ToEventTZDate(ActivationEndDateUTC).ToString("G") & " " & ToEventTZDate(ActivationEndDateUTC).ToString("zzz")
            End If
        End Get
    End Property
    Public Property TicketDirectBarcodes() As Integer
        Get
            Return _ticketDirectBarcodes
        End Get
        Set(ByVal value As Integer)
            _ticketDirectBarcodes = value
        End Set
    End Property

    Public Overrides Property OVDomainID As Integer
        Get
            Return _domainID
        End Get
        Set(value As Integer)
            _domainID = value
        End Set
    End Property

    Public Overrides Property OVUpdateDate As Date
        Get
            Return Me.UpdateDateUTC
        End Get
        Set(value As Date)
            If value.Ticks = 0 Then
                Me.UpdateDateUTC = New Date(0, DateTimeKind.Utc)
            Else
                UpdateDateUTC = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' returns a Hash over the Event base data
    ''' </summary>
    Public Function GetEventBaseDataHash() As String
        Return Util.MD5(GetEventBaseDataString())
    End Function

    ''' <summary>
    ''' returns a String that can be hashed over the Event base data
    ''' </summary>
    Public Function GetEventBaseDataString() As String
        Dim sb As New Text.StringBuilder()
        sb.AppendLine("EventDateUTC: " & CStr(Me.EventDateUTC))
        sb.AppendLine("TSDoorsCloseUTC: " & CStr(Me.TSDoorsCloseUTC))
        sb.AppendLine("TSDoorsOpenUTC: " & CStr(Me.TSDoorsOpenUTC))
        sb.AppendLine("EventInfo: " & Me.EventInfo)
        sb.AppendLine("Genre: " & Me.Genre)
        sb.AppendLine("Nr: " & CStr(Me.Nr))
        sb.AppendLine("OrganizerFiscalCode: " & Me.OrganizerFiscalCode)
        sb.AppendLine("PromoterName: " & Me.PromoterName)
        sb.AppendLine("PromoterNr: " & CStr(Me.PromoterNr))
        sb.AppendLine("SearchTerm: " & Me.SearchTerm)
        sb.AppendLine("ServiceMandatorName: " & Me.ServiceMandatorName)
        sb.AppendLine("ServiceMandatorNr: " & CStr(Me.ServiceMandatorNr))
        sb.AppendLine("SupportingMediumIdentifiers: " & Me.SupportingMediumIdentifiers)
        sb.AppendLine("TicketsystemFiscalCode: " & Me.TicketsystemFiscalCode)
        sb.AppendLine("TicketsystemOwnerCode: " & Me.TicketsystemOwnerCode)
        sb.AppendLine("Title: " & Me.Title)
        sb.AppendLine("TourName: " & Me.TourName)
        sb.AppendLine("VenueCode: " & Me.VenueCode)
        sb.AppendLine("VenueFiscalCode: " & Me.VenueFiscalCode)
        sb.AppendLine("VenueName: " & Me.VenueName)
        sb.AppendLine("TimeZone: " & Me.TimeZone?.Id)
        sb.AppendLine("OwnerPublicKey: " & Convert.ToBase64String(Util.MD5(Me.OwnerPublicKey)))
        sb.AppendLine("AdditionalData: " & Convert.ToBase64String(Util.MD5(Me.AdditionalData)))
        Return sb.ToString
    End Function

    ''' <summary>
    ''' returns a Hash over all Event Data
    ''' </summary>
    Public Function GetEventDataHash(setMinSyncElementIDToZero As Boolean) As String
        Return Util.MD5(GetEventDataString(setMinSyncElementIDToZero))
    End Function

    ''' <summary>
    ''' returns a String that can be hashed over all Event Data
    ''' </summary>
    Public Function GetEventDataString(setMinSyncElementIDToZero As Boolean) As String
        Dim sb As New Text.StringBuilder(GetEventBaseDataHash)
        'ordered by element type ID, not by alphabet
        sb.AppendLine("ActivationEndDateUTC: " & Me.ActivationEndDateUTC.ToString("F"))
        sb.AppendLine("ActivationStartDateUTC: " & Me.ActivationStartDateUTC.ToString("F"))
        sb.AppendLine("ActiveFlag: " & Me.ActiveFlag.ToString)
        sb.AppendLine("AdjustManualActivationDateWhenEventDateChanges: " & Me.AdjustManualActivationDateWhenEventDateChanges.ToString)
        sb.AppendLine("AdjustManualActivationTimeWhenEventTimeChanges: " & Me.AdjustManualActivationTimeWhenEventTimeChanges.ToString)
        sb.AppendLine("EventDateUTC: " & Me.EventDateUTC.ToString)
        sb.AppendLine("EventInfo: " & Me.EventInfo)
        sb.AppendLine("EventUUID: " & Me.EventUUID)
        sb.AppendLine("ID: " & Me.Id.ToString)
        sb.AppendLine("IsUpgradeEvent: " & Me.IsUpgradeEvent.ToString)
        sb.AppendLine("LastDeactivationUTC: " & Me.LastDeactivationUTC.ToString)
        sb.AppendLine("OverrideManualActivationWhenServerSetActivationIsSet: " & Me.OverrideManualActivationWhenServerSetActivationIsSet.ToString)
        sb.AppendLine("UpdateDateUTC: " & Me.UpdateDateUTC.ToString("F")) ' zwischen Eventdaten-Hash darf sich nicht ändern!
        sb.AppendLine("ScheduledActivation: " & Me.ScheduledActivation.ToString)
        sb.AppendLine("TSEventID: " & Me.TSEventID.ToString)
        sb.AppendLine("UpdateFlag: " & Me.UpdateFlag.ToString)
        sb.AppendLine("UpgradeEventID: " & Me.UpgradeEventID.ToString)
        sb.AppendLine("TFKIdentifier: " & Me.TwoFactorKeyIdentifier.ToString)
        If Not setMinSyncElementIDToZero Then
            sb.AppendLine("MinSyncElementID: " & Me.MinSyncElementID.ToString)
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Used for Whitelabel Domains, makes sure that data, that should be managed by Selnozo are identical
    ''' </summary>
    ''' <param name="newEvent">The base data from the other domain</param>
    Public Sub TakeOverBaseDataValues(newEvent As EventItem)
        With Me
            .EventDateUTC = newEvent.EventDateUTC
            .TSDoorsCloseUTC = newEvent.TSDoorsCloseUTC
            .TSDoorsOpenUTC = newEvent.TSDoorsOpenUTC
            .EventInfo = newEvent.EventInfo
            .Genre = newEvent.Genre
            .Nr = newEvent.Nr
            .OrganizerFiscalCode = newEvent.OrganizerFiscalCode
            .PromoterName = newEvent.PromoterName
            .PromoterNr = newEvent.PromoterNr
            .SearchTerm = newEvent.SearchTerm
            .ServiceMandatorName = newEvent.ServiceMandatorName
            .ServiceMandatorNr = newEvent.ServiceMandatorNr
            .SupportingMediumIdentifiers = newEvent.SupportingMediumIdentifiers
            .TicketsystemFiscalCode = newEvent.TicketsystemFiscalCode
            .TicketsystemOwnerCode = newEvent.TicketsystemOwnerCode
            .Title = newEvent.Title
            .TourName = newEvent.TourName
            .VenueCode = newEvent.VenueCode
            .VenueFiscalCode = newEvent.VenueFiscalCode
            .VenueName = newEvent.VenueName
            .TZIndex = newEvent.TZIndex
            .TimeZone = newEvent.TimeZone
        End With
    End Sub

    Public Overrides Function ToString() As String
        If Me.Id <= 0 AndAlso Not String.IsNullOrEmpty(Me.Title) Then
            Return Me.Title
        ElseIf Me.Id > 0 AndAlso String.IsNullOrEmpty(Me.Title) Then
            Return String.Format("Event {0}", Me.Id)
        ElseIf Me.Id > 0 AndAlso Not String.IsNullOrEmpty(Me.Title) Then
            Return String.Format("{0} [{1}]", Me.Title, Me.Id)
        Else
            Return MyBase.ToString()
        End If
    End Function

    ''' <summary>
    ''' Update.DB Column "TZIndex" of table "Event"
    ''' Neg. int. -1 default, no local entry, import from ts
    ''' pos. int. as out of table "timezone", on the fly import, if local entry.
    ''' use table "TZ" with Entry TSIndex as out of timezone, <> -1 update column TZIndex at event
    ''' pos. int. a there is a related tsindex, at Event there is -1 and no generated IntIndex 
    ''' neg int. to force updating a dlevent if update date at table tz is changed.
    ''' default -1, use always ts_index string if there is a local id/key use it for comparison
    ''' to avoid unncessary updates in this case update related timezone entry
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property TZIndex As Int32
    ''' <summary>
    ''' can be set to Nothing to avoid TS stuff
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TimeZone As TimeZoneInfo
    ''' <summary>
    ''' used to look for new data with higher element type ID 
    ''' do ***NOT*** update within HasHigherSyncElementWithinDLEvent
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property MinSyncElementID As Int32

    Public Function ToClientSyncDLEventRX(additionalBlobs As List(Of TransDef.Blob)) As TransDef.ClientSyncDLEventRX
        Dim dlevent As New TransDef.ClientSyncDLEventRX(1)
        dlevent.ActiveFlag = CInt(Me.ActiveFlag)
        dlevent.ServerEventID = Me.Id
        dlevent.EventUUID = SerDes.serStr(Me.EventUUID, 50)
        dlevent.IsUpgradeEvent = CInt(Me.IsUpgradeEvent)
        dlevent.UpgradeServerEventID = Me.UpgradeEventID
        dlevent.DomainID = Me.DomainID
        If Me.ScheduledActivation Then
            dlevent.ActiveFromUTC = Me.ActivationStartDateUTC
            dlevent.ActiveUntilUTC = Me.ActivationEndDateUTC
        End If
        dlevent.EventTitle = SerDes.serStr(Me.Title, 202)
        dlevent.EventDateUTC = Me.EventDateUTC
        dlevent.MinSyncElementID = Me.MinSyncElementID
        If OwnerPublicKey IsNot Nothing AndAlso OwnerPublicKey.Length > 0 Then
            dlevent.OwnerPublicKeyLength = OwnerPublicKey.Length
            dlevent.OwnerPublicKey = OwnerPublicKey.ToArray
        End If
        If AdditionalData IsNot Nothing AndAlso AdditionalData.Length > 0 Then
            dlevent.AdditionalDataBlobListID = -Me.Id
            Dim ep5buffer As Byte() = Util.Ep5(AdditionalData)
            dlevent.AdditionalDataLength = ep5buffer.Length
            additionalBlobs.AddRange(Blobs.ArrayToBlobs(dlevent.AdditionalDataBlobListID, ep5buffer, 8192))
        End If
        dlevent.TwoFactorKeyIdentifier = Me.TwoFactorKeyIdentifier
        Return dlevent
    End Function

    Public Overrides ReadOnly Property Key As String
        Get
            Return If(Id > 0, Id.ToString, TSID & "-" & TSEventID)
        End Get
    End Property

    Property OwnerPublicKey As Byte()
    Property AdditionalData As Byte()
    Property EncTwoFactorKey As Byte()
    Property TwoFactorKeyIdentifier As Integer

    ReadOnly Property TwoFactorKeyIdentifierString As String
        Get
            Return If(TwoFactorKeyIdentifier <> 0, TwoFactorKey.ToAlphaNumeric(TwoFactorKeyIdentifier), Nothing)
        End Get
    End Property

    Property DisplayCustomerData As Boolean
    Property AutomaticallyImported As Boolean

    <System.Serializable>
    Public Class PriceLevelCapacity
        Inherits DBDomainItem
        Public DomainID As Int32
        Public InsertDateUTC As Date
        'plu	Text	INDEX, UNIQUE (composite key): plu, pu, plf
        '-Constants-_Tickets_Index_Standardplatz
        Public PriceLevelIdentifier As String
        '-Standardplatz
        Public PriceLevelName As String
        'seats	Int	die Zahl der verfügbaren Tickets/Plätze
        Public fm As Int32
        'plf	Int	PLF-Nummer in Ticketverkauf-Preisliste
        Public PriceLevelNumber As Int32

        Overrides Property OVDomainID As Int32
            Get
                Return DomainID
            End Get
            Set(value As Int32)
                DomainID = value
            End Set
        End Property

        Public Overrides Property OVUpdateDate As Date
            Get
                Return Me.UpdateDateUTC
            End Get
            Set(value As Date)
                If value.Ticks = 0 Then
                    Me.UpdateDateUTC = New Date(0, DateTimeKind.Utc)
                Else
                    UpdateDateUTC = value
                End If
            End Set
        End Property

    End Class

    'merged from Selnozo.ImportFY, common class was OrganizerDemand
    Public Shared Function FromArray(blob() As Byte) As EventItem
        Dim formatter As New BinaryFormatter()
        Using ms As New IO.MemoryStream(blob)
            ms.Position = 0
            Return DirectCast(formatter.Deserialize(ms), EventItem)
        End Using
    End Function

    Public Function ToArray() As Byte()
        Dim formatter As New BinaryFormatter()
        Using ms As New IO.MemoryStream()
            formatter.Serialize(ms, Me)
            Return ms.ToArray
        End Using
    End Function

    'merged from Selnozo.ImportFY, common class was Performance, moved to Event as only ONE perfomance is allowed now
    Public Enum eStreamingFlags As Integer
        none = 0
        StreamingEnabled = 1 << 0 'in preparation to the domains table. each domain will have the option to make streaming available for all events
        GeoblockingAllowList = 1 << 1 'if set videos will be available ONLY in white listed countries
        GeoblockingDenyList = 1 << 2 'if set videos will be available ONLY in those countries NOT on the black list
        OnDemandVideo = 1 << 3 'used to avoid checking of the StreamingAlert and the Overlay PNG
        LiveStream = 1 << 4
        PlayerType_Vimeo = 1 << 5 'used to look for a subjtitle file =VimeoID (base64) with 3 IDs
        PlayerType_VideoJS = 1 << 6
        ChatEnabled = 1 << 8 '=256, TF will manage
        ''' <summary>
        ''' bit set for the event if the Domain has a default API key. Should not be part of the Hash
        ''' </summary>
        DomainHasDefaultStreamingAPIKey = 1 << 9
        ''' <summary>
        ''' bit set for the event if the event should use the key set for the domain. Will be set if no key is set on each event when importing. Should not be used for hash
        ''' </summary>
        UseDomainDefaultStreamingAPIKey = 1 << 10
    End Enum
    Public Property NumberOfPerformances As Integer
    Public Property ShowOrEntertainment As String
    ''' <summary>
    ''' Contains the price levels of the event. Only set if this is requested for the DL-Events
    ''' </summary>
    Public Property PriceLevelCapacities As List(Of PriceLevelCapacity)

    Public Property CheckIn_OrganizerID As String
    Public Property CheckIn_OrganizerToken As String
    Public Property PersonalizationFlags As TransDef.ePersonalizationSettings
    Public Property CustomerDataDeleteDateUTC As Date
    Public Property StreamingFlags As eStreamingFlags
    Public Property WaitingRoomOpenTime_min As Integer
    Public Property GeoblockingData As String
    Public Property AdditionalInfo As String
    Public Property SelnoZoage As Byte()
    Public Property LiveStreamVideoURL As String
    Public Property LiveStreamVideoKey As String
    Public Property VideoID As String
    Public Property VideoUser As String
    Public Property VideoPassword As String
    Public Property APIKey As String
    Public Property BypassKey As String
    Public Property SelnoZoageFileName As String
    Public Property UpdateFromClient As Boolean
    Public Property OverwriteEventTitle As String 'displayed in front of the default event title next to the event date
    Public Property SidebarURL As String
    Public Property StreamingAlert As String
    Public Property AutoLogout_min As Integer
    Public Property SecondaryImageURL As String
    Public Property WhiteLabelLogo As Byte()
    Public Property WhiteLabelHeaderARGB As Integer
    Public Property WhiteLabelTextARGB As Integer
    Public Property WhiteLabelButtonARGB As Integer
    Public Property WhiteLabelLogoFileName As String
    'added together with merge of ImportFY
    Public Property GreenPassFlags As lantavel.selnozo.access.TransObjects.HealthCheck.eGreenPassSettings
    Public Property EventFlags As eEventFlags
    Enum eEventFlags As Integer
        Unset = 0
        ''' <summary>
        ''' an event that sells scan credits instead of fixed events
        ''' </summary>
        ''' <remarks>
        ''' $ Domain.PackagePrice = full sales price
        ''' $ RateInfo with EFC 'IDT' = Renewal / Improvement Price
        ''' min/max Individual number of guests set for the event overriding the domain limits. Hard limit set byTF for this event, shown in the App as "out of n scan credits exhausted"  
        ''' imgurls = quota image URLs (later not shown in the Changelog) 	
        ''' $RateInfo GC1 = quota PS short text, GC2 = quota name on device
        ''' </remarks>
        CountingEvent = 1 'not on device, used only admin side to generate the 'limited event' column 
    End Enum

    Public Property GreenPassDetails As HealthCheck.GreenPassDetails
        Get
            Return HealthCheck.GreenPassDetails.FromBuffer(_GreenPassDetails)
        End Get
        Set(value As HealthCheck.GreenPassDetails)
            If value IsNot Nothing Then
                _GreenPassDetails = value.ToBlob
            Else
                _GreenPassDetails = Nothing
            End If
        End Set
    End Property
    Public Property GreenPassRules As GreenPassRules
        Get
            If _GreenPassRules Is Nothing OrElse _GreenPassRules.Length = 0 Then Return Nothing
            Return New GreenPassRules(_GreenPassRules)
        End Get
        Set(value As GreenPassRules)
            If value Is Nothing Then
                _GreenPassRules = Nothing
            Else
                _GreenPassRules = value.Serialize
            End If
        End Set
    End Property

    Private _GreenPassDetails As Byte()
    Private _GreenPassRules As Byte()
End Class
