' Collects one recorded document from raw import values into two records. The Document d is filled
' by most setters; the inst DocumentInstrument is filled by the instrument, book, page and volume
' setters. Text goes through Text with column limits, dates through ToDate, amounts through
' ToNumber, and instrument and customer names through LookupID queries on the given SQL
' connection. Validate fits the document number last and returns d. ValidateDocInstrument stamps a
' document ID on inst and returns it, so it needs the ID the document got once saved.
Imports ConversionStorage.Domain

''' <summary>Builds a Document, and the DocumentInstrument (instrument, book, page, volume) that ValidateDocInstrument gives once the document has its ID.</summary>
Public Class DocumentsValidator
    Inherits Validator(Of Document)
    ''' <summary>
    ''' StateLen is 2, so ReturnState is only cut to two characters here. It is not looked up in
    ''' States as the state fields of the customer and marriage validators are.
    ''' </summary>
    Private Const DocNumberLen As Integer = 20, FileNumberLen As Integer = 50, NameLen As Integer = 100, CityLen As Integer = 50,
                  StateLen As Integer = 2, ZipLen As Integer = 10, UCCDescLen As Integer = 255, TitleNumberLen As Integer = 50, BookPageLen As Integer = 20
    ''' <summary>
    ''' There is one instrument record per validator, and it is ReadOnly so the reference stays
    ''' fixed while the setters fill its fields.
    ''' </summary>
    Private ReadOnly inst As New DocumentInstrument

    Public Sub setDepartmentID(ByVal value As Integer)
        d.DepartmentID = value
    End Sub

    ''' <summary>Kept as given; Validate fits it to its column.</summary>
    Public Sub setDocNumber(ByVal value As String)
        d.DocNumber = value
    End Sub

    ''' <summary>
    ''' Only the recording time takes a caller-supplied fallback. The other date setters below pass
    ''' Nothing as defaultValue to ToDate.
    ''' </summary>
    Public Sub setRecordingDateTime(ByVal value As String, ByVal format As String, ByVal defaultValue As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.RecordDateTime = ToDate(value, format, defaultValue, logs, logTemplate, isValid)
    End Sub

    Public Sub setDocumentDate(ByVal value As String, ByVal format As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.DocumentDate = ToDate(value, format, Nothing, logs, logTemplate, isValid)
    End Sub

    Public Sub setValidationDate(ByVal value As String, ByVal format As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ValidationDate = ToDate(value, format, Nothing, logs, logTemplate, isValid)
    End Sub

    Public Sub setDateReturned(ByVal value As String, ByVal format As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.DateReturned = ToDate(value, format, Nothing, logs, logTemplate, isValid)
    End Sub

    Public Sub setCreateDateTime(ByVal value As String, ByVal format As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.CreateDateTime = ToDate(value, format, Nothing, logs, logTemplate, isValid)
    End Sub

    Public Sub setLastModDateTime(ByVal value As String, ByVal format As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.LastModDateTime = ToDate(value, format, Nothing, logs, logTemplate, isValid)
    End Sub

    ''' <summary>
    ''' No isValid flag is passed here, so a file number problem cannot change the caller's flag
    ''' through this setter.
    ''' </summary>
    Public Sub setFileNumber(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.FileNumber = Text(value, FileNumberLen, logs, logTemplate)
    End Sub

    ''' <summary>
    ''' Sets isValid to True whatever it held before. A caller reading the flag after this call sees
    ''' True, even if an earlier setter had cleared it.
    ''' </summary>
    Public Sub setExempt(ByVal value As Boolean, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Exempt = value
        isValid = True
    End Sub

    Public Sub setCharged(ByVal value As Boolean, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Charged = value
        isValid = True
    End Sub

    ''' <summary>Adds value, cleaned, as a line of the notes; empty text adds nothing.</summary>
    Public Sub setNotes(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Passes 0 as the limit, where the other text setters pass a column length.
        Dim s As String = Text(value, 0, logs, logTemplate)
        If String.IsNullOrEmpty(s) Then Return
        ' A first call with "Lien" gives Notes = "Lien". A second call with "Paid" gives "Lien" &
        ' vbCrLf & "Paid".
        d.Notes = If(String.IsNullOrEmpty(d.Notes), s, d.Notes & vbCrLf & s)
    End Sub

    Public Sub setReceivedFrom(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReceivedFrom = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setReturnTo(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReturnTo = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setReturnAdd1(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReturnAdd1 = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setReturnAdd2(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReturnAdd2 = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setReturnCity(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReturnCity = Text(value, CityLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setReturnState(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReturnState = Text(value, StateLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setReturnZip(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReturnZip = Text(value, ZipLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setPages(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Pages uses the string overload of ToNumber and carries isValid. setFilingFee passes a
        ' Decimal and no flag.
        d.Pages = ToNumber(value, logs, logTemplate, isValid)
    End Sub

    ''' <summary>The filing fee is also what was paid (the receipts and fees use Paid).</summary>
    Public Sub setFilingFee(ByVal value As Decimal, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.FilingFee = ToNumber(value, logs, logTemplate)
        ' If ToNumber leaves FilingFee as Nothing, Paid falls back to 0D. A fee of 12.50 gives
        ' Paid 12.50.
        d.Paid = If(d.FilingFee, 0D)
    End Sub

    Public Sub setMortgageAmount(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.MortgageAmount = ToNumber(value, logs, logTemplate)
    End Sub

    Public Sub setConsideration(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.Consideration = ToNumber(value, logs, logTemplate, isValid)
    End Sub

    ''' <summary>The instrument looked up by name in Instruments.</summary>
    Public Sub setInstrumentName(ByVal con As SqlClient.SqlConnection, ByVal name As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' A lookup that finds no row gives 0 rather than Nothing, so this call never leaves
        ' InstrumentID empty. setInstrumentCode writes the same field, so whichever of the two
        ' runs last wins.
        inst.InstrumentID = If(LookupID(con, "SELECT ID FROM Instruments WHERE Name = @value", name, "Instrument", logs, logTemplate, isValid), 0)
    End Sub

    ''' <summary>The instrument looked up by code in Instruments.</summary>
    Public Sub setInstrumentCode(ByVal con As SqlClient.SqlConnection, ByVal code As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        inst.InstrumentID = If(LookupID(con, "SELECT ID FROM Instruments WHERE Code = @value", code, "Instrument", logs, logTemplate, isValid), 0)
    End Sub

    ''' <summary>The customer looked up by name in Customers.</summary>
    Public Sub setCustomerID(ByVal value As String, ByVal con As SqlClient.SqlConnection, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Unlike the instrument lookups, the result is kept exactly as LookupID returns it, with
        ' no 0 fallback and no isValid flag. Note that con comes second in this signature.
        d.CustomerID = LookupID(con, "SELECT ID FROM Customers WHERE CustName = @value", value, "Customer", logs, logTemplate)
    End Sub

    Public Sub setUCCDesc(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.UCCDesc = Text(value, UCCDescLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setTitleNumber(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.TitleNumber = Text(value, TitleNumberLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setReleasedBy(ByVal value As String, ByRef isValid As Boolean, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        d.ReleasedBy = Text(value, NameLen, logs, logTemplate, isValid)
    End Sub

    Public Sub setBook(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        ' Book, page and volume go to inst, not d, and share BookPageLen of 20.
        inst.Book = Text(value, BookPageLen, logs, logTemplate)
    End Sub

    Public Sub setPage(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        inst.Page = Text(value, BookPageLen, logs, logTemplate)
    End Sub

    Public Sub setVolume(ByVal value As String, ByVal logs As List(Of ConversionLog), ByVal logTemplate As ConversionLog)
        inst.Volume = Text(value, BookPageLen, logs, logTemplate)
    End Sub

    ''' <summary>The document; its number is fitted here, logged with the last template the setters were handed.</summary>
    Public Function Validate(ByVal logs As List(Of ConversionLog)) As Document
        ' Because DocNumber is fitted here rather than in setDocNumber, calling Validate twice
        ' passes the already-fitted value through Text again.
        d.DocNumber = Text(d.DocNumber, DocNumberLen, logs, lastTemplate)
        Return d
    End Function

    Public Function ValidateDocInstrument(ByVal docID As Integer) As DocumentInstrument
        ' Call this only once the document has its ID. inst still holds whatever instrument, book,
        ' page and volume the setters wrote before.
        inst.DocID = docID
        Return inst
    End Function
End Class
