' Holds a message as a header plus an ordered list of tagged payload objects, and converts it to
' and from a length-prefixed binary layout: header length, header bytes, payload count, then a
' 4-byte type tag before each serialized payload. serialize writes that layout and
' deSerializeFromDecompressedMemStream reads it back, decoding the header first because its
' direction and RXcontainsOriginalTX fields steer how each payload is decoded.
' deSerializeFromRawHTTPStream gets bytes from a response stream, either plain with a leading
' result code or as base64 text. It then either decompresses them through SerDes or, when
' FatSerDes.CanDeserializeFatTransactions is false, feeds them byte by byte into a resumable state
' machine. That machine keeps its progress in the private build fields, so ResetBinaryBuilder runs
' before each such pass.
Option Strict On


Public Class Transaction
	''' <summary>
	''' Number of characters read per base64 block in SearchB64StreamForError; 65536 is a multiple
	''' of 4, so a full block without padding or a carriage return ends on a base64 quantum boundary
	''' and decodes to 49152 bytes.
	''' </summary>
	Private Const _StringBufferSize As Integer = 65536
	''' <summary>
	''' Backing store for PayloadList; ClearPayloadList and the deserializers empty it in place,
	''' while changePayLoad and RemoveFromPayload swap in a new list, so a list reference taken
	''' earlier sees the first kind of change but not the second.
	''' </summary>
	Private _payloadList As New List(Of payLoad)


	<Serializable>
	Public Structure payLoad
		Public tType As TransDef.eTransType
		Public obj As Object
	End Structure

