' A subdivision Name and Code; GetSubID looks it up by Name.
Namespace Domain
    Public Class Subdivision
        Public Property Name As String
        Public Property Code As String
    End Class
End Namespace
