' One row for the ConversionLog table. The brackets only let VB accept these names as properties;
' the columns that Rows writes are plain Exception and Type.
Namespace Domain
    Public Class ConversionLog
        Public Property DocID As Integer
        Public Property DocNumber As String
        Public Property OriginalValue As String
        Public Property NewValue As String
        Public Property [Exception] As String
        Public Property InnerException As String
        Public Property Comment As String
        Public Property ConversionSection As String
        Public Property [Type] As String
    End Class
End Namespace
