Imports System.Runtime.CompilerServices
Imports System.Data.Common

Imports Microsoft.Data.Sqlite

Imports lantavel.selnozo.access.TransObjects
Imports lantavel.selnozo.access.TransObjects.TransDef

Partial Public Class LocalDB_SQLite
    Inherits LocalDB_Base

    ''' <summary>
    ''' Flags of the dbOptimizationGrade argument; a value of 1024 or more is read as a set of
    ''' these, smaller values as a preset level.
    ''' </summary>
    Public Enum eDbOptimizationGrade
        enableJournalWal = 1024
        enableJournalMemory = 2048
        exclusiveLockingMode = 4096
        enableTempStoreMemory = 8192
        enableSyncExtra = 16384
        enableSyncNormal = 32768
        enableSyncOff = 65536
        enableOptimize = 131072
    End Enum

    ''' <summary>
    ''' Version of the schema written by ExecuteCreateScripts; a file with another version is
    ''' deleted and recreated.
    ''' </summary>
    Private Const _CURDBVERSION As Integer = 194
    Private Const eTransTypeNotSet As TransDef.eTransType = TransDef.eTransType.notset

    ''' <summary>
    ''' Dates at or before this one are stored as NULL and read as not set.
    ''' </summary>
    Private Shared ReadOnly _MINPLAUSIBLEDATE As DateTime = DEFAULTNULLDATE
    ''' <summary>
    ''' An empty blob, stored where a byte array is absent (Nothing cannot be a parameter value).
    ''' </summary>
    Private Shared ReadOnly nullBuffer As Byte() = New Byte() {}

    Private _conn As SqliteConnection
    Private _dbPath As String
    Private _mediaPath As String
    Private _systemGUIDString As String
    Private _logDelegate As ClientSession.LogDelegate
    Private _domainID As Integer
    Private _DBOptimizationGrade As Integer
    Private _MediaHandler As MediaHandler

    Private _ParametercommandsInitialized As Boolean
    Private _CommandsInitialized As Boolean

    Private _CurScanTrans As SqliteTransaction
    Private _CurrentTicketInsertTransaction As SqliteTransaction
    Private _CurScanStatistics As New ScanStatistics
    Private _LastLocalScanUTC As DateTime
    Private _LastDBRefreshUTC As DateTime
    Private _randomBC As String
    Private _randomACID As Integer
    Private _syncRecords As Long
    Private _syncDuration As Long
    Private _ADWorkList As New List(Of AdditionalTicketDataRX)
    Private _curAdditionalDataInsertBatchSize As Integer = 100

    ' parameter commands (InitializeParameterCommands)
    Private _SetIntParam, _GetIntParam, _SetStringParam, _GetStringParam As SqliteCommand

    ' prepared commands (InitializeCommands)
    Private _Deleter_BarcodesCmd, _Deleter_AdvancedRulesCmd, _Deleter_TicketsCmd, _Deleter_AdditionalDataCmd As SqliteCommand
    Private _UpdateTicketWithNOKScanCmd, _UpdateTicketWithOKScanToArea1Cmd, _UpdateTicketWithOKScanToArea2Cmd As SqliteCommand
    Private _UpdateTicketWhenOnSitePersonalizedCmd, _UpdateTicketWhenGreenPassCheckedCmd As SqliteCommand
    Private _AdvRuleSelectCmd, _AdvRuleLookupCmd, _AdvRuleInsertCmd, _AdvRuleUpdateCmd, _DeleteAdvancedRule As SqliteCommand
    Private _IdentityCmd_ScanTrans, _IdentityCmd_TicketInsertTrans, _IdentityCmd_NoTrans As SqliteCommand
    Private _EventInsertCmd, _EventSelectCmd, _EventUpdateCmd, _DistinctLocalEventIDsCmd As SqliteCommand
    Private _emptyDBCMD, _insertScanCmd, _setScanDurationCmd As SqliteCommand
    Private _UpdateAdvancedRuleArea1Cmd, _UpdateAdvancedRuleArea2Cmd As SqliteCommand
    Private _TicketInfoCmdByBarcode, _TicketInfoCmdByAreaChangeID, _TicketInfoCmdByLocalID As SqliteCommand
    Private _GetScanStatistics1, _GetScanStatistics2 As SqliteCommand
    Private _TicketInsertCmd, _TicketUpdateCmd, _BarcodeInsertCmd, _BarcodeDeleteCmd As SqliteCommand
    Private _TicketRowIDByServerTicketID_AreaChangeID, _TicketVolatileDataByServerTicketID_AreaChangeID As SqliteCommand
    Private _AdditionalDataByServerTicketID, _AdditionalDataRowIDAndADLengthByServerTicketID, _AdditionalDataByRowID As SqliteCommand
    Private _AdditionalDataUpdate, _AdditionalDataInsert As SqliteCommand
    Private _ValidTicketCountForAreaChange As SqliteCommand


End Class
