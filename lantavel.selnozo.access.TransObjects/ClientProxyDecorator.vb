Option Strict On
<System.CLSCompliant(False)>
Public Class ClientProxyDecorator : Inherits ClientProxy

    Public Sub New(ByVal session As ClientSession, ByVal key As String)
        MyBase.New(session, key)
    End Sub

#Region "GetActiveEvents"
    ''' <summary>
    ''' get activated Events
    ''' </summary>
    ''' <remarks>does not use a server-based filter</remarks>
    Public Function getActiveEvents() As List(Of EventItem)
        Dim activeEvents As New List(Of EventItem)
        For Each itm As EventItem In GetEventList(True, 0, False)
            If itm.ActiveFlag Then
                activeEvents.Add(itm)
            End If
        Next
        Return activeEvents
    End Function
#End Region

#Region "GetUserList"
    ''' <summary>
    ''' get userlist by domain, with option showLocked
    ''' </summary>
    ''' <remarks>uses server based filters for domainID</remarks>
    Public Overloads Function getUserList(ByVal domainID As Integer, ByVal showLocked As Boolean) As List(Of UserItem)
        Dim users As New List(Of UserItem)
        For Each itm As UserItem In getUserList(domainID)
            If showLocked Or Not itm.Blocked Then
                users.Add(itm)
            End If
        Next
        Return users
    End Function
#End Region

#Region "GetDomainList"
    ''' <summary>
    ''' get domainlist, expect domain of given id
    ''' </summary>
    ''' <param name="excludeDomainID">domain id to be excluded from the list</param>
    ''' <returns>List of DomainItems</returns>
    ''' <remarks>the given domain is normally the domain, one is a member of</remarks>
    Public Function GetDomainlistExcept(ByVal excludeDomainID As Integer) As List(Of DomainItem)
        Dim domains As New List(Of DomainItem)
        For Each itm As DomainItem In GetDomainList()
            If itm.Id <> excludeDomainID Then
                domains.Add(itm)
            End If
        Next
        Return domains
    End Function
#End Region


End Class
