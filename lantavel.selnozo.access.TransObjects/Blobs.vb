''' <summary>
''' Splits a file's bytes into fixed-size, numbered Blob payloads inside a Transaction and rebuilds
''' files from them. AddFile picks a list id and adds the FileRX record followed by its 8192-byte
''' parts. getFiles pairs each FileRX with its Blob parts through blobListID and reassembles them
''' with BlobsToArray.
''' </summary>
Public Class Blobs

    Public Shared Sub AddFile(outTrO As Transaction, outFile As TransDef.TFile)
        Dim lastId As Integer = 1

        ' Each existing Blob whose id reaches the running value bumps it. Ids seen in the order 1,
        ' 1, 2 give 2, then 2, then 3, so the new list gets id 3.
        For Each bl In outTrO.getAll(Of TransDef.Blob)()
            If bl.blobListID >= lastId Then lastId += 1
        Next

        outFile.FileRX.blobListID = lastId

        outTrO.addPayLoad(TransDef.eTransType.file, outFile.FileRX)

        ' first add blobs
        For Each bl In ArrayToBlobs(lastId, outFile.buffer, 8192)
            outTrO.addPayLoad(TransDef.eTransType.blob, bl)
        Next

    End Sub

    Public Shared Function getFiles(TrO As Transaction) As List(Of TransDef.TFile)
        Dim ret As New List(Of TransDef.TFile)
        For Each fl In TrO.getAll(Of TransDef.FileRX)()

            Dim oFl As New TransDef.TFile
            oFl.FileRX = fl
            oFl.buffer = Blobs.BlobsToArray(fl.blobListID, TrO.getAll(Of TransDef.Blob))

            ret.Add(oFl)
        Next

        Return ret
    End Function


    Public Shared Function ArrayToBlobs(blobListID As Integer, buffer() As Byte, blobLength As Integer) As List(Of TransDef.Blob)

        Dim ret As New List(Of TransDef.Blob)

        Dim partCount As Integer
        ' There is always one part more than the number of whole blocks. At 8192 bytes per part,
        ' 20000 bytes give 3 parts of 8192, 8192 and 3616 bytes. 16384 bytes also give 3 parts,
        ' the last with partSize 0, and an empty buffer gives one empty part.
        partCount = CInt(Math.Floor(buffer.Length / blobLength)) + 1

        Dim totLength As Integer
        totLength = buffer.Length

        For i = 1 To partCount
            '-- add blobs
            Dim bl As New TransDef.Blob
            bl.blobListID = blobListID

            bl.partCount = partCount
            bl.partNumber = i

            bl.totalSize = buffer.Length
            Dim curLength As Integer
            If totLength >= blobLength Then
                curLength = blobLength
            Else
                curLength = totLength
            End If
            bl.partSize = curLength
            ' Every part array is a full blobLength long, and partSize says how many leading bytes
            ' are real.
            ReDim bl.blob(blobLength - 1)

            Array.Copy(buffer, buffer.Length - totLength, bl.blob, 0, curLength)

            totLength -= curLength

            ret.Add(bl)
        Next

        Return ret
    End Function

    Public Shared Function BlobsToArray(blobListID As Integer, blobs As List(Of TransDef.Blob)) As Byte()
        Dim ret() As Byte
        ReDim ret(-1)

        Dim lastPart As Integer = 0
        Dim lastIndex As Integer = 0

        For Each bl In blobs
            If bl.blobListID = blobListID Then
                ' Parts must arrive in strictly rising order in the list; a repeated or earlier
                ' part number aborts the whole assembly.
                If bl.partNumber <= lastPart Then
                    Throw New ApplicationException("Error assembling blob parts: part number mismatch")
                End If
                lastPart = bl.partNumber

                ' The array is sized once, from the first matching part; if no part matches, the
                ' empty array is returned.
                If ret.Length = 0 Then
                    ReDim ret(bl.totalSize - 1)
                End If

                Array.Copy(bl.blob, 0, ret, lastIndex, bl.partSize)
                lastIndex += bl.partSize
            End If
        Next


        Return ret
    End Function
End Class
