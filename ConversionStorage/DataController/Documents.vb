Namespace DataController
    Public Class Documents
        ''' <summary>Throws when the destination refuses the row, e.g. a DocNumber already in the department.</summary>
        Public Shared Sub StoreDocument(d As Domain.Document)
            Rows.Insert("Documents", "DocID", {d})
        End Sub

        Public Shared Function GetDocument(docNumber As String, departmentId As Integer) As Domain.Document
            Return Rows.Read(Of Domain.Document)("SELECT * FROM Documents WHERE DocNumber = @p0 AND DepartmentID = @p1", docNumber, departmentId)
        End Function

        Public Shared Sub UpdateDocument(d As Domain.Document)
            Rows.Update("Documents", "DocID", d)
        End Sub
    End Class
End Namespace
