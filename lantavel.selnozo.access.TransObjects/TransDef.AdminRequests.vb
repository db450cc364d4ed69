' Declares, inside the partial class TransDef, the value types that carry parameters and results
' for administrative and scanning transactions, together with the enums and bit layouts they use.
' Most structures come in pairs named ...TX and ...RX for one operation (insert/update, delete,
' list) and hold domain IDs, item objects and option flags, while many of the RX members hold only
' a dummy Integer. Structures marked Serializable work with .NET serialization. The unmarked ones
' with MarshalAs byte buffers have a fixed marshalled byte layout set by their field order and
' sizes. No methods or shared state are declared, and each type is a plain value holder.
Imports System.Runtime.InteropServices

Partial Public Class TransDef

#Region "vbNet serialization restrictions (for e.g. System.Serializable)"

    ''' <summary>
    ''' Every field starts at its default when the structure is created. A caller that fills only
    ''' userItem therefore sends SendInvitationLink and RespondNewUserList as False and LinkBaseURL
    ''' as Nothing. The same holds for every Integer ID in this file, which arrives as 0 when left
    ''' unset.
    ''' </summary>
    <Serializable()>
    Public Structure UserInsUpdTX
        Dim userItem As UserItem
        Dim SendInvitationLink As Boolean
        Dim LinkBaseURL As String
        Dim RespondNewUserList As Boolean
    End Structure

    ''' <summary>
    ''' NewUserList is a reference field and is Nothing until assigned. Copying this structure
    ''' copies only the reference, so both copies share and modify the same list.
    ''' </summary>
    <Serializable()>
    Public Structure UserInsUpdRX
        ''' <summary>
        ''' VB requires every structure to declare at least one instance field, so this dummy
        ''' Integer is what lets an otherwise empty structure compile. No code in this file reads
        ''' its value. The same applies to every structure here whose only field is a dummy.
        ''' </summary>
        Dim dummy As Integer 'gibt es danach irgendein TX
        Dim NewUserList As System.Collections.Generic.List(Of UserItem)
    End Structure

    <Serializable()>
    Public Structure UserDelTX
        Dim targetDomainID As Integer
        Dim UserID As Integer
    End Structure

    <Serializable()>
    Public Structure UserDelRX
        Dim dummy As Integer 'gibt es danach irgendein TX
    End Structure

    <Serializable()>
    Public Structure UserAcceptedAGBRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure EventListTX
        Dim includeImportedTickets As Boolean
        Dim TargetDomainID As Integer
        Dim IncludeArchivedEvents As Boolean
    End Structure

    ''' <summary>
    ''' Carries the EventItem together with doFetch, TargetDomainID and three *Only switches. The
    ''' switches are separate Booleans, so any combination of them can be sent, including all or
    ''' none.
    ''' </summary>
    <Serializable()>
    Public Structure EventInsUpdTX
        Dim eventItem As EventItem
        Dim doFetch As Boolean
        Dim TargetDomainID As Integer

        Dim PersonalizationSettingsOnly As Boolean
        Dim StreamingSettingsOnly As Boolean
        Dim HealthcheckSettingsOnly As Boolean
    End Structure

    <Serializable()>
    Public Structure EventInsUpdRX
        Dim insertetTicketsCount As Integer
        Dim ticketCountInfo As Integer
    End Structure

    <Serializable()>
    Public Structure EventDelTX
        Dim eventID As Integer
        Dim TargetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure EventDelRX
        Dim dummy As Integer 'gibt es danach irgendein TX
    End Structure

    <Serializable()>
    Public Structure EventGetByIDTX
        Dim EventID As Integer
        Dim TargetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure TSInsUpdTX
        Dim TSItem As TSItem
    End Structure

    <Serializable()>
    Public Structure TSInsUpdRX
        Dim dummy As Integer 'gibt es danach irgendein TX
    End Structure

    <Serializable()>
    Public Structure TSDeleteTX
        Dim TSID As Integer
    End Structure

    <Serializable()>
    Public Structure TSDeleteRX
        Dim dummy As Integer 'gibt es danach irgendein TX
    End Structure

    <Serializable()>
    Public Structure TSListTX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure TSConnectionInfoTX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure TSConnTypesTX
        Dim dummy As Integer
    End Structure

    ''' <summary>
    ''' connTypes is Nothing until assigned. An empty array and Nothing are distinct values for a
    ''' reader that checks Length.
    ''' </summary>
    <Serializable()>
    Public Structure TSConnTypesRX
        Dim connTypes As String()
    End Structure

    <Serializable()>
    Public Structure TSTicketParameterListTX
        Dim ActiveEventsOnly As Boolean
        Dim EventID As Integer
    End Structure

    <Serializable()>
    Public Structure TerminalInsUpdTX
        Dim TerminalItem As TerminalItem
    End Structure

    <Serializable()>
    Public Structure TerminalInsUpdRX
        Dim dummy As Integer 'gibt es danach irgendein TX
    End Structure

    <Serializable()>
    Public Structure TerminalDeleteTX
        Dim targetDomainID As Integer
        Dim TerminalID As Integer
    End Structure

    <Serializable()>
    Public Structure TerminalDeleteRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure TerminalListTX
        Dim TargetDomainID As Integer
        Dim SearchTerm As String
        Dim SearchAllDomains As Boolean
    End Structure

    ''' <summary>
    ''' Declared Friend and without the Serializable attribute, so it can be used only inside this
    ''' assembly, and serializers that require that attribute, such as BinaryFormatter, don't accept
    ''' it.
    ''' </summary>
    Friend Structure TerminalAreachangeListTX
        Dim TerminalID As Integer
    End Structure

    <Serializable()>
    Public Structure TerminalConfigInsUpdRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure TerminalConfigListTX
        Dim TargetDomainID As Integer
        Dim SupportedEncryptionVersion As Integer
    End Structure

    <Serializable()>
    Public Structure TerminalConfigDeleteTX
        Dim TargetDomainID As Integer
        Dim TerminalConfigID As Integer
    End Structure

    <Serializable()>
    Public Structure TerminalConfigDeleteRX
        Dim dummy As Integer
    End Structure

    ''' <summary>
    ''' Names one terminal by SourceDomainID and SourceTerminalID, plus the TargetDomainID to move
    ''' it into. CopyTerminalConfig is a Boolean here.
    ''' </summary>
    <Serializable()>
    Public Structure TerminalMoveTX
        Dim SourceDomainID As Integer
        Dim SourceTerminalID As Integer
        Dim TargetDomainID As Integer
        Dim CopyTerminalConfig As Boolean
    End Structure

    <Serializable()>
    Public Structure TerminalMoveRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure TerminalMassCopyTX
        Dim targetDomainID As Integer
        Dim TerminalID As Integer
        Dim CopyCount As Integer
        ''' <summary>
        ''' CopyTerminalConfig is an Integer here, not the Boolean used in TerminalMoveTX.
        ''' Converting a Boolean True into it yields -1 in VB, not 1, and False yields 0.
        ''' </summary>
        Dim CopyTerminalConfig As Integer
    End Structure

    <Serializable()>
    Public Structure TerminalMassCopyRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure DTSLinkListTX
        Dim targetDomainID As Integer
        Dim SupportedEncryptionVersion As Integer
    End Structure

    ''' <summary>
    ''' The item is paired with UsedEncryptionVersion, while DTSLinkListTX sends
    ''' SupportedEncryptionVersion. Both are plain Integers.
    ''' </summary>
    <Serializable()>
    Public Structure DTSLinkInsUpdTX
        Dim DomainTSLinkItem As DomainTSLinkItem
        Dim UsedEncryptionVersion As Integer
    End Structure

    <Serializable()>
    Public Structure DTSLinkInsUpdRX
        Dim dummy As Integer  'gibt es danach irgendein TX
    End Structure

    <Serializable()>
    Public Structure DTSLinkDeleteTX
        Dim targetDomainID As Integer
        Dim domainTSLinkID As Integer
    End Structure

    <Serializable()>
    Public Structure DTSLinkDeleteRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure ScanExceptionListTX
        Dim DomainID As Integer
    End Structure

    <Serializable()>
    Public Structure ScanExceptionInsUpdTX
        Dim ScanExceptionItem As ScanExceptionItem
    End Structure

    <Serializable()>
    Public Structure ScanExceptionInsUpdRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure ScanExceptionDeleteTX
        Dim TargetDomainID As Integer
        Dim ScanExceptionID As Integer
    End Structure

    <Serializable()>
    Public Structure ScanExceptionDeleteRX
        Dim dummy As Integer
    End Structure

    ''' <summary>
    ''' Holds only a count, so a reader learns how many duplicates there were but gets no list of
    ''' which entries they were.
    ''' </summary>
    <Serializable()>
    Public Structure ScanExceptionMassImportRX
        Dim DuplicatesCount As Integer
    End Structure

    <Serializable()>
    Public Structure ScanExceptionMassDeleteRX
        Dim dummy As Integer
    End Structure

    ''' <summary>
    ''' The three set...Only Booleans work like the *Only switches of EventInsUpdTX and can be
    ''' combined the same way.
    ''' </summary>
    <Serializable()>
    Public Structure DomainInsUpdTX
        Dim domainItem As DomainItem
        Dim setStandardRuleSetOnly As Boolean
        Dim setPersonalizationSettingsOnly As Boolean
        Dim setHealthCheckSettingsOnly As Boolean
    End Structure

    <Serializable()>
    Public Structure DomainInsUpdRX
        Dim dummy As Integer 'gibt es danach irgendein TX
    End Structure

    <Serializable()>
    Public Structure DomainDeleteTX
        Dim domainID As Integer
    End Structure

    <Serializable()>
    Public Structure DomainDeleteRX
        Dim dummy As Integer
    End Structure

    Public Structure ClientSyncULRX
        Dim uploadSucceededUntilLocalScanID As Integer
    End Structure

    ''' <summary>
    ''' VB structures use sequential layout by default, so a marshalled copy of this structure has
    ''' its fields in declaration order. Reordering fields, or changing one to a type of another
    ''' width, changes the binary layout. emptyDB and NotifyAboutEmptyDBOnly are Integers, so each
    ''' occupies four bytes.
    ''' </summary>
    Public Structure ClientSyncDLTX
        Dim elementID As Integer
        Dim emptyDB As Integer
        ''' <summary>
        ''' ByValArray with SizeConst makes EventUUID an inline block of exactly 52 bytes in the
        ''' marshalled layout. The managed array has to be allocated before marshalling, and an
        ''' array shorter than 52 bytes can't be marshalled.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=52)>
        Public EventUUID As Byte()
        Dim NotifyAboutEmptyDBOnly As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=28)>
        Public EventListMD5 As Byte()
        Dim EncNonce As Integer
    End Structure

    ''' <summary>
    ''' Nests a BatteryStats field and two ConnectionStats fields after three Integer area IDs.
    ''' </summary>
    Public Structure ComTestTX
        Dim CurAreaChangeID As Integer
        Dim CurSourceAreaID As Integer
        Dim CurTargetAreaID As Integer
        Dim BatteryStatus As BatteryStats
        Dim ConnStats_PrimaryConnection As ConnectionStats
        Dim ConnStats_SecondaryConnection As ConnectionStats
    End Structure

    <Serializable()>
    Public Structure ServerInfoTX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure RuleSetDeleteTX
        Dim RuleSetID As Integer
        Dim targetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure RuleSetDeleteRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure RuleSetInsUpdTX
        Dim RuleSetItem As RuleSetItem
    End Structure

    <Serializable()>
    Public Structure RuleSetInsUpdRX
        Dim dummy As Integer 'gibt es danach irgendein TX
    End Structure

    <Serializable()>
    Public Structure RuleSetListTX
        Dim targetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure RuleSetParameterListTX
        Dim ActiveEventsOnly As Boolean
    End Structure

    <Serializable()>
    Public Structure TerminalConfigBarcodeRX
        Dim TerminalNo As Integer
        Dim BarcodeData As String
        Dim BarcodeBitmap As Byte()
    End Structure

    ''' <summary>
    ''' TerminalNo is an Integer array here, so one request can list several terminal numbers.
    ''' TerminalConfigBarcodeRX carries a single TerminalNo and one bitmap.
    ''' </summary>
    <Serializable()>
    Public Structure TerminalConfigBarcodeTX
        Dim TargetDomainID As Integer
        Dim Version As ConfigBarcode.eVersion
        Dim Username As String
        Dim encPW As String
        Dim TerminalNo As Integer()
        Dim URL As String
        Dim Symbology As ConfigBarcode.eSymbology

        Dim BarcodeObject As ConfigBarcode
    End Structure

    <Serializable()>
    Public Structure UserListTX
        Dim targetDomainID As Integer
        Dim SearchTerm As String
        Dim SearchAllDomains As Boolean
    End Structure

    <Serializable()>
    Public Structure DomainListTX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure EventHistoryTX
        Dim eventID As Integer
        Dim targetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure EventRulesetAnalysisTX
        Dim EventIDs As Integer()
        Dim TargetDomainID As Integer
    End Structure

    Public Structure SymbologySettingRX
        Dim Symbology As eSymbology
        Dim minLength As Integer
        Dim maxLength As Integer
    End Structure

    'vb.net can't handle structs with only blobListID and userID set...in c# everything is ok...when copying that struct it's only set with "type TransDef.FileRX"
    Public Structure FileRX
        ''' <summary>
        ''' fileName occupies 102 inline bytes. blobListID and run are Integers placed between the
        ''' byte blocks, so the marshaller aligns each of them to a four-byte boundary, and
        ''' blobListID therefore starts at offset 104, not 102.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=102)>
        Public fileName As Byte()
        Public blobListID As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)>
        Public MD5 As Byte()
        Public run As Integer
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=202)>
        Public relativeFilePath As Byte()
    End Structure

    'vb.net can't handle structs with only blobListID and userID set...in c# everything is ok...when copying that struct it's only set with "type TransDef.FileRX"
    Public Structure FileTX
        ''' <summary>
        ''' FileTX has the same three inline blocks as FileRX but none of its Integers, so its
        ''' marshalled size is 102 + 16 + 202 = 320 bytes with no padding.
        ''' </summary>
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=102)>
        Public fileName As Byte()
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=16)>
        Public MD5 As Byte()
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=202)>
        Public relativeFilePath As Byte()
    End Structure

    <Serializable()>
    Public Structure AreaInsUpdTX
        Dim AreaItem As AreaItem
    End Structure

    <Serializable()>
    Public Structure AreaInsUpdRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure AreaListTX
        Dim targetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure AreaGetByIDTX
        Dim targetDomainID As Integer
        Dim areaID As Integer
    End Structure

    <Serializable()>
    Public Structure AreaDeleteTX
        Dim AreaID As Integer
        Dim targetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure AreaDeleteRX
        Dim dummy As Integer
    End Structure

    ''' <summary>
    ''' The area-change structures follow the same InsUpd/List/Delete pattern as the Area ones, and
    ''' each delete is addressed by an ID plus targetDomainID.
    ''' </summary>
    <Serializable()>
    Public Structure ACInsUpdTX
        Dim AreaChangeItem As AreaChangeItem
    End Structure

    <Serializable()>
    Public Structure ACInsUpdRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure ACListTX
        Dim targetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure ACDeleteTX
        Dim AreaChangeID As Integer
        Dim targetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure ACDeleteRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure MediaInsUpdTX
        Dim MediaItem As MediaItem
    End Structure

    <Serializable()>
    Public Structure MediaInsUpdRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure MediaListTX
        Dim targetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure MediaDeleteTX
        Dim targetDomainID As Integer
        Dim mediaID As Integer
    End Structure

    <Serializable()>
    Public Structure MediaDeleteRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure LocalEventInsUpdRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure LocalEventDeleteTX
        Dim TSEventID As Integer
        Dim TargetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure LocalEventDeleteRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure LocalEventListTX
        Dim TargetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure LocalEventTicketImportRX
        Dim processedRecords As Integer
    End Structure


    <Serializable()>
    Public Structure FeedbackRuleListTX
        Dim TargetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure FeedbackRuleInsUpdRX
        Dim dummy As Integer 'gibt es danach irgendein TX
    End Structure


    <Serializable()>
    Public Structure AutoReportListTX
        Dim TargetDomainID As Integer
    End Structure

    <Serializable()>
    Public Structure AutoReportInsUpdRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure AutoReportDeleteTX
        ''' <summary>
        ''' DeleteHistoryOnly is False unless it is set, so a request built with only the two IDs
        ''' carries False.
        ''' </summary>
        Dim TargetDomainID As Integer
        Dim AutoReportID As Integer
        Dim DeleteHistoryOnly As Boolean
    End Structure

    <Serializable()>
    Public Structure AutoReportDeleteRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure AutoScanScheduleInsUpdRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure AutoScanScheduleDeleteTX
        Dim TargetDomainID As Integer
        Dim AutoScanScheduleID As Integer
    End Structure

    <Serializable()>
    Public Structure AutoScanScheduleDeleteRX
        Dim dummy As Integer
    End Structure


    <Serializable()>
    Public Structure CancellationReasonMappingInsUpdTX
        ''' <summary>
        ''' ApplyInstantly appears in both the insert/update request and the delete request. Both
        ''' matching RX structures return AffectedTickets as a single count.
        ''' </summary>
        Dim CancellationReasonMappingItem As CancellationReasonMappingItem
        Dim ApplyInstantly As Boolean
    End Structure

    <Serializable()>
    Public Structure CancellationReasonMappingInsUpdRX
        Dim AffectedTickets As Integer
    End Structure

    <Serializable()>
    Public Structure CancellationReasonMappingListTX
        Dim DomainID As Integer
    End Structure

    <Serializable()>
    Public Structure CancellationReasonMappingDeleteTX
        Dim DomainID As Integer
        Dim CancellationReasonMappingID As Integer
        Dim ApplyInstantly As Boolean
    End Structure

    <Serializable()>
    Public Structure CancellationReasonMappingDeleteRX
        Dim AffectedTickets As Integer
    End Structure


    ''' <summary>
    ''' MessageType uses AutoReportItem.eMessageType, not the TransDef.eMessageType declared further
    ''' down. The two enums are distinct types despite the shared name, and values don't convert
    ''' between them implicitly.
    ''' </summary>
    <Serializable()>
    Public Structure SendTestMessageTX
        Dim MessageType As AutoReportItem.eMessageType
        Dim MessageServer As String
        Dim Sender As String
        Dim Recipients As String
        Dim Username As String
        Dim Password As String
        Dim From As String
    End Structure

    <Serializable()>
    Public Structure SendTestMailRX
        Dim dummy As Integer
    End Structure

    <Serializable()>
    Public Structure AutoScanScheduleListTX
        Dim TargetDomainID As Integer
        Dim EventID As Integer
    End Structure

    ''' <summary>
    ''' barcode is Nothing and LastKnownScanID is 0 when left unset. searchDeletedEvents is False by
    ''' default.
    ''' </summary>
    <Serializable()>
    Public Structure ScanListTX
        Dim barcode As String
        Dim searchDeletedEvents As Boolean
        Dim ScanlistAction As eScanlistAction

        Dim TargetDomainID As Integer
        Dim LastKnownScanID As Integer
    End Structure

    <Serializable()>
    Public Structure ScanIntervalTX
        Dim EventIDs As Integer()
    End Structure

    ''' <summary>
    ''' Under sequential layout, every field lands on an aligned offset: ffuBarcode 0, sourceAreaID
    ''' 52, targetAreaID 56, ScanAction 60, Barcode_142 64, EventUUID 166, UpgradedBarcode 218 and
    ''' EncNonce 320. Marshal.SizeOf therefore gives 324 bytes with no padding. ScanAction marshals
    ''' as four bytes because eScanAction has the default Integer underlying type.
    ''' </summary>
    Public Structure ScanTX
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=52)>
        Public ffuBarcode As Byte()
        Public sourceAreaID As Integer
        Public targetAreaID As Integer
        Public ScanAction As eScanAction
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=102)>
        Public Barcode_142 As Byte()
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=52)>
        Public EventUUID As Byte()
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=102)>
        Public UpgradedBarcode As Byte()
        Public EncNonce As Integer
    End Structure

    ''' <summary>
    ''' ScanTX is a structure, so assigning one to scanTX copies its Integer fields. Its byte-array
    ''' fields still refer to the same arrays as the source, so a byte changed through either copy
    ''' shows in both.
    ''' </summary>
    Public Structure TicketInfoTX
        Dim scanTX As ScanTX
    End Structure

    Public Structure TicketInfoRX
        Dim ResultCount As Integer
    End Structure

    <Serializable()>
    Public Structure GetServerPublicKeyTX
        Dim dummy As Integer
    End Structure

    Public Structure GetCaptchaKeyTX
        Dim Dummy As Integer
    End Structure

    ''' <summary>
    ''' Marked Obsolete, so any code that uses it gets a compiler warning.
    ''' </summary>
    <Serializable()>
    <Obsolete()>
    Public Structure SignDataTX
        Dim ToSign As Byte()
        Dim AlreadyHashed As Boolean
    End Structure


    ''' <summary>
    ''' Severity uses System.Diagnostics.TraceEventType, and Type uses TransDef.eMessageType,
    ''' declared below.
    ''' </summary>
    <Serializable()>
    Public Structure ServerMessageRX
        Dim Type As eMessageType
        Dim Text As String
        Dim Severity As TraceEventType
    End Structure

    ''' <summary>
    ''' ScanDuration_ms is an Int32, so its largest value is 2,147,483,647, which is about 24.8 days
    ''' in milliseconds.
    ''' </summary>
    Public Structure ScanDurationTX
        Dim TerminalNo As Integer
        Dim ServerScanID As Integer
        Dim ScanDuration_ms As Integer
    End Structure

    ''' <summary>
    ''' Two inline blocks of 22 and 202 bytes give a marshalled size of 224 bytes.
    ''' </summary>
    Public Structure changePasswordTX
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=22)>
        Public FFU As Byte()
        <System.Runtime.InteropServices.MarshalAs(System.Runtime.InteropServices.UnmanagedType.ByValArray, SizeConst:=202)>
        Public newPW_122 As Byte()
    End Structure

    Public Structure changePasswordRX
        Dim dummy As Integer
    End Structure


