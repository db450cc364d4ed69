Imports AccessServerStub
Imports lantavel.selnozo.access.TransObjects
Imports Xunit

''' <summary>
''' The session's jobs through ClientSession against the server stand-in (stubs/Server), which each
''' test starts on a free loopback port with a copy of its sample data.
''' </summary>
Public Class ServerJobsTests
    Inherits ServerTestBase

    <Fact>
    Public Sub ServerLogin_TakesUserAndTerminalConfig_RefusesWrongPassword()
        Dim session As ClientSession = Logon("gate", "secret", 1)

        Assert.False(session.LocallyLoggedOn)
        Assert.Equal(1, session.DomainID)
        Assert.Equal(ClientSession.eSyncMode.auto, session.ClientSettings.SynchronizationMode)
        Assert.Equal(1, session.CurrentAreaChangeID)
        Assert.Equal("Arena", session.CurTargetAreaName)

        Dim ex As EVACException = Assert.Throws(Of EVACException)(Sub() Logon("gate", "wrong", 1))
        Assert.Equal(EVACException.eErrorCode.Username_or_password_incorrect, ex.errorCode)
        ex = Assert.Throws(Of EVACException)(Sub() Logon("expired", "expired1", 1))
        Assert.Equal(EVACException.eErrorCode.Password_Expired, ex.errorCode)
    End Sub

End Class
