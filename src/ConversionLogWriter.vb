''' <summary>Writes single entries straight to the destination's ConversionLog through ConversionStorage.</summary>
Public Class ConversionLogWriter
    ' Each entry is given its own section, so the one named here is not kept.
    Public Sub New(ByVal section As ConversionSections)
    End Sub

    Public Shared Sub LogError(ByVal docID As Integer, ByVal docNumber As String, ByVal section As ConversionSections, ByVal comment As String,
                               ByVal originalValue As String, ByVal newValue As String, ByVal exceptionText As String, ByVal innerException As String, ByVal type As EventType)
        WriteConversionLog(docID, docNumber, originalValue, newValue, exceptionText, innerException, comment, section.ToString, type.ToString)
    End Sub

    Public Shared Sub LogException(ByVal docID As Integer, ByVal docNumber As String, ByVal section As ConversionSections, ByVal comment As String, ByVal ex As Exception, ByVal type As EventType)
        LogError(docID, docNumber, section, comment, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), type)
    End Sub
End Class
