' Inserts one party row into the Parties table through Rows.
Namespace DataController
    Public Class Parties
        Public Shared Sub StoreParty(p As Domain.Party)
            Rows.Insert("Parties", "ID", {p})
        End Sub
    End Class
End Namespace
