''' <summary>
''' A serializable set of feedback rules. Each FeedbackRuleItem pairs a rule type and criterion text
''' with a scan scope, an RGB colour, sound and image media IDs and discount flags. The set's Equals
''' compares two sets item by item: it matches items by Id and then calls FeedbackRuleItem.Equals,
''' so list order does not matter. Both classes override OVDomainID and OVUpdateDate from
''' DBDomainItem, and both turn a zero-tick update date into a UTC one.
''' </summary>
<Serializable()> _
Public Class FeedbackRuleSet
    Inherits DBDomainItem

    ''' <summary>
    ''' The values name the attributes a rule can match. Unset comes first, so it is the default (0)
    ''' of a new item's FeedbackRuleType.
    ''' </summary>
    Public Enum eFeedbackRuleType
        Unset
        ALLOTHER
        DISCOUNTNR
        DISCOUNTNAME
        CATEGORYNR
        CATEGORYNAME
        TS_AREAID
        TS_ENTRYTEXT
        TS_AREATEXT
        TS_SeatInfo
        OrderID
        EventID
        ZSN
    End Enum

    ''' <summary>
    ''' Unset is first, so a new item's Scope defaults to it (0).
    ''' </summary>
    Public Enum eFeedbackRuleScope
        Unset
        AllScans
        AllOKScans
        AllNOKScans
    End Enum

    ''' <summary>
    ''' One rule: what it matches (FeedbackRuleType plus Criterium), when it applies (Scope,
    ''' Active), and the colour, media and discount settings tied to it.
    ''' </summary>
    <Serializable()> _
    Public Class FeedbackRuleItem
        Inherits DBDomainItem

        Public Class FeedbackRuleItemComparer
            Implements System.Collections.Generic.IComparer(Of FeedbackRuleItem)
            Public Overloads Function Compare(x As FeedbackRuleItem, y As FeedbackRuleItem) As Integer Implements System.Collections.Generic.IComparer(Of FeedbackRuleItem).Compare
                ' Sorts ascending by Nr. For example, Nr 3 against Nr 5 gives -2, so the Nr 3 rule
                ' comes first.
                Return x.Nr - y.Nr
            End Function
        End Class

        ''' <summary>
        ''' Backs both DomainID and OVDomainID, so setting either one changes the other.
        ''' </summary>
        Private _DomainID As Integer

        Private _FeedbackRuleType As eFeedbackRuleType
        Private _Criterium As String
        Private _Active As Boolean
        Private _Scope As eFeedbackRuleScope
        Private _RGB As Integer

        Private _SoundMediaID As Integer
        Private _ImageMediaID As Integer
        Private _TreatAsDiscounted As Boolean

        ''' <summary>
        ''' The media names are not part of Equals, so two items that differ only in these names
        ''' compare equal.
        ''' </summary>
        Private _SoundMediaName As String
        Private _ImageMediaName As String

        Public Property RequireConfirmationForDiscounts As Boolean
        Public Property UpgradeTicketPLMustMatch As Boolean

        ''' <summary>
        ''' Compares every setting except the media names, Id and update date; Nr comes from the
        ''' base class. Any object that is not a FeedbackRuleItem, including Nothing, gives False.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf (obj) Is FeedbackRuleItem Then Return False
            With CType(obj, FeedbackRuleItem)
                If .Active <> _Active Then Return False
                ' VB's string <> treats Nothing and an empty string as equal, so a missing
                ' Criterium matches an empty one.
                If .Criterium <> _Criterium Then Return False
                If .DomainID <> _DomainID Then Return False
                If .Nr <> Nr Then Return False
                If .Scope <> Scope Then Return False
                If .ImageMediaID <> ImageMediaID Then Return False
                If .SoundMediaID <> SoundMediaID Then Return False
                If .RGB <> RGB Then Return False
                If .TreatAsDiscounted <> TreatAsDiscounted Then Return False
                If .RequireConfirmationForDiscounts <> RequireConfirmationForDiscounts Then Return False
                If .UpgradeTicketPLMustMatch <> UpgradeTicketPLMustMatch Then Return False
                If .FeedbackRuleType <> FeedbackRuleType Then Return False
            End With
            Return True
        End Function

        Public Property Scope As eFeedbackRuleScope
            Get
                Return _Scope
            End Get
            Set(value As eFeedbackRuleScope)
                _Scope = value
            End Set
        End Property
        Public Property RGB As Integer
            Get
                Return _RGB
            End Get
            Set(value As Integer)
                _RGB = value
            End Set
        End Property


        Public Property SoundMediaID As Integer
            Get
                Return _SoundMediaID
            End Get
            Set(value As Integer)
                _SoundMediaID = value
            End Set
        End Property
        Public Property ImageMediaID As Integer
            Get
                Return _ImageMediaID
            End Get
            Set(value As Integer)
                _ImageMediaID = value
            End Set
        End Property

        Public Property TreatAsDiscounted As Boolean
            Get
                Return _TreatAsDiscounted
            End Get
            Set(value As Boolean)
                _TreatAsDiscounted = value
            End Set
        End Property

        Public Property SoundMediaName As String
            Get
                Return _SoundMediaName
            End Get
            Set(value As String)
                _SoundMediaName = value
            End Set
        End Property
        Public Property ImageMediaName As String
            Get
                Return _ImageMediaName
            End Get
            Set(value As String)
                _ImageMediaName = value
            End Set
        End Property


#Region "Domain Members"
        Public Property DomainID As Integer
            Get
                Return _DomainID
            End Get
            Set(value As Integer)
                _DomainID = value
            End Set
        End Property

        Public Property FeedbackRuleType As eFeedbackRuleType
            Get
                Return _FeedbackRuleType
            End Get
            Set(value As eFeedbackRuleType)
                _FeedbackRuleType = value
            End Set
        End Property

        Public Property Criterium As String
            Get
                Return _Criterium
            End Get
            Set(value As String)
                _Criterium = value
            End Set
        End Property

        Public Property Active As Boolean
            Get
                Return _Active
            End Get
            Set(value As Boolean)
                _Active = value
            End Set
        End Property

        ''' <summary>
        ''' Uses the same backing field as DomainID.
        ''' </summary>
        Public Overrides Property OVDomainID As Integer
            Get
                Return _DomainID
            End Get
            Set(value As Integer)
                _DomainID = value
            End Set
        End Property

        Public Overrides Property OVUpdateDate As Date
            Get
                Return UpdateDateUTC
            End Get
            Set(value As Date)
                ' A zero-tick date of any Kind is replaced by a zero-tick date of Kind Utc; for
                ' example, an unspecified Date.MinValue becomes a UTC one. Other values are stored
                ' unchanged.
                If value.Ticks = 0 Then
                    UpdateDateUTC = New Date(0, DateTimeKind.Utc)
                Else
                    UpdateDateUTC = value
                End If
            End Set
        End Property
#End Region

    End Class

    ''' <summary>
    ''' Starts as an empty list, but the setter accepts Nothing, which Equals handles explicitly.
    ''' </summary>
    Private _FeedbackRuleList As New List(Of FeedbackRuleItem)

    Public Property FeedbackRuleList() As List(Of FeedbackRuleItem)
        Get
            Return Me._FeedbackRuleList
        End Get
        Set(ByVal value As List(Of FeedbackRuleItem))
            Me._FeedbackRuleList = value
        End Set
    End Property

    ''' <summary>
    ''' Two sets are equal when both lists are Nothing, or when they have the same count and each
    ''' item here finds an equal item with the same Id in the other list. Example: [Id 1, Id 2] and
    ''' [Id 2, Id 1] with matching contents are equal. OVDomainID and the update date are ignored.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf (obj) Is FeedbackRuleSet Then Return False
        With CType(obj, FeedbackRuleSet)
            If .FeedbackRuleList Is Nothing AndAlso FeedbackRuleList Is Nothing Then
                Return True
            ElseIf .FeedbackRuleList Is Nothing OrElse FeedbackRuleList Is Nothing Then
                Return False
            ElseIf .FeedbackRuleList.Count <> FeedbackRuleList.Count Then
                Return False
            End If
            For Each eachItem In FeedbackRuleList
                Dim found As Boolean = False
                For Each otherSideItem In .FeedbackRuleList
                    If otherSideItem.Id = eachItem.Id Then
                        found = True
                        ' The first Id match decides: if it differs, the comparison ends with
                        ' False, even if a later item has the same Id.
                        If Not otherSideItem.Equals(eachItem) Then Return False
                        Exit For
                    End If
                Next
                If Not found Then Return False
            Next
        End With
        Return True
    End Function

    Public Sub New()

    End Sub

#Region "Domain Members"
    ''' <summary>
    ''' The set has its own backing field, independent of its items' DomainID values.
    ''' </summary>
    Private _OVDomainID As Integer
    Public Overrides Property OVDomainID As Integer
        Get
            Return _OVDomainID
        End Get
        Set(value As Integer)
            _OVDomainID = value
        End Set
    End Property

    Public Overrides Property OVUpdateDate As Date
        Get
            Return UpdateDateUTC
        End Get
        Set(value As Date)
            ' Same zero-tick normalisation as on FeedbackRuleItem.
            If value.Ticks = 0 Then
                UpdateDateUTC = New Date(0, DateTimeKind.Utc)
            Else
                UpdateDateUTC = value
            End If

        End Set
    End Property
#End Region
End Class
