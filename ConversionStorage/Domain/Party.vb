' One party name on a document, linked through DocumentID rather than DocID.
Namespace Domain
    Public Class Party
        Public Property DocumentID As Integer
        Public Property PartyName As String
        Public Property PartyType As Integer
        Public Property SortOrder As Integer
    End Class
End Namespace
