' Inserts many image entries into BookVaultImages, one INSERT per item, on one connection.
Namespace DataController
    Public Class BookVaultImages
        Public Shared Sub StoreBookVaultImages(images As IEnumerable(Of Domain.BookVaultImage))
            Rows.Insert("BookVaultImages", "ID", images)
        End Sub
    End Class
End Namespace
