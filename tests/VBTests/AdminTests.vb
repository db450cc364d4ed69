' Exercises domain administration end to end. Each test logs on with the admin client kind and
' wraps the session in ClientProxyDecorator. It then builds a ModelProvider over it, reads or
' changes models through the provider's stores, and cross-checks the results with direct decorator
' calls. ServerTestBase gives every test its own copy of the sample data. So counts such as three
' terminals, or the id handed to a new terminal, hold only for that data, and a save or delete in
' one test never shows up in another.
Imports System.IO
Imports AccessServerStub
Imports lantavel.selnozo.access.TransObjects
Imports Xunit

''' <summary>
''' Administration of the domain's data through ModelProvider and ClientProxyDecorator against the
''' server stand-in (stubs/Server), started per test on a free loopback port with a copy of its data.
''' </summary>
Public Class AdminTests
    Inherits ServerTestBase

    ''' <summary>
    ''' Unlike the default AccessApp kind in ServerTestBase.Logon, this logs on as an admin client.
    ''' </summary>
    Private Function Proxy(user As String, password As String, terminal As Integer) As ClientProxyDecorator
        Return New ClientProxyDecorator(Logon(user, password, terminal, TransDef.eClientKind.admin), "")
    End Function

    ''' <summary>
    ''' DirectCast throws InvalidCastException if the provider's store for T is not a ModelStore(Of
    ''' T).
    ''' </summary>
    Private Shared Function Items(Of T As IModel)(provider As ModelProvider) As List(Of T)
        Return DirectCast(provider.Store(Of T)(), ModelStore(Of T)).Items
    End Function

    <Fact>
    Public Sub Events_ListedForDomain_ActiveOnesApart()
        Dim decorator As ClientProxyDecorator = Proxy("office", "office1", 1)
        Dim provider As New ModelProvider(decorator, 1)

        Assert.Equal({"Summer Concert", "Cup Final"}, Items(Of EventItem)(provider).Select(Function(e) e.Title))
        ' The provider's store holds both events, while getActiveEvents returns only the one with
        ' Id 10.
        Assert.Equal({10}, decorator.getActiveEvents().Select(Function(e) e.Id))
    End Sub

    <Fact>
    Public Sub Terminal_SavedNew_ReadBack()
        Dim provider As New ModelProvider(Proxy("office", "office1", 1), 1)
        Assert.Equal(3, Items(Of TerminalItem)(provider).Count)

        Assert.True(provider.Save(Of TerminalItem, Boolean)(New TerminalItem With {.Name = "Gate 3", .DefaultAreachangeID = 2}))

        Dim saved As TerminalItem = Items(Of TerminalItem)(provider).Single(Function(t) t.Name = "Gate 3")
        Assert.Equal(110, saved.Id)
        Assert.Equal(1, saved.OVDomainID)
        Assert.Equal(2, saved.DefaultAreachangeID)
        ' Assert.Same shows that the saved item in the list is the very object Find returns, so
        ' Save keeps the store's own instance rather than a copy.
        Assert.Same(saved, provider.Store(Of TerminalItem)().Find(110))
    End Sub

    <Fact>
    Public Sub User_Deleted_GoneFromLists()
        Dim decorator As ClientProxyDecorator = Proxy("office", "office1", 1)
        Dim provider As New ModelProvider(decorator, 1)
        Assert.DoesNotContain("former", decorator.getUserList(1, False).Select(Function(u) u.Name))
        Dim former As UserItem = Items(Of UserItem)(provider).Single(Function(u) u.Name = "former")

        Assert.True(provider.Delete(Of UserItem, Boolean)(former))

        Assert.DoesNotContain("former", decorator.getUserList(1, True).Select(Function(u) u.Name))
        Assert.Equal(3, Items(Of UserItem)(provider).Count)
    End Sub

    <Fact>
    Public Sub RefusedCalls_SurfaceAsEVACException()
        Dim provider As New ModelProvider(Proxy("office", "office1", 1), 1)
        Dim missing As EVACException = Assert.Throws(Of EVACException)(Sub() provider.Delete(New UserItem With {.Id = 99}))
        Assert.Equal(EVACException.eErrorCode.User_not_found, missing.errorCode)

        Dim noRight As EVACException = Assert.Throws(Of EVACException)(Sub() Proxy("gate", "secret", 2).GetDomainList())
        Assert.Equal(EVACException.eErrorCode.Insufficient_user_rights, noRight.errorCode)
    End Sub

End Class
