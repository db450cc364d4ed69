''' <summary>
''' Groups enriched shared-medium permissions and builds a transmission list from chosen groups. The
''' constructor sorts the input and walks it once. It opens a new GroupedPermission whenever the
''' scan result, ticket type text or cleartext customer name changes from the previous row, and tags
''' each row in a private table with its group's ID. Callers pick groups from getGroupedPermissions,
''' call AddToTX for each one, then read the accumulated result from getTXList.
''' </summary>
Public Class SharedMediumMapper
    Private Class PermissionRow
        Public Permission As ClientSession.ClientEnrichedSharedMediumPermission
        ''' <summary>
        ''' Holds the PermissionID of the group this row was counted into, which is how AddToTX
        ''' finds the rows of a group.
        ''' </summary>
        Public GroupedPermissionID As Integer
    End Class

    Public Class GroupedPermission
        Public PermissionID As Integer
        Public ScanResult As TransDef.eScanResult
        Public TicketTypeText As String
        Public PermissionCount As Integer
        ''' <summary>
        ''' Set once at construction from TransDef.scanIsOK; Enabled exposes it read-only and
        ''' nothing changes it later.
        ''' </summary>
        Private _Enabled As Boolean
        Public CustomerName As String

        Sub New(ByVal ID As Integer, ByVal scanResult As TransDef.eScanResult, ByVal ttText As String, ByVal customerName As String)
            PermissionID = ID
            Me.ScanResult = scanResult
            Me.TicketTypeText = ttText
            Me.CustomerName = customerName
            If TransDef.scanIsOK(Me.ScanResult) Then
                _Enabled = True
            Else
                _Enabled = False
            End If
        End Sub

        Friend Sub increasePermissionCount()
            PermissionCount += 1
        End Sub

        Public ReadOnly Property Enabled As Boolean
            Get
                Return _Enabled
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Next group ID, starting at 0. Groups are added to _groupedPermissions in the order they are
    ''' created, so a group's ID equals its index in that list.
    ''' </summary>
    Private _groupedPermissionID As Integer = 0
    Private _PermissionTable As New List(Of PermissionRow)
    Private _smElementTXList As New List(Of ClientSession.SharedMediumPermission)
    Private _groupedPermissions As New List(Of GroupedPermission)

    Sub New(ByVal smElementents As List(Of ClientSession.ClientEnrichedSharedMediumPermission))
        ' Sort reorders the caller's list in place, and only adjacent matching rows merge: rows
        ' keyed A, A, B, A give three groups with counts 2, 1 and 1.
        smElementents.Sort()
        Dim lastScanResult As TransDef.eScanResult = TransDef.eScanResult.NotSet
        Dim lastTTxt As String = ""
        Dim lastCustomerName As String = ""
        Dim cg As GroupedPermission = Nothing
        For Each row As ClientSession.ClientEnrichedSharedMediumPermission In smElementents
            ' The first row always opens a group because cg is still Nothing at that point.
            If cg Is Nothing _
                Or row.OrigSMP.ScanResult.Result <> lastScanResult _
                Or row.OrigSMP.TicketType <> lastTTxt _
                Or row.CleartextCustomerName <> lastCustomerName Then

                If cg IsNot Nothing Then
                    _groupedPermissions.Add(cg)
                End If
                cg = New GroupedPermission(_groupedPermissionID, row.OrigSMP.ScanResult.Result, row.OrigSMP.TicketType, row.CleartextCustomerName)
                lastCustomerName = row.CleartextCustomerName
                lastScanResult = row.OrigSMP.ScanResult.Result
                lastTTxt = row.OrigSMP.TicketType
                _groupedPermissionID += 1
            End If
            Dim pRow As New PermissionRow
            pRow.GroupedPermissionID = cg.PermissionID
            pRow.Permission = row
            _PermissionTable.Add(pRow)
            cg.increasePermissionCount()
        Next
        ' Closes the last open group; an empty input list leaves no groups at all.
        If cg IsNot Nothing Then
            _groupedPermissions.Add(cg)
        End If
    End Sub

    Public Function getGroupedPermissions() As List(Of GroupedPermission)
        Return _groupedPermissions
    End Function

    ''' <summary>
    ''' Scans the table from the start on each call, so repeating a call for one group adds its
    ''' first rows again. A count of zero adds nothing, and a count above the group's size or below
    ''' zero adds every row of that group.
    ''' </summary>
    Public Sub AddToTX(ByVal groupedPermissionID As Integer, ByVal count As Integer)
        For Each pr As PermissionRow In _PermissionTable
            If count = 0 Then
                Exit For
            ElseIf pr.GroupedPermissionID = groupedPermissionID Then
                ' Adds the DeepCopy of the original permission, not the enriched row itself.
                Dim smp As ClientSession.SharedMediumPermission = pr.Permission.OrigSMP.DeepCopy
                _smElementTXList.Add(smp)
                count -= 1
            End If
        Next
    End Sub

    Public Function getTXList() As List(Of ClientSession.SharedMediumPermission)
        Return _smElementTXList
    End Function
End Class
