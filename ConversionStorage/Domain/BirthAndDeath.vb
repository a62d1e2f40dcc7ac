' Holds one record for the BirthAndDeath table, and Rows writes each property into the column of
' the same name. The Date? fields are written as NULL when they are Nothing, while DocID, an
' Integer, is written as 0 when it was never set.
Namespace Domain
    Public Class BirthAndDeath
        Public Property DocID As Integer
        Public Property RecordType As String
        Public Property LastName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property FatherName As String
        Public Property MotherName As String
        Public Property Gender As String
        Public Property SSN As String
        Public Property BirthDate As Date?
        Public Property DeathDate As Date?
        Public Property City As String
        Public Property County As String
        Public Property PlaceOfDeath As String
        Public Property Cemetery As String
        Public Property Plot As String
        Public Property Informant As String
    End Class
End Namespace
