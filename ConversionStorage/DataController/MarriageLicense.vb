' Inserts many licenses into MarriageLicenses, one INSERT per license.
Namespace DataController
    Public Class MarriageLicense
        Public Shared Sub StoreLicenses(licenses As IEnumerable(Of Domain.MarriageLicense))
            Rows.Insert("MarriageLicenses", "ID", licenses)
        End Sub
    End Class
End Namespace
