' One row of Documents. DocID is the key the stores use: an INSERT leaves it out for the identity
' column to fill, and UpdateDocument matches on it. Nullable dates, amounts and IDs are written as
' NULL when they are Nothing. Exempt, Charged and Paid always carry a value, so an insert writes
' False or 0 for them and UpdateExistingDocFields always copies them across.
Namespace Domain
    Public Class Document
        Public Property DocID As Integer
        Public Property DepartmentID As Integer
        Public Property DocNumber As String
        Public Property RecordDateTime As Date?
        Public Property DocumentDate As Date?
        Public Property ValidationDate As Date?
        Public Property DateReturned As Date?
        Public Property CreateDateTime As Date?
        Public Property LastModDateTime As Date?
        Public Property FileNumber As String
        Public Property Exempt As Boolean
        Public Property Charged As Boolean
        Public Property Notes As String
        Public Property ReceivedFrom As String
        Public Property ReturnTo As String
        Public Property ReturnAdd1 As String
        Public Property ReturnAdd2 As String
        Public Property ReturnCity As String
        Public Property ReturnState As String
        Public Property ReturnZip As String
        Public Property Pages As Integer?
        Public Property Consideration As Decimal?
        Public Property MortgageAmount As Decimal?
        Public Property FilingFee As Decimal?
        Public Property Paid As Decimal
        Public Property CustomerID As Integer?
        Public Property UCCDesc As String
        Public Property TitleNumber As String
        Public Property ReleasedBy As String
        Public Property ReceiptID As Integer?
    End Class
End Namespace
