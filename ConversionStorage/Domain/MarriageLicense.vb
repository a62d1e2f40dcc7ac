' One marriage license for MarriageLicenses, written in bulk by StoreLicenses with one INSERT per
' item. It has no ID property, so every property becomes a column. Every value type here is
' nullable, so a license built with only a few fields set stores NULL for all the rest.
Namespace Domain
    Public Class MarriageLicense
        ''' <summary>
        ''' Unlike most records here, DocID may be Nothing, so a license can be stored with no
        ''' document linked.
        ''' </summary>
        Public Property DocID As Integer?
        Public Property RecordedDocID As Integer?
        Public Property LicenseNumber As String
        Public Property RecordedDate As Date?
        Public Property RecordedByID As Integer?
        Public Property RecordedByTitle As String
        Public Property ApplicationDate As Date?
        Public Property MarriageDate As Date?
        Public Property CeremonyPerformedBy As String
        Public Property CeremonyType As String
        Public Property CeremonyCounty As String
        Public Property CeremonyCity As String
        Public Property CeremonyState As String
        Public Property MarriageType As String
        Public Property MarriageLocation As String
        Public Property IssueDate As Date?
        Public Property IssuedByID As Integer?
        Public Property IssuedByCounty As String
        Public Property IssuedByTitle As String
        Public Property ResidenceStreet As String
        Public Property ResidenceCity As String
        Public Property ResidenceState As String
        Public Property ResidenceZip As String
        Public Property MailToStreet As String
        Public Property MailToCity As String
        Public Property MailToState As String
        Public Property MailToZip As String
        Public Property ReturnedDate As Date?
        Public Property ReturnedByID As Integer?
        Public Property ReturnedByTitle As String
        Public Property MaritalStatus As String
        ''' <summary>
        ''' These three are Boolean?, so an unknown answer stays NULL instead of becoming False.
        ''' </summary>
        Public Property FiveDayWaiver As Boolean?
        Public Property HadCounseling As Boolean?
        Public Property AreApplicantsRelated As Boolean?
        Public Property HowRelated As String
    End Class
End Namespace
