' Serializable record of which AGB version a user accepted and when, with the date kept as an OLE
' Automation double that drops its DateTimeKind.
Partial Class TransDef
    <Serializable()>
    Public Structure UserAcceptedAGBTX
        Public AGBVersion As Integer
        Private _AGBAcceptanceDateUTC_OA As Double
        Public Property AGBAcceptanceDateUTC As DateTime
            Get
                Return DateTime.FromOADate(_AGBAcceptanceDateUTC_OA)
            End Get
            Set(value As DateTime)
                _AGBAcceptanceDateUTC_OA = value.ToOADate()
            End Set
        End Property
    End Structure
End Class
