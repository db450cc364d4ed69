''' <summary>
''' Groups the basic client settings with the login, area change, domain area and terminal
''' configuration response objects, so that ClientSettingsPersistor can serialize them as one XML
''' document. Each member is a plain read/write property over a private field, because XmlSerializer
''' writes only public read/write members.
''' </summary>
Public Class PersistableClientSettings
    Private _basicSettings As BasicClientSettings
    Private _loginRxData As TransDef.LoginRX
    Private _areaChanges As TransDef.AreachangeRX()
    Private _domainAreaRxData As TransDef.DomainAreaRX()
    Private _terminalConfigRxData As TransDef.TerminalConfigRX

    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor; it leaves every member Nothing,
    ''' including BasicSettings.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Creates a new BasicClientSettings from the given values; the response members stay Nothing.
    ''' </summary>
    Public Sub New(ByVal username As String, ByVal password As String, ByVal terminalNo As Integer, ByVal serverUrl As String)
        _basicSettings = New BasicClientSettings() With {.UserName = username, .Password = password, .TerminalNo = terminalNo, .ServerUrl = serverUrl}
    End Sub
    ''' <summary>
    ''' Keeps the passed instance by reference, so later changes made through it also show here.
    ''' </summary>
    Public Sub New(ByVal basicSettings As BasicClientSettings)
        _basicSettings = basicSettings
    End Sub

    ''' <summary>
    ''' BasicClientSettings.SettingsHash is read-only, so XmlSerializer leaves it out of the file,
    ''' and it is recomputed after loading.
    ''' </summary>
    Public Property BasicSettings As BasicClientSettings
        Get
            Return _basicSettings
        End Get
        Set(value As BasicClientSettings)
            _basicSettings = value
        End Set
    End Property

    Public Property LoginRxData As TransDef.LoginRX
        Get
            Return _loginRxData
        End Get
        Set(value As TransDef.LoginRX)
            _loginRxData = value
        End Set
    End Property

    Public Property AreaChanges As TransDef.AreachangeRX()
        Get
            Return _areaChanges
        End Get
        Set(value As TransDef.AreachangeRX())
            _areaChanges = value
        End Set
    End Property

    Public Property DomainAreas As TransDef.DomainAreaRX()
        Get
            Return _domainAreaRxData
        End Get
        Set(value As TransDef.DomainAreaRX())
            _domainAreaRxData = value
        End Set
    End Property

    Public Property TerminalConfig As TransDef.TerminalConfigRX
        Get
            Return _terminalConfigRxData
        End Get
        Set(value As TransDef.TerminalConfigRX)
            _terminalConfigRxData = value
        End Set
    End Property

End Class
