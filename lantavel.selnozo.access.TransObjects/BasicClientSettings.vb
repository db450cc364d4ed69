''' <summary>
''' Holds a client's server URL and login credentials; SettingsHash is computed on every read from
''' user name, terminal number and password, never from ServerUrl.
''' </summary>
Public Class BasicClientSettings
    Public ReadOnly Property SettingsHash As String
        Get
            Return Crypt2018.Hash(UserName & TerminalNo.ToString & Password)
        End Get
    End Property
    Public Property ServerUrl As String
    Public Property UserName As String
    Public Property Password As String
    Public Property TerminalNo As Integer
End Class
