' Inserts one page image row into the Images table through Rows.
Namespace DataController
    Public Class Images
        Public Shared Sub StoreImage(i As Domain.Image)
            Rows.Insert("Images", "ID", {i})
        End Sub
    End Class
End Namespace
