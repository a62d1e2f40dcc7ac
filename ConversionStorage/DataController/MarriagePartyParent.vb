' Inserts parent rows into MarriagePartyParents, one INSERT each, on a single connection.
Namespace DataController
    Public Class MarriagePartyParent
        Public Shared Sub StoreMarriagePartyParents(parents As IEnumerable(Of Domain.MarriagePartyParent))
            Rows.Insert("MarriagePartyParents", "ID", parents)
        End Sub
    End Class
End Namespace
