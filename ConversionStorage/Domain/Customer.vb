' One customer for the Customers table; it has no ID property, so every property becomes an INSERT
' column.
Namespace Domain
    Public Class Customer
        Public Property CustName As String
        Public Property Address1 As String
        Public Property Address2 As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property Notes As String
    End Class
End Namespace
