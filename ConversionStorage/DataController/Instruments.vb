' Inserts one instrument into the Instruments table through Rows.
Namespace DataController
    Public Class Instruments
        Public Shared Sub StoreInstrument(i As Domain.Instrument)
            Rows.Insert("Instruments", "ID", {i})
        End Sub
    End Class
End Namespace
