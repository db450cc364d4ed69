''' <summary>
''' Describes a customer issue as a title, a summary and a list of attached files. Its domain id and
''' update time live only in its own fields, not in any separate DomainID property.
''' </summary>
Public Class CustomerIssueItem
    Inherits DBDomainItem
    Private _OVDomainID As Integer
    Private _OVUpdateDate As DateTime
    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides Property OVDomainID() As Integer
        Get
            Return Me._OVDomainID
        End Get
        Set(value As Integer)
            Me._OVDomainID = value
        End Set
    End Property

    Public Overrides Property OVUpdateDate() As Date
        Get
            Return Me._OVUpdateDate
        End Get
        Set(value As Date)
            Me._OVUpdateDate = value
        End Set
    End Property
    Private _Title As String
    Private _Summary As String
    ''' <summary>
    ''' Not initialised, so Files is Nothing until a list is assigned.
    ''' </summary>
    Private _Files As List(Of CustomerIssueFile)

    Public Property Title As String
        Get
            Return Me._Title
        End Get
        Set(value As String)
            Me._Title = value
        End Set
    End Property
    Public Property Summary As String
        Get
            Return Me._Summary
        End Get
        Set(value As String)
            Me._Summary = value
        End Set
    End Property
    Public Property Files As List(Of CustomerIssueFile)
        Get
            Return Me._Files
        End Get
        Set(value As List(Of CustomerIssueFile))
            Me._Files = value
        End Set
    End Property
End Class

''' <summary>
''' Plain pair of raw file bytes and a name; both fields stay Nothing unless set.
''' </summary>
Public Class CustomerIssueFile
    Public Contents As Byte()
    Public FileName As String
End Class
