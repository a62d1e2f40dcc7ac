' One witness of a license. LicenseID may be Nothing and is then stored as NULL, while
' WitnessType, an Integer, is always written.
Namespace Domain
    Public Class MarriageWitness
        Public Property LicenseID As Integer?
        Public Property WitnessType As Integer
        Public Property FullName As String
        Public Property Street As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
        Public Property Title As String
    End Class
End Namespace
