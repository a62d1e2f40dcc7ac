' A named HistoricalIndexListings entry; a ParentID of Nothing is stored as NULL, which
' GetHistoricalFolderID treats as 0.
Namespace Domain
    Public Class HistoricalIndexListing
        Public Property Name As String
        Public Property ParentID As Integer?
    End Class
End Namespace
