' Links a destination DocID to the DocumentID, Department and AttachmentID text.
Namespace Domain
    Public Class ConversionKey
        Public Property DocID As Integer
        Public Property DocumentID As String
        Public Property Department As String
        Public Property AttachmentID As String
    End Class
End Namespace
