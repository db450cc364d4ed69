' Runs a prepared SQLite query for one area change and local event and returns its rows as a map
' from the first column to the second.
Imports Microsoft.Data.Sqlite

Partial Public Class LocalDB_SQLite
    Inherits LocalDB_Base

    Public Overrides Function GetTicketCountPerEventInAreaChange(areaChangeID As Integer, localEventID As Integer) As Dictionary(Of Integer, Integer)
        Dim Count As New Dictionary(Of Integer, Integer)

        ' The shared command is reused across calls, so it is rebound to the current transaction
        ' and parameters each time.
        _ValidTicketCountForAreaChange.Transaction = GetCurTrans()
        _ValidTicketCountForAreaChange.Parameters("@AreaChangeID").Value = areaChangeID
        _ValidTicketCountForAreaChange.Parameters("@LocalEventID").Value = localEventID

        Using reader As SqliteDataReader = _ValidTicketCountForAreaChange.ExecuteReader()
            While reader.Read()
                ' Rows with a null in either column are skipped.
                If Not reader.IsDBNull(0) AndAlso Not reader.IsDBNull(1) Then
                    ' Add throws if the first column repeats a value.
                    Count.Add(reader.GetInt32(0), reader.GetInt32(1))
                End If
            End While
            reader.Close()
        End Using

        Return Count
    End Function

End Class
