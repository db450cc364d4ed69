''' <summary>
''' Holds the process-wide settings in one shared field. Settings is Nothing until assigned, and
''' every reader sees whichever instance was assigned last.
''' </summary>
Public Class ServerSettings
    ''' <summary>
    ''' The only storage behind Settings. Being Shared, it belongs to the type rather than to any
    ''' instance, so every caller in the process reads and writes the same reference.
    ''' </summary>
    Private Shared _curSettings As EVACSettings

    ''' <summary>
    ''' Get returns the stored reference and Set replaces it, with no copy either way. A caller that
    ''' edits a field on the returned object changes it for every other reader. Assigning a new
    ''' instance swaps the whole set in one step.
    ''' </summary>
    Public Shared Property Settings As EVACSettings
        Get
            ' Nothing here creates a default instance, so a reader must handle Nothing if it runs
            ' before any assignment.
            Return _curSettings
        End Get
        Set(value As EVACSettings)
            _curSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Field initializers give the values a new instance starts with. String fields without an
    ''' initializer start as Nothing, not "". AlwaysWriteJournal starts as False.
    ''' </summary>
    Public Class EVACSettings
        Public logPath As String
        Public evacDB As String
        Public logLevel As Integer = 2
        Public updateThreadMaxRuns As Integer = 100
        ''' <summary>
        ''' Units are in the names: _ms, _s, _min, _h, _Days and _Byte.
        ''' </summary>
        Public updateThreadSleepTime_ms As Integer = 10000
        Public userBlockedAfterFailures As Integer = 3
        Public enableAlternativeIDs As Boolean = False
        Public updateThreadDeactSleepMultiplier As Integer = 360
        Public closeAllDBConnections As Boolean = False
        Public MobileTicketTransferPortions As Integer = 500
        Public SyncInactiveEvents As Boolean = False
        ''' <summary>
        ''' "." is a relative path, so when used as a file path it resolves against the process's
        ''' current directory, not the application folder.
        ''' </summary>
        Public ClientUpdateFilePath As String = "."
        Public LogfileHoldDays As Integer = 3
        Public SanitizeEvaxML As Boolean = False
        Public TranslationFilePath As String
        ''' <summary>
        ''' Like AutoCreatedDomainLanguage further down, this defaults to the en member of
        ''' TransDef.eLanguage.
        ''' </summary>
        Public StandardLanguage As TransDef.eLanguage = TransDef.eLanguage.en
        ''' <summary>
        ''' SysAdminSMTP, SysAdminMailRecipients and SysAdminMailSender have no initializer and
        ''' start as Nothing. SysAdminMailFROM, SysAdminMailUser and SysAdminMailPass start as "".
        ''' Code reading this mail group therefore has to handle both Nothing and empty values.
        ''' </summary>
        Public SysAdminSMTP As String
        Public SysAdminMailRecipients As String
        Public SysAdminMailSender As String
        Public SysAdminMailFROM As String = ""
        Public SanitizeEvaxML_Commata As Boolean = False
        Public SysAdminMailUser As String = ""
        Public SysAdminMailPass As String = ""
        Public PendingScanTimeout_s As Integer = 20
        ''' <summary>
        ''' 1000 ms is one second between polls, while the PendingScanTimeout_s above allows 20
        ''' seconds.
        ''' </summary>
        Public EntryStatusInquiryPollInterval_ms As Integer = 1000
        ''' <summary>
        ''' 100000000 bytes is 100 MB in decimal units, about 95.4 MiB.
        ''' </summary>
        Public LogfileMaxSize_Byte As Long = 100000000
        Public EnableSynchronizationGateKeeper As Boolean = True
        Public SynchronizationTicketsPerSecond As Integer = 3000
        Public NodeGUID As String
        Public SharedLogPath As String
        Public LogComTests As Boolean = False
        Public AlwaysLogTXRX As Boolean = False
        Public UseCachedTicketData As Boolean = False
        ''' <summary>
        ''' 10 s, the same default as StatisticsUploadInterval_s and RelaySyncULInterval_s.
        ''' </summary>
        Public DBCheckerInterval_s As Integer = 10
        ''' <summary>
        ''' 60 * 60 * 18 = 64800 seconds, which is 18 hours.
        ''' </summary>
        Public TerminalInactivityInterval_s As Integer = 60 * 60 * 18
        Public IsSelnozoAccessRelay As Boolean = False
        Public ParentNodeURL As String = ""
        Public HandleScansEvenIfUplinkAvailable As Boolean = True
        Public TellClientsParentNodeURL As Boolean = True
        Public StatisticsUploadInterval_s As Integer = 10
        ''' <summary>
        ''' The download interval defaults to 0, while the matching upload interval defaults to 10
        ''' seconds. The two relay directions therefore start with different values.
        ''' </summary>
        Public RelaySyncDLInterval_s As Integer = 0
        Public RelaySyncULInterval_s As Integer = 10
        ''' <summary>
        ''' 30 s is half a minute, three times the 10-second relay upload interval.
        ''' </summary>
        Public RelayConnectionCheckerTimeout_s As Integer = 30
        Public RelayHandlesFileUpdates As Boolean = False
        Public RelayFileUpdateDaisyChaing As Boolean = False
        Public RAdminToken As String = "<RADMIN_TOKEN>"
        Public SpecialSyncLog As Boolean = False
        Public AlwaysWriteJournal As Boolean
        Public WriteDBJournal As Boolean = False
        Public UseDBSettings As Boolean = False
        ''' <summary>
        ''' Together with NodeGUID, which starts as Nothing, this flag is False by default. A fresh
        ''' instance therefore carries no node identifier of either kind.
        ''' </summary>
        Public UseAWSInstanceAsNodeGUID As Boolean = False
        Public NoTerminalKeyChecks As Boolean = False
        Public SyncCacheBulkUpdateMinRecords As Integer = 10
        Public NoFullCacheRefreshAtEventActivation As Boolean = True
        Public DoubleCheckUploadedScans As Boolean = True
        Public T1TCPListenerPort As Integer = 0
        Public AskParentNodeOnUnknownBarcode As Boolean = True
        ''' <summary>
        ''' Read by their names, these two day counts chain together. An event could be deactivated
        ''' 30 days after its last scan and archived 90 days after that, which is 120 days after the
        ''' last scan.
        ''' </summary>
        Public DeactivateTicketDataUpdatesOfPastEventsAfterLastScan_Days As Integer = 30
        Public ArchivePastEventsAfterDeactivation_Days As Integer = 90
        Public EnableAdditionalData As Boolean = False
        Public AutoCreatedDomainLanguage As TransDef.eLanguage = TransDef.eLanguage.en
        ''' <summary>
        ''' DATABASE_DEFAULT is the SQL Server collation keyword that takes the current database's
        ''' default collation.
        ''' </summary>
        Public BulkInsertCollationInfo As String = "DATABASE_DEFAULT"
        Public DoNotUseEvaxMLUTCDates As Boolean = False
        Public SyncOnlySuccessfulScans As Boolean = False
        ''' <summary>
        ''' 60 s is one minute.
        ''' </summary>
        Public MaxLoginWaitTimeForDomainSync_s As Integer = 60
        Public AlwaysDelayLoginUntilFirstDomainSync As Boolean = False
        Public ExternalClientPath As String = ""
        Public InternalClientPath As String = ""
        ''' <summary>
        ''' 24 hours is one day.
        ''' </summary>
        Public FetchFreeSeasonTicketsBeforeActivation_h As Integer = 24
        ''' <summary>
        ''' 90 * 24 * 60 = 129600 minutes, which is 90 days. The invitation lifetime below is 3
        ''' * 24 * 60 = 4320 minutes, or 3 days, and a reset link lasts 60 minutes.
        ''' </summary>
        Public RegularLoginTokenLifetime_min As Integer = 90 * 24 * 60
        Public InvitationLinkTokenLifetime_min As Integer = 3 * 24 * 60
        Public ResetPasswordLinkTokenLifetime_min As Integer = 60
        Public PasswordMails_Default_SMTP_Server As String = "mailout.easydns.com"
        Public PasswordMails_Default_SMTP_FROM As String = "noreply@mailer.example"
        Public PasswordMails_Default_SMTP_Sender As String = "SELNOZO.Access"
        Public PasswordMails_Default_SMTP_User As String = "mailuser"
        Public PasswordMails_Default_SMTP_Password As String = "<SMTP_PASSWORD>"
        ''' <summary>
        ''' The CheckIn_ fields start as "" rather than Nothing. A check for empty strings is enough
        ''' for them, unlike the fields above that have no initializer.
        ''' </summary>
        Public CheckIn_ClientID As String = ""
        Public CheckIn_ClientSecret As String = ""
        Public CheckIn_Endpoint As String = ""
        Public CheckIn_KeyCloak_Endpoint As String = ""
        Public CheckIn_PublicKey As String = ""
        Public CheckIn_PublicKeyID As String = ""
        Public IsFiscalSystem As Boolean = False
        Public AccessControlInstallationFiscalCode As String = "P0002507"
        Public AccessControlVendorFiscalCode As String = "12471480157"
        Public AccessControlVendorName As String = "Example Vendor"
        Public AccessControlFiscalName As String = "Evac 3.03"
        ''' <summary>
        ''' Starts as "", like CaptchaSecretKey and the GetTogether fields below, so a new instance
        ''' holds an empty value here rather than Nothing.
        ''' </summary>
        Public CustomerDataAsymKey As String = ""
        Public UseAlternativeRelayUplinkConnectionOptions As Boolean = False
        Public GetTogetherSystemUserName As String = ""
        Public GetTogetherCorsOrigin As String = ""
        Public CaptchaEnabled As Boolean = False
        Public CaptchaSecretKey As String = ""
        ''' <summary>
        ''' 21600 seconds is 6 hours.
        ''' </summary>
        Public GreenPassPublicKeyUpdateInterval_s As Integer = 21600
        ''' <summary>
        ''' Defaults to False, the same as IsFiscalSystem and CaptchaEnabled. Each of these features
        ''' stays off until a settings instance turns it on.
        ''' </summary>
        Public DeleteGreenPassDataOnEventArchiving As Boolean = False
        Public TransmitGreenPassTypeOfProofForDomainID As Integer = 0
        ''' <summary>
        ''' A single string whose entries are separated by commas, each entry being one
        ''' character.
        ''' </summary>
        Public AutoBlocklistForbiddenChars As String = "1,2,3,4,5,6,7,8,9,#,@,ù"
    End Class
End Class
