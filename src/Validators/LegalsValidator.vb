' Fills one Legal. The IDs and LegalSort are stored as given, and notes build up line by line.
' Block, Lot, Twp, Rge and Sec go through Text with their limits, together with the caller's log
' list, template and isValid flag by reference. Validate returns d unchanged.
Imports ConversionStorage.Domain

Public Class LegalsValidator
    Inherits Validator(Of Legal)
    Private Const BlockLotLen As Integer = 20, TwpRgeLen As Integer = 7, SecLen As Integer = 10

    Public Sub setDocID(ByVal value As Integer)
        d.DocID = value
    End Sub

    Public Sub setCityID(ByVal value As Integer)
        d.CityID = value
    End Sub

    Public Sub setSubdivisionID(ByVal value As Integer)
        d.SubdivisionID = value
    End Sub

    Public Sub setLegalSort(ByVal value As Integer)
        d.LegalSort = value
    End Sub

    ''' <summary>Adds value, cleaned, as a line of the notes; empty text adds nothing.</summary>
    Public Sub setNotes(ByVal value As String)
        ' No log list is passed, so note text goes through the two-argument Text with 0 as its
        ' limit.
        Dim s As String = Text(value, 0)
        If String.IsNullOrEmpty(s) Then Return
        ' A call with "Lot 4" followed by one with "Lot 5" gives "Lot 4" & vbCrLf & "Lot 5". The
        ' first call stores its text alone.
        d.Notes = If(String.IsNullOrEmpty(d.Notes), s, d.Notes & vbCrLf & s)
    End Sub

    Public Sub setBlock(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Block = Text(value, BlockLotLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setLot(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Lot = Text(value, BlockLotLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setTwp(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Twp and Rge are held to TwpRgeLen of 7, the tightest limit in this class.
        d.Twp = Text(value, TwpRgeLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setRge(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Rge = Text(value, TwpRgeLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setSec(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Sec = Text(value, SecLen, logs, logTemplate, isValid)
    End Sub

    Public Function Validate() As Legal
        Return d
    End Function
End Class
