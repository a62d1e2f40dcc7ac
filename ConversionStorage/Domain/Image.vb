' One page file of a document; PageNumber is an Integer, so it is written as 0 when unset and
' never as NULL.
Namespace Domain
    Public Class Image
        Public Property DocID As Integer
        Public Property RelativePath As String
        Public Property FileName As String
        Public Property PageNumber As Integer
    End Class
End Namespace
