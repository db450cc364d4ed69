''' <summary>
''' Serializable snapshot of one terminal's current state: its identifiers, its terminal and
''' configuration records, connection and client details, sync progress, area-change IDs, battery
''' and connection statistics, and last known location. Callers fill it through the properties,
''' which set their backing fields without further checks except the Date setters. Each Date setter
''' turns a zero-tick value into a zero-tick value of kind UTC. The read-only LastChangeUTC picks
''' the latest of the last transaction date and the OVUpdateDate of the terminal and configuration
''' records that are present.
''' </summary>
<System.Serializable()>
Public Class TerminalStatistic
	Private _TerminalNo As Integer
	Private _TerminalID As Integer
	Private _DomainID As Integer
	Private _Terminal As TerminalItem
	Private _TerminalConfig As TerminalConfigItem
	''' <summary>
	''' Date fields start as zero ticks of kind Unspecified until their setter runs, so a fresh
	''' instance and one whose date was set to zero differ in Kind but not in ticks.
	''' </summary>
	Private _LastTransactionDate_UTC As Date
	Private _ConnectedOverRelayName As String
	Private _CurIP As String
	Private _CurClientKind As TransDef.eClientKind
	Private _CurUserName As String
	Private _LastActiveTransactionType As TransDef.eTransType
	Private _LastActiveTransactionDate_UTC As Date
	Private _LastSyncDL_UTC As Date
	Private _FillPercentage As Single
	Private _SynchronizedRecords As Integer
	Private _AbsoluteRecords As Integer
	Private _LastFullSyncRefresh_UTC As Date
	Private _LastComTest_UTC As Date
	Private _CurAreaChangeID As Integer
	Private _CurSourceAreaID As Integer
	Private _CurTargetAreaID As Integer
	''' <summary>
	''' This is the only field the constructor fills; the other object-typed fields stay Nothing
	''' until a caller sets them.
	''' </summary>
	Private _BatteryStats As TransDef.BatteryStats
	Private _ConnStats_Primary As TransDef.ConnectionStats
	Private _ConnStats_Secondary As TransDef.ConnectionStats
	Private _LastOfflineScanUpload_UTC As Date
	Private _DBUpdateDate_UTC As Date
	Private _LastKnownGeoLocation As TransDef.GeoLocation

	Public Sub New()
		' This goes through the property setter, so an instance never starts without battery stats
		' unless a caller later assigns Nothing.
		BatteryStats = New TransDef.BatteryStats
	End Sub

	Public Property [TerminalNo] As Integer
		Get
			Return _TerminalNo
		End Get
		Set(ByVal value As Integer)
			_TerminalNo = value
		End Set
	End Property

	Public Property [TerminalID] As Integer
		Get
			Return _TerminalID
		End Get
		Set(ByVal value As Integer)
			_TerminalID = value
		End Set
	End Property

	Public Property [DomainID] As Integer
		Get
			Return _DomainID
		End Get
		Set(ByVal value As Integer)
			_DomainID = value
		End Set
	End Property

	Public Property [Terminal] As TerminalItem
		Get
			Return _Terminal
		End Get
		Set(ByVal value As TerminalItem)
			_Terminal = value
		End Set
	End Property

	Public Property [TerminalConfig] As TerminalConfigItem
		Get
			Return _TerminalConfig
		End Get
		Set(ByVal value As TerminalConfigItem)
			_TerminalConfig = value
		End Set
	End Property

	Public Property [LastTransactionDateUTC] As Date
		Get
			Return _LastTransactionDate_UTC
		End Get
		Set(ByVal value As Date)
			' Only the zero case is rewritten. For example, passing Date.MinValue (kind
			' Unspecified) stores New Date(0, Utc), while 2:00 PM local is stored as given.
			_LastTransactionDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
		End Set
	End Property

	Public Property [ConnectedOverRelayName] As String
		Get
			Return _ConnectedOverRelayName
		End Get
		Set(ByVal value As String)
			_ConnectedOverRelayName = value
		End Set
	End Property

	Public Property [CurIP] As String
		Get
			Return _CurIP
		End Get
		Set(ByVal value As String)
			_CurIP = value
		End Set
	End Property

	Public Property [CurClientKind] As TransDef.eClientKind
		Get
			Return _CurClientKind
		End Get
		Set(ByVal value As TransDef.eClientKind)
			_CurClientKind = value
		End Set
	End Property

	Public Property [CurUserName] As String
		Get
			Return _CurUserName
		End Get
		Set(ByVal value As String)
			_CurUserName = value
		End Set
	End Property

	Public Property [LastActiveTransactionType] As TransDef.eTransType
		Get
			Return _LastActiveTransactionType
		End Get
		Set(ByVal value As TransDef.eTransType)
			_LastActiveTransactionType = value
		End Set
	End Property

	Public Property [LastActiveTransactionDateUTC] As Date
		Get
			Return _LastActiveTransactionDate_UTC
		End Get
		Set(ByVal value As Date)
			' Non-zero values keep the Kind they came with and are not converted to UTC, so a
			' local time stays a local time here.
			_LastActiveTransactionDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
		End Set
	End Property

	Public Property [LastSyncDLUTC] As Date
		Get
			Return _LastSyncDL_UTC
		End Get
		Set(ByVal value As Date)
			_LastSyncDL_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
		End Set
	End Property

	Public Property [FillPercentage] As Single
		Get
			Return _FillPercentage
		End Get
		Set(ByVal value As Single)
			_FillPercentage = value
		End Set
	End Property

	Public Property [SynchronizedRecords] As Integer
		Get
			Return _SynchronizedRecords
		End Get
		Set(ByVal value As Integer)
			_SynchronizedRecords = value
		End Set
	End Property

	Public Property [AbsoluteRecords] As Integer
		Get
			Return _AbsoluteRecords
		End Get
		Set(ByVal value As Integer)
			_AbsoluteRecords = value
		End Set
	End Property

	Public Property [LastFullSyncRefreshUTC] As Date
		Get
			Return _LastFullSyncRefresh_UTC
		End Get
		Set(ByVal value As Date)
			' The same zero-tick rule is applied, so a never-done full refresh reads as ticks 0 of
			' kind UTC.
			_LastFullSyncRefresh_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
		End Set
	End Property

	Public Property [LastComTestUTC] As Date
		Get
			Return _LastComTest_UTC
		End Get
		Set(ByVal value As Date)
			_LastComTest_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
		End Set
	End Property

	Public Property [CurAreaChangeID] As Integer
		Get
			Return _CurAreaChangeID
		End Get
		Set(ByVal value As Integer)
			_CurAreaChangeID = value
		End Set
	End Property

	Public Property [CurSourceAreaID] As Integer
		Get
			Return _CurSourceAreaID
		End Get
		Set(ByVal value As Integer)
			_CurSourceAreaID = value
		End Set
	End Property

	Public Property [CurTargetAreaID] As Integer
		Get
			Return _CurTargetAreaID
		End Get
		Set(ByVal value As Integer)
			_CurTargetAreaID = value
		End Set
	End Property

	Public Property [BatteryStats] As TransDef.BatteryStats
		Get
			Return _BatteryStats
		End Get
		Set(ByVal value As TransDef.BatteryStats)
			_BatteryStats = value
		End Set
	End Property

	Public Property [ConnStats_Primary] As TransDef.ConnectionStats
		Get
			Return _ConnStats_Primary
		End Get
		Set(ByVal value As TransDef.ConnectionStats)
			_ConnStats_Primary = value
		End Set
	End Property

	Public Property [ConnStats_Secondary] As TransDef.ConnectionStats
		Get
			Return _ConnStats_Secondary
		End Get
		Set(ByVal value As TransDef.ConnectionStats)
			_ConnStats_Secondary = value
		End Set
	End Property

	Public Property [LastOfflineScanUploadUTC] As Date
		Get
			Return _LastOfflineScanUpload_UTC
		End Get
		Set(ByVal value As Date)
			_LastOfflineScanUpload_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
		End Set
	End Property

	Public Property [DBUpdateDateUTC] As Date
		Get
			Return _DBUpdateDate_UTC
		End Get
		Set(ByVal value As Date)
			_DBUpdateDate_UTC = If(value.Ticks = 0, New Date(0, DateTimeKind.Utc), value)
		End Set
	End Property

	''' <summary>
	''' No backing field exists, so the value is computed again on every read from the current
	''' fields and is not held in the serialized field state.
	''' </summary>
	Public ReadOnly Property LastChangeUTC As Date
		Get
			' The transaction date is the baseline, so with neither record set the result is just
			' LastTransactionDateUTC.
			Dim retVal As Date = Me.LastTransactionDateUTC
			' Date.Compare looks only at ticks, not Kind, and the strict greater-than keeps the
			' earlier candidate on a tie.
			If Me.Terminal IsNot Nothing AndAlso Date.Compare(Me.Terminal.OVUpdateDate, retVal) > 0 Then
				retVal = Me.Terminal.OVUpdateDate
			End If
			' For example, transaction 10:00, terminal 11:00 and config 10:30 yield 11:00. With
			' config at 12:00 it yields 12:00.
			If Me.TerminalConfig IsNot Nothing AndAlso Date.Compare(Me.TerminalConfig.OVUpdateDate, retVal) > 0 Then
				retVal = Me.TerminalConfig.OVUpdateDate
			End If
			Return retVal
		End Get
	End Property

	''' <summary>
	''' Unlike the Date properties, the location is stored without any normalization, and Nothing is
	''' accepted.
	''' </summary>
	Public Property [LastKnownGeoLocation] As TransDef.GeoLocation
		Get
			Return _LastKnownGeoLocation
		End Get
		Set(ByVal value As TransDef.GeoLocation)
			_LastKnownGeoLocation = value
		End Set
	End Property

End Class