#End Region

#Region "SharedMediumTX / SharedMediumRX"

    ''' <summary>
    ''' The field has the same name as its type, which VB allows. The structure only wraps one
    ''' SharedMediumElementRX value.
    ''' </summary>
    Public Structure SharedMediumElementTX
        Dim SharedMediumElementRX As SharedMediumElementRX
    End Structure

    ''' <summary>
    ''' Da man auf centralplatformen jeden block einzeln quittieren muss, der auf einem Zielblock landet, braucht man eigene structures...
    ''' </summary>
    ''' <remarks></remarks>
    Public Structure SharedMediumCommitRX
        Public CommitedPersons As Integer
        ''' <summary>
        ''' Holds an eScanFlags combination, for example commitmentNecessary Or sharedMedium.
        ''' </summary>
        Public ScanFlags As eScanFlags
    End Structure


    Friend Structure SharedMediumCommitTX
        Dim dummy As Integer
    End Structure

#End Region

    ''' <summary>
    ''' Each member is a distinct power of two and the Flags attribute is set, so values combine
    ''' with Or and are tested with And. For example, commitmentNecessary Or sharedMedium = 6, (6
    ''' And sharedMedium) &lt;&gt; 0 is True, and ToString of 6 yields "commitmentNecessary,
    ''' sharedMedium".
    ''' </summary>
    <Flags()>
    Public Enum eScanFlags
        none = 0
        playDiscountSound = 1
        commitmentNecessary = 2
        sharedMedium = 4
        byScanException = 8
        ''' <summary>
        ''' This member still holds bit value 16, so giving that value to another member would make
        ''' the two collide.
        ''' </summary>
        demoModeOn_deprecated = 16
        DiscountConfirmationNeeded = 32
        DiscountConfirmationScanPossible = 64
        Reseated = 128
        ContainsAdditionalData = 256
        PersonalizationNeeded = 512
        GreenPassNeeded = 1024
    End Enum

    Public Enum eScanMode
        OnlineWhenPossible = 0
        OnlineWhenNeeded = 1
        LocalDBOnly = 2
    End Enum

    Public Enum eScanEngine
        [Default] = 0
        Scandit = 1
    End Enum

    ''' <summary>
    ''' NotSet = 0 is the value ScanTX.ScanAction holds when nothing assigns it.
    ''' </summary>
    Public Enum eScanAction
        NotSet = 0
        UpgradeScan = 1
        CommitmentNecessary = 2
    End Enum

    Public Enum eCancelScanReason
        None = 0
        Timeout = 1
        Manually = 2
        UpgradeScanNotOK = 3
    End Enum

    Public Enum eInfoModeAllowance
        scanModeOnly = 0
        scanModeAndInfoMode = 1
        infoModeOnly = 2
    End Enum

    Public Enum eRealTimeViewTimeSpan
        Manually = 0
        Automatically = 1
        Today = 2
    End Enum

    Public Enum eScanIntervalUnit
        N = 0 'just the scan count
        s = 1 'Sekunden
        m = 2
        h = 3
        d = 4
    End Enum

    ''' <summary>
    ''' Backed by UInt16 and Private, so only code inside TransDef can use it. Its values occupy
    ''' only the top two bits: 16384 is bit 14, 32768 is bit 15, and 49152 is both. Masking a UInt16
    ''' with &amp;HC000 isolates them; for example, 16484 And &amp;HC000 = 16384 (Ten_Seconds) and
    ''' leaves 100 in the low 14 bits.
    ''' </summary>
    Private Enum eScanDateUnit As UInt16
        One_second = 0 '00 00 (as bitrange)
        Ten_Seconds = 16384 '01 00
        Hundred_Seconds = 32768 '10 00
        Thousand_Seconds = 49152 '1100            
    End Enum

    ''' <summary>
    ''' isForwardedByRelay_163 is &amp;HFFFFFFFF, which as an Integer enum value is -1 with all 32
    ''' bits set. An And-test for any other flag therefore also succeeds on it, so it can only be
    ''' told apart from combinations of the others by comparing the whole value. The remaining
    ''' members are single bits from &amp;H1 to &amp;H20.
    ''' </summary>
    Public Enum eHeaderFlags
        isForwardedByRelay_163 = &HFFFFFFFF
        none = &H0
        isForwardedByRelay_165 = &H1 'now even same byte order are switched...
        isRelayTriggerdedTransaction = &H2 'used for solving crosswise network timeout
        NodeSupportsBinaryTransactions = &H4
        NodeSupportsAdditionalData = &H8
        ClientSupportsAuthToken = &H10
        RXcontainsOriginalTX = &H20
    End Enum

    Public Enum eDirection
        unknown = 0
        TX = 1
        RX = 2
    End Enum

    Public Enum eMessageType
        Other = 0
        TSConnectionNotOK = 1
        DongleWarning = 2
        Relogon = 3
        OutOfSyncWarning = 4
    End Enum

    ''' <summary>
    ''' No values are given, so members are numbered from 0 in declaration order: unknown = 0, admin
    ''' = 2, Win32TestClient = 9 and Access20 = 17. Inserting a member anywhere but at the end
    ''' renumbers every member after it.
    ''' </summary>
    Public Enum eClientKind
        unknown
        mobile
        admin
        web
        column
        turnstile
        thirdPartyMobile
        thirdPartyColumn
        thirdPartyTurnstile
        Win32TestClient   ' for any kind of test/dev tool
        WinCETestClient   ' for any kind of test/dev tool
        MC3090
        lantavelLoadTest
        accessAnalytics
        scanningApp
        T1checkBox
        AccessApp
        Access20
    End Enum

    ''' <summary>
    ''' Values here are explicit, so reordering the members does not change their numbers.
    ''' </summary>
    Public Enum eClientOSType
        unknown = 0
        WindowsMobile = 1
        WindowsX86X64 = 2
        Android = 3
        iOS = 4
        WindowsCE = 5
        Other = 6
    End Enum

    Public Structure UpdateAvailableRX
        Dim Dummy As Integer
    End Structure

    ''' <summary>
    ''' Byte-backed. High, Low, Critical and Charging use bits 0 to 3 and No_Battery uses bit 7,
    ''' while Unknown = 255 sets all eight bits, so an And-test for any flag is also true for
    ''' Unknown.
    ''' </summary>
    Public Enum eBatteryFlags As Byte
        none = 0
        High = 1
        Low = 2
        Critical = 4
        Charging = 8
        No_Battery = 128
        Unknown = 255
    End Enum


    Public Structure CommitScanRX
        Dim dummy As Integer
    End Structure

    Public Structure CancelScanTX
        Dim ScanID As Integer
        Dim CancelScanReason As eCancelScanReason
    End Structure

    Public Structure CancelScanRX
        Dim dummy As Integer
    End Structure


#Region "eReportKind"

    ''' <summary>
    ''' Members are numbered implicitly from test = 0, so scanlist = 23 and FiscalStatusSummary =
    ''' 32. Inserting or removing a member before the end shifts the number of every later one.
    ''' </summary>
    Public Enum eReportKind As Integer

        test
        entryDevelopement
        eventOverview
        eventInformation
        masterStatistics
        TPS
        seasonTickets
        attendanceSectionMap
        attendanceSectionSummary
        deviceEntry
        groupEntry
        graphicGroupEntry
        deviceFailure
        trackingRejects
        trackingExitReentry
        deviceBreakdown
        trackingAudit
        ticketTypePerSection
        reIssues
        barcodeDetails
        ticketTypePerArea
        attendanceAndComps
        trackingEntry
        scanlist
        dailyScans
        absentTickets
        ticketdirectList
        terminalInterval
        ScansPerDomainAndEvent
        EventSummaryByCategory
        FullTicketList
        GreenPassMetrics
        FiscalStatusSummary

    End Enum

#End Region

#Region "Security Stuff"

    ''' <summary>
    ''' Only unSet has an explicit value, and Sound_WAV and Image_JPG follow as 1 and 2.
    ''' </summary>
    Public Enum eMediaType
        unSet = 0
        Sound_WAV
        Image_JPG
    End Enum

    ''' <summary>
    ''' Values are explicit and not contiguous: after iv = 67 the next is nb = 86. An Integer such
    ''' as 70 is therefore not a member; Enum.IsDefined returns False for it, while a cast still
    ''' accepts it.
    ''' </summary>
    Public Enum eLanguage
        unset = 0

        ar = 1
        bg = 2
        ca = 3
        zh = 4
        cs = 5
        da = 6
        de = 7
        el = 8
        en = 9
        es = 10
        fi = 11
        fr = 12
        he = 13
        hu = 14
        ''' <summary>
        ''' Square brackets let the keywords Is, As and Or serve as member names.
        ''' </summary>
        [is] = 15
        it = 16
        ja = 17
        ko = 18
        nl = 19
        no = 20
        pl = 21
        pt = 22
        ro = 23
        ru = 24
        hr = 25
        sk = 26
        sq = 27
        sv = 28
        th = 29
        tr = 30
        ur = 31
        id = 32
        uk = 33
        be = 34
        sl = 35
        et = 36
        lv = 37
        lt = 38
        fa = 39
        vi = 40
        hy = 41
        az = 42
        eu = 43
        mk = 44
        af = 45
        ka = 46
        fo = 47
        hi = 48
        ms = 49
        kk = 50
        ky = 51
        sw = 52
        uz = 53
        tt = 54
        pa = 55
        gu = 56
        ta = 57
        te = 58
        kn = 59
        mr = 60
        sa = 61
        mn = 62
        gl = 63
        kok = 64
        syr = 65
        dv = 66
        iv = 67
        nb = 86
        nn = 141
        sr = 143
        sma = 204
        bn = 205
        bs = 206
        tg = 207
        prs = 211
        wo = 212
        rw = 213
        qut = 214
        sah = 215
        gsw = 216
        co = 217
        rm = 218
        mi = 219
        ug = 220
        br = 221
        moh = 222
        arn = 223
        ga = 224
        ii = 225
        quz = 228
        ig = 229
        kl = 230
        lb = 231
        ba = 232
        nso = 233
        yo = 235
        sms = 236
        ha = 237
        fil = 239
        ps = 240
        fy = 241
        ne = 242
        am = 243
        iu = 244
        si = 246
        smj = 247
        lo = 248
        km = 249
        cy = 250
        bo = 251
        se = 252
        [as] = 254
        ml = 255
        [or] = 257
        dsb = 261
        tk = 262
        smn = 263
        oc = 264
        mt = 267
        zu = 269
        xh = 270
        tn = 271
        tzm = 272
        hsb = 274

    End Enum

#End Region

    Public Enum eOverallTSConnectionState
        Unknown = 0
        NotTriedYet = 1
        All_Online = 2
        Some_Online_Some_NotTriedYet = 3
        Some_Online_Some_Offline_And_Maybe_Some_NotTriedYet = 4
        Some_Offline_Some_NotTriedYet = 5
        All_Offline = 6
        NoConnectionsDefined = 7
    End Enum

    ''' <summary>
    ''' Dies is 1 32-bit-flag welches alle ePersonalizationSettings enthaelt
    ''' Die FlagBits werden nie mehr geaendert, auch nicht umsortiert oder ähnliches worden.
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum ePersonalizationSettings
        ''' <summary>
        ''' No Flags attribute is set, but the values are still single bits that combine with Or.
        ''' ToString of a combination with no member of its own returns the number; for example,
        ''' FirstName_Necessary Or LastName_Necessary gives "12288".
        ''' </summary>
        unset = 0
        ''' <summary>
        ''' Disabled and Enabled are separate bits, so a value can have either one, both or neither.
        ''' unset (0) is not the same as PersonalizationChecksDisabled (1).
        ''' </summary>
        PersonalizationChecksDisabled = 1   '(1 << 0)
        PersonalizationChecksEnabled = 2    '(1 << 1) wird benoetigt, da man beim definieren neuer events Personalization komplett unabhaengig von der Hoehe des themes-limits erlauben moechte
        SecuMayOverrideDataCapture = 4      '(1 << 2)
        SecuMayOverrideIncompleteData = 8   '(1 << 3)

        PushDataToSelnozoCheckin = 16       '(1 << 4)
        ShowPersonalizationData = 32        '(1 << 5)
        Blocklist_NotPrePersonalizedTickets = 64            '(1 << 6)
        OnSitePersonalizationMandatoryWhenPrePersonalized = 128               '(1 << 7)
        OnSitePersonalizationMandatoryWhenAlreadyPersonalized = 256            '(1 << 8)
        NominativeEvent = 512               '(1 << 9)

        ''' <summary>
        ''' Bits 10 and 11 (1024 and 2048) have no member, so the field-requirement bits start at
        ''' bit 12.
        ''' </summary>
        FirstName_Necessary = 4096  '(1 << 12)
        LastName_Necessary = 8192   '(1 << 13)
        Street_Necessary = 16384    '(1 << 14)
        ZIP_Necessary = 32768       '(1 << 15)


        City_Necessary = 65536      '(1 << 16)
        Country_Necessary = 131072  '(1 << 17)
        Phone_Necessary = 262144    '(1 << 18)
        EMail_Necessary = 524288    '(1 << 19)

        SignedPhone_Necessary = 1048576  '(1 << 20)
    End Enum

    ''' <summary>
    ''' Each status is a single bit, so a value can combine them; for example, PrePersonalized Or
    ''' OnSiteDataComplete = 5.
    ''' </summary>
    Public Enum ePersonalizationStatus
        unset = 0
        PrePersonalized = 1
        OnSitePersonalized = 2
        OnSiteDataComplete = 4
        OnSiteDataCaptureOverridden = 8
        OnSiteIncompleteDataOverridden = 16
    End Enum

    Public Enum eEntryStatsVisibility
        None = 0
        PercentageOnly = 1
        Totals = 2
    End Enum

    <Serializable()>
    Public Structure VenueListTX
        Public reLoad As Boolean
        Public TargetDomainID As Integer
    End Structure

    ''' <summary>
    ''' 64-bit-int which has the high 32 bits as left int
    ''' and the low 32bit as right int
    ''' </summary>
    ''' <remarks></remarks>
    <StructLayout(LayoutKind.Explicit)> Friend Structure LongToIntAndBack
        ''' <summary>
        ''' Both Integers overlay the Long in memory, so writing LongValue and reading the Integers
        ''' splits it by byte position: LeftInt is the four bytes at offset 0 and RightInt is the
        ''' four bytes at offset 4. On little-endian hardware, LongValue = &amp;H100000002 reads
        ''' back as LeftInt = 2 and RightInt = 1.
        ''' </summary>
        <FieldOffsetAttribute(0)> Public LongValue As Long
        <FieldOffsetAttribute(0)> Public LeftInt As Integer
        <FieldOffsetAttribute(4)> Public RightInt As Integer
    End Structure

    ''' <summary>
    ''' 32-bit-int which has the high 16 bits as leftshort
    ''' and the low 16bit as rightshort
    ''' </summary>
    ''' <remarks></remarks>
    <StructLayout(LayoutKind.Explicit)> Friend Structure IntToUInt16AndBack
        ''' <summary>
        ''' Same overlay at half the width. On little-endian hardware, IntValue = &amp;H30004 reads
        ''' back as LeftShort = 4 and Rightshort = 3, and writing the two shorts rebuilds the
        ''' Integer.
        ''' </summary>
        <FieldOffsetAttribute(0)> Public IntValue As Integer
        <FieldOffsetAttribute(0)> Public LeftShort As UInt16
        <FieldOffsetAttribute(2)> Public Rightshort As UInt16
    End Structure

    ''' <summary>
    ''' the delegate to call to restart the connection to the central server
    ''' </summary>
    ''' <remarks></remarks>
    Public Delegate Sub ForcedLogoutDelegate(ByVal TrO As Transaction, ByVal err As errorRX)


#Region "OBJECTS"

    ''' <summary>
    ''' The five Integer header fields take 20 bytes, and blob follows as an inline 8192-byte block.
    ''' Marshal.SizeOf therefore gives 8212 bytes whatever partSize holds.
    ''' </summary>
    Public Structure Blob
        Dim blobListID As Integer
        Dim partCount As Integer
        Dim partNumber As Integer
        Dim partSize As Integer
        Dim totalSize As Integer

        <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.ByValArray, sizeconst:=8192)> Public blob As Byte()
    End Structure

#End Region

End Class
