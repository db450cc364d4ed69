' Holds shared size limits, status codes and static helpers for the transaction objects, plus
' serializable TX and RX containers for event, user, terminal, area, rule set and report data.
' getObjectType maps a direction and a transaction type to the concrete payload class, and throws
' for any type it does not know. The two FindAdditionalData overloads read payloads gathered in a
' Transaction, join the Blob pieces that share a blob list ID, pass the bytes through Util.Dp5 and
' store the result on scan results, ticket data and sync events. The symbology helpers give
' per-symbology length bounds, and the standard terminal configuration stays inside them.
Option Strict On

Partial Public Class TransDef


    ''' <summary>
    ''' Some limits come in two variants, such as SCON_AREA_LENGTH at 10 and SCON_AREA_LENGTH_122 at
    ''' 40, so a caller must pick the constant that matches the variant it handles.
    ''' </summary>
    Public Const SCON_USERNAME_LENGTH_122 As Integer = 200
    Public Const SCON_PASSWORD_LENGTH_122 As Integer = 200
    Public Const SCON_AREA_LENGTH As Integer = 10
    Public Const SCON_AREA_LENGTH_122 As Integer = 40

    Public Const SCON_ERROR_LENGTH As Integer = 1024

    Public Const SCON_BARCODE_LENGTH As Integer = 50

    Public Const SCON_SCANTEXT_LENGTH As Integer = 50

    Public Const SCON_DOMAINNAME_LENGTH As Integer = 100

    Public Const SCON_FILENAME_LENGTH As Integer = 100
    Public Const SCON_RELFILEPATH_LENGTH As Integer = 200

    Public Const SCON_BLOB_LENGTH As Integer = 8192
    Public Const SCON_BARCODE_LENGTH_142 As Integer = 100

    Public Const SCON_DATABASE_PATH As Integer = 256

    Public Const SCON_TSSEATINFO_LENGTH As Integer = 20
    Public Const SCON_TSENTRYTEXT_LENGTH As Integer = 20
    Public Const SCON_TSAREATEXT_LENGTH As Integer = 20
    Public Const SCON_TSROW_LENGTH As Integer = 4
    Public Const SCON_TSSEAT_LENGTH As Integer = 4

    Public Const SCON_EVENTUUID_LENGTH As Integer = 50

    Public Const SCON_URL_LENGTH As Integer = 100

    Public Const SCON_RELAYNAME_LENGTH As Integer = 30

    Public Const SCON_EVENTTITLE_LENGTH As Integer = 202

    Public Const SCON_MD5STRING_LENGTH As Integer = 26
    ''' <summary>
    ''' 16 bytes is the size of an MD5 digest.
    ''' </summary>
    Public Const SCON_MD5BYTE_LENGTH As Integer = 16

    Public Const SCON_SCANINSTANCE_LENGTH As Integer = 50

    Public Const SCON_LOGONMESSAGE_LENGTH As Integer = 20

    Public Const SCON_TERMINALCONFIGNAME_LENGTH As Integer = 100
    Public Const SCON_TURNSTILESSTRING_LENGTH As Integer = 100
    Public Const SCON_CLIENTDETAILS_LENGTH As Integer = 250

    Public Const SCON_FIRSTNAME_LENGTH As Integer = 98
    Public Const SCON_LASTNAME_LENGTH As Integer = 98
    Public Const SCON_INITIALS_LENGTH As Integer = 22
    Public Const BCON_MEDIA_LENGTH As Integer = 65536

    Public Const BCON_PUBKEY_LENGTH As Integer = 512

    Public Const BCON_DUMMY_LENGTH As Integer = 4

    Public Const BCON_AUTHTOKEN_LENGTH As Integer = 1024
    Public Const SCON_PUBKEY2_LENGTH As Integer = 4094
    Public Const BCON_ENCKEY_LENGTH As Integer = 256
    Public Const SCON_CLIENTUPDATEURL_LENGTH As Integer = 510
    Public Const SCON_PERSONALDATA_BC_LENGTH As Integer = 2046
    Public Const SCON_GREENPASSDATA_LENGTH As Integer = 2046

    Public Const SCON_KEYID_LENGTH As Integer = 510
    Public Const SCON_CAPTCHAKEY_LENGTH As Integer = 62
    Public Const BCON_GREENPASSDETAILS_LENGTH As Integer = 64

    ''' <summary>
    ''' "B" is one of three values that TicketStatusIsValid accepts; the cancelled code "S" is not
    ''' tested anywhere in this class.
    ''' </summary>
    Public Const PREFERRED_VALID_STATUS As String = "B"
    Public Const PREFERRED_CANCELLED_STATUS As String = "S"

    ''' <summary>
    ''' These limits are Friend, so they can be used only inside this assembly, unlike the Public
    ''' limits above.
    ''' </summary>
    Friend Const SCON_GREENPASSKEYID_LENGTH As Integer = 254
    Friend Const BCON_GREENPASSSYMKEY_LENGTH As Integer = 64
    Friend Const SCON_GREENPASSRSA_LENGTH As Integer = 4094
    Friend Const BCON_GREENPASSECDSA_XY_LENGTH As Integer = 256
    Friend Const SCON_GREENPASSECCURVE_LENGTH As Integer = 50

    Private Shared ReadOnly _2001 As New DateTime(2001, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    Private Shared ReadOnly _1999 As New DateTime(1999, 1, 1, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' _UTCNULL is one tick later than _NULL, so the two compare unequal even though both fall at
    ''' the very start of year 1.
    ''' </summary>
    Private Shared ReadOnly _UTCNULL As New DateTime(1)
    Private Shared ReadOnly _NULL As New DateTime()
    Private Shared ReadOnly _ScanDateMaxResolution As Long = 16382
    Private Shared ReadOnly _ScanDateOverflow As UInt16 = 16383


    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds a new TerminalConfigItem on each call, so a caller can change the result without
    ''' affecting later calls. Id and TerminalID are 0, only the domain and language come from the
    ''' arguments, and PIN and magic strings are zero or empty. The ten symbology entries keep
    ''' within MinDigits and MaxDigits: code128 is set to 20..24 inside the general 2..50 range, EAN
    ''' to 8..13 which equals its fixed bounds, and QR, datamatrix and PDF417 to 2..2048. Aztec gets
    ''' no MinChars or MaxChars, which matches CanAdjustLength returning False for it.
    ''' </summary>
    Public Shared Function CreateStandardTerminalConfig(ByVal domainID As Integer, ByVal language As eLanguage) As TerminalConfigItem

        Dim tciFollower As New TerminalConfigItem With {.Id = 0, .TerminalID = 0, .DomainID = domainID, .Language = language,
                                                        .SyncMode = ClientSession.eSyncMode.auto,
                                                        .ScanMode = eScanMode.OnlineWhenPossible,
                                                        .EntryStatsVisibility = eEntryStatsVisibility.None,
                                                        .InfoModeAllowance = eInfoModeAllowance.scanModeOnly,
                                                        .SyncInterval_s = SCON_AREA_LENGTH,
                                                        .ConnectionCheckerTimeout_s = SCON_AREA_LENGTH,
                                                        .DoubleScanTrapTime_s = 5,
                                                        .DoubleScanWarningTimeout_s = 5,
                                                        .Turnstile_CommitTimeout_s = 60,
                                                        .ResultFadeout_s = 5, .AcousticResponse = True,
                                                        .AreaSwitchable = True,
                                                        .VisibleFeedbackBoost = True,
                                                        .FlickerDuration_ms = 75, .SettingsPIN = 0,
                                                        .WelcomeMessage = "", .ScanEngine = eScanEngine.Scandit,
                                                        .AutoLogin = False,
                                                        .LockTerminalMagic = "",
                                                        .SwitchAreasMagic = "",
                                                        .SymbologySettings = New List(Of TerminalConfigItem.SymbologySettingItem) _
                                                            From {
                                                                New TerminalConfigItem.SymbologySettingItem With {.Symbology = eSymbology.code128, .MinChars = 20, .MaxChars = 24},
                                                                New TerminalConfigItem.SymbologySettingItem With {.Symbology = eSymbology.datamatrix, .MinChars = 2, .MaxChars = 2048},
                                                                New TerminalConfigItem.SymbologySettingItem With {.Symbology = eSymbology.i2of5, .MinChars = 20, .MaxChars = 24},
                                                                New TerminalConfigItem.SymbologySettingItem With {.Symbology = eSymbology.QR, .MinChars = 2, .MaxChars = 2048},
                                                                New TerminalConfigItem.SymbologySettingItem With {.Symbology = eSymbology.EAN, .MinChars = 8, .MaxChars = 13},
                                                                New TerminalConfigItem.SymbologySettingItem With {.Symbology = eSymbology.Aztec},
                                                                New TerminalConfigItem.SymbologySettingItem With {.Symbology = eSymbology.code39, .MinChars = 20, .MaxChars = 24},
                                                                New TerminalConfigItem.SymbologySettingItem With {.Symbology = eSymbology.Code93, .MinChars = 20, .MaxChars = 24},
                                                                New TerminalConfigItem.SymbologySettingItem With {.Symbology = eSymbology.PDF417, .MinChars = 2, .MaxChars = 2048},
                                                                New TerminalConfigItem.SymbologySettingItem With {.Symbology = eSymbology.s2of5, .MinChars = 20, .MaxChars = 24}}
                                                        }

        Return tciFollower
    End Function

    ''' <summary>
    ''' Returns True for exactly six client kinds: column, mobile, turnstile, MC3090, scanningApp
    ''' and AccessApp. Every other kind falls to Case Else and returns False, including any enum
    ''' value added later.
    ''' </summary>
    Public Shared Function ClientShouldSupportsAutologon(ByVal clientKind As eClientKind) As Boolean


        Select Case clientKind

            Case eClientKind.column,
                 eClientKind.mobile,
                 eClientKind.turnstile,
                 eClientKind.MC3090,
                 eClientKind.scanningApp,
                 eClientKind.AccessApp

                Return True

            Case Else

                Return False

        End Select

    End Function

    ''' <summary>
    ''' Gives the smallest allowed code length. none and Aztec give 0, EAN gives 8, and every other
    ''' symbology gives 2.
    ''' </summary>
    Public Shared ReadOnly Property MinDigits(ByVal sym As eSymbology) As Integer
        Get
            Select Case sym

                Case eSymbology.none, eSymbology.Aztec
                    Return 0

                Case eSymbology.EAN
                    Return 8

                Case Else

                    Return 2

            End Select
        End Get
    End Property

    ''' <summary>
    ''' Gives the largest allowed code length and pairs with MinDigits. none and Aztec give 0/0, EAN
    ''' gives 8..13, QR, datamatrix and PDF417 give 2..2048, and any other symbology gives 2..50.
    ''' </summary>
    Public Shared ReadOnly Property MaxDigits(ByVal sym As eSymbology) As Integer
        Get
            Select Case sym
                Case eSymbology.none, eSymbology.Aztec
                    Return 0
                Case eSymbology.EAN
                    Return 13
                Case eSymbology.datamatrix, eSymbology.PDF417, eSymbology.QR
                    Return 2048
                Case Else
                    Return 50
            End Select
        End Get
    End Property

    ''' <summary>
    ''' Only symbologies with an adjustable range return True. EAN, whose bounds are fixed at 8..13,
    ''' returns False, and so do none and Aztec, whose bounds are both 0.
    ''' </summary>
    Public Shared ReadOnly Property CanAdjustLength(ByVal sym As eSymbology) As Boolean
        Get
            Select Case sym

                Case eSymbology.none, eSymbology.EAN, eSymbology.Aztec
                    'constant length or no Length, resp.
                    Return False

                Case Else

                    Return True

            End Select
        End Get
    End Property

    ''' <summary>
    ''' Tests the numeric value of the transaction type against the half-open range 100000 up to but
    ''' not including 200000. For example, 100000 and 199999 return True, while 99999 and 200000
    ''' return False.
    ''' </summary>
    Friend Shared Function isMobileTransaction(ByVal tType As eTransType) As Boolean
        Dim i As Integer = CType(tType, Integer)
        If i >= 100000 And i < 200000 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Picks the payload class to create for a transaction, based on direction and type.
    ''' </summary>
    Friend Shared Function getObjectType(ByVal dir As eDirection, ByVal tType As eTransType, ByVal rxContainsOriginalTX As Boolean) As Type
        ' An error type maps to errorRX before the direction is looked at, so errors resolve the
        ' same way for TX and RX.
        If tType = eTransType.err Then Return GetType(errorRX)
        Select Case dir
            Case eDirection.TX
                Select Case tType
                    ' Some types exist in only one direction. For example, fileUpdate and
                    ' clientSyncElement_UL resolve only for TX, while file, blob and
                    ' terminalConfig resolve only for RX, so a type that is valid in one direction
                    ' can still throw in the other.
                    Case eTransType.login
                        Return GetType(loginTX)
                    Case eTransType.scan
                        Return GetType(ScanTX)
                    Case eTransType.changePassword
                        Return GetType(changePasswordTX)
                    Case eTransType.clientSync_DL
                        Return GetType(ClientSyncDLTX)
                    Case eTransType.comTest
                        Return GetType(ComTestTX)
                    Case eTransType.clientSync_UL
                        Return GetType(ClientSyncULTX)
                    Case eTransType.clientSyncElement_UL
                        Return GetType(ClientSyncULScanTX)
                    Case eTransType.fileUpdate
                        Return GetType(FileTX)
                    Case eTransType.areaChange
                        Return GetType(TerminalAreachangeListTX)
                    Case eTransType.sharedMediumScan
                        Return GetType(SharedMediumCommitTX)
                    Case eTransType.sharedMediumScanElement
                        Return GetType(SharedMediumElementTX)
                    Case eTransType.commitScan
                        Return GetType(CommitScanTX)
                    Case eTransType.cancelScan
                        Return GetType(CancelScanTX)
                    Case eTransType.scanDuration
                        Return GetType(ScanDurationTX)
                    Case eTransType.ticketInfo
                        Return GetType(TicketInfoTX)
                    Case eTransType.AuthToken
                        Return GetType(AuthTokenTX)
                    Case eTransType.PublicKey
                        Return GetType(PublicKeyTX)
                    Case eTransType.GetCaptchaKey
                        Return GetType(GetCaptchaKeyTX)
                    Case eTransType.CheckCaptchaKey
                        Return GetType(CheckCaptchaKeyTX)
                    Case eTransType.GreenPassPublicKey
                        Return GetType(GreenPassPublicKeyTX)
                    Case Else
                        ' The exception message holds the numeric value of the type, and the inner
                        ' ApplicationException carries the same message.
                        Throw New UnknownTypeException("Could not find the transactiontype " & CStr(CInt(tType)) & ".", New ApplicationException("Could not find the transactiontype " & CStr(CInt(tType)) & "."))
                End Select
            Case eDirection.RX
                Select Case tType
                    Case eTransType.login
                        Return GetType(LoginRX)
                    Case eTransType.scan
                        Return GetType(ScanRX)
                    Case eTransType.changePassword
                        Return GetType(changePasswordRX)
                    Case eTransType.clientSync_DL
                        Return GetType(ClientSyncDLRX)
                    Case eTransType.clientSyncElement_DL
                        Return GetType(ClientSyncDLTicketRX)
                    ' Both clientSyncElement_DL and clientSyncElement_132_DL map to
                    ' ClientSyncDLTicketRX, while the _164 variant maps to its own class.
                    Case eTransType.clientSyncElement_132_DL
                        Return GetType(ClientSyncDLTicketRX)
                    Case eTransType.clientSyncEvent_DL
                        Return GetType(ClientSyncDLEventRX)
                    Case eTransType.comTest
                        Return GetType(ComTestRX)
                    Case eTransType.clientSync_UL
                        Return GetType(ClientSyncULRX)
                    Case eTransType.file
                        Return GetType(FileRX)
                    Case eTransType.blob
                        Return GetType(Blob)
                    Case eTransType.areaChange
                        Return GetType(AreachangeRX)
                    Case eTransType.sharedMediumScan
                        Return GetType(SharedMediumCommitRX)
                    Case eTransType.sharedMediumScanElement
                        Return GetType(SharedMediumElementRX)
                    Case eTransType.terminalConfig
                        Return GetType(TerminalConfigRX)
                    Case eTransType.symbologySetting
                        Return GetType(SymbologySettingRX)
                    Case eTransType.commitScan
                        Return GetType(CommitScanRX)
                    Case eTransType.cancelScan
                        Return GetType(CancelScanRX)
                    Case eTransType.mediaBlob
                        Return GetType(MediaRX)
                    Case eTransType.clientSyncElement_164_DL
                        Return GetType(ClientSyncDLTicketRX_164)
                    Case eTransType.domainAreaListElement
                        Return GetType(DomainAreaRX)
                    Case eTransType.ticketInfo
                        Return GetType(TicketInfoRX)
                    Case eTransType.TicketInfoTicket
                        Return GetType(TicketInfoTicketRX)
                    Case eTransType.AdditionalData
                        Return GetType(AdditionalTicketDataRX)
                    Case eTransType.AuthToken
                        Return GetType(AuthTokenRX)
                    Case eTransType.reLogin
                        Return GetType(ReLoginRX)
                    Case eTransType.GetCaptchaKey
                        Return GetType(GetCaptchaKeyRX)
                    Case eTransType.CheckCaptchaKey
                        Return GetType(CheckCaptchaKeyRX)
                    Case eTransType.GreenPassPublicKey
                        Return GetType(GreenPassPublicKeyRX)
                    Case eTransType.UpdateAvailable
                        Return GetType(UpdateAvailableRX)
                    Case Else
                        Throw New UnknownTypeException("Could not find the transactiontype " & CStr(CInt(tType)) & ".", New ApplicationException("Could not find the transactiontype " & CStr(CInt(tType)) & "."))
                End Select
        End Select
        ' Reached only when dir is neither TX nor RX, and in that case the caller gets Nothing and
        ' no exception.
        Return Nothing


    End Function

    ''' <summary>
    ''' Compares the numeric result code against 999, so codes of 1000 and above count as success.
    ''' For example, 1000 returns True and 999 returns False.
    ''' </summary>
    Public Shared Function scanIsOK(ByVal scanResult As eScanResult) As Boolean
        If scanResult > 999 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Accepts "B", "V" or "1" as a valid status, and any other string returns False. With VB's =
    ''' operator a Nothing argument compares like "", so Nothing also gives False.
    ''' </summary>
    Public Shared Function TicketStatusIsValid(ByVal ticketstatus As String) As Boolean

        If ticketstatus = PREFERRED_VALID_STATUS OrElse
           ticketstatus = "V" OrElse
           ticketstatus = "1" Then

            Return True

        End If

        Return False

    End Function

    ''' <summary>
    ''' Fills the additional data and the owner public key on a single scan result. It uses the
    ''' first AdditionalTicketDataRX payload in the transaction and the Blob payloads that carry its
    ''' blob list ID. The updated scanRX is returned, so callers should use the return value.
    ''' </summary>
    Friend Shared Function FindAdditionalData(ByVal scanRX As ScanRX, ByVal tro As Transaction) As ScanRX

        ' When the ContainsAdditionalData flag is clear, the data is cleared here rather than left
        ' as received. That way, stale or partial data never reaches callers of a flagless result.
        If (scanRX.scanFlags And eScanFlags.ContainsAdditionalData) = 0 _
        Then

            'no additional data present
            scanRX.AdditionalDataLength = 0
            scanRX.AdditionalData = Nothing

            Return scanRX
        End If

        ' With no server ticket the result is returned at once, so any additional data it already
        ' holds is left as it was.
        If scanRX.ServerTicketID = 0 Then Return scanRX

        Dim ticdata As AdditionalTicketDataRX = tro.findFirstPayloadType(Of AdditionalTicketDataRX)()

        ' The key length is copied even when it is 0, so a zero-length key always leaves
        ' OwnerPublicKey untouched.
        scanRX.OwnerPublicKeyLength = ticdata.OwnerPublicKeyLength
        If scanRX.OwnerPublicKeyLength > 0 Then
            ' ReDim takes the upper bound, so for a 65-byte key the array is sized to index 64,
            ' which gives 65 elements before the copy.
            ReDim scanRX.OwnerPublicKey(scanRX.OwnerPublicKeyLength - 1)
            Array.Copy(ticdata.OwnerPublicKey, 0, scanRX.OwnerPublicKey, 0, scanRX.OwnerPublicKeyLength)
        End If

        ' Data is rebuilt only for a positive blob list ID. With 0 or less, AdditionalData keeps
        ' whatever it held on entry.
        If ticdata.BlobListID > 0 Then

            ' The whole Blob collection is passed along with the list ID, so BlobsToArray receives
            ' every blob in the transaction and not just the ones for this list.
            Dim blobCollection As List(Of Blob) = tro.getAll(Of Blob)()
            Dim adata As Byte() = Blobs.BlobsToArray(ticdata.BlobListID, blobCollection)

            ' The length is taken from the bytes that Util.Dp5 returns, not from the raw blob
            ' bytes, so the two fields always agree.
            scanRX.AdditionalData = Util.Dp5(adata)
            scanRX.AdditionalDataLength = scanRX.AdditionalData.Length

        End If

        Return scanRX

    End Function


    ''' <summary>
    ''' Maps a one-letter unit to the enum for "d", "h" and "s". Every other input, including "m",
    ''' an empty string, Nothing or an upper-case letter, falls back to minutes.
    ''' </summary>
    Public Shared Function ScanIntervalUnitStringToUnit(ByVal hms As String) As eScanIntervalUnit
        Select Case hms
            Case "d"
                Return eScanIntervalUnit.d
            Case "h"
                Return eScanIntervalUnit.h
            Case "s"
                Return eScanIntervalUnit.s
            Case Else
                Return eScanIntervalUnit.m
        End Select
    End Function

    ''' <summary>
    ''' Batch form of the lookup above, used during client sync. It returns every
    ''' AdditionalTicketDataRX in the transaction with its data filled in, and it also fills the
    ''' matching events in syncEventList in place, inside the list the caller passed.
    ''' </summary>
    Public Shared Function FindAdditionalData(ByVal syncEventList As List(Of ClientSyncDLEventRX), ByVal tro As Transaction) As List(Of AdditionalTicketDataRX)

        Dim ticdata As List(Of AdditionalTicketDataRX) = tro.getAll(Of AdditionalTicketDataRX)()
        Dim blobCollection As List(Of Blob) = tro.getAll(Of Blob)()

        ' When there is neither ticket data nor any blob, the empty list is returned and the event
        ' list is left untouched.
        If ticdata.Count = 0 AndAlso
           blobCollection.Count = 0 Then Return ticdata

        ' Groups blobs by blobListID once, so each ticket or event joins only its own pieces. For
        ' example, blobs with list IDs 7, 7 and 9 give two keys: 7 with two blobs and 9 with one.
        Dim blobDictionary As New Dictionary(Of Integer, List(Of Blob))
        For Each _entry As Blob In blobCollection

            If Not blobDictionary.ContainsKey(_entry.blobListID) Then blobDictionary.Add(_entry.blobListID, New List(Of Blob))
            blobDictionary(_entry.blobListID).Add(_entry)

        Next

        ' A ticket whose blob list ID has no blobs in the transaction keeps its AdditionalData as
        ' received.
        For i As Integer = 1 To ticdata.Count

            Dim _adt As AdditionalTicketDataRX = ticdata(i - 1)
            If blobDictionary.ContainsKey(_adt.BlobListID) Then
                Dim adata As Byte() = Blobs.BlobsToArray(_adt.BlobListID, blobDictionary(_adt.BlobListID))
                _adt.AdditionalData = Util.Dp5(adata)
                _adt.AdditionalDataLength = _adt.AdditionalData.Length
                ' Writing the element back keeps the update even if the element type is a value
                ' type, because then _adt would only be a copy.
                ticdata(i - 1) = _adt
            End If
        Next

        If syncEventList IsNot Nothing AndAlso syncEventList.Count > 0 Then
            For i As Integer = 1 To syncEventList.Count

                Dim syncDLEvent As ClientSyncDLEventRX = syncEventList(i - 1)
                ' A blob list ID of 0 means the event has no additional data, so the event is
                ' skipped even if some blob happens to use key 0.
                If syncDLEvent.AdditionalDataBlobListID <> 0 AndAlso
                    blobDictionary.ContainsKey(syncDLEvent.AdditionalDataBlobListID) Then
                    Dim adata As Byte() = Blobs.BlobsToArray(syncDLEvent.AdditionalDataBlobListID, blobDictionary(syncDLEvent.AdditionalDataBlobListID))
                    syncDLEvent.AdditionalData = Util.Dp5(adata)
                    syncDLEvent.AdditionalDataLength = syncDLEvent.AdditionalData.Length
                    ' As with the tickets above, the write-back makes sure the change lands in the
                    ' caller's list.
                    syncEventList(i - 1) = syncDLEvent
                End If
            Next

        End If

        Return ticdata

    End Function

    ''' <summary>
    ''' Search filter for events. ToString gives a readable summary of the filled-in criteria.
    ''' </summary>
    <Serializable>
    Public Structure TSEventsearchTX
        'from TSEventsearchTX_122
        Public searchTerm As String
        Public Title As String
        Private _EventDate_UTC As DateTime
        Public Property EventDateUTC() As DateTime
            Get
                Return _EventDate_UTC
            End Get
            Set(ByVal value As DateTime)
                ' Normalizes an unset date (0 ticks) to UTC kind, so all three dates keep a
                ' consistent Kind whether or not they were set.
                _EventDate_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Private _EventDateFrom_UTC As DateTime
        Public Property EventDateFromUTC() As DateTime
            Get
                Return _EventDateFrom_UTC
            End Get
            Set(ByVal value As DateTime)
                _EventDateFrom_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Private _EventDateTo_UTC As DateTime
        Public Property EventDateToUTC() As DateTime
            Get
                Return _EventDateTo_UTC
            End Get
            Set(ByVal value As DateTime)
                _EventDateTo_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Public EventNumber As String
        Public VenueCode As String
        Public TSID As Integer
        'nach Move nach RCD 55
        Public TargetDomainID As Integer

        ''' <summary>
        ''' Builds a summary from the non-empty text fields and non-zero dates, each entry starting
        ''' with a space, and returns "No params" when none is set. DateTime equality compares ticks
        ''' only, so a date normalized to UTC with 0 ticks still counts as unset. TSID and
        ''' TargetDomainID are never included.
        ''' </summary>
        Public Overrides Function ToString() As String

            Dim result As String = ""
            If Not String.IsNullOrEmpty(searchTerm) Then result &= " Searchterm: " & searchTerm
            If Not String.IsNullOrEmpty(Title) Then result &= " Title: " & Title
            If EventDateUTC <> New DateTime() Then result &= " EventDateUTC: " & EventDateUTC
            If EventDateFromUTC <> New DateTime() Then result &= " EventDateFromUTC: " & EventDateFromUTC
            If EventDateToUTC <> New DateTime() Then result &= " EventDateToUTC: " & EventDateToUTC
            If Not String.IsNullOrEmpty(EventNumber) Then result &= " EventNumber: " & EventNumber
            If Not String.IsNullOrEmpty(VenueCode) Then result &= " VenueCode: " & VenueCode
            If result = "" Then Return "No params"
            Return result
        End Function


    End Structure

    <Serializable>
    Public Class TSEventsearchRX
        ''' <summary>
        ''' The result lists in these RX classes start out empty rather than Nothing, so callers can
        ''' add to them or loop over them right after construction.
        ''' </summary>
        Public result As List(Of EventItem) = New List(Of EventItem)
    End Class

    <Serializable>
    Public Class EventListRX
        Public result As List(Of EventItem) = New List(Of EventItem)
    End Class

    <Serializable>
    Public Class EventHistoryRX
        Public result As List(Of EventHistoryItem) = New List(Of EventHistoryItem)
    End Class

    <Serializable>
    Public Class EventRulesetAnalysisRX
        ''' <summary>
        ''' Result starts as a new item, so it is not Nothing unless it is overwritten.
        ''' </summary>
        Public Result As New EventRulesetAnalysisItem
    End Class

    <Serializable>
    Public Class EventGetByIDRX
        Public Result As New EventItem
    End Class

    <Serializable>
    Public Class UserListRX
        Public result As List(Of UserItem) = New List(Of UserItem)
    End Class


    <Serializable>
    Public Class ForgotPasswordTX
        Public UserEmail As String
        Public BasicLink As String
    End Class

    <Serializable>
    Public Class ForgotPasswordRX
        Public Success As Integer
    End Class

    <Serializable>
    Public Class UserGetOwnDataTX
        Private dummy As Integer
    End Class

    <Serializable>
    Public Class UserGetOwnDataRX
        Public OwnUser As UserItem
    End Class


    <Serializable>
    Public Class LocalEventListRX
        Public result As List(Of EventItem) = New List(Of EventItem)
    End Class

    <Serializable>
    Public Class LocalEventInsUpdTX
        Public eventItem As EventItem
    End Class

    <Serializable>
    Public Class LocalEventTicketImportTX
        Public importCollection As List(Of TicketItem) = New List(Of TicketItem)
        Public TSEventID As Integer
        Public TargetDomainID As Integer
    End Class

    <Serializable>
    Public Class DomainListRX
        Public result As List(Of DomainItem) = New List(Of DomainItem)
    End Class

    <Serializable>
    Public Class TSListRX
        Public result As List(Of TSItem) = New List(Of TSItem)
    End Class


    <Serializable>
    Public Class TerminalListRX
        Public result As List(Of TerminalItem) = New List(Of TerminalItem)
    End Class

    <Serializable>
    Public Class TerminalGetOwnDataTX
        Private dummy As Integer
    End Class

    <Serializable>
    Public Class TerminalGetOwnDataRX
        Public OwnTerminal As TerminalItem
    End Class

    <Serializable>
    Public Class ACListRX
        Public result As List(Of AreaChangeItem) = New List(Of AreaChangeItem)
    End Class

    <Serializable>
    Public Class AreaGetByIDRX
        Public result As AreaItem
    End Class

    <Serializable>
    Public Class AreaListRX
        Public result As List(Of AreaItem) = New List(Of AreaItem)
    End Class

    <Serializable>
    Public Class RuleSetListRX
        Public result As List(Of RuleSetItem) = New List(Of RuleSetItem)
    End Class

    <Serializable>
    Public Class RuleSetParameterListRX
        ''' <summary>
        ''' Unlike the list results, this field is not initialized and stays Nothing until it is
        ''' assigned.
        ''' </summary>
        Public result As RuleSetParameters
    End Class

    <Serializable>
    Public Class RuleSetParameters

        ''' <summary>
        ''' Each of these criteria lists starts empty.
        ''' </summary>
        Public SeatInfo As New List(Of String)
        Public AreaText As New List(Of String)
        Public Entry As New List(Of String)
        Public TicketTypeNo As New List(Of Integer)
        Public TicketTypeText As New List(Of String)
        Public PriceLevelNo As New List(Of Integer)
        Public PriceLevelText As New List(Of String)
        Public AreaID As New List(Of Integer)
        Public EventID As New List(Of Integer)

    End Class

    <Serializable>
    Public Class DTSLinkListRX
        Public result As List(Of DomainTSLinkItem) = New List(Of DomainTSLinkItem)
        Public UsedEncryptionVersion As Integer
    End Class


    <Serializable>
    Public Class ReportTX
        Public reportKind As eReportKind
        ''' <summary>
        ''' The array filters here (eventIDs, areachangeID, areaID, barcode, TerminalID) default to
        ''' Nothing, unlike the lists in the RX classes.
        ''' </summary>
        Public eventIDs() As Integer
        Private _DateFrom_UTC As DateTime
        Public Property DateFromUTC() As DateTime
            Get
                Return _DateFrom_UTC
            End Get
            Set(ByVal value As DateTime)
                ' Same normalization as in TSEventsearchTX: a 0-tick value is stored as UTC kind.
                _DateFrom_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Private _DateTo_UTC As DateTime
        Public Property DateToUTC() As DateTime
            Get
                Return _DateTo_UTC
            End Get
            Set(ByVal value As DateTime)
                _DateTo_UTC = If(value.Ticks = 0, New DateTime(0, DateTimeKind.Utc), value)
            End Set
        End Property

        Public areachangeID() As Integer
        Public areaID() As Integer
        Public barcode() As String
        Public IncludeArchivedEvents As Boolean
        Public GroupBy As eGroupBy
        Public TerminalID() As Integer

        ''' <summary>
        ''' Defaults to the local time zone of the process that creates the object, not to UTC.
        ''' </summary>
        Public BaseTimeZone As TimeZoneInfo = TimeZoneInfo.Local

        'new. Structure all +1 to fit V1/V2 callers.
        'incompatibility only iff client scans based on empty barcode and included flags mix
        'bit flags field:
        'Bit 00 = Both
        'Bit 01 = Only
        '0	0	works as before
        '1	0	only good
        '0	1	only bad (into rev file!)
        '1	1	all invalid (losers of distributed valid, too)
        Public IncludeBadScans As Integer
        Public SingleBarcode As String
        Public Seal As String

        Public SmartCardID As String
        Public SmartCardProgressiveNo As String

        ''' <summary>
        ''' The values are bit flags, so they can be combined. For example, TicketType Or
        ''' SalesChannel gives 3, which groups by both.
        ''' </summary>
        <Flags>
        Public Enum eGroupBy As Integer
            None = 0
            TicketType = 1
            SalesChannel = 2
        End Enum

        Public FiscalReport As Boolean

        Public TargetDomainID As Integer
    End Class

End Class
