' Inserts one listing into HistoricalIndexListings; GetHistoricalFolderID finds it again by name.
Namespace DataController
    Public Class HistoricalIndexListings
        Public Shared Sub StoreHistoricalIndexListing(l As Domain.HistoricalIndexListing)
            Rows.Insert("HistoricalIndexListings", "ID", {l})
        End Sub
    End Class
End Namespace
