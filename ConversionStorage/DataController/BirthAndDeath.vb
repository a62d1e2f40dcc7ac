' Inserts one record into the BirthAndDeath table through Rows.Insert.
Namespace DataController
    Public Class BirthAndDeath
        Public Shared Sub StoreBirthAndDeath(b As Domain.BirthAndDeath)
            Rows.Insert("BirthAndDeath", "ID", {b})
        End Sub
    End Class
End Namespace
