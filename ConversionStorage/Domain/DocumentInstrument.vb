Namespace Domain
    Public Class DocumentInstrument
        Public Property ID As Integer
        Public Property DocID As Integer
        Public Property InstrumentID As Integer
        Public Property Book As String
        Public Property Page As String
        Public Property Volume As String

        ''' <summary>The files' name for DocID; not a column of its own (Browsable False keeps it out of the stores).</summary>
        <System.ComponentModel.Browsable(False)>
        Public Property DocumentId As Integer
            Get
                Return DocID
            End Get
            Set(value As Integer)
                DocID = value
            End Set
        End Property
    End Class
End Namespace
