' Inserts witness rows into MarriageWitnesses, one INSERT each, on a single connection.
Namespace DataController
    Public Class MarriageWitness
        Public Shared Sub StoreMarriageWitnesses(witnesses As IEnumerable(Of Domain.MarriageWitness))
            Rows.Insert("MarriageWitnesses", "ID", witnesses)
        End Sub
    End Class
End Namespace
