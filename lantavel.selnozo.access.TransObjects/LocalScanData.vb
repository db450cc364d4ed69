''' <summary>
''' Holds the working state of one barcode scan, from an incoming ScanTX to the ScanRX receipt.
''' Renew fills the fields from the transaction and session values and clears earlier results, so
''' one instance can be reused. Public fields such as ScanResult, TicketData, PermissionList and the
''' validity times are left for callers to set. The direction properties compare the wanted target
''' area with the area change. ToScanRX and ToSharedMediumElementRX translate the outcome into wire
''' structures, adding discount, personalization and green pass flags. CreateSharedMediumCopy and
''' DeepCopy build new instances that share references with this one.
''' </summary>
Public Class LocalScanData
    ''' <summary>
    ''' Stamped when the object is created, stamped again by every Renew and carried over by
    ''' DeepCopy; CreateSharedMediumCopy gets a fresh time.
    ''' </summary>
    Private _CreationDateUTC As DateTime = DateTime.UtcNow

    Public ScanAction As TransDef.eScanAction
    Public Barcode As String
    Public AreaChange As ClientSession.AreaChange
    ''' <summary>
    ''' Stored exactly as passed to Renew and shared, not cloned, with DeepCopy copies.
    ''' </summary>
    Public AllAreaChangeIDs() As Integer
    Public WantedSourceAreaID, WantedTargetAreaID As Integer

    ''' <summary>
    ''' Renew replaces it with an empty list, and IsMultiEvent reads its first entry, so it must be
    ''' filled before that property is used.
    ''' </summary>
    Public PermissionList As New List(Of LocalTicketInfo)
    Public TicketData As New LocalTicketInfo
    Public ValidFromUTC, ValidToUTC As DateTime
    Public UpgradeTicketBarcode As String

    ''' <summary>
    ''' Renew resets ServerScanID to 0 and takes RelayDomainID from its argument.
    ''' CommitmentTimeout_ms is not set in this class and only flows into ToScanRX's
    ''' ServerTimeout_ms.
    ''' </summary>
    Public ServerScanID, RelayDomainID, CommitmentTimeout_ms As Integer

    ''' <summary>
    ''' Neither field is copied by DeepCopy or CreateSharedMediumCopy. Renew sets TerminalNo but
    ''' leaves LocalScanID as it was.
    ''' </summary>
    Public TerminalNo, LocalScanID As Integer

    'Ergebnis (nach Commitments):
    Public ScanResult As TransDef.eScanResult = TransDef.eScanResult.NotSet
    Public InstanceName As String


    'personalization
    Public EncNonce As Integer
    Public PersonalizationBC As String
    Public PersonalizationResult As TransDef.ePersonalizationStatus

    'GreenPass
    Public GreenPassResult As lantavel.selnozo.access.TransObjects.HealthCheck.eGreenPassStatus
    Public GreenPassData As String

    ''' <summary>
    ''' Passes 0 as the relay domain ID; otherwise this is the same as calling Renew on an empty
    ''' instance.
    ''' </summary>
    Public Sub New(ByVal TX As TransDef.ScanTX, ByVal curAreachange As ClientSession.AreaChange,
                   ByVal curAllAreaChangeIDs() As Integer,
                   ByVal curTerminalNo As Integer, ByVal curInstanceName As String,
                   ByVal curPersonalizationBC As String, ByVal curPersonalizationResult As TransDef.ePersonalizationStatus,
                   ByVal curGreenPassResult As HealthCheck.eGreenPassStatus, ByVal curGreenPassData As String)
        Renew(TX, curAreachange, curAllAreaChangeIDs, curTerminalNo, 0, curInstanceName, curPersonalizationBC,
              curPersonalizationResult, curGreenPassResult, curGreenPassData)

    End Sub

    ''' <summary>
    ''' Resets all per-scan state so a reused instance keeps nothing from the previous scan.
    ''' ScanResult goes back to NotSet, ServerScanID to 0, TicketData is replaced and the validity
    ''' times return to their default. PermissionList is replaced by a new empty list, so a copy made
    ''' by DeepCopy keeps the previous one. CommitmentTimeout_ms and LocalScanID keep their earlier
    ''' values.
    ''' </summary>
    Public Sub Renew(ByVal TX As TransDef.ScanTX, ByVal curAreachange As ClientSession.AreaChange,
                     ByVal curAllAreaChangeIDs() As Integer,
                     ByVal curTerminalNo As Integer, ByVal curRelayDomainID As Integer,
                     ByVal curInstanceName As String,
                     ByVal curPersonalizationBC As String, ByVal curPersonalizationResult As TransDef.ePersonalizationStatus,
                     ByVal curGreenPassResult As HealthCheck.eGreenPassStatus, ByVal curGreenPassData As String)
        AllAreaChangeIDs = curAllAreaChangeIDs
        AreaChange = curAreachange
        ' Barcode and UpgradeTicketBarcode arrive in wire form and are decoded with
        ' SerDes.deSerStr.
        Barcode = SerDes.deSerStr(TX.Barcode_142)
        _CreationDateUTC = DateTime.UtcNow
        InstanceName = curInstanceName
        PermissionList = New List(Of LocalTicketInfo)
        RelayDomainID = curRelayDomainID
        ScanAction = TX.ScanAction
        ServerScanID = 0
        ScanResult = TransDef.eScanResult.NotSet
        TerminalNo = curTerminalNo
        TicketData = New LocalTicketInfo
        UpgradeTicketBarcode = SerDes.deSerStr(TX.UpgradedBarcode)
        ' Nothing gives DateTime.MinValue here, and ToScanRX sends these values as they are.
        ValidFromUTC = Nothing
        ValidToUTC = Nothing
        WantedSourceAreaID = TX.sourceAreaID
        WantedTargetAreaID = TX.targetAreaID
        EncNonce = TX.EncNonce

        Me.PersonalizationBC = curPersonalizationBC
        Me.PersonalizationResult = curPersonalizationResult

        GreenPassResult = curGreenPassResult
        GreenPassData = curGreenPassData
    End Sub

    ''' <summary>
    ''' Used by the With initializers in the copy methods; _CreationDateUTC gets the current time,
    ''' and TicketData and PermissionList start as new empty objects.
    ''' </summary>
    Public Sub New()
    End Sub

    Public ReadOnly Property CreationDateUTC As DateTime
        Get
            Return _CreationDateUTC
        End Get
    End Property

    ''' <summary>
    ''' Returns Area2 when there is no area change or when the wanted target equals the area
    ''' change's TargetAreaID; otherwise Area1. Example: TargetAreaID 7 with WantedTargetAreaID 7
    ''' gives Area2, and WantedTargetAreaID 3 gives Area1.
    ''' </summary>
    Public ReadOnly Property ScanDirection As eScanDirection
        Get
            If AreaChange Is Nothing Then
                Return eScanDirection.Area2
            Else
                If WantedTargetAreaID = AreaChange.TargetAreaID Then Return eScanDirection.Area2
                Return eScanDirection.Area1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Same rule as ScanDirection, except that a missing TicketData also gives Area2; TicketData is
    ''' only tested for Nothing, never read.
    ''' </summary>
    Public ReadOnly Property CheckRulesFor As eScanDirection
        Get
            If (AreaChange Is Nothing) OrElse (TicketData Is Nothing) Then
                Return eScanDirection.Area2
            Else
                If WantedTargetAreaID = AreaChange.TargetAreaID Then Return eScanDirection.Area2
                Return eScanDirection.Area1
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reads the first permission. On an empty PermissionList, as left by Renew, list indexing
    ''' throws ArgumentOutOfRangeException.
    ''' </summary>
    Public ReadOnly Property IsMultiEvent As Boolean
        Get
            Return PermissionList(0).MultiEventFlag
        End Get
    End Property

    ''' <summary>
    ''' This property and IsCountingBarcode read TicketData flags, so TicketData must not be
    ''' Nothing.
    ''' </summary>
    Public ReadOnly Property IsSharedMedium As Boolean
        Get
            Return TicketData.SharedMediumFlag
        End Get
    End Property

    Public ReadOnly Property IsCountingBarcode As Boolean
        Get
            Return TicketData.IsCountingModeTicket
        End Get
    End Property

    ''' <summary>
    ''' Turns a missing ticket text into an empty string so that ToScanRX and
    ''' ToSharedMediumElementRX can serialize it.
    ''' </summary>
    Public ReadOnly Property ScanText As String
        Get
            If TicketData.scanText Is Nothing Then
                Return ""
            Else
                Return TicketData.scanText
            End If
        End Get
    End Property

    ''' <summary>
    ''' An OK scan moves the ticket to the wanted target; any other result leaves it in
    ''' TicketData.curAreaID.
    ''' </summary>
    Public ReadOnly Property NewAreaID As Integer
        Get
            If TransDef.scanIsOK(ScanResult) Then
                Return WantedTargetAreaID
            Else
                Return TicketData.curAreaID
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds the terminal receipt from the current result and TicketData; the two arguments
    ''' suppress PersonalizationNeeded and GreenPassNeeded respectively. scanFlags starts at the
    ''' structure's default value and bits are only ever OR-ed in.
    ''' </summary>
    Public Function ToScanRX(ByVal overridePersonalization As Boolean,
                             ByVal overrideGreenPass As Boolean) As TransDef.ScanRX
        Dim receipt As New TransDef.ScanRX
        receipt.result = ScanResult
        ' The second argument of SerDes.serStr is the width of each wire field, e.g. 50 for
        ' scanText and 4 for row and seat.
        receipt.scanText = SerDes.serStr(ScanText, 50)
        receipt.TSAreaText = SerDes.serStr(TicketData.TSAreaText, 20)
        receipt.TSEntryText = SerDes.serStr(TicketData.TSEntryText, 20)
        receipt.TSRow = SerDes.serStr(TicketData.TSRow, 4)
        receipt.TSSeat = SerDes.serStr(TicketData.TSSeat, 4)
        receipt.TSSeatInfo = SerDes.serStr(TicketData.TSSeatInfo, 20)

        receipt.DTFromUTC_OrLocalTimeOfDay = ValidFromUTC
        receipt.DTUntilUTC_OrLocalTime = ValidToUTC

        If TicketData.TreatAsDiscounted Then receipt.scanFlags = receipt.scanFlags Or TransDef.eScanFlags.playDiscountSound
        If TicketData.DemandConfirmation Then receipt.scanFlags = receipt.scanFlags Or TransDef.eScanFlags.DiscountConfirmationNeeded
        If TicketData.UpgradeServerEventID > 0 Then receipt.scanFlags = receipt.scanFlags Or TransDef.eScanFlags.DiscountConfirmationScanPossible
        If TicketData.IsReseat Then receipt.scanFlags = receipt.scanFlags Or TransDef.eScanFlags.Reseated
        receipt.OKImageMediaID = TicketData.OKImageMediaID
        receipt.OKSoundMediaID = TicketData.OKSoundMediaID
        receipt.OKSpecialRGB = TicketData.OKSpecialRGB
        receipt.NOKImageMediaID = TicketData.NOKImageMediaID
        receipt.NOKSoundMediaID = TicketData.NOKSoundMediaID
        receipt.NOKSpecialRGB = TicketData.NOKSpecialRGB

        receipt.ServerTimeout_ms = CommitmentTimeout_ms
        receipt.ServerScanID = ServerScanID

        ' Set to -1 only when the ticket changes area. Example: with curAreaID 2, an OK scan to
        ' WantedTargetAreaID 5 gives NewAreaID 5 and so -1, while a failed scan gives NewAreaID 2
        ' and the field keeps its default.
        If (TicketData.curAreaID <> NewAreaID) Then receipt.NewInTargetArea = -1
        receipt.EventID = TicketData.ServerEventID
        receipt.ServerTicketID = TicketData.ServerTicketID

        ' A key of 4 bytes or fewer is not sent, and the length field is set together with the
        ' bytes.
        If TicketData.OwnerPublicKey IsNot Nothing AndAlso TicketData.OwnerPublicKey.Length > 4 Then
            receipt.OwnerPublicKeyLength = TicketData.OwnerPublicKey.Length
            receipt.OwnerPublicKey = TicketData.OwnerPublicKey
        End If

        ' Same length rule as the key; sending additional data also raises the
        ' ContainsAdditionalData flag.
        If TicketData.AdditionalData IsNot Nothing AndAlso TicketData.AdditionalData.Length > 4 Then
            receipt.AdditionalDataLength = TicketData.AdditionalData.Length
            receipt.AdditionalData = TicketData.AdditionalData
            receipt.scanFlags = receipt.scanFlags Or TransDef.eScanFlags.ContainsAdditionalData
        End If

        ' Initials are always sent, while the name fields follow only when some encrypted form of
        ' them exists.
        receipt.CustomerData = New TransDef.CustomerData With {.Initials = TicketData.Initials}

        ' Nonce-encrypted names take precedence and mark EncryptionVersion 1; otherwise two-factor
        ' data marks version 3. With neither, EncryptionVersion keeps its default and no names are
        ' sent.
        If Not String.IsNullOrEmpty(TicketData.FirstName_NonceEnc) OrElse Not String.IsNullOrEmpty(TicketData.LastName_NonceEnc) Then
            receipt.CustomerData.EncryptionVersion = 1
            receipt.CustomerData.FirstName = TicketData.FirstName_NonceEnc
            receipt.CustomerData.LastName = TicketData.LastName_NonceEnc
        ElseIf TicketData.CustomerData_2FactorEnc.ContainsData Then
            receipt.CustomerData.EncryptionVersion = 3
            receipt.CustomerData.FullName = TicketData.CustomerData_2FactorEnc
        End If

        receipt.PersonalizationSettings = TicketData.PersonalizationSettings
        receipt.GreenPassSettings = TicketData.GreenPassSettings
        receipt.GreenPassDetails = TicketData.GreenPassDetails

        ' PersonalizationNeeded is raised for an OK scan with checks enabled, except when an
        ' on-site or pre-personalized status bit is set without its matching mandatory setting.
        ' Example: status PrePersonalized with settings PersonalizationChecksEnabled only. The
        ' on-site test passes because that bit is clear, but the pre-personalized test fails, so
        ' no flag is set.
        If Not overridePersonalization Then
            If (TransDef.scanIsOK(ScanResult)) Then
                If ((TicketData.PersonalizationSettings And TransDef.ePersonalizationSettings.PersonalizationChecksEnabled) = TransDef.ePersonalizationSettings.PersonalizationChecksEnabled) Then
                    If ((TicketData.PersonalizationStatus And TransDef.ePersonalizationStatus.OnSitePersonalized) = 0) OrElse ((TicketData.PersonalizationSettings And TransDef.ePersonalizationSettings.OnSitePersonalizationMandatoryWhenAlreadyPersonalized) = TransDef.ePersonalizationSettings.OnSitePersonalizationMandatoryWhenAlreadyPersonalized) Then
                        If ((TicketData.PersonalizationStatus And TransDef.ePersonalizationStatus.PrePersonalized) = 0) OrElse ((TicketData.PersonalizationSettings And TransDef.ePersonalizationSettings.OnSitePersonalizationMandatoryWhenPrePersonalized) = TransDef.ePersonalizationSettings.OnSitePersonalizationMandatoryWhenPrePersonalized) Then
                            receipt.scanFlags = receipt.scanFlags Or TransDef.eScanFlags.PersonalizationNeeded
                        End If
                    End If
                End If
            End If
        End If

        ' Same shape for the green pass: needed for OK scans when GreenPass_Required is set and
        ' either OnSiteGreenPassed is clear or ConfirmScan is set.
        If Not overrideGreenPass Then
            If (TransDef.scanIsOK(ScanResult)) Then
                If ((TicketData.GreenPassSettings And HealthCheck.eGreenPassSettings.GreenPass_Required) = HealthCheck.eGreenPassSettings.GreenPass_Required) Then
                    If ((TicketData.GreenPassStatus And HealthCheck.eGreenPassStatus.OnSiteGreenPassed) = 0) OrElse ((TicketData.GreenPassSettings And HealthCheck.eGreenPassSettings.ConfirmScan) = HealthCheck.eGreenPassSettings.ConfirmScan) Then
                        receipt.scanFlags = receipt.scanFlags Or TransDef.eScanFlags.GreenPassNeeded
                    End If
                End If
            End If
        End If

        receipt.PL = TicketData.PriceLevel

        Return receipt
    End Function

    ''' <summary>
    ''' Makes a scan for another ticket on the same medium, copying only the barcode, wanted areas,
    ''' area change and nonce, with ti as TicketData. The result, permissions, times and IDs start
    ''' from the parameterless defaults.
    ''' </summary>
    Public Function CreateSharedMediumCopy(ByVal ti As LocalTicketInfo) As LocalScanData
        Return New LocalScanData With {
                 .Barcode = Barcode,
                 .WantedSourceAreaID = WantedSourceAreaID,
                 .WantedTargetAreaID = WantedTargetAreaID,
                 .AreaChange = AreaChange,
                 .TicketData = ti,
                 .EncNonce = EncNonce}
    End Function

    ''' <summary>
    ''' Copies each listed field by assignment, so TicketData, PermissionList, AllAreaChangeIDs and
    ''' AreaChange are the same objects as in the source. TerminalNo, RelayDomainID and LocalScanID
    ''' are not copied and start at 0.
    ''' </summary>
    Public Function DeepCopy() As LocalScanData
        Return New LocalScanData With {
                 .ScanResult = ScanResult,
                 .ScanAction = ScanAction,
                 .TicketData = TicketData,
                 .ValidFromUTC = ValidFromUTC,
                 .ValidToUTC = ValidToUTC,
                 .Barcode = Barcode,
                 .AreaChange = AreaChange,
                 .AllAreaChangeIDs = AllAreaChangeIDs,
                 .WantedSourceAreaID = WantedSourceAreaID,
                 .WantedTargetAreaID = WantedTargetAreaID,
                 .PermissionList = PermissionList,
                 .UpgradeTicketBarcode = UpgradeTicketBarcode,
                 ._CreationDateUTC = CreationDateUTC,
                 .ServerScanID = ServerScanID,
                 .CommitmentTimeout_ms = CommitmentTimeout_ms,
                 .EncNonce = EncNonce,
                 .PersonalizationBC = PersonalizationBC,
                 .PersonalizationResult = PersonalizationResult,
                 .GreenPassResult = GreenPassResult,
                 .GreenPassData = GreenPassData,
                 .InstanceName = InstanceName}
    End Function

    ''' <summary>
    ''' Packs this scan as one element of a shared medium reply. It sets the areas and the barcode
    ''' (width 100), then merges the full receipt without overrides through TakeValuesFromRX. It
    ''' then adds the server ticket ID and the scan text as Tickettype.
    ''' </summary>
    Public Function ToSharedMediumElementRX() As TransDef.SharedMediumElementRX
        Dim ti As New TransDef.SharedMediumElementRX
        ti.sourceAreaID = WantedSourceAreaID
        ti.targetAreaID = WantedTargetAreaID
        ti.Barcode_142 = SerDes.serStr(Me.Barcode, 100)
        ti.TakeValuesFromRX(ToScanRX(False, False))
        ti.ServerTicketID = TicketData.ServerTicketID
        ti.Tickettype = SerDes.serStr(ScanText, 50)
        Return ti
    End Function


    ''' <summary>
    ''' Area1 means the wanted target differs from the area change's TargetAreaID; Area2 covers a
    ''' matching target or no area change at all.
    ''' </summary>
    Public Enum eScanDirection
        Area1 = 0
        Area2 = 1
    End Enum

End Class
