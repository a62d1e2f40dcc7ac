' Inserts, reads and updates DocInstruments rows through Rows, keyed on ID: GetDocInstrument fills
' the first row with that ID or gives Nothing, and UpdateDocumentInstrument rewrites every other
' column where ID matches.
Namespace DataController
    Public Class DocumentInstruments
        Public Shared Sub StoreDocumentInstrument(i As Domain.DocumentInstrument)
            Rows.Insert("DocInstruments", "ID", {i})
        End Sub

        Public Shared Function GetDocInstrument(id As Integer) As Domain.DocumentInstrument
            Return Rows.Read(Of Domain.DocumentInstrument)("SELECT * FROM DocInstruments WHERE ID = @p0", id)
        End Function

        Public Shared Sub UpdateDocumentInstrument(i As Domain.DocumentInstrument)
            Rows.Update("DocInstruments", "ID", i)
        End Sub
    End Class
End Namespace
