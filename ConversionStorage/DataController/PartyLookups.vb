' Inserts one name into the PartyLookups table through Rows.
Namespace DataController
    Public Class PartyLookups
        Public Shared Sub StorePartyLookup(p As Domain.PartyLookup)
            Rows.Insert("PartyLookups", "ID", {p})
        End Sub
    End Class
End Namespace
