Imports System.Xml.Serialization
Imports SELNOZO.Access.TransObjects.HealthCheck.ResolutionHandler

<Serializable()>
Partial Public Class RuleSetItem
    Inherits DBDomainItem

    ''' <summary>
    ''' The domain attributed
    ''' </summary>
    Private _domainID As Integer

    ''' <summary>
    ''' The name
    ''' </summary>
    Private _Name As String = ""

    ''' <summary>
    ''' The update date
    ''' </summary>
    Private _updateDate As DateTime

    ''' <summary>
    ''' The rules
    ''' </summary>
    Private _rules As New List(Of RuleItem)

    ''' <summary>
    ''' Gets or sets the domain identifier.
    ''' </summary>
    ''' <value>
    ''' The domain identifier.
    ''' </value>
    Public Property DomainID() As Integer
        Get
            Return _domainID
        End Get
        Set(value As Integer)
            _domainID = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the name.
    ''' </summary>
    ''' <value>
    ''' The name.
    ''' </value>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the update date.
    ''' </summary>
    ''' <value>
    ''' The update date.
    ''' </value>

    <Obsolete()>
    Public Property UpdateDate() As DateTime
        Get
            Return _updateDate
        End Get
        Set(value As DateTime)
            _updateDate = value
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the rules.
    ''' </summary>
    ''' <value>
    ''' The rules.
    ''' </value>
    Public Property Rules() As List(Of RuleItem)
        Get
            Return _rules
        End Get
        Set(value As List(Of RuleItem))
            _rules = value
        End Set
    End Property

    ''' <summary>
    ''' Equalses the specified object.
    ''' </summary>
    ''' <param name="obj">The object.</param>
    ''' <returns>W or W/O</returns>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Any object that is not a RuleSetItem, including Nothing, is never equal. Instances
        ' of derived types pass this check.
        If Not TypeOf obj Is RuleSetItem Then
            Return False
        End If
        Dim rsi = DirectCast(obj, RuleSetItem)
        ' This compares OVUpdateDate, which is UpdateDateUTC, and not the obsolete UpdateDate
        ' field. VB string comparison treats Nothing and "" as the same Name.
        If rsi._domainID <> Me._domainID OrElse rsi._Name <> Me._Name OrElse rsi.OVUpdateDate <> Me.OVUpdateDate Then
            Return False
        Else
            'beides null
            If rsi._rules Is Nothing AndAlso Me._rules Is Nothing Then
                ' Two rule sets that both have no rule list are equal once domain, name and
                ' update date match.
                Return True
            ElseIf rsi.Rules Is Nothing OrElse Me._rules Is Nothing Then
                Return False
            ElseIf rsi.Rules.Count <> Me._rules.Count Then
                Return False
            Else
                'Falls hier noch nicht true zurückgegeben hat, liegt es
                'entweder daran, dass jeweils andere ScannerRules in den Listen stehen
                'oder dass die Listen in einer anderen Reihenfolge sind
                'und die Listen gleich lang sind 
                For Each riaim In Me._rules
                    ' The match is by Id and ignores list order. Every rule here must find a
                    ' partner with the same Id in the other set, and that partner must be
                    ' equal field by field. The cost is count × count comparisons.
                    Dim GefundeneRule As Boolean = False
                    For Each riins In rsi._rules
                        'Gleiche Id die beiden?
                        'wenn nein, nächste im Insert-Set
                        If riins.Id = riaim.Id Then
                            'gefunden
                            GefundeneRule = True
                            ' Only the first entry in the other list with this Id decides the
                            ' outcome. If that entry differs, the sets are unequal, even if a
                            ' later entry with the same Id would be equal.
                            If riins.Equals(riaim) Then
                                Exit For
                            Else
                                Return False
                            End If
                        End If
                    Next
                    'not gefunden
                    If Not GefundeneRule Then
                        ' No rule with this Id exists in the other set.
                        Return False
                    End If
                Next
                ' Every rule here had an equal partner with the same Id.
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns a <see cref="System.String" /> that represents this instance.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="System.String" /> that represents this instance.
    ''' </returns>
    Public Overrides Function ToString() As String
        ' A new instance returns "", because _Name starts as "". A Name set to Nothing returns
        ' Nothing.
        Return Name
    End Function

    ''' <summary>
    ''' The domain id of the t ransobject
    ''' </summary>
    ''' <value>
    ''' The domain id of the t ransobject
    ''' </value>
    Public Overrides Property OVDomainID() As Integer
        Get
            ' OVDomainID and DomainID read and write the same field, so setting either one
            ' changes both.
            Return _domainID
        End Get
        Set(value As Integer)
            _domainID = value
        End Set
    End Property

    ''' <summary>
    ''' Updatedate of the Transobject
    ''' </summary>
    ''' <value>
    ''' Updatedate of the Transobject
    ''' </value>
    Public Overrides Property OVUpdateDate() As DateTime
        Get
            ' This reads the inherited UpdateDateUTC. It does not touch _updateDate, so the
            ' obsolete UpdateDate property is independent of it.
            Return UpdateDateUTC
        End Get
        Set(value As DateTime)
            ' A zero-tick value is stored with Kind Utc, so an unset date is still marked as
            ' UTC. Any other value keeps the Kind the caller gave it.
            If value.Ticks = 0 Then
                Me.UpdateDateUTC = New DateTime(0, DateTimeKind.Utc)
            Else
                UpdateDateUTC = value
            End If
        End Set
    End Property


    ''' <summary>
    ''' Gets a value indicating whether [contains advanced rules].
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if [contains advanced rules]; otherwise, <c>false</c>.
    ''' </value>
    Public ReadOnly Property ContainsAdvancedRules As Boolean
        Get
            ' An empty rule list gives False. A Rules list set to Nothing makes this loop
            ' throw NullReferenceException.
            For Each item In _rules
                If item.IsAdvancedRule Then Return True
            Next
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Enumeration of the ruletypes.
    ''' </summary>
    Public Enum eRuleType

        ''' <summary>
        ''' R_UNSET
        ''' </summary>
        Unset = 0
        ''' <summary>
        ''' Alle anderen
        ''' </summary>
        ALLOTHER
        ''' <summary>
        ''' Discountnummer
        ''' </summary>
        DISCOUNTNR
        ''' <summary>
        ''' Discountname
        ''' </summary>
        DISCOUNTNAME
        ''' <summary>
        ''' Categorienummer
        ''' </summary>
        CATEGORYNR
        ''' <summary>
        ''' Categoriename
        ''' </summary>
        CATEGORYNAME
        ''' <summary>
        ''' AreaID
        ''' </summary>
        TS_AREAID
        ''' <summary>
        ''' TS_ENTRYTEXT
        ''' </summary>
        TS_ENTRYTEXT
        ''' <summary>
        ''' TS_AREATEXT
        ''' </summary>
        TS_AREATEXT
        ''' <summary>
        ''' TS_SEATINFO
        ''' </summary>
        TS_SEATINFO
        ''' <summary>
        ''' Orderid
        ''' </summary>
        OrderID
        ''' <summary>
        ''' Eventid
        ''' </summary>
        EventID
        ''' <summary>
        ''' All
        ''' </summary>
        ALL
        ''' <summary>
        ''' The venuecode
        ''' </summary>
        VenueCode
        ''' <summary>
        ''' The zsne
        ''' </summary>
        ZSN
    End Enum

    ''' <summary>
    ''' RuleItem
    ''' </summary>
    <Serializable()>
    Partial Public Class RuleItem
        Inherits DBItem

        ''' <summary>
        ''' Id of the RuleSet
        ''' </summary>
        Private _rulesetid As Integer

        ''' <summary>
        ''' The domain attributed
        ''' </summary>
        Private _domainid As Integer

        ''' <summary>
        ''' The unused_areachangeid
        ''' </summary>
        Private _unused_areachangeid As Integer

        ''' <summary>
        ''' The multipleentries
        ''' </summary>
        Private _multipleentries As Boolean

        ''' <summary>
        ''' The ruletype
        ''' </summary>
        Private _ruletype As eRuleType

        ''' <summary>
        ''' The ruleorder
        ''' </summary>
        Private _ruleorder As Integer = 1

        ''' <summary>
        ''' The criterium
        ''' </summary>
        Private _criterium As String

        ''' <summary>
        ''' domain time from
        ''' </summary>
        Private _validfrom As DateTime

        ''' <summary>
        ''' domain time to
        ''' </summary>
        Private _validto As DateTime

        ''' <summary>
        ''' Is the rules currently applied?
        ''' </summary>
        Private _active As Boolean

        ''' <summary>
        ''' The area1displayname
        ''' </summary>
        Private _area1displayname As String

        ''' <summary>
        ''' The area2displayname
        ''' </summary>
        Private _area2displayname As String

        ''' <summary>
        ''' The success sound
        ''' </summary>
        Private _successsound As eSuccessSound

        ''' <summary>
        ''' ID of area one
        ''' </summary>
        Private _area1id As Integer

        ''' <summary>
        ''' ID of area two
        ''' </summary>
        Private _area2id As Integer

        ''' <summary>
        ''' Validitiy of the code after the first scan
        ''' </summary>
        Private _MEValidAfterFirstScan_min As Integer

        ''' <summary>
        ''' Amount of scans in an interval
        ''' </summary>
        Private _MEScansPerInterval As Integer

        ''' <summary>
        ''' Intervalltime
        ''' </summary>
        Private _MEInterval_min As Integer

        ''' <summary>
        ''' Total quantity of the scans
        ''' </summary>
        Private _MEScansAbsolute As Integer

        ''' <summary>
        ''' Validity of the code in days after the first scan
        ''' </summary>
        Private _MEValidAfterFirstScan_day As Integer

        ''' <summary>
        ''' Flag which marks a Tarnsitticket if it was Two way single adminssion or only one way
        ''' </summary>
        Private _TwoWayFlag As Boolean

        ''' <summary>
        ''' Flag which marks the daily time from on which a rule is valid
        ''' </summary>
        Private _ValidFromTime As Date



        ''' <summary>
        ''' Flag which marks the daily time to which a rule is valid
        ''' </summary>
        Private _ValidUntilTime As Date

        ''' <summary>
        ''' Validityrange from in UTC
        ''' </summary>
        Private _ValidFrom_UTC As DateTime

        ''' <summary>
        ''' Validityrange to in UTC
        ''' </summary>
        Private _ValidTo_UTC As DateTime

        ''' <summary>
        ''' Blocking criterium
        ''' </summary>
        Private _Blocker As Boolean

        ''' <summary>
        ''' Bezugseinheit für die Anzahl der Scans per Intervall
        ''' </summary>
        Private _ScansPerIntervalUnit As TransDef.eScanIntervalUnit

        ''' <summary>
        ''' Gets or sets the rule set identifier.
        ''' </summary>
        ''' <value>
        ''' The rule set identifier.
        ''' </value>
        Public Property RuleSetID() As Integer
            Get
                Return _rulesetid
            End Get
            Set(value As Integer)
                _rulesetid = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the domain identifier.
        ''' </summary>
        ''' <value>
        ''' The domain identifier.
        ''' </value>
        Public Property DomainID() As Integer
            Get
                Return _domainid
            End Get
            Set(value As Integer)
                _domainid = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the areachange identifier.
        ''' </summary>
        ''' <value>
        ''' The areachange identifier.
        ''' </value>
        Public Property Unused_AreaChangeID() As Integer
            Get
                Return _unused_areachangeid
            End Get
            Set(value As Integer)
                _unused_areachangeid = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the multiple entries flag.
        ''' </summary>
        ''' <value>
        '''   The multiple entries flag.
        ''' </value>
        Public Property MultipleEntries() As Boolean
            Get
                Return _multipleentries
            End Get
            Set(value As Boolean)
                _multipleentries = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the type of the rule.
        ''' </summary>
        ''' <value>
        ''' The type of the rule.
        ''' </value>
        Public Property RuleType() As eRuleType
            Get
                Return _ruletype
            End Get
            Set(value As eRuleType)
                _ruletype = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the rule order.
        ''' </summary>
        ''' <value>
        ''' The rule order.
        ''' </value>
        Public Property RuleOrder() As Integer
            Get
                Return _ruleorder
            End Get
            Set(value As Integer)
                _ruleorder = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the criterium.
        ''' </summary>
        ''' <value>
        ''' The criterium.
        ''' </value>
        Public Property Criterium() As String
            Get
                Return _criterium
            End Get
            Set(value As String)
                _criterium = value
            End Set
        End Property

        ''' <summary>
        ''' Gibt oder setzt den Valid from.
        ''' </summary>
        ''' <value>
        ''' Der Valid from.
        ''' </value>
<Obsolete> _
        Public Property ValidFrom() As DateTime
            Get
                Return _validfrom
            End Get
            Set(value As DateTime)
                ' Writes here do not update _ValidFrom_UTC. Once that field is non-zero,
                ' ValidFromUTC ignores this value.
                _validfrom = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the validity range from.
        ''' </summary>
        ''' <value>
        ''' The validity range from.
        ''' </value>
        Public Property ValidFromUTC As DateTime
            Get
                ' This falls back to the obsolete local ValidFrom only while the UTC field is
                ' unset (zero ticks) and the local one is set. So objects filled only through
                ' ValidFrom still report a start.
                If Me._ValidFrom_UTC.Ticks = 0 AndAlso Me._validfrom.Ticks > 0 Then
                    ' ToUniversalTime treats Kind Local and Unspecified as local time. For
                    ' example, local 10:00 at UTC+02:00 gives 08:00 UTC.
                    Return _validfrom.ToUniversalTime()
                Else
                    Return Me._ValidFrom_UTC
                End If

            End Get
            Set(value As DateTime)
                ' This keeps both fields in step. Zero ticks resets them to unset; the UTC
                ' field gets Kind Utc and the local field gets a default DateTime. Any other
                ' value is stored in the UTC field exactly as passed, Kind included.
                Me._ValidFrom_UTC = If(value.Ticks = (0), New DateTime(0, DateTimeKind.Utc), value)
                ' ToLocalTime treats an Unspecified value as UTC. For example, 08:00 becomes
                ' 10:00 at UTC+02:00. So callers should pass UTC times here.
                Me._validfrom = If(value.Ticks = (0), New DateTime(), value.ToLocalTime())
            End Set
        End Property

        ''' <summary>
        ''' Gibt oder setzt den Valid to.
        ''' </summary>
        ''' <value>
        ''' Der Valid to.
        ''' </value>
<Obsolete> _
        Public Property ValidTo() As DateTime
            Get
                Return _validto
            End Get
            Set(value As DateTime)
                ' Writes here do not update _ValidTo_UTC. Once that field is non-zero,
                ' ValidToUTC ignores this value.
                _validto = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the validity range to.
        ''' </summary>
        ''' <value>
        ''' The validity range to.
        ''' </value>
        Public Property ValidToUTC As DateTime
            Get
                ' This is the same fallback as ValidFromUTC. The obsolete local ValidTo is
                ' used only while the UTC field has zero ticks.
                If Me._ValidTo_UTC.Ticks = 0 AndAlso Me._validto.Ticks > 0 Then
                    Return _validto.ToUniversalTime()
                Else
                    Return Me._ValidTo_UTC
                End If

            End Get
            Set(value As DateTime)
                ' Both fields are written together. Zero ticks means unset, and that clears
                ' both.
                Me._ValidTo_UTC = If(value.Ticks = (0), New DateTime(0, DateTimeKind.Utc), value)
                Me._validto = If(value.Ticks = (0), New DateTime(), value.ToLocalTime())
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets a value indicating whether this <see cref="RuleItem"/> is active.
        ''' </summary>
        ''' <value>
        '''   <c>true</c> if active; otherwise, <c>false</c>.
        ''' </value>
        Public Property Active() As Boolean
            Get
                Return _active
            End Get
            Set(value As Boolean)
                _active = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the area1displayname.
        ''' </summary>
        ''' <value>
        ''' The area1displayname.
        ''' </value>
        Public Property Area1Displayname() As String
            Get
                Return _area1displayname
            End Get
            Set(value As String)
                _area1displayname = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the area2displayname.
        ''' </summary>
        ''' <value>
        ''' The area2displayname.
        ''' </value>
        Public Property Area2Displayname() As String
            Get
                Return _area2displayname
            End Get
            Set(value As String)
                _area2displayname = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the type of the successsound.
        ''' </summary>
        ''' <value>
        ''' The type of the successsound.
        ''' </value>
        Public Property SuccessSound() As eSuccessSound
            Get
                Return _successsound
            End Get
            Set(value As eSuccessSound)
                _successsound = value
            End Set
        End Property


        ''' <summary>
        ''' Gets or sets the areaid.
        ''' </summary>
        ''' <value>
        ''' The areaid.
        ''' </value>
        Public Property Area1ID() As Integer
            Get
                Return _area1id
            End Get
            Set(value As Integer)
                _area1id = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the areaid.
        ''' </summary>
        ''' <value>
        ''' The areaid.
        ''' </value>
        Public Property Area2ID() As Integer
            Get
                Return _area2id
            End Get
            Set(value As Integer)
                _area2id = value
            End Set
        End Property

        ''' <summary>
        ''' Gibt oder setzt den Min for enddate.
        ''' </summary>
        ''' <value>
        ''' Der Min for enddate.
        ''' </value>

        Public Property MEValidAfterFirstScan_min() As Integer
            Get
                Return _MEValidAfterFirstScan_min
            End Get
            Set(value As Integer)
                _MEValidAfterFirstScan_min = value
            End Set
        End Property

        ''' <summary>
        ''' Gibt oder setzt die Tage for enddate.
        ''' </summary>
        ''' <value>
        ''' Die Tage for enddate.
        ''' </value>

        Public Property MEValidAfterFirstScan_day() As Integer
            Get
                Return _MEValidAfterFirstScan_day
            End Get
            Set(value As Integer)
                _MEValidAfterFirstScan_day = value
            End Set
        End Property

        ''' <summary>
        ''' Gibt oder setzt die Anzahl an Scans.
        ''' </summary>
        ''' <value>
        ''' Die Anzahl an Scans.
        ''' </value>
        Public Property MEScansPerInterval() As Integer
            Get
                Return _MEScansPerInterval
            End Get
            Set(value As Integer)
                _MEScansPerInterval = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the interval in min.
        ''' </summary>
        ''' <value>
        ''' The interval in min.
        ''' </value>
        Public Property MEInterval_min() As Integer
            Get
                Return _MEInterval_min
            End Get
            Set(value As Integer)
                _MEInterval_min = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the me scans absolute.
        ''' </summary>
        ''' <value>
        ''' The me scans absolute.
        ''' </value>
        Public Property MEScansAbsolute() As Integer
            Get
                Return _MEScansAbsolute
            End Get
            Set(value As Integer)
                _MEScansAbsolute = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or setsthe TwoWayFlag.
        ''' </summary>
        ''' <value>
        ''' The TwoWayFlag.
        ''' </value>
        Public Property TwoWayFlag() As Boolean
            Get
                Return _TwoWayFlag
            End Get
            Set(value As Boolean)
                _TwoWayFlag = value
            End Set
        End Property


        ''' <summary>
        ''' String representation of the validitiy startdate
        ''' </summary>
        ''' <value>
        ''' The startdate as string.
        ''' </value>
        Public ReadOnly Property ValidFromString() As String
            Get
                ' DateTime equality ignores Kind, so any zero-tick value counts as unset and
                ' gives "". Otherwise the result is the culture's "G" local date and time
                ' followed by the offset, for example "+02:00".
                Return If(Me.ValidFromUTC = (New DateTime(0, DateTimeKind.Utc)), "", Me.ValidFromUTC.ToLocalTime().ToString("G") & " " & Me.ValidFromUTC.ToLocalTime().ToString("zzz"))
            End Get
        End Property

        ''' <summary>
        ''' String representation of the validitiy enddate
        ''' </summary>
        ''' <value>
        ''' The enddate as string.
        ''' </value>
        Public ReadOnly Property ValidToString() As String
            Get
                ' Same formatting as ValidFromString. An unset end gives "".
                Return If(Me.ValidToUTC = (New DateTime(0, DateTimeKind.Utc)), "", Me.ValidToUTC.ToLocalTime().ToString("G") & " " & Me.ValidToUTC.ToLocalTime().ToString("zzz"))
            End Get
        End Property


        ''' <summary>
        ''' Gets or sets the DailyValidityStartTime.
        ''' </summary>
        ''' <value>
        ''' The DailyValidityStartTime.
        ''' </value>
        Public Property ValidFromTime() As Date
            Get
                Return _ValidFromTime
            End Get
            Set(value As Date)
                _ValidFromTime = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the DailyValidityEndtime.
        ''' </summary>
        ''' <value>
        ''' The ValidUntilTime.
        ''' </value>
        Public Property ValidUntilTime() As Date
            Get
                Return _ValidUntilTime
            End Get
            Set(value As Date)
                _ValidUntilTime = value
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets if the ruleItem is a blocking ruleitem.
        ''' </summary>
        ''' <value>
        ''' The blocker flag.
        ''' </value>
        Public Property Blocker As Boolean
            Get
                Return _Blocker
            End Get
            Set(value As Boolean)
                _Blocker = value
            End Set
        End Property

        ''' <summary>
        ''' Bezugseinheit für die Anzahl der Scans per Intervall
        ''' </summary>
        ''' <value>
        ''' The scan interval unit.
        ''' </value>
        Public Property ScansPerIntervalUnit As TransDef.eScanIntervalUnit
            Get
                Return _ScansPerIntervalUnit
            End Get
            Set(value As TransDef.eScanIntervalUnit)
                _ScansPerIntervalUnit = value
            End Set
        End Property

        ''' <summary>
        ''' Equalses the specified object.
        ''' </summary>
        ''' <param name="obj">The object.</param>
        ''' <returns>W or W/O</returns>
        Overrides Function Equals(obj As Object) As Boolean
            ' Nothing and objects that are not RuleItem are never equal.
            If Not (TypeOf obj Is RuleItem) Then
                Return False
            End If

            Dim ridb As RuleItem
            ridb = DirectCast(obj, RuleItem)

            ' Id, Unused_AreaChangeID and OVUpdateDate are not compared, so two rules with
            ' different Ids can be equal. The validity dates are compared through the UTC
            ' properties, so the legacy fallback applies. Strings are compared with VB rules,
            ' where Nothing equals "".
            If (ridb._active <> Me._active) OrElse (ridb.Nr <> Me.Nr) OrElse
               (ridb._area1displayname <> Me._area1displayname) OrElse (ridb._area1id <> Me._area1id) OrElse
               (ridb._area2displayname <> Me._area2displayname) OrElse (ridb._area2id <> Me._area2id) OrElse
               (ridb._criterium <> Me._criterium) OrElse (ridb._domainid <> Me._domainid) OrElse
               (ridb._multipleentries <> Me._multipleentries) OrElse (ridb._ruleorder <> Me._ruleorder) OrElse
               (ridb._rulesetid <> Me._rulesetid) OrElse (ridb._ruletype <> Me._ruletype) OrElse
               (ridb._successsound <> Me._successsound) OrElse
               (ridb._MEInterval_min <> Me._MEInterval_min) OrElse
               (ridb._MEScansAbsolute <> Me._MEScansAbsolute) OrElse
               (ridb._MEScansPerInterval <> Me._MEScansPerInterval) OrElse (ridb._MEValidAfterFirstScan_min <> Me._MEValidAfterFirstScan_min) OrElse (ridb._MEValidAfterFirstScan_day <> Me._MEValidAfterFirstScan_day) OrElse
               (ridb.ValidFromUTC <> Me.ValidFromUTC) OrElse
               (ridb.ValidToUTC <> Me.ValidToUTC) OrElse
               (ridb.ValidFromTime <> Me.ValidFromTime) OrElse
               (ridb.ValidUntilTime <> Me.ValidUntilTime) OrElse
               (ridb._TwoWayFlag <> Me._TwoWayFlag) OrElse
               (ridb.Blocker <> Me.Blocker) OrElse (ridb.ScansPerIntervalUnit <> Me.ScansPerIntervalUnit) Then
                Return False
            End If
            Return True
        End Function

        ''' <summary>
        ''' domain time of the last update
        ''' </summary>
        Private _OVUpdateDate As DateTime

        ''' <summary>
        ''' Updatedate of the Transobject
        ''' </summary>
        ''' <value>
        ''' Updatedate of the Transobject
        ''' </value>
        Public Overrides Property OVUpdateDate() As DateTime
            Get
                ' Unlike RuleSetItem, this is a plain field. A zero value is not normalized to
                ' Kind Utc.
                Return _OVUpdateDate
            End Get
            Set(value As DateTime)
                _OVUpdateDate = value
            End Set
        End Property

        ''' <summary>
        ''' Returns true if the rule cointians advanced properties
        ''' </summary>
        ''' <value>
        ''' True if the rule is an advanced rule otherwise false
        ''' </value>
        Public ReadOnly Property IsAdvancedRule() As Boolean
            Get
                ' Only a positive limit makes a rule advanced, so zero or negative values
                ' count as unset. TwoWayFlag, Blocker, the daily times and
                ' ScansPerIntervalUnit never make a rule advanced.
                If Me.MEInterval_min > 0 OrElse Me.MEScansAbsolute > 0 OrElse
                   Me.MEScansPerInterval > 0 OrElse Me.MEValidAfterFirstScan_day > 0 OrElse
                   Me.MEValidAfterFirstScan_min > 0 Then _
                    Return True
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Gets an IComparer.
        ''' </summary>
        ''' <remarks>mainly used for sorting</remarks>
        Public Class RuleItemComparer
            Implements IComparer(Of RuleItem)
            Public Function Compare(x As RuleItem, y As RuleItem) As Integer Implements IComparer(Of RuleItem).Compare
                ' This sorts ascending by RuleOrder; for example, orders 1 and 3 give -2, so
                ' order 1 comes first. Equal orders return 0, and List.Sort does not keep
                ' their input order. A Nothing argument throws.
                Return x.RuleOrder - y.RuleOrder
            End Function
        End Class

        ''' <summary>
        ''' Enumeration of all successsounds
        ''' </summary>
        Public Enum eSuccessSound
            ''' <summary> Oki </summary>
            ok
            ''' <summary> Ding... </summary>
            dsc
        End Enum

    End Class

End Class
