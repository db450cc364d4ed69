' Holds an ordered list of green-pass rules and converts it to and from a compact binary blob. The
' outer format is a version byte (1) and a one-byte rule count, then for each rule a 4-byte length
' and that rule's own blob. GreenPassRule.Serialize writes the per-rule format and its byte-array
' constructor reads it; each rule nests GreenPassDetails through ToBlob and FromBuffer. Order is
' carried by position: Serialize sorts by RuleOrder, and the reader renumbers RuleOrder from 1. A
' Nothing or empty list serialises to Nothing, which the constructor reads back as an empty list.
Imports System.IO
Imports lantavel.selnozo.access.TransObjects.HealthCheck

Public Class GreenPassRules

    Public RuleList As List(Of GreenPassRule)

    Public Function Serialize() As Byte()

        If RuleList Is Nothing OrElse RuleList.Count = 0 Then
            Return Nothing
        End If

        ' Reassigns RuleList to a new sorted list; any reference to the previous list stays
        ' unsorted.
        RuleList = RuleList.OrderBy(Function(x) x.RuleOrder).ToList

        Using ms As New MemoryStream
            ms.WriteByte(1)
            ' The count is one byte, so a blob holds at most 255 rules.
            ms.WriteByte(RuleList.Count)
            For Each eachItem In RuleList
                Dim mem As Byte() = eachItem.Serialize
                ' The length prefix is 4 bytes in BitConverter's byte order and is read back with
                ' BitConverter.ToInt32. Example: one 29-byte rule gives 1 + 1 + 4 + 29 = 35 bytes
                ' in total.
                Dim ln As Byte() = BitConverter.GetBytes(mem.Length)
                ms.Write(ln, 0, 4)
                ms.Write(mem, 0, mem.Length)
            Next
            Return ms.ToArray
        End Using
    End Function

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(ByVal fromArray As Byte())

        RuleList = New List(Of GreenPassRule)

        If fromArray Is Nothing OrElse fromArray.Length = 0 Then
            Exit Sub
        End If

        Using ms As New MemoryStream(fromArray)
            Dim versinoMarker As Integer = ms.ReadByte()
            ' Any other leading byte leaves RuleList empty instead of failing.
            If versinoMarker <> 1 Then
                Exit Sub
            End If

            ' The loop bound is count - 1, so a stored count of 3 reads entries 0 to 2, and a
            ' count of 0 gives -1 and reads none.
            Dim RuleCount = ms.ReadByte() - 1
            For i = 0 To RuleCount
                Dim lnBuf(3) As Byte
                ms.Read(lnBuf, 0, 4)
                Dim ln = BitConverter.ToInt32(lnBuf, 0)
                Dim mem(ln - 1) As Byte
                ms.Read(mem, 0, ln)
                Dim gpRule As New GreenPassRules.GreenPassRule(mem)
                ' RuleOrder is not stored in the blob; position in the blob becomes RuleOrder,
                ' starting at 1.
                gpRule.RuleOrder = i + 1
                RuleList.Add(gpRule)
            Next

        End Using

    End Sub

    Public Class GreenPassRule

        Public Enum eGreenPassRuleType
            Unset
            [Default]
            DISCOUNTNR
            DISCOUNTNAME
            CATEGORYNR
            CATEGORYNAME
            TS_AREAID
            TS_ENTRYTEXT
            TS_AREATEXT
            TS_SEATINFO
            OrderID
            EventID
            VenueCode
            ZSN
        End Enum

        Public Property RuleType As eGreenPassRuleType

        Public Property Criterion As String
        Public Property Settings As eGreenPassSettings
        Public Property Details As GreenPassDetails

        Public Property RuleOrder As Integer
        ''' <summary>
        ''' The parameterless constructor sets a fresh GUID. The byte-array constructor sets it only
        ''' when the blob carries one; otherwise it stays Guid.Empty.
        ''' </summary>
        Public Property RuleID As Guid

        Public Sub New()
            RuleID = Guid.NewGuid()
        End Sub

        Public Sub New(ByVal fromArray As Byte())

            Using ms As New MemoryStream(fromArray)
                Dim versinoMarker As Integer = ms.ReadByte()
                ' An unknown version leaves every property at its default, RuleID included.
                If versinoMarker <> 1 Then
                    Exit Sub
                End If

                ' The rule type is a single byte, matching the CType to Byte in Serialize.
                RuleType = CType(ms.ReadByte, eGreenPassRuleType)

                Dim mem(3) As Byte

                ' A length of 0 leaves Criterion as Nothing, so an empty string comes back as
                ' Nothing.
                Dim criterionLen As Integer = ms.ReadByte

                If criterionLen > 0 Then
                    Dim criterionBuf(criterionLen - 1) As Byte
                    ms.Read(criterionBuf, 0, criterionLen)
                    Criterion = System.Text.Encoding.UTF8.GetString(criterionBuf)
                End If

                ms.Read(mem, 0, 4)
                Settings = CType(BitConverter.ToInt32(mem, 0), eGreenPassSettings)

                ms.Read(mem, 0, 4)

                Dim detailsLen As Integer = BitConverter.ToInt32(mem, 0)

                If detailsLen > 0 Then
                    Dim detailsBuf(detailsLen - 1) As Byte
                    ms.Read(detailsBuf, 0, detailsLen)
                    Details = GreenPassDetails.FromBuffer(detailsBuf)
                End If

                ' A trailing 16-byte GUID is read when at least two bytes remain. A blob that ends
                ' after the details keeps RuleID as Guid.Empty.
                If ms.Position < ms.Length - 1 Then
                    Dim baGuid(15) As Byte
                    ms.Read(baGuid, 0, 16)
                    RuleID = New Guid(baGuid)
                End If

            End Using

        End Sub

        ''' <summary>
        ''' Layout: version 1, a type byte, the criterion length and bytes, 4-byte Settings, a
        ''' 4-byte details length (0 when Details is Nothing) and the details, then the 16-byte
        ''' RuleID. Example: Criterion "AB" with no Details gives 1+1+1+2+4+4+16 = 29 bytes.
        ''' </summary>
        Public Function Serialize() As Byte()

            Using ms As New MemoryStream
                ms.WriteByte(1)
                ms.WriteByte(CType(Me.RuleType, Byte))
                If String.IsNullOrEmpty(Criterion) Then
                    ms.WriteByte(0)
                Else
                    Dim ba = System.Text.Encoding.UTF8.GetBytes(Criterion)
                    ' The criterion is written as UTF-8 with a one-byte length, so it must encode
                    ' to at most 255 bytes.
                    ms.WriteByte(ba.Length)
                    ms.Write(ba, 0, ba.Length)
                End If

                Dim ISettings As Byte() = BitConverter.GetBytes(CType(Settings, Integer))
                ms.Write(ISettings, 0, 4)

                Dim iDetailsLen As Integer = 0
                If Me.Details Is Nothing Then
                    Dim iDetails As Byte() = BitConverter.GetBytes(iDetailsLen)
                    ms.Write(iDetails, 0, 4)
                Else
                    Dim baDetails As Byte() = Me.Details.ToBlob()
                    ms.Write(BitConverter.GetBytes(baDetails.Length), 0, 4)
                    ms.Write(baDetails, 0, baDetails.Length)
                End If

                ms.Write(RuleID.ToByteArray, 0, 16)

                Return ms.ToArray
            End Using
        End Function

        Public Class GreenPassRuleComparer
            Implements IComparer(Of GreenPassRule)

            Public Overloads Function Compare(ByVal x As GreenPassRule, _
                                               ByVal y As GreenPassRule) As Integer _
                                               Implements IComparer(Of GreenPassRule).Compare

                ' Sorts ascending by RuleOrder, the same order Serialize sorts into.
                Return x.RuleOrder - y.RuleOrder
            End Function
        End Class


    End Class
End Class
