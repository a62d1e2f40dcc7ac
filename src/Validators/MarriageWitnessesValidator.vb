' Gathers a witness or officiant for a license on the MarriageWitness held in d, cutting text to
' its width and matching the state against States. Validate drops the record when nothing
' identifying was entered.
Imports ConversionStorage.Domain

Public Class MarriageWitnessesValidator
    Inherits Validator(Of MarriageWitness)
    Private Const LongLen As Integer = 100, ShortLen As Integer = 50, ZipLen As Integer = 10

    Public Enum [Type]
        ''' <summary>
        ''' None is 0 and Officiant is 1; setWitnessType stores the enum as is.
        ''' </summary>
        None
        Officiant
    End Enum

    Public Sub setLicenseID(ByVal value As Integer?)
        d.LicenseID = value
    End Sub

    Public Sub setWitnessType(ByVal value As [Type])
        d.WitnessType = value
    End Sub

    Public Sub setFullName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.FullName = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setStreet(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Street = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setCity(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.City = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    ''' <summary>Looked up in States.</summary>
    Public Sub setState(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.State = State(con, value, logs, logTemplate, isValid)
    End Sub

    Public Sub setZip(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Zip = Text(value, ZipLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setTitle(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Title = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    ''' <summary>Nothing when no name, address or title was given.</summary>
    Public Function Validate() As MarriageWitness
        ' A field left Nothing joins as an empty string, and in VB Nothing equals "". So a witness
        ' with no text fields at all gives Nothing, while one with only a Title such as Rev. is
        ' kept. LicenseID and WitnessType play no part in the test.
        Return If(d.FullName & d.Street & d.City & d.State & d.Zip & d.Title = "", Nothing, d)
    End Function
End Class
