' Inserts listings into the BookVault table, one or many at a time; both methods share
' Rows.Insert, which runs one statement per item.
Namespace DataController
    Public Class BookVaultListing
        Public Shared Sub StoreBookVaultListing(l As Domain.BookVaultListing)
            Rows.Insert("BookVault", "ID", {l})
        End Sub

        Public Shared Sub StoreBookVaultListings(ls As IEnumerable(Of Domain.BookVaultListing))
            Rows.Insert("BookVault", "ID", ls)
        End Sub
    End Class
End Namespace
