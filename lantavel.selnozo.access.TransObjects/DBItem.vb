''' <summary>
''' Root of the persisted transfer objects. It keeps an id, a number and a UTC update time, and
''' requires subclasses to supply OVUpdateDate. Some subclasses map it onto UpdateDateUTC and others
''' store it separately. Key is Id as text, so an unsaved item with Id 0 has key "0".
''' </summary>
<Serializable()>
Public MustInherit Class DBItem
    Implements IModel

    Private _itemID As Integer
    Private _itemNr As Integer
    Private _UpdateDateUTC As Date

    Public MustOverride Property OVUpdateDate As Date

    Protected Sub New()
        MyBase.New()
    End Sub

    Public Property Id As Integer Implements IModel.Id
        Get
            Return Me._itemID
        End Get
        Set(value As Integer)
            Me._itemID = value
        End Set
    End Property

    Public Property Nr As Integer
        Get
            Return Me._itemNr
        End Get
        Set(value As Integer)
            Me._itemNr = value
        End Set
    End Property

    Public Property UpdateDateUTC As Date
        Get
            Return Me._UpdateDateUTC
        End Get
        Set(value As Date)
            Me._UpdateDateUTC = value
        End Set
    End Property

    Public Overridable ReadOnly Property Key As String Implements IModel.Key
        Get
            Return Me.Id.ToString()
        End Get
    End Property
End Class
