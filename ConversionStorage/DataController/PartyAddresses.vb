' Inserts one party address into PartyAddresses through Rows.Insert.
Namespace DataController
    Public Class PartyAddresses
        Public Shared Sub StorePartyAddress(a As Domain.PartyAddress)
            Rows.Insert("PartyAddresses", "ID", {a})
        End Sub
    End Class
End Namespace
