''' <summary>
''' Adds a domain id, implemented by each subclass, to DBItem.
''' </summary>
<Serializable()>
Public MustInherit Class DBDomainItem
    Inherits DBItem

    Public MustOverride Property OVDomainID As Integer

    Protected Sub New()
        MyBase.New()
    End Sub
End Class
