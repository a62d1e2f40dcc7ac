' Inserts one customer into the Customers table through Rows.Insert.
Namespace DataController
    Public Class Customers
        Public Shared Sub StoreCustomer(c As Domain.Customer)
            Rows.Insert("Customers", "ID", {c})
        End Sub
    End Class
End Namespace
