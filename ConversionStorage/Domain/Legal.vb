' One legal description of a document for Legals. CityID and SubdivisionID are stored as NULL when
' they are Nothing, while LegalSort, whose highest value GetLegalSort reads, is always written.
Namespace Domain
    Public Class Legal
        Public Property DocID As Integer
        Public Property CityID As Integer?
        Public Property SubdivisionID As Integer?
        Public Property Block As String
        Public Property Lot As String
        Public Property Twp As String
        Public Property Rge As String
        Public Property Sec As String
        Public Property Notes As String
        Public Property LegalSort As Integer
    End Class
End Namespace
