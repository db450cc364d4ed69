''' <summary>
''' Empty settings type with no members to carry values.
''' </summary>
Public Class CheckInSettings
End Class
