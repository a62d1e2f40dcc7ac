Imports ConversionStorage.Domain

''' <summary>Text cleaning and the one way every validator logs a problem.</summary>
Public Module Cleaner

    ''' <summary>
    ''' Returns text trimmed, with every character that is not printable Latin-1 (control
    ''' characters, characters above U+00FF) removed. A change beyond trimming is logged as Cleaned.
    ''' </summary>
    Public Function cleanText(ByVal text As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As String
        Dim trimmed As String = (text & "").Trim()
        Dim sb As New System.Text.StringBuilder(trimmed.Length)
        For Each c As Char In trimmed
            If (c >= " "c AndAlso c <= "~"c) OrElse (AscW(c) >= &HA0 AndAlso AscW(c) <= &HFF) Then sb.Append(c)
        Next
        Dim cleaned As String = sb.ToString.Trim()
        If cleaned <> trimmed Then AddLog(logs, logTemplate, trimmed, cleaned, "Removed characters that can't be stored", EventType.Cleaned)
        Return cleaned
    End Function

    ''' <summary>Adds to logs a copy of logTemplate (section, document number and ID kept) with the values filled.</summary>
    Public Sub AddLog(ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog, ByVal originalValue As String, ByVal newValue As String, ByVal comment As String, ByVal type As EventType)
        If logs Is Nothing Then Return
        Dim t As ConversionLog = If(logTemplate, New ConversionLog)
        logs.Add(New ConversionLog With {.ConversionSection = t.ConversionSection, .DocNumber = t.DocNumber, .DocID = t.DocID,
                 .OriginalValue = originalValue, .NewValue = newValue, .Comment = comment, .Type = type.ToString,
                 .Exception = String.Empty, .InnerException = String.Empty})
    End Sub

End Module
