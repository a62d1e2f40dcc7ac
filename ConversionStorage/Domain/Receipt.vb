' One receipt; Amount is always written, while ReceiptDateTime may be stored as NULL.
Namespace Domain
    Public Class Receipt
        Public Property ReceiptNumber As String
        Public Property ReceiptDateTime As Date?
        Public Property Amount As Decimal
    End Class
End Namespace
