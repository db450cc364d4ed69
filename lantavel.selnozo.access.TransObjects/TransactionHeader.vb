''' <summary>
''' Holds the fields of a transaction header in one TransDef.HeaderData value and exposes them as
''' properties, several of them single bits of its Flags field. Transaction.serialize writes the
''' header with toByteArray. Transaction's stream readers rebuild it through the byte-array
''' constructor before any payload is read, because its direction and RXcontainsOriginalTX select
''' the payload types. Conversion in both directions goes through unmanaged memory with Marshal, so
''' the byte layout is the marshalled layout of HeaderData. Strings are kept as fixed-length byte
''' fields through SerDes.serStr and deSerStr. ClientIP is left out of every byte image.
''' </summary>
Public Class TransactionHeader
	''' <summary>
	''' Builds the header from a received byte image. fromByteArray accepts buffers shorter or
	''' longer than the structure.
	''' </summary>
	Public Sub New(ByVal buffer As Byte())
		fromByteArray(buffer)
	End Sub

	''' <summary>
	''' Leaves _headerdata at its default value. toByteArray supplies RelayNodeName if it is still
	''' unset.
	''' </summary>
	Public Sub New()

	End Sub

	''' <summary>
	''' Stored as a fixed-length byte field of 30 through serStr. Longer names are handled by
	''' serStr, not here.
	''' </summary>
	Public Property RelayName() As String
		Get
			Return SerDes.deSerStr(Me._headerdata.RelayNodeName)
		End Get
		Set(ByVal value As String)
			Me._headerdata.RelayNodeName = SerDes.serStr(value, 30)
		End Set
	End Property

	Public Property IsRelayTriggeredTransaction As Boolean
		Get
			' A header with the isForwardedByRelay_163 bit never reports itself as
			' relay-triggered, even when the relay-triggered bit is set.
			If (Me._headerdata.Flags And TransDef.eHeaderFlags.isForwardedByRelay_163) = TransDef.eHeaderFlags.isForwardedByRelay_163 Then
				Return False

			End If
			If (Me._headerdata.Flags And TransDef.eHeaderFlags.isRelayTriggerdedTransaction) = TransDef.eHeaderFlags.isRelayTriggerdedTransaction Then
				Return True
			End If
			Return False
		End Get
		Set(ByVal value As Boolean)
			' Or sets only this bit, and And Not clears only this bit, so the other flags keep
			' their values. Every flag setter below follows the same pattern.
			If value Then
				Me._headerdata.Flags = Me._headerdata.Flags Or TransDef.eHeaderFlags.isRelayTriggerdedTransaction
			Else
				Me._headerdata.Flags = Me._headerdata.Flags And (Not TransDef.eHeaderFlags.isRelayTriggerdedTransaction)
			End If
		End Set
	End Property

	Public Property IsForwardedByRelay As Boolean
		Get
			' Either relay bit counts as forwarded. The setter only writes the _165 bit, so
			' clearing it leaves the property True while _163 is set.
			If (Me._headerdata.Flags And TransDef.eHeaderFlags.isForwardedByRelay_165) = TransDef.eHeaderFlags.isForwardedByRelay_165 Then
				Return True
			End If
			If (Me._headerdata.Flags And TransDef.eHeaderFlags.isForwardedByRelay_163) = TransDef.eHeaderFlags.isForwardedByRelay_163 Then
				Return True
			End If
			Return False
		End Get
		Set(ByVal value As Boolean)
			If value Then
				Me._headerdata.Flags = Me._headerdata.Flags Or TransDef.eHeaderFlags.isForwardedByRelay_165
			Else
				Me._headerdata.Flags = Me._headerdata.Flags And (Not TransDef.eHeaderFlags.isForwardedByRelay_165)
			End If

		End Set
	End Property


	''' <summary>
	''' Reads back True only when every bit of the mask is set, because the masked value is compared
	''' with the whole mask.
	''' </summary>
	Public Property ClientSupportsAuthTokens As Boolean
		Get
			If (Me._headerdata.Flags And TransDef.eHeaderFlags.ClientSupportsAuthToken) = TransDef.eHeaderFlags.ClientSupportsAuthToken Then
				Return True
			End If
			Return False
		End Get
		Set(ByVal value As Boolean)
			If value Then
				Me._headerdata.Flags = Me._headerdata.Flags Or TransDef.eHeaderFlags.ClientSupportsAuthToken
			Else
				Me._headerdata.Flags = Me._headerdata.Flags And (Not TransDef.eHeaderFlags.ClientSupportsAuthToken)
			End If
		End Set
	End Property

	Public Property ParentNodeSupportsBinaryTransactions As Boolean
		Get
			If (Me._headerdata.Flags And TransDef.eHeaderFlags.NodeSupportsBinaryTransactions) = TransDef.eHeaderFlags.NodeSupportsBinaryTransactions Then
				Return True
			End If
			Return False
		End Get
		Set(ByVal value As Boolean)
			If value Then
				Me._headerdata.Flags = Me._headerdata.Flags Or TransDef.eHeaderFlags.NodeSupportsBinaryTransactions
			Else
				Me._headerdata.Flags = Me._headerdata.Flags And (Not TransDef.eHeaderFlags.NodeSupportsBinaryTransactions)
			End If
		End Set
	End Property

	Public Property ParentNodeSupportsAdditionalData As Boolean
		Get
			If (Me._headerdata.Flags And TransDef.eHeaderFlags.NodeSupportsAdditionalData) = TransDef.eHeaderFlags.NodeSupportsAdditionalData Then
				Return True
			End If
			Return False
		End Get
		Set(ByVal value As Boolean)
			If value Then
				Me._headerdata.Flags = Me._headerdata.Flags Or TransDef.eHeaderFlags.NodeSupportsAdditionalData
			Else
				Me._headerdata.Flags = Me._headerdata.Flags And (Not TransDef.eHeaderFlags.NodeSupportsAdditionalData)
			End If
		End Set
	End Property

	''' <summary>
	''' Transaction passes this to SerDes.deSerialize and TransDef.getObjectType, together with
	''' direction, to pick the structure for each payload. A wrong value changes how every payload
	''' of the message is read.
	''' </summary>
	Public Property RXcontainsOriginalTX As Boolean
		Get
			Return (Me._headerdata.Flags And TransDef.eHeaderFlags.RXcontainsOriginalTX) = TransDef.eHeaderFlags.RXcontainsOriginalTX
		End Get
		Set(ByVal value As Boolean)
			If value Then
				Me._headerdata.Flags = Me._headerdata.Flags Or TransDef.eHeaderFlags.RXcontainsOriginalTX
			Else
				Me._headerdata.Flags = Me._headerdata.Flags And (Not TransDef.eHeaderFlags.RXcontainsOriginalTX)
			End If
		End Set
	End Property

	Public Property GeoLocation As TransDef.GeoLocation
		Get
			Return Me._headerdata.GeoLocation
		End Get
		Set(ByVal value As TransDef.GeoLocation)
			Me._headerdata.GeoLocation = value
		End Set
	End Property

	''' <summary>
	''' Unlike the other text fields, this one is read and written directly without serStr or
	''' deSerStr.
	''' </summary>
	Public Property ServerNodeName As String
		Get
			Return _headerdata.ServerNodeName
		End Get
		Set(ByVal value As String)
			_headerdata.ServerNodeName = value
		End Set
	End Property


	Public Property ClientKey() As Int64
		Get
			' The 64-bit key is stored as two 32-bit header fields and recombined through
			' LongToIntAndBack.
			Dim lt As New TransDef.LongToIntAndBack
			lt.LeftInt = Me._headerdata.ClientKey1
			lt.RightInt = Me._headerdata.ClientKey2
			Return lt.LongValue
		End Get
		Set(ByVal value As Int64)
			Dim lt As New TransDef.LongToIntAndBack
			lt.LongValue = value
			Me._headerdata.ClientKey1 = lt.LeftInt
			Me._headerdata.ClientKey2 = lt.RightInt
		End Set
	End Property

	Public Property clientKind As TransDef.eClientKind
		Get
			Return Me._headerdata.ClientKind
		End Get
		Set(ByVal value As TransDef.eClientKind)
			Me._headerdata.ClientKind = value
		End Set
	End Property

	Public Property ClientVersion() As Int32
		Get
			Return Me._headerdata.ClientVersion
		End Get
		Set(ByVal value As Int32)
			Me._headerdata.ClientVersion = value
		End Set
	End Property

	Public Property language() As TransDef.eLanguage
		Get
			Return Me._headerdata.Language
		End Get
		Set(ByVal value As TransDef.eLanguage)
			Me._headerdata.Language = value
		End Set
	End Property


	''' <summary>
	''' The user name and the password below are both kept in fixed fields of 200 through serStr.
	''' </summary>
	Public Property userName() As String
		Get
			Return SerDes.deSerStr(Me._headerdata.UserName_122)
		End Get
		Set(ByVal value As String)
			Me._headerdata.UserName_122 = SerDes.serStr(value, 200)
		End Set
	End Property
	Public Property passWord() As String
		Get
			Return SerDes.deSerStr(Me._headerdata.PassWord_122)
		End Get
		Set(ByVal value As String)
			Me._headerdata.PassWord_122 = SerDes.serStr(value, 200)
		End Set
	End Property
	Public Property terminalNr() As Int32
		Get
			Return Me._headerdata.TerminalNr
		End Get
		Set(ByVal value As Int32)
			Me._headerdata.TerminalNr = value
		End Set
	End Property
	''' <summary>
	''' Transaction.IsActiveTransaction decides only from this value. The Transaction constructors
	''' that take a type set it to the type of the main payload.
	''' </summary>
	Public Property transactionType() As TransDef.eTransType
		Get
			Return Me._headerdata.TransType
		End Get
		Set(ByVal value As TransDef.eTransType)
			Me._headerdata.TransType = value
		End Set
	End Property
	Public Property transactionNumber() As Int32
		Get
			Return Me._headerdata.Number
		End Get
		Set(ByVal value As Int32)
			Me._headerdata.Number = value
		End Set
	End Property
	Public Property userID() As Int32
		Get
			Return Me._headerdata.UserID
		End Get
		Set(ByVal value As Int32)
			Me._headerdata.UserID = value
		End Set
	End Property
	Public Property domainID() As Int32
		Get
			Return Me._headerdata.DomainID
		End Get
		Set(ByVal value As Int32)
			Me._headerdata.DomainID = value
		End Set
	End Property
	Public Property TSOverallConnectionstate As TransDef.eOverallTSConnectionState
		Get
			Return Me._headerdata.OverallTSConnectionState
		End Get
		Set(ByVal value As TransDef.eOverallTSConnectionState)
			Me._headerdata.OverallTSConnectionState = value
		End Set
	End Property
	''' <summary>
	''' Read during deserialization, after the header bytes are applied, to choose the payload
	''' structure types.
	''' </summary>
	Public Property direction As TransDef.eDirection
		Get
			Return Me._headerdata.Direction
		End Get
		Set(ByVal value As TransDef.eDirection)
			Me._headerdata.Direction = value
		End Set
	End Property

	''' <summary>
	''' All properties read and write this one value. fromByteArray replaces it as a whole.
	''' </summary>
	Private _headerdata As TransDef.HeaderData

	''' <summary>
	''' The buffer must not be Nothing, since its Length is read first.
	''' </summary>
	Public Sub fromByteArray(ByVal buffer As Byte())
		' The destination is the larger of the structure size and the buffer, so a short buffer
		' can still be marshalled.
		Dim destSize As Int32 = Me.marshalledSize
		If buffer.Length > destSize Then destSize = buffer.Length

		Dim pHeaderdata As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(destSize)
		Dim nullBuf As Byte() = New Byte(0 To destSize - 1) {}
		' Zeroing first means fields missing from a shorter buffer read as zero. For example, a
		' 280-byte buffer for a 300-byte structure leaves the last 20 bytes zero.
		System.Runtime.InteropServices.Marshal.Copy(nullBuf, 0, pHeaderdata, destSize)
		System.Runtime.InteropServices.Marshal.Copy(buffer, 0, pHeaderdata, buffer.Length)
		' PtrToStructure reads only the marshalled size of HeaderData, so bytes beyond it in a
		' longer buffer are ignored.
		Dim headerdataTmp As TransDef.HeaderData = CType(System.Runtime.InteropServices.Marshal.PtrToStructure(pHeaderdata, GetType(TransDef.HeaderData)), TransDef.HeaderData)
		System.Runtime.InteropServices.Marshal.FreeHGlobal(pHeaderdata)
		Me._headerdata = headerdataTmp

	End Sub
	''' <summary>
	''' Used by fromByteArray as the minimum size of its unmanaged buffer.
	''' </summary>
	Public ReadOnly Property marshalledSize() As Int32
		Get
			Return System.Runtime.InteropServices.Marshal.SizeOf(Of TransDef.HeaderData)(Me._headerdata)
		End Get
	End Property
	''' <summary>
	''' The result always has exactly the marshalled size of HeaderData. The RelayNodeName default
	''' stays in this header afterwards, while the ClientIP change is undone before returning. So
	''' the header keeps its IP, but the returned bytes carry whatever serStr makes of an empty
	''' string.
	''' </summary>
	Public Function toByteArray() As Byte()
		' An unset RelayNodeName is replaced by a zeroed 32-byte array so the structure has a
		' value to marshal.
		If Me._headerdata.RelayNodeName Is Nothing Then Me._headerdata.RelayNodeName = New Byte(0 To 31) {}

		' take old value
		Dim tmpIP As String = SerDes.deSerStr(Me._headerdata.ClientIPAddress)
		' set it temporarily to something smaller than it's defined size
		Me._headerdata.ClientIPAddress = SerDes.serStr("", 15)

		' The size is taken after the field replacements above, so it matches the value that is
		' marshalled next.
		Dim res As Byte() = New Byte(0 To System.Runtime.InteropServices.Marshal.SizeOf(Of TransDef.HeaderData)(Me._headerdata) - 1) {}

		Dim pHeaderdata As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(res.Length)
		' fDeleteOld is False because the memory was just allocated and holds no earlier
		' structure.
		System.Runtime.InteropServices.Marshal.StructureToPtr(Of TransDef.HeaderData)(Me._headerdata, pHeaderdata, False)
		' The whole marshalled image is copied out before the unmanaged memory is released.
		System.Runtime.InteropServices.Marshal.Copy(pHeaderdata, res, 0, res.Length)
		System.Runtime.InteropServices.Marshal.FreeHGlobal(pHeaderdata)

		' restore old value
		Me._headerdata.ClientIPAddress = SerDes.serStr(tmpIP, 15)

		Return res
	End Function

	''' <summary>
	''' Because it goes through bytes, the copy shares no arrays with this header. Later changes to
	''' either one do not affect the other.
	''' </summary>
	Public Function DeepCopy() As TransactionHeader
		' The copy goes through toByteArray, so it has an empty ClientIP while all other fields
		' are copied.
		Return New TransactionHeader(Me.toByteArray())
	End Function

	''' <summary>
	''' The getter returns the IP held in memory. A header rebuilt from toByteArray output holds
	''' only the placeholder that toByteArray wrote.
	''' </summary>
	Public Property ClientIP() As String
		Get
			Return SerDes.deSerStr(Me._headerdata.ClientIPAddress)
		End Get
		Set(ByVal value As String)
			' The IP is stored as a fixed field of 15, which fits a dotted IPv4 address.
			Me._headerdata.ClientIPAddress = SerDes.serStr(value, 15)
		End Set
	End Property
End Class
