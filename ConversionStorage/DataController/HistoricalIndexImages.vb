' Inserts one image entry into HistoricalIndexImages through Rows.Insert.
Namespace DataController
    Public Class HistoricalIndexImages
        Public Shared Sub StoreHistoricalIndexImage(i As Domain.HistoricalIndexImage)
            Rows.Insert("HistoricalIndexImages", "ID", {i})
        End Sub
    End Class
End Namespace
