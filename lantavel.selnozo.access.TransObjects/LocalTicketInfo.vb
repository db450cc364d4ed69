''' <summary>
''' One ticket as held locally, with its entry rules per area. Most boolean properties below are
''' single bits of Flags, and any combination can occur.
''' </summary>
Public Class LocalTicketInfo
    Public LocalTicketID As Integer 'Vp-spezifische, interne TicketID
    Public LocalEventID As Integer
    Public ServerEventID As Integer
    Public curAreaID As Integer
    Public scanText As String

    Public EventIsActive As Boolean
    Public ServerTicketID As Integer 'Server-spezifische, originale TicketID
    Public Barcode As String
    Public AreaChangeID As Integer

    'Das Folgende können im Einzelfall auch für einen Bereichswechsel interressant sein.
    Public TSSeatInfo As String
    Public TSEntryText As String 'Nur bei Einlasstickets
    Public TSAreaText As String 'nur bei Areatickets..   'Tickettype = TSAreaText . ScanText "
    Public TSRow As String
    Public TSSeat As String
    Public OKImageMediaID As Integer
    Public OKSoundMediaID As Integer
    Public OKSpecialRGB As Integer
    Public NOKImageMediaID As Integer
    Public NOKSoundMediaID As Integer
    Public NOKSpecialRGB As Integer

    Public UpgradeServerEventID As Integer 'upgradeEventID

    Public PriceLevel As Integer
    Public EventUUID As String 'evuuid
    ''' <summary>
    ''' Bits read below: 1 Cancelled, 2 IsReprint, 4 IsReseat, 8 MultipleEntriesArea2, 16
    ''' SharedMediumFlag, 32 MultiEventFlag, 64 TreatAsDiscounted, 128 DemandConfirmation, 256
    ''' DemandSamePL, 8192 MultipleEntriesArea1, 524288 IsCountingModeTicket.
    ''' </summary>
    Public Flags As Integer 'Decodierung siehe TransDef.ClientSyncDLTicket_164

    '-- nur für ParallelScan-Entriesum-Info
    Public IsUpgradeEvent As Boolean
    Public EntriesInArea1, EntriesInArea2 As Integer

    '-- für SyncCache:
    Public SyncElementID As Integer
    Public ServerTicketUpdateDateUTC As DateTime

    'these values are already in UTC --------
    ' -- Regeln in Area1:
    Public ValidFromArea1UTC, ValidUntilArea1UTC, LastEntryArea1UTC As DateTime 'zeitliche Einschränkungen
    Public MaxTotalScansArea1 As Integer '1->einmal im Leben, 0-> unbeschränkt

    Public ValidInTimeOfDayIntervalArea1 As TransDef.ClientSyncDLTicketRX_164.SmallTimeInterval
    Public FirstEntryArea1UTC As DateTime '-> wird bei erstem Scan gesetzt
    ''' <summary>
    ''' Read through ValidAfterFirstScanArea1_min and _days, which split the sign into two
    ''' non-negative values.
    ''' </summary>
    Public ValidAfterFirstScanArea1_min_asInDB As Integer ' <0 --> Tage; >0 --> Minuten
    Public ScanHistoryArea1 As TransDef.ClientSyncDLTicketRX_164.ScansPerInterval

    '-- Regeln in Area2:  
    Public ValidFromArea2UTC, ValidUntilArea2UTC, LastEntryArea2UTC As DateTime 'zeitliche Einschränkungen
    Public MaxTotalScansArea2 As Integer '1->einmal im Leben, 0-> unbeschränkt

    Public ValidInTimeOfDayIntervalArea2 As TransDef.ClientSyncDLTicketRX_164.SmallTimeInterval
    Public FirstEntryArea2UTC As DateTime '-> wird bei erstem Scan gesetzt
    Public ValidAfterFirstScanArea2_min_asInDB As Integer ' //ValidAfterFirstScanMin<0 --> Tage;  //ValidAfterFirstScanMin>0 --> Minuten
    Public ScanHistoryArea2 As TransDef.ClientSyncDLTicketRX_164.ScansPerInterval
    '-- für SyncCache: --- -  --- End ---
    Public EventActiveFromUTC, EventActiveUntilUTC As DateTime

    'encryption:
    Public OwnerPublicKey() As Byte 'für Adressenseitigen Export
    Public AdditionalData() As Byte

    'letzter Import und letzter Export:
    Public LastScanInfo As TransDef.LastScanInfo

    'Personalisierung:
    Public FirstName_NonceEnc, LastName_NonceEnc As String 'Encrypted Personalization Data, encrypted using NONCE.
    Public CustomerData_2FactorEnc As TransDef.ClientSyncDLTicketRX_164.TwoFactorCustomerData 'encryption with Token-Device
    Public Initials As String 'z.B. fn, Impfpass, ... .Stored in Database.
    ''' <summary>The status of the Scan Object. Has nothing to do with personalization.</summary>
    ''' <remarks>Pre-personalized = customer data downloaded when download web service configured is urldatacare, and no entry exists yet, and barcode & order id is empty.
    ''' on-site personalized = customer data captured via customer data form. Verification using table.</remarks>
    Public PersonalizationStatus As TransDef.ePersonalizationStatus
    Public PersonalizationSettings As TransDef.ePersonalizationSettings

    Public FirstName_DBEnc As String
    Public LastName_DBEnc As String
    Public DBEnc_EncryptionVersion As Integer

    'Impfzertifikate:
    Public GreenPassStatus As lantavel.selnozo.access.TransObjects.HealthCheck.eGreenPassStatus
    Public GreenPassSettings As lantavel.selnozo.access.TransObjects.HealthCheck.eGreenPassSettings
    Public GreenPassDetails As lantavel.selnozo.access.TransObjects.HealthCheck.GreenPassDetails

    ''' <summary>
    ''' Pairs the server ticket ID with a terminal number; the result is a structure, so every
    ''' caller gets its own copy.
    ''' </summary>
    Public Function GetTicketTerminal(ByVal terminalNo As Integer) As TicketTerminal
        Return New TicketTerminal With {.ServerTicketID = ServerTicketID, .TerminalNo = terminalNo}
    End Function

    Public ReadOnly Property IsCountingModeTicket As Boolean
        Get
            ' 524288 is 2^19, a single bit of Flags.
            Return (Flags And TransDef.eTicketFlags.CountingModeTicket) = TransDef.eTicketFlags.CountingModeTicket
        End Get
    End Property

    ''' <summary>
    ''' Minutes part of the signed DB value. 90 gives 90 here and 0 days; -3 gives 0 here and 3
    ''' days; 0 gives 0 for both. The two properties are therefore never both non-zero.
    ''' </summary>
    Public ReadOnly Property ValidAfterFirstScanArea1_min As Integer
        Get
            If ValidAfterFirstScanArea1_min_asInDB > 0 Then
                Return ValidAfterFirstScanArea1_min_asInDB
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property ValidAfterFirstScanArea1_days As Integer
        Get
            If ValidAfterFirstScanArea1_min_asInDB < 0 Then
                Return ValidAfterFirstScanArea1_min_asInDB * -1
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property MultipleEntriesArea1 As Boolean
        Get
            ' 8192 is 2^13. Area2 uses bit 8 instead, so the two area bits are not adjacent.
            Return (Flags And TransDef.eTicketFlags.RuleAllowsMultipleEntriesToArea1) = TransDef.eTicketFlags.RuleAllowsMultipleEntriesToArea1
        End Get
    End Property

    ''' <summary>
    ''' Same split as for Area1: a positive value means minutes, a negative one means days.
    ''' </summary>
    Public ReadOnly Property ValidAfterFirstScanArea2_min As Integer
        Get
            If ValidAfterFirstScanArea2_min_asInDB > 0 Then
                Return ValidAfterFirstScanArea2_min_asInDB
            Else
                Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property ValidAfterFirstScanArea2_days As Integer
        Get
            If ValidAfterFirstScanArea2_min_asInDB < 0 Then
                Return ValidAfterFirstScanArea2_min_asInDB * -1
            Else
                Return 0
            End If
        End Get
    End Property


    Public ReadOnly Property MultipleEntriesArea2 As Boolean
        Get
            Return (Flags And TransDef.eTicketFlags.RuleAllowsMultipleEntriesToArea2) = TransDef.eTicketFlags.RuleAllowsMultipleEntriesToArea2
        End Get
    End Property

    Public ReadOnly Property Cancelled As Boolean
        Get
            Return (Flags And TransDef.eTicketFlags.Cancelled) = TransDef.eTicketFlags.Cancelled
        End Get
    End Property

    Public ReadOnly Property SharedMediumFlag As Boolean
        Get
            Return (Flags And TransDef.eTicketFlags.SharedMediumFlag) = TransDef.eTicketFlags.SharedMediumFlag
        End Get
    End Property

    Public ReadOnly Property MultiEventFlag As Boolean
        Get
            Return (Flags And TransDef.eTicketFlags.MultiEventFlag) = TransDef.eTicketFlags.MultiEventFlag
        End Get
    End Property

    Public ReadOnly Property TreatAsDiscounted As Boolean
        Get
            Return (Flags And TransDef.eTicketFlags.TreatAsDiscounted) = TransDef.eTicketFlags.TreatAsDiscounted
        End Get
    End Property


    Public ReadOnly Property DemandConfirmation As Boolean
        Get
            Return (Flags And TransDef.eTicketFlags.DemandConfirmation) = TransDef.eTicketFlags.DemandConfirmation
        End Get
    End Property


    Public ReadOnly Property DemandSamePL As Boolean
        Get
            Return (Flags And TransDef.eTicketFlags.DemandSamePL) = TransDef.eTicketFlags.DemandSamePL
        End Get
    End Property


    Public ReadOnly Property IsReseat As Boolean
        Get
            Return (Flags And TransDef.eTicketFlags.Reseated) = TransDef.eTicketFlags.Reseated
        End Get
    End Property


    Public ReadOnly Property IsReprint As Boolean
        Get
            Return (Flags And TransDef.eTicketFlags.Reprinted) = TransDef.eTicketFlags.Reprinted
        End Get
    End Property


    Public Structure TicketTerminal
        Public ServerTicketID As Integer
        Public TerminalNo As Integer
    End Structure

End Class
