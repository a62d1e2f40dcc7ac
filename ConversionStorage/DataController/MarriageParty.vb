' Inserts marriage parties into MarriageParties; the two StoreMarriageParties overloads take one
' party or many, and both use Rows.Insert.
Namespace DataController
    Public Class MarriageParty
        Public Shared Sub StoreMarriageParties(party As Domain.MarriageParty)
            Rows.Insert("MarriageParties", "ID", {party})
        End Sub

        Public Shared Sub StoreMarriageParties(parties As IEnumerable(Of Domain.MarriageParty))
            Rows.Insert("MarriageParties", "ID", parties)
        End Sub
    End Class
End Namespace
