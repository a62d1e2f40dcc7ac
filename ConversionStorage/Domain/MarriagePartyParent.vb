' One parent of a marriage party, tied to it by PartyID. Type is an Integer, so it is written as 0
' when never set; the brackets only let VB use Type as a name.
Namespace Domain
    Public Class MarriagePartyParent
        Public Property PartyID As Integer
        Public Property [Type] As Integer
        Public Property FullName As String
        Public Property FirstName As String
        Public Property MiddleName As String
        Public Property LastName As String
        Public Property MaidenName As String
        Public Property POB As String
        Public Property Location As String
        Public Property Address As String
        Public Property City As String
        Public Property State As String
        Public Property Zip As String
    End Class
End Namespace
