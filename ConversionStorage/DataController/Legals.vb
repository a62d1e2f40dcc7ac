' Inserts one legal description row into the Legals table.
Namespace DataController
    Public Class Legals
        Public Shared Sub StoreLegal(l As Domain.Legal)
            Rows.Insert("Legals", "ID", {l})
        End Sub
    End Class
End Namespace