#Region "Overloaded Constructors"
	Public Sub New()
		Me.Header = New TransactionHeader()
	End Sub

	''' <summary>
	''' For relay forwarding use DeepCopy
	''' </summary>
	''' <param name="header"></param>
	Public Sub New(ByVal header As TransactionHeader)
		Me.Header = header
	End Sub

	''' <summary>
	''' The header type and the single payload's tag are both set to tType.
	''' </summary>
	Public Sub New(ByVal tType As TransDef.eTransType, ByVal o As Object)
		Me.Header = New TransactionHeader()
		Me.Header.transactionType = tType
		addPayLoad(tType, o)
	End Sub

	''' <summary>
	''' Adds a second payload after the main one, tagged GenericTypeInfo and carrying typeName, so
	''' the main object sits at index 0 and the type info at index 1.
	''' </summary>
	Public Sub New(ByVal tType As TransDef.eTransType, ByVal o As Object, typeName As String)
		Me.Header = New TransactionHeader()
		Me.Header.transactionType = tType
		addPayLoad(tType, o)
		addPayLoad(TransDef.eTransType.GenericTypeInfo, New TransDef.GenericTypeInfoTX() With {.TypeInfo = typeName})
	End Sub

#End Region

	Public Property Header As TransactionHeader
	Public Property PayloadList As List(Of payLoad)
		Set(ByVal value As List(Of payLoad))
			Me._payloadList = value
		End Set
		Get
			Return Me._payloadList
		End Get
	End Property

	''' <summary>
	''' Returns False for the ten header types listed and True for any other value, including values
	''' not named here.
	''' </summary>
	Public ReadOnly Property IsActiveTransaction As Boolean
		Get
			If Header.transactionType = TransDef.eTransType.comTest OrElse
				Header.transactionType = TransDef.eTransType.clientSync_DL OrElse
				Header.transactionType = TransDef.eTransType.TSConnectionInfo OrElse
				Header.transactionType = TransDef.eTransType.scanInterval OrElse
				Header.transactionType = TransDef.eTransType.scanList OrElse
				Header.transactionType = TransDef.eTransType.eventList OrElse
				Header.transactionType = TransDef.eTransType.realTimeEventBaseData OrElse
				Header.transactionType = TransDef.eTransType.terminalGetStatistics OrElse
				Header.transactionType = TransDef.eTransType.terminalSetStatistics OrElse
				Header.transactionType = TransDef.eTransType.realTimeMultiAreaED Then
				Return False
			Else
				Return True
			End If
		End Get
	End Property

	''' <summary>
	''' Linear scan by tag only; the payload object's runtime type is not checked.
	''' </summary>
	Public Function containsPayloadType(ByVal tType As TransDef.eTransType) As Boolean
		For Each p In Me.PayloadList
			If p.tType = tType Then
				Return True
			End If
		Next
		Return False
	End Function


	''' <summary>
	''' Matches by runtime type through TypeOf, so a subclass or implementer of T qualifies and a
	''' Nothing object never does; the tag is ignored, and with no match it throws ArgumentException
	''' instead of returning a default.
	''' </summary>
	Public Function findFirstPayloadType(Of T)() As T
		For Each item In Me.PayloadList
			If TypeOf (item.obj) Is T Then
				Return CType(item.obj, T)
			End If
		Next
		Throw New ArgumentException("No " & GetType(T).Name & " found in payloadlist.")
	End Function

	''' <summary>
	''' Returns a list of all payloads if the payload object is equal to T or a subclass of T
	''' </summary>
	''' <typeparam name="T"></typeparam>
	''' <returns></returns>
	Public Function getAll(Of T)() As List(Of T)
		' Returns an empty list, not Nothing, when nothing matches; the order follows the payload
		' list.
		Dim lst As New List(Of T)
		For Each item In Me.PayloadList
			If TypeOf (item.obj) Is T Then
				lst.Add(CType(item.obj, T))
			End If
		Next
		Return lst
	End Function

	''' <summary>
	''' Every element gets the same tag tType; a Nothing or empty list adds nothing.
	''' </summary>
	Public Sub AddPayloads(Of T)(tType As TransDef.eTransType, objList As List(Of T))
		If objList Is Nothing OrElse objList.Count = 0 Then
			Exit Sub
		End If
		For Each obj In objList
			Me.addPayLoad(tType, obj)
		Next
	End Sub

	''' <summary>
	''' Appends without looking for an existing entry of the same tag, so duplicates are kept in
	''' insertion order.
	''' </summary>
	Public Sub addPayLoad(ByVal tType As TransDef.eTransType, ByVal obj As Object)
		Dim newLoad As payLoad
		newLoad.tType = tType
		newLoad.obj = obj
		Me._payloadList.Add(newLoad)
	End Sub

	''' <summary>
	''' Changes the current payload to another one
	''' </summary>
	''' <param name="tType"></param>
	''' <param name="obj"></param>
	Public Sub changePayLoad(ByVal tType As TransDef.eTransType, ByVal obj As Object)
		Dim newLoad As payLoad
		newLoad.tType = tType
		newLoad.obj = obj
		' A fresh list is assigned instead of clearing, so a list obtained earlier through
		' PayloadList keeps its old entries.
		Me._payloadList = New List(Of payLoad)
		Me._payloadList.Add(newLoad)
	End Sub

	Public Sub RemoveFromPayload(tType As TransDef.eTransType)
		' The list is rebuilt only when at least one entry carries tType; every entry with that
		' tag is dropped and the rest keep their order.
		If containsPayloadType(tType) Then
			Dim lst As New List(Of payLoad)
			For Each p In Me.PayloadList
				If p.tType <> tType Then
					lst.Add(p)
				End If
			Next
			Me._payloadList = lst
		End If
	End Sub

