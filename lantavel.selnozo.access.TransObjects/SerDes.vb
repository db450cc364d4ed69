' Converts transaction payloads to and from a binary stream and supplies the byte helpers they
' use. serialize and deSerialize choose, per transaction type, between the structure path here and
' FatSerDes. The structure path writes each payload as a 4-byte type, a 4-byte body length and the
' marshalled body, and compresses the body only for clientSyncElement_DL. Compression is a
' zero-run scheme: a 4-byte original length, then literal non-zero bytes, with each run of zeros
' written as a 0 flag plus a count from 1 to 255. deSerStr reads the 2-byte length-prefixed UTF-8
' field that serStr writes, and HexDump formats bytes for inspection.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Linq

Public Class SerDes

    Public Shared Function Compressbuffer(ByVal inBuffer() As Byte) As Byte()
        'compress a byte array
        Dim outBuffer() As Byte
        ' The worst case is an input of lone zeros, each of which becomes flag plus count, so
        ' twice the input length plus the 4-byte header bounds the output.
        ReDim outBuffer(inBuffer.Length * 2 + 4)
        Dim outBufferPtr As Integer = 0
        ' The header records the uncompressed length in BitConverter's machine byte order, and
        ' readByteCount reads it back the same way.
        Array.Copy(BitConverter.GetBytes(inBuffer.Length), 0, outBuffer, outBufferPtr, 4)
        outBufferPtr = outBufferPtr + 4

        Dim zeroCount As Byte = 0

        For l As Integer = 0 To inBuffer.Length - 1
            ' A run is capped at 255 so its count fits one byte: on the 255th zero the run is
            ' flushed as 0,255 and counting restarts, so 300 zeros become 0,255,0,45.
            If inBuffer(l) = 0 And zeroCount = 254 Then
                zeroCount = zeroCount + 1
                outBuffer(outBufferPtr) = 0
                outBufferPtr = outBufferPtr + 1
                outBuffer(outBufferPtr) = zeroCount
                outBufferPtr = outBufferPtr + 1
                zeroCount = 0
            ElseIf inBuffer(l) = 0 Then
                zeroCount = zeroCount + 1
            Else
                ' A pending zero run is written before the literal so the decoder restores the
                ' original order; for example {5,0,0,0,7} becomes the header, then 05, 00 03, 07.
                If zeroCount > 0 Then
                    outBuffer(outBufferPtr) = 0 'flag
                    outBufferPtr = outBufferPtr + 1
                    outBuffer(outBufferPtr) = zeroCount
                    outBufferPtr = outBufferPtr + 1
                    zeroCount = 0
                End If
                outBuffer(outBufferPtr) = inBuffer(l)
                outBufferPtr = outBufferPtr + 1
            End If
        Next
        ' Flushes a run that reaches the end of the input, which the loop itself never emits.
        If zeroCount > 0 Then
            outBuffer(outBufferPtr) = 0 'flag
            outBufferPtr = outBufferPtr + 1
            outBuffer(outBufferPtr) = zeroCount
            outBufferPtr = outBufferPtr + 1
        End If
        ' Trims the oversized work buffer to the bytes actually written.
        Dim retVal(outBufferPtr - 1) As Byte
        Array.Copy(outBuffer, 0, retVal, 0, outBufferPtr)
        Return (retVal)
    End Function


    Private Shared Function readByteCount(ByVal inBuffer() As Byte) As Integer
        'each compressed byte expands to at most 128 bytes (a zero run of 255 takes 2 bytes)
        Dim byteCount As Integer = BitConverter.ToInt32(inBuffer, 0)
        ' Rejects a negative length or one above that bound, throwing before any output array or
        ' stream is sized from the header.
        If byteCount < 0 OrElse CLng(byteCount) > CLng(inBuffer.Length - 4) * 128 Then
            Throw New ApplicationException("Cannot decompress " + CStr(byteCount) + " bytes from a buffer of " + CStr(inBuffer.Length) + " bytes.")
        End If
        Return byteCount
    End Function

    Public Shared Function DeCompressBuffer(ByVal inBuffer() As Byte) As Byte()
        Dim byteCount As Integer = readByteCount(inBuffer)
        Dim retVal(byteCount - 1) As Byte
        Dim pos As Integer = 0

        Dim bIgnoreZeroes As Boolean = False
        ' Decoding starts after the 4-byte header. A 0 marks the next byte as a zero-run count,
        ' and any other byte outside that state is copied literally, so 05 00 03 07 yields
        ' 5,0,0,0,7.
        For l As Integer = 4 To inBuffer.Length - 1
            If inBuffer(l) <> 0 And bIgnoreZeroes = False Then
                retVal(pos) = inBuffer(l)
                pos = pos + 1
            ElseIf inBuffer(l) = 0 Then
                bIgnoreZeroes = True
            Else
                ' The count byte is at least 1 here, so the loop writes exactly that many zeros
                ' and then clears the flag.
                For xp As Byte = 0 To CByte(inBuffer(l) - 1)
                    retVal(pos) = CByte(0)
                    pos = pos + 1
                Next
                bIgnoreZeroes = False
            End If
        Next
        Return (retVal)
    End Function

    ''' <summary>
    ''' Decodes the same format into a MemoryStream whose capacity is preset from the header; after
    ''' writing, the stream's position is at its end, so a reader must seek back to 0.
    ''' </summary>
    Public Shared Function DeCompressLargeBufferIntoStream(ByVal inBuffer() As Byte) As MemoryStream
        Dim byteCount As Integer = readByteCount(inBuffer)
        Dim retVal As New MemoryStream(byteCount)

        Dim bIgnoreZeroes As Boolean = False
        For l As Integer = 4 To inBuffer.Length - 1
            If inBuffer(l) <> 0 And bIgnoreZeroes = False Then
                retVal.WriteByte(inBuffer(l))
            ElseIf inBuffer(l) = 0 Then
                bIgnoreZeroes = True
            Else
                For xp As Byte = 0 To CByte(inBuffer(l) - 1)
                    retVal.WriteByte(CByte(0))
                Next
                bIgnoreZeroes = False
            End If
        Next
        Return (retVal)
    End Function

    ''' <summary>
    ''' Marshals the structure into a temporary unmanaged block of Marshal.SizeOf bytes and copies
    ''' that block out, giving its native layout; the block is freed before returning.
    ''' </summary>
    Private Shared Function serializeStructure(ByVal struct As Object) As Byte()

        Dim buffer(Marshal.SizeOf(struct) - 1) As Byte
        Dim pt As IntPtr = Marshal.AllocHGlobal(buffer.Length)
        ' The argument is False because the block is freshly allocated and holds no earlier
        ' structure to release.
        Marshal.StructureToPtr(struct, pt, False)
        Marshal.Copy(pt, buffer, 0, buffer.Length)
        Marshal.FreeHGlobal(pt)
        Return buffer
    End Function

    ''' <summary>
    ''' Writes one record as type, body length and body; the length is taken after compression so
    ''' the reader knows how many bytes to consume.
    ''' </summary>
    Private Shared Sub serializePayloadStructure(ByVal payload As Transaction.payLoad, ByVal serStream As Stream)
        Try
            'write the type
            serStream.Write(BitConverter.GetBytes(CInt(payload.tType)), 0, 4)
            'serializes the structure and writes into serStreamInstance
            Dim serializedBuffer As Byte() = serializeStructure(payload.obj)
            If payload.tType = TransDef.eTransType.clientSyncElement_DL Then
                serializedBuffer = Compressbuffer(serializedBuffer)
            End If
            serStream.Write(BitConverter.GetBytes(serializedBuffer.Length), 0, 4)
            serStream.Write(serializedBuffer, 0, serializedBuffer.Length)
        Catch x As Exception
            ' Any failure is rethrown with the transaction type, message and stack trace folded
            ' into one ApplicationException.
            Throw New ApplicationException("Could not serialize a " + payload.tType.ToString + ": " + x.Message + vbCrLf + x.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Uses the same record layout as serializePayloadStructure but never compresses, so the length
    ''' is the structure's marshalled size.
    ''' </summary>
    Private Shared Sub serializeFatPayloadStructure(ByVal payload As Transaction.payLoad, ByVal serStream As Stream)
        Try
            'write the type
            serStream.Write(BitConverter.GetBytes(CInt(payload.tType)), 0, 4)
            serStream.Write(BitConverter.GetBytes(Marshal.SizeOf(payload.obj)), 0, 4)
            'serializes the structure and writes into serStreamInstance
            serStream.Write(serializeStructure(payload.obj), 0, Marshal.SizeOf(payload.obj))
        Catch x As Exception
            Throw New ApplicationException("Could not serialize a " + payload.tType.ToString + ": " + x.Message + vbCrLf + x.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the type and length written by serializePayloadStructure and rebuilds the structure
    ''' for the type that TransDef maps from direction, type and rxContainsOriginalTX.
    ''' </summary>
    Private Shared Function deSerializePayloadStructure(dir As TransDef.eDirection, deSerStream As Stream, rxContainsOriginalTX As Boolean) As Transaction.payLoad
        Dim payload As Transaction.payLoad
        Dim typeBuff(3) As Byte
        deSerStream.Read(typeBuff, 0, 4)
        Dim tType As TransDef.eTransType = CType(BitConverter.ToInt32(typeBuff, 0), TransDef.eTransType)
        Dim objectLen(3) As Byte
        deSerStream.Read(objectLen, 0, 4)

        Dim streamTXLen As Int32 = BitConverter.ToInt32(objectLen, 0)
        Dim tobj As Int32 = 0
        ' An unknown type leaves the expected size at 0, so the buffer is then sized from the
        ' streamed length alone.
        Try
            tobj = Marshal.SizeOf(TransDef.getObjectType(dir, tType, rxContainsOriginalTX))
        Catch x As UnknownTypeException
        End Try
        Dim txNetwork_len As Int32 = tobj
        ' The buffer takes the larger of the streamed and expected sizes, so a record shorter than
        ' the current structure still fits; a streamed 32 against an expected 40 gives a 40-byte
        ' buffer whose last 8 bytes stay zero.
        If streamTXLen > txNetwork_len Then txNetwork_len = streamTXLen

        Dim structBuff(txNetwork_len - 1) As Byte
        deSerStream.Read(structBuff, 0, streamTXLen)
        If tType = TransDef.eTransType.clientSyncElement_DL Then
            structBuff = DeCompressBuffer(structBuff)
        End If
        Dim ptr As IntPtr = Marshal.AllocHGlobal(txNetwork_len)
        Try
            ' Zeroes the unmanaged block first so that fields not covered by the received bytes
            ' read as 0 rather than as leftover memory.
            Marshal.Copy(New Byte(txNetwork_len - 1) {}, 0, ptr, txNetwork_len)
            ' Math.Min keeps the copy within the block when a decompressed body is longer than it.
            Marshal.Copy(structBuff, 0, ptr, Math.Min(structBuff.Length, txNetwork_len))
            payload.tType = tType
            payload.obj = Marshal.PtrToStructure(ptr, TransDef.getObjectType(dir, tType, rxContainsOriginalTX))
        Finally
            Marshal.FreeHGlobal(ptr)
        End Try

        deSerializePayloadStructure = payload
    End Function

    ''' <summary>
    ''' Each row shows an 8-digit hex offset, the hex bytes with an extra space after every 8, and
    ''' then the bytes as characters; Nothing gives "&lt;null&gt;".
    ''' </summary>
    Public Shared Function HexDump(bytes As Byte(), Optional bytesPerLine As Integer = 16) As String
        If bytes Is Nothing Then Return "<null>"
        Dim bytesLength As Integer = bytes.Length

        Dim HexChars As Char() = "0123456789ABCDEF".ToCharArray()

        Dim firstHexColumn As Integer =
              8 + 3               ' 8 characters for the address + 3 spaces

        ' With the default 16 bytes per line, hex starts at column 11 and characters at 11+48+1+2
        ' = 62, so a row with a two-character newline is 62+16+2 = 80 chars.
        Dim firstCharColumn As Integer = firstHexColumn +
                                         bytesPerLine * 3 +
                                         (bytesPerLine - 1) \ 8 + 2
        ' -1 because that's the last hex byte character
        ' / 8 for every 8 chars a space
        ' + 2 to separate hex values from chars


        Dim lineLength As Integer = firstCharColumn +
                                    bytesPerLine +
                                    Environment.NewLine.Length
        ' + bytesPerLine for the one byte per character
        ' + length of newline sequence (normally 2)

        Dim line As Char() = (New [String](" "c, lineLength - 2) + Environment.NewLine).ToCharArray()

        Dim expectedLines As Integer = (bytesLength +
                                        bytesPerLine - 1) / bytesPerLine

        Dim result As New StringBuilder(expectedLines * lineLength)
        Dim asc As Byte() = New Byte(0) {}
        Dim i As Integer = 0
        While i < bytesLength
            ' The offset is written one nibble at a time from the high bits down, so i = 32 gives
            ' 00000020.
            line(0) = HexChars((i >> 28) And 15)
            line(1) = HexChars((i >> 24) And 15)
            line(2) = HexChars((i >> 20) And 15)
            line(3) = HexChars((i >> 16) And 15)
            line(4) = HexChars((i >> 12) And 15)
            line(5) = HexChars((i >> 8) And 15)
            line(6) = HexChars((i >> 4) And 15)
            line(7) = HexChars((i >> 0) And 15)

            Dim hexColumn As Integer = firstHexColumn
            Dim charColumn As Integer = firstCharColumn

            For j As Integer = 0 To bytesPerLine - 1
                If j > 0 AndAlso (j And 7) = 0 Then
                    hexColumn += 1
                End If
                ' Past the end of the data, the last row's unused slots are blanked, since the
                ' same line buffer is reused for every row.
                If i + j >= bytesLength Then
                    line(hexColumn) = " "c
                    line(hexColumn + 1) = " "c
                    line(charColumn) = " "c
                Else
                    Dim b As [Byte] = bytes(i + j)
                    asc(0) = b
                    line(hexColumn) = HexChars((b >> 4) And 15)
                    line(hexColumn + 1) = HexChars(b And 15)
                    ' Bytes below 32 show as a middle dot, and ASCII decoding turns bytes from 128
                    ' up into '?'.
                    line(charColumn) = If((b < 32),
                                          "·"c,
                                          Encoding.ASCII.GetChars(asc)(0))
                End If
                hexColumn += 3
                charColumn += 1
            Next
            result.Append(line)
            i += bytesPerLine
        End While
        Return result.ToString()
    End Function

    ''' <summary>
    '''     This function serializes a transaction
    ''' </summary>
    ''' <param name="payload"></param>
    ''' <param name="serStream">the serialization stream instance</param>
    ''' <remarks></remarks>
    Friend Shared Sub serialize(ByVal payload As Transaction.payLoad, ByVal serStream As Stream)
        ' Dispatches on whether TransDef marks the type as mobile: mobile payloads use the
        ' structure record format here, and all others go to FatSerDes.
        Dim lookupResult As Boolean = True
        Select Case TransDef.isMobileTransaction(payload.tType)
            Case lookupResult
                serializePayloadStructure(payload, serStream)
            Case False
                FatSerDes.serializeObject(payload, serStream)
        End Select
    End Sub


    ''' <summary>
    '''     This function de-serializes a transaction
    ''' </summary>
    ''' <param name="deSerStream">the de-serialization stream instance</param>
    ''' <remarks></remarks>
    Friend Shared Function deSerialize(ByVal tType As TransDef.eTransType, direction As TransDef.eDirection, ByVal deSerStream As Stream, rxContainsOriginalTX As Boolean) As Transaction.payLoad
        ' Mirrors the dispatch in serialize so that each type is read in the format it was written
        ' in.
        Dim lookupResult As Boolean = True
        Select Case TransDef.isMobileTransaction(tType)
            Case lookupResult
                Return deSerializePayloadStructure(direction, deSerStream, rxContainsOriginalTX)
            Case False
                Return FatSerDes.deserializeObject(deSerStream)

        End Select
        Throw New UnknownTypeException("Cannot deserialize a " & CInt(tType) & " because of its unknown structure")
    End Function

    ''' <summary>
    ''' Produces a fixed-size field of length+2 bytes: a 2-byte count in machine byte order, then up
    ''' to length UTF-8 bytes, zero-padded. For example, serStr("abc", 5) gives 03 00 61 62 63 00 00
    ''' on a little-endian machine.
    ''' </summary>
    Public Shared Function serStr(ByVal str As String, ByVal length As Integer) As Byte()
        If length > 65533 Or length < 0 Then Throw New ApplicationException("Cannot serialize a string smaller than 0 bytes or bigger than " + CStr(65533) + " bytes.")
        Dim buffer(length + 2 - 1) As Byte
        ' Null or empty input yields an all-zero field, which deSerStr reads back as an empty
        ' string.
        If str Is Nothing OrElse str = "" Then Return buffer
        Dim byteWithoutNull() As Byte = New UTF8Encoding().GetBytes(str)
        Dim actualLen As Integer = 0
        ' Longer text is cut to length bytes of its UTF-8 encoding.
        If byteWithoutNull.Length < length Then
            actualLen = byteWithoutNull.Length
        Else
            actualLen = length
        End If
        Array.Copy(BitConverter.GetBytes(UInt16.Parse(actualLen.ToString)), 0, buffer, 0, 2)
        Array.Copy(byteWithoutNull, 0, buffer, 2, actualLen)
        Return buffer
    End Function
    ''' <summary>
    ''' Reads the count and returns that many UTF-8 bytes after it, ignoring trailing padding. A
    ''' buffer that is too short, or a count larger than the remaining bytes, gives an empty string.
    ''' </summary>
    Public Shared Function deSerStr(ByVal buffer() As Byte) As String
        If buffer Is Nothing OrElse buffer.Length < 3 Then Return ""
        If buffer.Length > 65535 Then Throw New ApplicationException("Cannot deserialize from a buffer bigger than " + CStr(65535UI) + " bytes.")
        Dim actualLen As Integer = System.Convert.ToInt32(BitConverter.ToUInt16(buffer, 0))
        If actualLen > buffer.Length - 2 Then Return ""
        Return Encoding.UTF8.GetString(buffer, 2, actualLen)
    End Function

End Class
