' Inserts one subdivision into the Subdivisions table through Rows.
Namespace DataController
    Public Class Subdivisions
        Public Shared Sub StoreSubdivision(s As Domain.Subdivision)
            Rows.Insert("Subdivisions", "ID", {s})
        End Sub
    End Class
End Namespace
