' One image file entry for HistoricalIndexImages, tied to a listing by IndexListingID.
Namespace Domain
    Public Class HistoricalIndexImage
        Public Property IndexListingID As Integer
        Public Property FileName As String
        Public Property RelativePath As String
        Public Property PageNumber As Integer?
    End Class
End Namespace
