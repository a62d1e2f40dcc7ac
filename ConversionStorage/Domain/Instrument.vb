' A Code and Name pair; GetInstID looks instruments up by Name.
Namespace Domain
    Public Class Instrument
        Public Property Code As String
        Public Property Name As String
    End Class
End Namespace
