''' <summary>
''' LOCAL Version
''' </summary>
<Serializable()> _
Public Class LocalEventItem
Inherits EventItem

End Class
