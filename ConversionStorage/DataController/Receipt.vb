' Inserts one receipt into the Receipts table through Rows.Insert.
Namespace DataController
    Public Class Receipt
        Public Shared Sub StoreReceipt(r As Domain.Receipt)
            Rows.Insert("Receipts", "ID", {r})
        End Sub
    End Class
End Namespace
