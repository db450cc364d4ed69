' Holds the shared code tables and small payload structures of the TransDef message set. The
' payloads cover insert/update, delete and list for user roles. The enums hold scan result and
' transaction type numbers, bit-flag sets for terminal configuration, tickets and user rights, and
' plain value sets for symbologies, scan list actions and connection state. A fixed-layout error
' structure closes the file. No member runs code, so what matters is the numbers: an existing
' value must keep its number, and each flag enum must keep one distinct bit per member.
Imports SELNOZO.Access.TransObjects.HealthCheck

Partial Public Class TransDef

    ''' <summary>
    ''' The TX structure carries a whole UserRoleItem, while its RX counterpart below holds only a
    ''' placeholder Integer.
    ''' </summary>
    <Serializable()> _
    Public Structure userRoleInsUpdTX
        Public userRoleItem As UserRoleItem
    End Structure

    <Serializable()> _
    Public Structure userRoleInsUpdRX
        Public dummy As Integer
    End Structure

    <Serializable()> _
    Public Structure userRoleDelTX
        ''' <summary>
        ''' The role ID travels together with targetDomainID, so a delete names both the role and
        ''' the domain it targets.
        ''' </summary>
        Public userRoleID As Integer
        Public targetDomainID As Integer
    End Structure

    <Serializable()> _
    Public Structure userRoleDelRX
        Public dummy As Integer
    End Structure

    <Serializable()> _
    Public Structure userRoleListTX
        ''' <summary>
        ''' The list request carries only the domain, with no paging or filter fields.
        ''' </summary>
        Public targetDomainID As Integer
    End Structure

    ''' <summary>
    ''' Values are explicit and not in declaration order. Results are identified by these numbers,
    ''' so existing ones must not change. OK results start at 1000; NOK results lie below.
    ''' </summary>
    Public Enum eScanResult
        NotSet = 0
        NOKBarcodeNotFound = 3
        NOKCancelled = 4
        NOKWrongEntrance = 5
        NOKAlreadyInTargetArea = 6
        ''' <summary>
        ''' This member is declared between 6 and 7 but has the value 66, so declaration order says
        ''' nothing about values. No member has 1, 2 or 8.
        ''' </summary>
        NOKDoubleScan = 66
        NOKNotBeenInSourceArea = 7
        OK = 1000
        OKPleaseCommit = 1001
        OKButNotSyncedYet = 1002
        NOKEventNotActivated = 9
        NOKNoMatchingRuleFound = 10
        NOKRuleIntervalMissmatch = 11
        NOKCommitmentPending = 12

        ''' <summary>
        ''' Codes 13 and 14 come back as inventory codes 113 and 114; 15 and 16 have no inventory
        ''' counterpart.
        ''' </summary>
        NOKCapacityReached = 13
        NOKTooManyTotalEntries = 14
        NOKValidityExpired = 15
        NOKTooManyIntervalEntries = 16

        NOKReseated = 17
        NOKNotEnteredClientTimeout = 18
        NOKNotEnteredServerTimeout = 19

        NOKNotEnteredCanceled = 20

        NOKWrongAreachange = 21 ' not syncable

        NOKUpgradeEvent = 22
        NOKNoUpgradeEvent = 23

        NOKUpgradeEventDoesntMatch = 24
        NOKUpgradePLDoesntMatch = 25
        NOKUpgradeScanFailed = 26 ' not syncable

        NOKAccessTermporarilyBlocked = 27
        NOKReprinted = 28

        NOKAccessBlockedByRule = 29
        NOKSecurityChecksFailed = 30
        NOKBlocklisted = 31

        NOKWrongTicketType = 32
        NOKWrongTicketStatus = 33
        NOKNotValidForEvent = 34

        NOKEventUUIDMismatch = 35

        ''' <summary>
        ''' Inventory system codes 103 to 134 are the matching base code plus 100, e.g.
        ''' NOKBarcodeNotFound 3 and NOKInventorySystem_BarcodeNotFound 103. Codes 100 to 102 have
        ''' no base counterpart.
        ''' </summary>
        NOKInventorySystem_InternalError = 100
        NOKInventorySystem_CallFailed = 101
        NOKInventorySystem_BookedButAccessScanFailed = 102
        NOKInventorySystem_BarcodeNotFound = 103
        NOKInventorySystem_Cancelled = 104
        ''' <summary>
        ''' 106 pairs with NOKAlreadyInTargetArea 6. No inventory code exists for 105, the
        ''' counterpart of NOKWrongEntrance 5.
        ''' </summary>
        NOKInventorySystem_AlreadyInTargerArea = 106


        NOKInventorySystem_CapacityReached = 113
        NOKInventorySystem_TooManyTotalEntries = 114

        ''' <summary>
        ''' 131 pairs with NOKBlocklisted 31, and 132 to 134 pair with 32 to 34.
        ''' </summary>
        NOKInventorySystem_Blocklisted = 131

        NOKInventorySystem_WrongTicketType = 132
        NOKInventorySystem_WrongTicketStatus = 133
        NOKInventorySystem_NotValidForEvent = 134
    End Enum

    ''' <summary>
    ''' Scanner-side types use 100000 and up, admin types lie below 10000, and server, list and
    ''' reporting types start at 10000. Admin groups step by 100; in most groups x01 is list, x02
    ''' insert/update, x03 delete and x04 get by ID.
    ''' </summary>
    Public Enum eTransType
        notset = 0

        ''' <summary>
        ''' login opens the scanner-side range at exactly 100000, and 100001 to 100036 follow
        ''' without gaps.
        ''' </summary>
        login = 100000
        scan = 100001
        err = 100002
        clientSync_DL = 100003
        clientSync_UL = 100004
        changePassword = 100005
        reLogin = 100006
        comTest = 100007
        clientSyncElement_DL = 100008
        clientSyncEvent_DL = 100009
        clientSyncElement_UL = 100010
        cancelScan = 100011
        commitScan = 100012

        file = 100013
        blob = 100014
        fileUpdate = 100015

        areaChange = 100016

        sharedMediumScan = 100017
        sharedMediumScanElement = 100018


        clientSyncElement_132_DL = 100019 ' version 1 obsolete

        terminalConfig = 100020

        symbologySetting = 100021

        mediaBlob = 100022

        clientSyncArea_DL = 100023

        clientSyncElement_164_DL = 100024

        scanDuration = 100025

        domainAreaListElement = 100026

        ticketInfo = 100027

        TicketInfoTicket = 100028
        TicketInfo_Scan = 100029

        AdditionalData = 100030
        AuthToken = 100031
        PublicKey = 100032

        GetCaptchaKey = 100033

        CheckCaptchaKey = 100034

        GreenPassPublicKey = 100035
        UpdateAvailable = 100036

        ''' <summary>
        ''' Declared after the 100000 range but numbered from 1; declaration order has no effect on
        ''' the values.
        ''' </summary>
        TSEventSearch = 1
        ''' <summary>
        ''' The event group breaks the admin pattern: list is 4, insert/update 2, delete 3 and get
        ''' by ID 8.
        ''' </summary>
        eventInsUpd = 2
        eventDelete = 3
        eventList = 4
        eventHistory = 5
        eventQuickInfo = 6
        eventRulesetAnalysis = 7
        eventGetByID = 8
        eventGetByTSEventID = 9

        ''' <summary>
        ''' Users follow x01 list, x02 insert/update and x03 delete, but get by ID is 107, not 104.
        ''' </summary>
        userList = 101
        userInsUpd = 102
        userDelete = 103
        userAcceptsAGB = 104
        userForgotPassword = 105
        userGetOwnData = 106
        userGetByID = 107

        localEventList = 201
        localEventInsUpd = 202
        localEventDelete = 203
        localEventTicketImport = 204
        ''' <summary>
        ''' Get by ID is 205 here because 204 is the ticket import.
        ''' </summary>
        localEventGetByID = 205

        domainList = 301
        domainInsUpd = 302
        domainDelete = 303
        domainGetByID = 304

        TSList = 401
        TSInsUpd = 402
        TSDelete = 403
        TSGetByID = 404

        terminalList = 501
        terminalInsUpd = 502
        terminalDelete = 503
        terminalMassCopy = 504
        terminalMove = 505
        terminalGetStatistics = 506
        terminalSetStatistics = 507
        terminalConfigBarcode = 508
        ''' <summary>
        ''' Get by ID is 509, after the terminal-specific calls 504 to 508.
        ''' </summary>
        terminalGetByID = 509
        terminalGetOwnData = 510

        areaChangeList = 601
        areaChangeInsUpd = 602
        areaChangeDelete = 603
        areaChangeGetByID = 604

        domainTSLinkList = 701
        domainTSLinkInsUpd = 702
        domainTSLinkDelete = 703
        domainTSLinkGetByID = 704

        areaList = 801
        areaInsUpd = 802
        areaDelete = 803
        areaGetByID = 804

        ruleSetList = 901
        ruleSetInsUpd = 902
        ruleSetDelete = 903
        ruleSetGetByID = 904

        ''' <summary>
        ''' This group has no list: insert/update is 1001 and delete 1002, one step below the usual
        ''' slots.
        ''' </summary>
        terminalAreaChangeLinkInsUpd = 1001
        terminalAreaChangeLinkDelete = 1002

        scanExceptionList = 1101
        scanExceptionInsUpd = 1102
        scanExceptionDelete = 1103

        ''' <summary>
        ''' 1104 is a mass insert here, not get by ID, and the group has no get by ID at all.
        ''' </summary>
        scanExceptionMassInsert = 1104
        scanExceptionMassDelete = 1105

        cancellationReasonMappingList = 1201
        cancellationReasonMappingInsUpd = 1202
        cancellationReasonMappingDelete = 1203
        cancellationReasonMappingGetByID = 1204

        FeedbackRuleList = 1301
        FeedbackRuleInsUpd = 1302

        autoScanScheduleList = 1401
        autoScanScheduleInsUpd = 1402
        autoScanScheduleDelete = 1403
        autoScanScheduleGetByID = 1404

        autoReportList = 1501
        autoReportInsUpd = 1502
        autoReportDelete = 1503
        ''' <summary>
        ''' 1504 is the test message, so get by ID moves to 1505.
        ''' </summary>
        sendTestMessage = 1504
        autoReportGetByID = 1505

        TerminalConfigList = 1601
        TerminalConfigInsUpd = 1602
        TerminalConfigDelete = 1603
        TerminalConfigGetByID = 1604

        UserRoleList = 1701
        UserRoleInsUpd = 1702
        UserRoleDelete = 1703
        UserRoleGetByID = 1704

        MediaList = 1801
        MediaInsUpd = 1802
        MediaDelete = 1803
        MediaGetByID = 1804

        BlockListEntryList = 1901
        BlockListEntryInsUpd = 1902
        BlockListEntryDelete = 1903
        BlockListEntryGetByID = 1904

        ''' <summary>
        ''' 10000 is the lowest server value and marks the boundary with the admin range below it.
        ''' </summary>
        TSConnectionInfo = 10000
        serverInfo = 10001
        reInitServer = 10002
        serverMessage = 10003
        serverPublicKey = 10004
        signData = 10005

        ticketList = 10101
        venueList = 10102
        scanList = 10103

        TSConnTypeList = 10104

        TSTicketSearchParamerList = 10105
        TSTicketList = 10106
        RuleSetParameterList = 10107

        scanInterval = 10201
        realTimeED = 10202
        realTimeBaseData = 10203
        realTimeMultiAreaED = 10204
        realTimeMultiAreaBaseData = 10205
        realTimeEventBaseData = 10206

        Report = 10304

        ''' <summary>
        ''' The generic group starts at 10400 and orders its calls differently: 10401 get by ID,
        ''' 10402 list, 10403 insert/update, 10404 delete.
        ''' </summary>
        GenericTypeInfo = 10400
        GenericGetByID = 10401
        GenericList = 10402
        GenericInsUpd = 10403
        GenericDelete = 10404

        test = 10501

        analyticsBaseData = 10601
        analyticsDomainData = 10602

        AddGetTogetherUser = 10700

        reprint = 10801
        reprintSpecialTicket = 10802
    End Enum

    ''' <summary>
    ''' Sequential layout keeps errorType first and the text buffer after it in the marshalled
    ''' bytes.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayoutAttribute(System.Runtime.InteropServices.LayoutKind.Sequential)> _
    Public Structure errorRX
        Public errorType As EVACException.eErrorCode
        ''' <summary>
        ''' SizeConst makes errorText a fixed 1026 bytes in the layout, whatever text it carries, so
        ''' resizing it changes the size of the whole structure.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAsAttribute(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=1026)> _
        Public errorText() As Byte
    End Structure

    ''' <summary>
    ''' Each member is one bit, and members are combined with Or. 64, 128 and 256 continue the hex
    ''' series as &amp;H40, &amp;H80 and &amp;H100.
    ''' </summary>
    Public Enum eTerminalConfigFlags
        unset = 0
        DoNotRequireOnSitePersonalization = &H1
        AcceptCombinedTicketAndPersonalizationBarcodes = &H2
        AllowGeoLocationTransmission = &H4
        CheckGreenPassInstantly = &H8
        DoNotRequireGreenPass = &H10
        ''' <summary>
        ''' A single flag is tested with (flags And EnableNFCReader) &lt;&gt; 0. EnableNFCReader Or
        ''' CountingModeEnabled gives &amp;H20 + 64 = 96.
        ''' </summary>
        EnableNFCReader = &H20
        CountingModeEnabled = 64
        ValidateCheckinInstantly = 128
        AutoCommitValidGreenPass = 256
    End Enum

    ''' <summary>
    ''' One bit per member, up to 16777216 (bit 24). Client ticket, rule and server flags share one
    ''' value, so a new flag needs an unused bit.
    ''' </summary>
    Enum eTicketFlags
        None = 0

        'client ticket flags
        Cancelled = 1
        Reprinted = 2
        Reseated = 4

        ''' <summary>
        ''' This is a rule bit placed among the client ticket flags. ClientSyncDLTicketRX.To164RX
        ''' sets it together with RuleAllowsMultipleEntriesToArea1, giving 8 Or 8192 = 8200.
        ''' </summary>
        RuleAllowsMultipleEntriesToArea2 = 8

        SharedMediumFlag = 16
        MultiEventFlag = 32

        TreatAsDiscounted = 64

        DemandConfirmation = 128
        DemandSamePL = 256

        FirstInitializationTicket = 512

        'rule flags
        RuleOnlyPermitsOneWay = 1024
        ''' <summary>
        ''' Area 2's blocked bit is 2048, while the area 1 counterpart, RuleBlockedAccessToArea1, is
        ''' the separate server bit 65536.
        ''' </summary>
        RuleBlockedAccessToArea2 = 2048
        RuleIsFromAnySourceArea = 4096
        RuleAllowsMultipleEntriesToArea1 = 8192

        Client_ContainsAdvancedRules = 16384

        RuleOnlyHitsWhenAreasReverted = 32768

        'server rule flag
        RuleBlockedAccessToArea1 = 65536

        'client ticket
        ContainsAdditionalData = 131072

        'client blocklist
        Blocklisted = 262144

        CountingModeTicket = 524288

        'local store only
        UpgradeTicketToBeRemoved = 1048576
        ''' <summary>
        ''' The local-store bits 1048576 to 16777216 are bits 20 to 24, the top of the range.
        ''' </summary>
        EventDeleted = 2097152
        UploadedFromClient = 4194304
        ListWasCreatedThroughBarcode = 8388608
        MultipleSEIDs = 16777216
    End Enum

    ''' <summary>
    ''' These are plain sequential numbers, not bits, so each value names exactly one symbology.
    ''' </summary>
    Public Enum eSymbology
        none = 0
        i2of5 = 1
        code128 = 2
        datamatrix = 3
        code39 = 4
        EAN = 5
        s2of5 = 6 'Standard 2 of 5
        Aztec = 7
        QR = 8
        PDF417 = 9
        Code93 = 10
    End Enum

    ''' <summary>
    ''' Rights are bits of one Integer, e.g. scan Or seeEvents = 5. 2048 and 16384 are not assigned.
    ''' The highest, 536870912, is bit 29.
    ''' </summary>
    Public Enum eUserRights
        ''' <summary>
        ''' A user holding scan, seeEvents and admin has 1 + 4 + 1024 = 1029. A single right is
        ''' tested with (rights And adminUsers) &lt;&gt; 0.
        ''' </summary>
        scan = 1
        switchDir = 2
        seeEvents = 4
        adminEvents = 8
        addDeleteEvents = 16
        adminSynchronisation = 32
        adminUsers = 64
        seeEventHistory = 128
        reporting = 256 ' Bitflag = 256
        adminLocalEvents = 512 ' Bitflag = 512
        admin = 1024
        adminAreaChange = 4096
        adminRuleSets = 8192
        adminScanExceptions = 32768 '&H8000
        adminCancellationReasonMappings = 65536 '&H10000
        realTime = 131072 '&H20000
        adminTerminals = 262144 '&H40000
        adminFeedbackRules = 524288 '&H80000
        adminAutoScanSchedule = 1048576 '&H100000
        adminAutoReports = 2097152
        createConfigCodes = 4194304
        adminDomainTSLinks = 8388608
        fetchETicketList = 16777216
        adminBlockList = 33554432
        adminPersonalizationSettings = 67108864
        adminStreamingOptions = 134217728
        adminHealthCheckSettings = 268435456
        fiscalReports = 536870912
    End Enum

    ''' <summary>
    ''' LegacyList is 0, so a default value of this enum selects the legacy list.
    ''' </summary>
    Public Enum eScanlistAction
        LegacyList = 0
        RecentScans = 1
        RecentErrors = 2
    End Enum

    ''' <summary>
    ''' Members take implicit values from 0, so NotTriedYet is the default.
    ''' </summary>
    Enum eTSConnectionState
        NotTriedYet
        Online
        Offline
    End Enum

End Class
