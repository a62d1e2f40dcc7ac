' One image file entry for BookVaultImages; a PageNumber left as Nothing is stored as NULL.
Namespace Domain
    Public Class BookVaultImage
        Public Property BookVaultListingID As Integer
        Public Property FileName As String
        Public Property RelativePath As String
        Public Property PageNumber As Integer?
    End Class
End Namespace
