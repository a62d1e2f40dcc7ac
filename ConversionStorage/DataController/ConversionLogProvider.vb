' Inserts log entries into ConversionLog, one INSERT per entry, on one connection.
Namespace DataController
    Public Class ConversionLogProvider
        Public Shared Sub StoreConversionLogs(logs As IEnumerable(Of Domain.ConversionLog))
            Rows.Insert("ConversionLog", "ID", logs)
        End Sub
    End Class
End Namespace
