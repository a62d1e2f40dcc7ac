' Fills one MarriageLicense onto d from raw import values, each setter choosing one path. Dates go
' through ToDate with a caller-given format and fallback. Names for RecordedBy, IssuedBy and
' ReturnedBy go through the private UserID lookup against Users, and the three state fields go
' through State with the SQL connection. Yes/no fields go through the private YesNo parser, and
' other text goes through Text with one of four limits. setLicenseNumber and setHadCounseling take
' no log list; the other setters log through the caller's list and template.
Imports ConversionStorage.Domain

Public Class MarriageLicensesValidator
    Inherits Validator(Of MarriageLicense)
    ''' <summary>
    ''' NumberLen (20) serves the license number. ShortLen (50) serves titles, counties, cities and
    ''' types. LongLen (100) serves streets, locations and longer descriptions, and ZipLen (10)
    ''' serves both zips.
    ''' </summary>
    Private Const NumberLen As Integer = 20, ShortLen As Integer = 50, LongLen As Integer = 100, ZipLen As Integer = 10

    Public Sub setDocID(ByVal value As Integer)
        d.DocID = value
    End Sub

    ''' <summary>
    ''' Stored as given alongside DocID; neither ID is checked here.
    ''' </summary>
    Public Sub setRecordedDocID(ByVal value As Integer)
        d.RecordedDocID = value
    End Sub

    ''' <summary>
    ''' Takes no log list or isValid, so this field never changes the caller's flag.
    ''' </summary>
    Public Sub setLicenseNumber(ByVal value As String)
        d.LicenseNumber = Text(value, NumberLen)
    End Sub

    ''' <summary>
    ''' All five dates share this pattern. Each takes a caller-given defaultValue, which is handed
    ''' to ToDate with the format.
    ''' </summary>
    Public Sub setRecordedDate(ByVal value As String, ByVal format As String, ByVal defaultValue As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.RecordedDate = ToDate(value, format, defaultValue, logs, logTemplate, isValid)
    End Sub

    Public Sub setApplicationDate(ByVal value As String, ByVal format As String, ByVal defaultValue As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ApplicationDate = ToDate(value, format, defaultValue, logs, logTemplate, isValid)
    End Sub

    Public Sub setMarriageDate(ByVal value As String, ByVal format As String, ByVal defaultValue As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MarriageDate = ToDate(value, format, defaultValue, logs, logTemplate, isValid)
    End Sub

    Public Sub setIssueDate(ByVal value As String, ByVal format As String, ByVal defaultValue As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.IssueDate = ToDate(value, format, defaultValue, logs, logTemplate, isValid)
    End Sub

    Public Sub setReturnedDate(ByVal value As String, ByVal format As String, ByVal defaultValue As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReturnedDate = ToDate(value, format, defaultValue, logs, logTemplate, isValid)
    End Sub

    ''' <summary>
    ''' The three person setters share this helper, so they all run the same Users query by name. It
    ''' returns LookupID's nullable result unchanged and passes no isValid flag.
    ''' </summary>
    Private Function UserID(ByVal name As String, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog) As Integer?
        Return LookupID(con, "SELECT ID FROM Users WHERE Name = @value", name, "User", logs, logTemplate)
    End Function

    ''' <summary>The person looked up by name in Users.</summary>
    Public Sub setRecordedBy(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.RecordedByID = UserID(value, con, logs, logTemplate)
    End Sub

    ''' <summary>The person looked up by name in Users.</summary>
    Public Sub setIssuedBy(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.IssuedByID = UserID(value, con, logs, logTemplate)
    End Sub

    ''' <summary>The person looked up by name in Users.</summary>
    Public Sub setReturnedBy(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReturnedByID = UserID(value, con, logs, logTemplate)
    End Sub

    ''' <summary>
    ''' RecordedByTitle takes no isValid flag, unlike IssuedByTitle and ReturnedByTitle.
    ''' </summary>
    Public Sub setRecordedByTitle(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.RecordedByTitle = Text(value, ShortLen, logs, logTemplate)
    End Sub

    Public Sub setCeremonyPerformedBy(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.CeremonyPerformedBy = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setCeremonyType(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.CeremonyType = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setCeremonyCounty(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.CeremonyCounty = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setCeremonyCity(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.CeremonyCity = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    ''' <summary>Looked up in States.</summary>
    Public Sub setCeremonyState(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' The value goes to State with the connection whatever it holds, even Nothing.
        ' CustomersValidator, by contrast, skips the lookup for Nothing.
        d.CeremonyState = State(con, value, logs, logTemplate)
    End Sub

    Public Sub setMarriageType(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MarriageType = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setMarriageLocation(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MarriageLocation = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setIssuedByCounty(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.IssuedByCounty = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setIssuedByTitle(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.IssuedByTitle = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setResidenceStreet(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ResidenceStreet = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setResidenceCity(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ResidenceCity = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    ''' <summary>Looked up in States.</summary>
    Public Sub setResidenceState(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ResidenceState = State(con, value, logs, logTemplate)
    End Sub

    Public Sub setResidenceZip(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ResidenceZip = Text(value, ZipLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setMailToStreet(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MailToStreet = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setMailToCity(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MailToCity = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    ''' <summary>Looked up in States.</summary>
    Public Sub setMailToState(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MailToState = State(con, value, logs, logTemplate)
    End Sub

    Public Sub setMailToZip(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MailToZip = Text(value, ZipLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setReturnedByTitle(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReturnedByTitle = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setMaritalStatus(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MaritalStatus = Text(value, ShortLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setHowRelated(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.HowRelated = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setFiveDayWaiver(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' A value YesNo cannot read goes through the caller's list and template and is stored as
        ' Nothing.
        d.FiveDayWaiver = YesNo(value, logs, logTemplate)
    End Sub

    Public Sub setHadCounseling(ByVal value As String)
        ' Called without a log list or template, so YesNo runs with its Nothing defaults for both.
        d.HadCounseling = YesNo(value)
    End Sub

    Public Sub setAreApplicantsRelated(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.AreApplicantsRelated = YesNo(value, logs, logTemplate)
    End Sub

    ''' <summary>Y/Yes/T/True/1 and N/No/F/False/0 in any case; Nothing when empty, or when anything else (logged as Invalid_Entry).</summary>
    Private Function YesNo(ByVal value As String, Optional ByVal logs As List(Of ConversionLog) = Nothing, Optional ByVal logTemplate As ConversionLog = Nothing) As Boolean?
        ' value & "" turns Nothing into "", and Trim with ToUpperInvariant folds spaces and case.
        ' For example, " yes " becomes "YES" and gives True, while Nothing gives Nothing.
        Select Case (value & "").Trim.ToUpperInvariant
            Case "" : Return Nothing
            Case "Y", "YES", "T", "TRUE", "1" : Return True
            Case "N", "NO", "F", "FALSE", "0" : Return False
        End Select
        ' Reached only when no Case matched. The raw, untrimmed value goes to AddLog with
        ' String.Empty as the second value, and the field ends as Nothing, the same as for empty
        ' input.
        AddLog(logs, logTemplate, value, String.Empty, "Not a yes/no value", EventType.Invalid_Entry)
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns d as the setters left it; nothing here requires any field to be set.
    ''' </summary>
    Public Function Validate() As MarriageLicense
        Return d
    End Function
End Class