#Region "serialize_deserialize, serializeAndCompress and build byte wise methods"
	''' <summary>
	''' serializes the object into a byte stream
	''' </summary>
	''' <returns>byte array of variable length holding the object</returns>
	''' <remarks></remarks>
	Public Function serialize() As Byte()
		' Integers go out through BitConverter in the machine's byte order, matching
		' BitConverter.ToInt32 in the readers. With a 20-byte header and one payload the output is
		' 4 length bytes, 20 header bytes, 4 count bytes, 4 tag bytes, then whatever
		' SerDes.serialize writes; 64 is only the starting capacity.
		Using oms As New IO.MemoryStream(64)
			Dim headerBuffer As Byte() = Me.Header.toByteArray()
			' write the length of the header-buffer
			oms.Write(BitConverter.GetBytes(headerBuffer.Length), 0, 4)
			' write the header-buffer
			oms.Write(headerBuffer, 0, headerBuffer.Length)
			' write the number of payload objects
			oms.Write(BitConverter.GetBytes(Me.PayloadList.Count), 0, 4)
			' write the payload objects
			For Each item In Me._payloadList
				' write the payload type
				oms.Write(BitConverter.GetBytes(CType(item.tType, Int32)), 0, 4)
				' write the payload object itself
				SerDes.serialize(item, oms)
			Next
			Return oms.ToArray
		End Using
	End Function
	''' <summary>
	''' serializes the object into a byte stream and compresses it
	''' </summary>
	''' <returns>byte array of variable length holding the object</returns>
	''' <remarks></remarks>
	Public Function serializeAndCompress() As Byte()
		' Compression is applied to the whole serialized layout, header included.
		Return SerDes.Compressbuffer(Me.serialize())
	End Function

	''' <summary>
	''' Deserializes a byte[] into a Transaction
	''' </summary>
	''' <param name="deserBuffer"></param>
	Public Sub deSerializeFromDecompressedBuffer(ByVal deserBuffer As Byte())
		Using meMs As New IO.MemoryStream(deserBuffer)
			deSerializeFromDecompressedMemStream(meMs)
		End Using
	End Sub

	Public Sub deSerializeFromDecompressedMemStream(ByVal deserStream As IO.MemoryStream)
		' Reading starts at position 0 wherever the caller left the stream, and the existing
		' payload list is cleared in place before refilling.
		deserStream.Position = 0
		Me._payloadList.Clear()
		' deserialize the header
		Dim headerbufLenBuffer As Byte() = New Byte(0 To 3) {}
		deserStream.Read(headerbufLenBuffer, 0, 4)
		Dim headerbufLen As Int32 = BitConverter.ToInt32(headerbufLenBuffer, 0)
		' The header must fit in the bytes left: with 8 bytes remaining after the length field, a
		' header length of 10 throws before any allocation.
		If headerbufLen < 0 OrElse headerbufLen > deserStream.Length - deserStream.Position Then
			Throw New IO.InvalidDataException("Invalid header length " & headerbufLen.ToString())
		End If

		Dim headerBuffer As Byte() = New Byte(0 To headerbufLen - 1) {}
		deserStream.Read(headerBuffer, 0, headerBuffer.Length)
		' The header is built before the payloads because its direction and RXcontainsOriginalTX
		' decide how SerDes.deSerialize reads each payload.
		Me.Header = New TransactionHeader(headerBuffer)

		' read the number of payload objects
		Dim numPLoadBuffer As Byte() = New Byte(0 To 3) {}
		deserStream.Read(numPLoadBuffer, 0, 4)
		Dim numPLoad As Int32 = BitConverter.ToInt32(numPLoadBuffer, 0)
		' Each payload needs at least its 4-byte tag, so the count is capped at the remaining
		' bytes divided by 4; 40 bytes left allow at most 10.
		If numPLoad < 0 OrElse numPLoad > (deserStream.Length - deserStream.Position) \ 4 Then
			Throw New IO.InvalidDataException("Invalid payload count " & numPLoad.ToString())
		End If

		Dim unknownTypeExceptionList As New List(Of UnknownTypeException)
		For i As Int32 = 0 To numPLoad - 1
			Dim typBuffer As Byte() = New Byte(0 To 3) {}
			deserStream.Read(typBuffer, 0, 4)
			Dim tType As TransDef.eTransType = CType(BitConverter.ToInt32(typBuffer, 0), TransDef.eTransType)
			' Payloads are read back to back from one stream, so each deSerialize call must
			' consume exactly its own bytes for the next tag to line up; an UnknownTypeException
			' leaves that entry out and the loop goes on with the next tag.
			Try
				Me._payloadList.Add(SerDes.deSerialize(tType, Me.Header.direction, deserStream, Me.Header.RXcontainsOriginalTX))

			Catch ex As UnknownTypeException
				' well here we MUST ignore the error
			End Try
		Next

		If unknownTypeExceptionList.Count > 0 Then
			Dim sMsg As String = ""
			For Each uex In unknownTypeExceptionList
				sMsg &= uex.Message & vbCrLf
				If uex.InnerException IsNot Nothing Then
					sMsg &= "Inner exception: " & vbCrLf & uex.InnerException.Message & vbCrLf & uex.InnerException.StackTrace & vbCrLf
				End If
			Next
			Throw New UnknownTypeException(sMsg)
		End If

	End Sub

	Public Sub deSerializeFromRawHTTPStream(ByVal httpStream As IO.Stream, ByVal length As Int32, ByVal plainBinaryStream As Boolean)
		Dim deserBuffer As Byte()

		' The flag picks the reader, and length is used only by the plain path; either way the
		' stream is closed afterwards and the bytes go to the decompressor or to the byte builder.
		If plainBinaryStream Then
			' till 13,019 the underlying up/download mechanism made sure that long data streams come back as a base64 encoded string
			' but the application was reponsible for the conversion to base64
			' since us unfortunately had the underlying protcol still using the string transfer mechanism we were forced to convert binary-transfers into string transfers as well
			deserBuffer = GetBinaryData(httpStream, length)
		Else
			' therefore we return here the base64 convertion after 13,019
			' this causes problems for explorer and other browser-users that request a .selnozo -resource so we must procract against it
			deserBuffer = SearchB64StreamForError(httpStream)
		End If
		httpStream.Close()

		' In this branch SerDes decompresses the buffer into a stream that the length-prefixed
		' reader above decodes; otherwise the zero-run state machine below decodes it.
		If FatSerDes.CanDeserializeFatTransactions Then
			Using meMs As IO.MemoryStream = SerDes.DeCompressLargeBufferIntoStream(deserBuffer)
				Me.deSerializeFromDecompressedMemStream(meMs)
			End Using
		Else
			' Puts the state machine back to Fresh and empties the payload list before any byte is
			' pushed.
			ResetBinaryBuilder()
			' each pair of compressed bytes expands to at most 255 bytes
			Me._maxBuildSize = CLng(deserBuffer.Length) * 128
			' The cap just set bounds the header and payload lengths, so a 1000-byte buffer allows
			' up to 128000; bytes are pushed one at a time and the builder keeps its place between
			' calls.
			For i As Int32 = 0 To deserBuffer.Length - 1
				BuildFromByte(deserBuffer(i))
			Next
		End If
	End Sub
	''' <summary>
	''' Reads the expected stream and returns it if the servers responds OK
	''' </summary>
	''' <param name="httpStream"></param>
	''' <param name="length">Length of the response stream plus sizeof(long) 4 bytes</param>
	''' <returns></returns>
	Private Function GetBinaryData(ByVal httpStream As IO.Stream, ByVal length As Int32) As Byte()
		' The first 4 bytes carry a result code where 0 means success; any other value turns the
		' rest of the body into a UTF-8 message thrown as ApplicationException. A length of 104
		' yields the code plus 100 body bytes.
		Dim responseCode As Int32 = BitConverter.ToInt32(ReadFromStream(httpStream, 4), 0)
		Dim responseStream As Byte() = ReadFromStream(httpStream, length - 4)
		If responseCode <> 0 Then
			Throw New ApplicationException(System.Text.Encoding.UTF8.GetString(responseStream, 0, responseStream.Length))
		End If
		Return responseStream
	End Function

	Private Function ReadFromStream(ByVal httpStream As IO.Stream, ByVal length As Int32) As Byte()
		' Stream.Read may return fewer bytes than asked, so the loop keeps filling from the next
		' free offset until length bytes have arrived or Read returns 0; on an early end the
		' buffer's tail stays zero.
		Dim buffer As Byte() = New Byte(0 To length - 1) {}
		Dim offset As Int32 = 0
		Dim nextBatchSize As Int32 = length
		While nextBatchSize > 0 AndAlso offset > -1
			Dim bytesRead As Int32 = httpStream.Read(buffer, length - nextBatchSize, nextBatchSize)
			If bytesRead = 0 Then Exit While
			offset += bytesRead
			nextBatchSize = length - offset
		End While
		Return buffer
	End Function

	Private Function SearchB64StreamForError(ByVal httpStream As IO.Stream) As Byte()

		' The first line is discarded and the second is checked for the error marker, bare or
		' wrapped in the string element; without it, reading continues after the second line, so
		' the base64 content has to start on the third line.
		Dim SingleByteList As New List(Of Byte())
		Using s As IO.StreamReader = New IO.StreamReader(httpStream)
			s.ReadLine()
			Dim secondLine As String = s.ReadLine()

			If (secondLine.StartsWith("[FATAL_ERROR]") OrElse secondLine.StartsWith("<string xmlns=""http://service.example/"">[FATAL_ERROR]")) Then
				Dim remainingText As String = secondLine + s.ReadToEnd()
				' The message starts after whichever marker lies later; IndexOf gives -1 for a
				' missing one, so without "Message:" that term is -1+8=7 and the [FATAL_ERROR]
				' position normally wins.
				Dim messageStart As Int32 = Math.Max(remainingText.IndexOf("[FATAL_ERROR]") + "[FATAL_ERROR]".Length, remainingText.IndexOf("Message:") + "Message:".Length)

				' The message ends at the closing string tag, or earlier at "LineNumber" when that
				' text is found after position 0.
				Dim messageEnd As Int32 = remainingText.IndexOf("</string>")
				Dim locationOfLineNumber As Int32 = remainingText.IndexOf("LineNumber")
				If locationOfLineNumber > 0 Then
					messageEnd = Math.Min(messageEnd, locationOfLineNumber)
				End If

				Dim message As String = remainingText
				' When the indices give an invalid range, for example a missing closing tag,
				' Substring throws and the whole remaining text becomes the message.
				Try
					message = remainingText.Substring(messageStart, messageEnd - messageStart)
				Catch ex As Exception
				End Try
				Throw New ApplicationException("Fatal server exception: " & message)
			End If

			Dim stringBuffer As Char() = New Char(_StringBufferSize - 1) {}
			Dim charsRead As Int32 = s.ReadBlock(stringBuffer, 0, _StringBufferSize)
			' A first read shorter than the buffer means the rest of the stream fit into one
			' block, so it is decoded and returned directly without joining.
			If charsRead < _StringBufferSize Then
				Return CutAndConvert(stringBuffer)
			Else
				SingleByteList.Add(CutAndConvert(stringBuffer))
			End If
			While charsRead = _StringBufferSize
				' The loop runs while reads fill the whole buffer, and clearing keeps a final
				' short read from mixing with characters left from the previous block.
				Array.Clear(stringBuffer, 0, stringBuffer.Length)
				charsRead = s.ReadBlock(stringBuffer, 0, _StringBufferSize)
				Dim b64Bytes() As Byte = CutAndConvert(stringBuffer)
				' CutAndConvert gives Nothing when the text before the block's first carriage
				' return is empty, and such blocks are skipped.
				If b64Bytes IsNot Nothing Then
					SingleByteList.Add(b64Bytes)
				End If
			End While
		End Using
		' Blocks are joined in read order into one array whose length is the sum of their decoded
		' sizes.
		Dim totalLength As Int32 = 0
		For Each blockArr In SingleByteList
			totalLength += blockArr.Length
		Next
		Dim strBigArr As Byte() = New Byte(0 To totalLength - 1) {}

		Dim offset As Int32 = 0
		For Each tmpArr In SingleByteList
			Array.Copy(tmpArr, 0, strBigArr, offset, tmpArr.Length)
			offset += tmpArr.Length
		Next
		Return strBigArr
	End Function

	Private Function CutAndConvert(inp As Char()) As Byte()
		' The block is cut at its first carriage return and the rest decoded as base64;
		' Convert.FromBase64String throws FormatException for text that is not valid base64.
		Dim stringTocConvert As String = CutUntilCRLF(inp)
		If Not String.IsNullOrEmpty(stringTocConvert) Then
			Return Convert.FromBase64String(stringTocConvert)
		Else
			Return Nothing
		End If
	End Function


	''' <summary>
	''' Converts all chars :Char() to a string up to the first CR occurence, replacing each '-' with '+'
	''' </summary>
	''' <param name="inp"></param>
	''' <returns></returns>
	''' <remarks></remarks>
	Private Function CutUntilCRLF(inp As Char()) As String
		' ASCII byte 13 is the carriage return; stopping there also drops the line feed and
		' anything after it in the block.
		Dim crlf As Char = Text.Encoding.ASCII.GetChars(New Byte() {13})(0)

		Dim stringBuilder As New System.Text.StringBuilder()
		For Each c As Char In inp
			If c = "-"c Then
				stringBuilder.Append("+"c, 1)
			ElseIf Char.Equals(c, crlf) Then
				Exit For
			Else
				stringBuilder.Append(c, 1)
			End If
		Next
		Return stringBuilder.ToString()
	End Function

	Private Sub ResetBinaryBuilder()
		' The payload list is emptied in place, and every build field goes back to its starting
		' value so the next byte begins a new transaction length.
		Me._payloadList.Clear()
		Me._BuildStatus = eBuildStatus.Fresh
		Me._TransactionLength = 0
		Me._HeaderLength = 0
		Me._curBuffer = Nothing
		Me._curBufferCounter = 0
		Me._PayloadObjectsLeft = 0
		Me._curPayloadType = TransDef.eTransType.notset
		Me._curPayloadSize = 0
		Me._maxPayloadSize = 0
	End Sub


	Private Sub BuildFromByte(ByVal b As Byte)
		' The first 4 input bytes are taken uncompressed as the transaction length; every later
		' byte goes through zero-run decoding.
		If Me._BuildStatus = eBuildStatus.Fresh Then
			If Me._curBuffer Is Nothing Then Me._curBuffer = New Byte(0 To 3) {}

			Me._curBuffer(Me._curBufferCounter) = b
			If Me._curBufferCounter = 3 Then
				Me._TransactionLength = BitConverter.ToInt32(Me._curBuffer, 0)
				Me._BuildStatus = eBuildStatus.TransactionLengthReceived
				Me._curBuffer = Nothing
				Me._curBufferCounter = 0
			Else
				Me._curBufferCounter += 1
			End If
		Else
			BuildFromCompressedByte(b)
		End If
	End Sub

	Private _wasZero As Boolean = False
	Private Sub BuildFromCompressedByte(ByVal curByte As Byte)
		' A nonzero byte passes through, and a 0 marks the next byte as a count of zeros to emit,
		' so 07 00 03 09 yields 07 00 00 00 09; a second 0 only keeps the flag set, and the flag
		' persists across calls.
		If curByte <> 0 And Not Me._wasZero Then
			BuildFromUncompressedByte(curByte)
		ElseIf curByte = 0 Then
			Me._wasZero = True
		Else
			For i As Int32 = 0 To curByte - 1
				BuildFromUncompressedByte(0)
			Next
			Me._wasZero = False
		End If
	End Sub


	Private Sub BuildFromUncompressedByte(ByVal b As Byte)
		' Each state collects a fixed-size field in _curBuffer and, on its last byte, decodes it,
		' resets buffer and counter and moves on. The states follow the wire layout: header
		' length, header, payload count, then per payload two type fields, a size and the body.
		Select Case Me._BuildStatus
			Case eBuildStatus.TransactionLengthReceived
				If Me._curBuffer Is Nothing Then Me._curBuffer = New Byte(0 To 3) {}

				Me._curBuffer(Me._curBufferCounter) = b
				If Me._curBufferCounter = 3 Then
					Me._HeaderLength = BitConverter.ToInt32(Me._curBuffer, 0)
					' The header length must be at least 1 and within the cap derived from the
					' compressed input size.
					If Me._HeaderLength < 1 OrElse Me._HeaderLength > Me._maxBuildSize Then
						Throw New IO.InvalidDataException("Invalid header length " & Me._HeaderLength.ToString())
					End If
					Me._BuildStatus = eBuildStatus.HeaderLenghtReceived
					Me._curBuffer = Nothing
					Me._curBufferCounter = 0
				Else
					Me._curBufferCounter += 1
				End If

			Case eBuildStatus.HeaderLenghtReceived
				If Me._curBuffer Is Nothing Then Me._curBuffer = New Byte(0 To Me._HeaderLength - 1) {}

				Me._curBuffer(Me._curBufferCounter) = b
				If Me._curBufferCounter = Me._HeaderLength - 1 Then
					Me.Header = New TransactionHeader(Me._curBuffer)
					Me._BuildStatus = eBuildStatus.HeaderBuilt
					Me._curBuffer = Nothing
					Me._curBufferCounter = 0
				Else
					Me._curBufferCounter += 1
				End If

			Case eBuildStatus.HeaderBuilt
				If Me._curBuffer Is Nothing Then Me._curBuffer = New Byte(0 To 3) {}

				Me._curBuffer(Me._curBufferCounter) = b
				If Me._curBufferCounter = 3 Then
					Me._PayloadObjectsLeft = BitConverter.ToInt32(Me._curBuffer, 0)
					' After the count the machine reads payloads and returns to
					' NewPayloadObjectStarts after each one, so decoding continues for as long as
					' bytes arrive.
					Me._BuildStatus = eBuildStatus.NewPayloadObjectStarts
					Me._curBuffer = Nothing
					Me._curBufferCounter = 0
				Else
					Me._curBufferCounter += 1
				End If

			' The type field appears twice per payload: the first read leads to
			' PayloadTypeReceived_1, the second to PayloadTypeReceived_2, and the second value is
			' the one kept. Each must pass isMobileTransaction, otherwise UnknownTypeException
			' ends the build.
			Case eBuildStatus.NewPayloadObjectStarts, eBuildStatus.PayloadTypeReceived_1
				If Me._curBuffer Is Nothing Then Me._curBuffer = New Byte(0 To 3) {}

				Me._curBuffer(Me._curBufferCounter) = b
				If Me._curBufferCounter = 3 Then
					Me._curPayloadType = CType(BitConverter.ToInt32(Me._curBuffer, 0), TransDef.eTransType)
					If Not TransDef.isMobileTransaction(Me._curPayloadType) Then
						Throw New UnknownTypeException("Cannot deserialize a " & Me._curPayloadType.ToString & " because of its unknown structure")
					End If
					If Me._BuildStatus = eBuildStatus.NewPayloadObjectStarts Then
						Me._BuildStatus = eBuildStatus.PayloadTypeReceived_1
					Else
						Me._BuildStatus = eBuildStatus.PayloadTypeReceived_2
					End If
					Me._curBuffer = Nothing
					Me._curBufferCounter = 0
				Else
					Me._curBufferCounter += 1
				End If

			Case eBuildStatus.PayloadTypeReceived_2
				If Me._curBuffer Is Nothing Then Me._curBuffer = New Byte(0 To 3) {}

				Me._curBuffer(Me._curBufferCounter) = b
				If Me._curBufferCounter = 3 Then
					Me._curPayloadSize = BitConverter.ToInt32(Me._curBuffer, 0)
					If Me._curPayloadSize < 1 OrElse Me._curPayloadSize > Me._maxBuildSize Then
						Throw New IO.InvalidDataException("Invalid payload size " & Me._curPayloadSize.ToString())
					End If
					' The buffer takes the larger of the wire size and the target structure's
					' unmanaged size, because PtrToStructure reads a whole structure; a 12-byte
					' payload for a 16-byte structure leaves 4 trailing zero bytes.
					Me._maxPayloadSize = Math.Max(Me._curPayloadSize, System.Runtime.InteropServices.Marshal.SizeOf(TransDef.getObjectType(Me.Header.direction, Me._curPayloadType, Me.Header.RXcontainsOriginalTX)))
					Me._curBuffer = Nothing
					Me._curBufferCounter = 0
					Me._BuildStatus = eBuildStatus.PayloadSizeReceived
				Else
					Me._curBufferCounter += 1
				End If

			Case eBuildStatus.PayloadSizeReceived
				If Me._curBuffer Is Nothing Then Me._curBuffer = New Byte(0 To Me._maxPayloadSize - 1) {}

				Me._curBuffer(Me._curBufferCounter) = b
				' Completion is checked against the wire size, not the possibly larger buffer
				' size.
				If Me._curBufferCounter = Me._curPayloadSize - 1 Then
					' The bytes are copied into unmanaged memory and marshalled into the type
					' TransDef.getObjectType picks from direction, tag and RXcontainsOriginalTX;
					' the Finally block frees that memory even if marshalling throws.
					Dim pptr As IntPtr = System.Runtime.InteropServices.Marshal.AllocHGlobal(Me._maxPayloadSize)
					Dim newLoad As New payLoad()
					Try
						System.Runtime.InteropServices.Marshal.Copy(Me._curBuffer, 0, pptr, Me._maxPayloadSize)
						newLoad.tType = Me._curPayloadType
						newLoad.obj = System.Runtime.InteropServices.Marshal.PtrToStructure(pptr, TransDef.getObjectType(Me.Header.direction, newLoad.tType, Me.Header.RXcontainsOriginalTX))
					Finally
						System.Runtime.InteropServices.Marshal.FreeHGlobal(pptr)
					End Try
					Me._payloadList.Add(newLoad)
					Me._BuildStatus = eBuildStatus.NewPayloadObjectStarts
					Me._curBuffer = Nothing
					Me._curBufferCounter = 0
				Else
					Me._curBufferCounter += 1
				End If
		End Select
	End Sub

	Public Sub ClearPayloadList()
		' Empties the existing list in place, so a reference a caller already holds is emptied
		' too.
		Me._payloadList.Clear()
	End Sub

	''' <summary>
	''' States in wire order; BuildFromByte handles Fresh and BuildFromUncompressedByte all the
	''' others.
	''' </summary>
	Private Enum eBuildStatus
		Fresh = 0
		TransactionLengthReceived = 1
		HeaderLenghtReceived = 2
		HeaderBuilt = 3
		NewPayloadObjectStarts = 4
		PayloadTypeReceived_1 = 5
		PayloadTypeReceived_2 = 6
		PayloadSizeReceived = 7
	End Enum

	Private _BuildStatus As eBuildStatus = eBuildStatus.Fresh
	Private _TransactionLength As Int32 = 0
	Private _HeaderLength As Int32 = 0
	''' <summary>
	''' Bytes of the field being read; Nothing means the next byte starts a new field and allocates
	''' the buffer.
	''' </summary>
	Private _curBuffer As Byte() = Nothing
	''' <summary>
	''' Index where the next byte of the current field goes.
	''' </summary>
	Private _curBufferCounter As Int32 = 0
	Private _PayloadObjectsLeft As Int32 = 0
	Private _curPayloadType As TransDef.eTransType = TransDef.eTransType.notset
	Private _curPayloadSize As Integer = 0
	Private _maxPayloadSize As Integer = 0
	''' <summary>
	''' Upper bound for header and payload lengths, set to 128 times the compressed input size.
	''' </summary>
	Private _maxBuildSize As Int64 = 0

	Public Function getScanRX() As TransDef.ScanRX
		' Returns the payload at index 1 cast to ScanRX; with fewer than two payloads the index
		' throws ArgumentOutOfRangeException, and any other object type fails the cast.
		Return CType(Me.PayloadList(1).obj, TransDef.ScanRX)
	End Function
#End Region


	Public Property OrigException As Exception

End Class
