''' <summary>
''' An event item carrying its archive row, UTC time and user; ToEventItem returns a plain copy.
''' </summary>
<Serializable()> _
Public Class EventItem_Archived
Inherits EventItem
    Public Property ArcTableRowID As Integer
    Public Property ArcDateUTC As Date
    Public Property ArcUserID As Integer

    Public Function ToEventItem() As EventItem
        Dim newItem As New EventItem
        ' Only EventItem's public properties with a setter are copied, so the Arc fields are
        ' dropped.
        For Each eachProp In GetType(EventItem).GetProperties
            If eachProp.GetSetMethod() IsNot Nothing Then
                eachProp.SetValue(newItem, eachProp.GetValue(Me, Nothing), Nothing)
            End If
        Next
        Return newItem
    End Function
End Class
