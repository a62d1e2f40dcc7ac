' An address for one party, linked by PartyID; strings left as Nothing are stored as NULL.
Namespace Domain
    Public Class PartyAddress
        Public Property PartyID As Integer
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
    End Class
End Namespace
