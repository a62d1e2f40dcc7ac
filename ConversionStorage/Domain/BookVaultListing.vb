' A named BookVault entry; a ParentID of Nothing is stored as NULL.
Namespace Domain
    Public Class BookVaultListing
        Public Property Name As String
        Public Property ParentID As Integer?
    End Class
End Namespace
