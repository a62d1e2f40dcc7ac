' Builds one bride or groom record field by field: each setter runs its raw value through the
' shared Validator helpers and stores the result on the MarriageParty held in d. Validate then
' hands back that same object. Text fields are cleaned and cut to the widths declared below, and a
' cut is logged and reported through isValid. The state is matched against the States table on the
' open connection, IDs and counts go through ToNumber, and dates go through ToDate. Setters may
' run in any order, but they all write to the one object, so each party needs its own validator
' instance.
Imports ConversionStorage.Domain

Public Class MarriagePartiesValidator
    Inherits Validator(Of MarriageParty)
    ''' <summary>
    ''' Widths handed to Text; longer values are cut to that many characters. SSNLen of 11 fits nine
    ''' digits with two dashes, as 123-45-6789, and Gender reuses SuffixLen, so it is held to 10
    ''' characters.
    ''' </summary>
    Private Const NameLen As Integer = 50, LongLen As Integer = 100, SuffixLen As Integer = 10, SSNLen As Integer = 11, ZipLen As Integer = 10, PhoneLen As Integer = 20

    ''' <summary>
    ''' setType stores this enum directly in d.Type with its default numbering, so Bride is 0 and
    ''' Groom is 1.
    ''' </summary>
    Public Enum [Type]
        Bride
        Groom
    End Enum

    ''' <summary>
    ''' Stored as given, with no check or log; Nothing stays Nothing.
    ''' </summary>
    Public Sub setLicenseID(ByVal value As Integer?)
        d.LicenseID = value
    End Sub

    Public Sub setType(ByVal value As [Type])
        d.Type = value
    End Sub

    ''' <summary>
    ''' Like every Text setter here, this cleans the value and cuts it to its width. isValid comes
    ''' back False only when a cut was made, and the Truncated entry is a copy of logTemplate added
    ''' through logs. A Nothing value is stored as Nothing with isValid True.
    ''' </summary>
    Public Sub setFirstName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.FirstName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setMiddleName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MiddleName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setLastName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.LastName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setSuffix(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Suffix = Text(value, SuffixLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setAltFirstName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.AltFirstName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setAltMiddleName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.AltMiddleName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setAltLastName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.AltLastName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    ''' <summary>
    ''' Kept as text, so dashes survive; a 12-character entry such as 123-45-67890 is stored as its
    ''' first 11 characters and logged as Truncated.
    ''' </summary>
    Public Sub setSSN(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.SSN = Text(value, SSNLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setBirthName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' BirthName gets LongLen (100), while the other name fields here get NameLen (50).
        d.BirthName = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setMaidenName(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MaidenName = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setPOB(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' POB and Birthplace are separate columns, both held to LongLen.
        d.POB = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setBirthplace(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Birthplace = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setStreet(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Street = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setCity(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.City = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    ''' <summary>Looked up in States.</summary>
    Public Sub setState(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' State cleans the value and looks it up by code or name. A match gives the States code
        ' with isValid True. With no match it logs Not_Found, leaves isValid False and keeps the
        ' text cut to two characters, so Ohoi is stored as Oh with a second entry for the cut. An
        ' empty value is not looked up and stays valid.
        d.State = State(con, value, logs, logTemplate, isValid)
    End Sub

    Public Sub setZip(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Text, not a number, so leading zeros survive; 12345-6789 is exactly the 10 characters
        ' ZipLen allows.
        d.Zip = Text(value, ZipLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setResidenceCounty(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ResidenceCounty = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setPrevMarriageLocation(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.PrevMarriageLocation = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setApproximateEndDate(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Free text up to 50 characters, never read as a date the way setDateEnded is.
        d.ApproximateEndDate = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setFelonyLocation(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.FelonyLocation = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setCourtType(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.CourtType = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setProofDescription(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ProofDescription = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setBirthCounty(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.BirthCounty = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setBirthCity(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.BirthCity = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setTelephoneNumber(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.TelephoneNumber = Text(value, PhoneLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setEmailAddress(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.EmailAddress = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setPreviousPartner(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.PreviousPartner = Text(value, LongLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setGender(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Held to SuffixLen, so a Gender longer than 10 characters is cut and logged.
        d.Gender = Text(value, SuffixLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setProofAge(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ProofAge = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setClassification(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Classification = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setProofTypeID(ByVal value As String)
        ' ToNumber trims the text and parses it in the current culture, accepting signs and
        ' separators. Empty or unreadable text gives Nothing. These ID setters pass no log list or
        ' template and keep no isValid, so their callers get no validity flag.
        d.ProofTypeID = ToNumber(value)
    End Sub

    Public Sub setRaceID(ByVal value As String)
        d.RaceID = ToNumber(value)
    End Sub

    Public Sub setEndReasonID(ByVal value As String)
        d.EndReasonID = ToNumber(value)
    End Sub

    Public Sub setMarriageCount(ByVal value As String)
        ' A count such as 2 is stored as 2; two is not a number and becomes Nothing.
        d.MarriageCount = ToNumber(value)
    End Sub

    Public Sub setCollege(ByVal value As String)
        d.College = ToNumber(value)
    End Sub

    Public Sub setEducation(ByVal value As String)
        d.Education = ToNumber(value)
    End Sub

    ''' <summary>A date, or text read as a date (empty: no date).</summary>
    Public Sub setDOB(ByVal value As Object)
        ' With no format and no default, a Date passes straight through and text goes to
        ' Date.TryParse in the current culture. Empty or unreadable text gives Nothing, and no log
        ' list is passed here.
        d.DOB = ToDate(value, Nothing, Nothing)
    End Sub

    ''' <summary>A date, or text read as a date (empty: no date).</summary>
    Public Sub setDateEnded(ByVal value As Object)
        d.DateEnded = ToDate(value, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Unlike the Boolean setters below, this one takes no isValid or log arguments.
    ''' </summary>
    Public Sub setHasFelonyConviction(ByVal value As Boolean)
        d.HasFelonyConviction = value
    End Sub

    Public Sub setIsFirstMarriage(ByVal value As Boolean, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' A Boolean has nothing to check, so isValid is set True and logs and logTemplate go
        ' unused. lastTemplate is also left as it was.
        d.IsFirstMarriage = value
        isValid = True
    End Sub

    Public Sub setOtherNotMarried(ByVal value As Boolean, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.OtherNotMarried = value
        isValid = True
    End Sub

    Public Sub setVoluntaryContribution(ByVal value As Boolean, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.VoluntaryContribution = value
        isValid = True
    End Sub

    Public Sub setEitherMarried(ByVal value As Boolean, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.EitherMarried = value
        isValid = True
    End Sub

    Public Sub setRelatedToApplicant(ByVal value As Boolean, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.RelatedToApplicant = value
        isValid = True
    End Sub

    Public Sub setDelinquentSupport(ByVal value As Boolean, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.DelinquentSupport = value
        isValid = True
    End Sub

    Public Sub setDivorcedLast30(ByVal value As Boolean, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.DivorcedLast30 = value
        isValid = True
    End Sub

    Public Function Validate() As MarriageParty
        ' Returns the object the setters filled, without any check of its own; later setter calls
        ' still change this same instance.
        Return d
    End Function
End Class
