' Builds one Instrument from a code and a name. Each is fitted by Text to its limit of 10 or 50,
' and problems are logged under the Instruments section.
Imports ConversionStorage.Domain

Public Class InstrumentsValidator
    Inherits Validator(Of Instrument)
    Private Const CodeLen As Integer = 10, NameLen As Integer = 50

    ''' <summary>instType names the row in the log entries.</summary>
    Public Sub setCode(ByVal code As String, ByVal instType As String, ByVal logs As List(Of ConversionLog))
        d.Code = Text(code, CodeLen, logs, New ConversionLog With {.ConversionSection = ConversionSections.Instruments.ToString, .DocNumber = instType})
    End Sub

    Public Sub setInstrumentName(ByVal name As String, ByVal logs As List(Of ConversionLog))
        ' The log template carries d.Code as its DocNumber. setCode must therefore run first for
        ' name problems to be tagged with the instrument's code.
        d.Name = Text(name, NameLen, logs, New ConversionLog With {.ConversionSection = ConversionSections.Instruments.ToString, .DocNumber = d.Code})
    End Sub

    Public Function Validate() As Instrument
        Return d
    End Function
End Class
