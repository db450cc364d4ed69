''' <summary>
''' Holds local storage configuration as public fields: database and media paths, domain, terminal
''' number and tuning options.
''' </summary>
Public Class LocalStoreSettings
    Public DomainID As Integer
    Public DbPath As String
    Public SystemGUIDString As String
    Public EnableEntryStatsCache As Boolean
    Public MediaPath As String
    Public DbOptimizationGrade As Integer
    Public TerminalNo As Integer
End Class
