''' <summary>
''' Holds valid and invalid ticket counts from analysing a ruleset: one AreaChangeAnalysis per area
''' change, with counts per rule type and criterion and per event, a two-level map of tickets not
''' covered, and four overall totals. It is plain serializable data with no logic. Every collection
''' is created empty with its instance, so a new object can be filled without null checks.
''' </summary>
<Serializable()> _
Public Class EventRulesetAnalysisItem
    Public AreaChanges As New List(Of AreaChangeAnalysis)

    <Serializable()> _
    Public Class AreaChangeAnalysis
        Public SourceAreaID As Integer
        Public TargetAreaID As Integer

        Public SourceAreaName As String
        Public TargetAreaName As String

        Public AreaChangeID As Integer
        Public AreaChangeName As String

        Public AllTicketsOneWay As Boolean
        Public AllTicketsTwoWay As Boolean

        ''' <summary>
        ''' Dictionary with Key=eRuleTyp, and inner dictionary is CriteriumID, anr RuleDetails
        ''' </summary>
        Public RuleDetails As New Dictionary(Of String, Dictionary(Of Integer, RuleDetails))

        ''' <summary>
        ''' Key is EventID, ValidAndInvalid is the result
        ''' </summary>
        Public EventDetails As New Dictionary(Of Integer, ValidAndInvalid)
    End Class


    <Serializable()> _
    Public Class RuleDetails
        Public ValidTicketCount As Integer
        Public InvalidTicketCount As Integer

        Public RuleType As RuleSetItem.eRuleType
        Public Criterium As String
    End Class

    <Serializable()> _
    Public Class ValidAndInvalid
        Public ValidTicketCount As Integer
        Public InvalidTicketCount As Integer
    End Class

    ''' <summary>
    ''' Integer outer key, then a NotCoveredTicketKey mapped to counts. Because the key is a
    ''' Structure, it uses value equality over all its fields, so two tickets that differ only in,
    ''' say, OrderID get separate entries.
    ''' </summary>
    Public NotCoveredTickets As New Dictionary(Of Integer, Dictionary(Of NotCoveredTicketKey, ValidAndInvalid))

    <Serializable()> _
    Public Structure NotCoveredTicketKey
        Public EventID As Integer

        Public DiscountNo As Integer
        Public DiscountName As String

        Public CatNo As Integer
        Public CatText As String

        Public TSAreaID As String
        Public TSEntryText As String
        Public TSAreaText As String
        Public TSSeatInfo As String

        Public OrderID As String

        Public VenueCode As String
        Public ZSN As String
    End Structure

    Public TotalCoveredValidTicketCount As Integer
    Public TotalCoveredInValidTicketCount As Integer
    Public TotalNotCoveredValidTicketCount As Integer
    Public TotalNotCoveredInValidTicketCount As Integer
End Class
