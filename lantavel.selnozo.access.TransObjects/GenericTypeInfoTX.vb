' Serializable request and reply shapes for get-by-ID, get-list, insert/update and delete
' operations on DBDomainItem types, plus a carrier for a type name. Each TX class holds the
' request inputs and its RX partner holds the result. The type parameter ties a message to one
' item type even where no field uses it, so each closed type is a distinct message.
Imports SELNOZO.Access.TransObjects

Partial Public Class TransDef
    <Serializable()> _
    Public Class GenericTypeInfoTX
        Public TypeInfo As String
        Public Sub New()
        End Sub
    End Class

    <Serializable()> _
    Public Class GenericGetByIDTX(Of T As DBDomainItem)
        ''' <summary>
        ''' Domain scope and item key together select one item. GenericDeleteTX uses the same pair.
        ''' </summary>
        Public TargetDomainID As Integer
        Public ID As Integer
        Public Sub New()
        End Sub
    End Class

    <Serializable()> _
    Public Class GenericGetByIDRX(Of T As DBDomainItem)
        Public Result As T
        Public Sub New()
        End Sub
    End Class

    <Serializable()> _
    Public Class GenericGetListTX(Of T As DBDomainItem)
        Public TargetDomainID As Integer
        Public Sub New()
        End Sub
    End Class

    <Serializable()> _
    Public Class GenericGetListRX(Of T As DBDomainItem)
        ''' <summary>
        ''' Not initialised here, so it stays Nothing until a sender fills it.
        ''' </summary>
        Public Result As List(Of T)
        Public Sub New()
        End Sub
    End Class

    <Serializable()> _
    Public Class GenericInsUpdTX(Of T As DBDomainItem)
        Public ItemToUpdate As T
        Public Sub New()
        End Sub
    End Class

    <Serializable()> _
    Public Class GenericInsUpdRX(Of T As DBDomainItem)
        Public ResultDummy As Int32
        Public Sub New()
        End Sub
    End Class

    <Serializable()> _
    Public Class GenericDeleteTX(Of T As DBDomainItem)
        Public TargetDomainID As Integer
        Public ID As Integer
        Public Sub New()
        End Sub
    End Class

    <Serializable()> _
    Public Class GenericDeleteRX(Of T As DBDomainItem)
        Public ResultDummy As Int32
        Public Sub New()
        End Sub
    End Class

End Class
