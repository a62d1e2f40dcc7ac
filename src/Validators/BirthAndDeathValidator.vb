' Builds one BirthAndDeath record field by field onto the inherited d. Each text setter hands the
' raw value and its column limit to the inherited Text, and each date setter hands the value,
' format and fallback to ToDate. Callers pass the same logs list, a log template and an isValid
' flag by reference through every setter except setDocID, so problems from all fields gather in
' the caller's list. Validate adds no check of its own, so every setter the caller needs should
' run before it.
Imports ConversionStorage.Domain

Public Class BirthAndDeathValidator
    Inherits Validator(Of BirthAndDeath)
    ''' <summary>
    ''' Several fields reuse a limit from another group. City and County use NameLen (50), and
    ''' Informant uses PlaceLen (100) with Cemetery and PlaceOfDeath. SSNLen is 11.
    ''' </summary>
    Private Const RecordTypeLen As Integer = 10, NameLen As Integer = 50, ParentNameLen As Integer = 100, GenderLen As Integer = 10,
                  SSNLen As Integer = 11, PlaceLen As Integer = 100, PlotLen As Integer = 50

    ''' <summary>
    ''' Stored as given. Unlike every other setter here, it takes no log list, template or isValid
    ''' flag, so it can never report a problem.
    ''' </summary>
    Public Sub setDocID(ByVal value As Integer)
        d.DocID = value
    End Sub

    ''' <summary>
    ''' isValid is ByRef and is handed straight on to Text, so whatever Text sets it to reaches the
    ''' caller's variable. Every text setter below follows this same pattern with its own limit.
    ''' </summary>
    Public Sub setRecordType(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.RecordType = Text(value, RecordTypeLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setLastName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.LastName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setFirstName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.FirstName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setMiddleName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MiddleName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setFatherName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.FatherName = Text(value, ParentNameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setMotherName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MotherName = Text(value, ParentNameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setGender(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Gender = Text(value, GenderLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setSSN(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.SSN = Text(value, SSNLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setCity(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' City and County are held to NameLen (50), the same as the person's names, not to
        ' PlaceLen (100).
        d.City = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setCounty(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.County = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setPlaceOfDeath(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.PlaceOfDeath = Text(value, PlaceLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setCemetery(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Cemetery = Text(value, PlaceLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setPlot(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Plot = Text(value, PlotLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setInformant(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Informant is held to PlaceLen (100), not to NameLen, so it allows twice the length of
        ' the name fields.
        d.Informant = Text(value, PlaceLen, logs, logTemplate, isValid)
    End Sub

    ''' <summary>
    ''' Both dates take the fallback defaultValue from the caller and hand it to ToDate with the
    ''' format. Some DocumentsValidator date setters instead always pass Nothing as the fallback.
    ''' </summary>
    Public Sub setBirthDate(ByVal value As String, ByVal format As String, ByVal defaultValue As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.BirthDate = ToDate(value, format, defaultValue, logs, logTemplate, isValid)
    End Sub

    Public Sub setDeathDate(ByVal value As String, ByVal format As String, ByVal defaultValue As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.DeathDate = ToDate(value, format, defaultValue, logs, logTemplate, isValid)
    End Sub

    ''' <summary>
    ''' Returns d as the setters left it. Nothing here reads isValid or requires any field to be
    ''' set.
    ''' </summary>
    Public Function Validate() As BirthAndDeath
        Return d
    End Function
End Class
