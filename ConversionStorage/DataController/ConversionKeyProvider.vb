' Inserts one conversion key row into ConversionKeys through Rows.Insert.
Namespace DataController
    Public Class ConversionKeyProvider
        Public Shared Sub StoreConversionKey(k As Domain.ConversionKey)
            Rows.Insert("ConversionKeys", "ID", {k})
        End Sub
    End Class
End Namespace
