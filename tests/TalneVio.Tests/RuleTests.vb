' Tests the validators, look-up helpers, document store, conversion log writer and image-file
' helper directly, without running a whole job. xUnit builds a new class instance for each test,
' so the constructor's Reset runs before every test, and the shared collection keeps these tests
' from running in parallel with the other classes that use it. Setters on DocumentsValidator take
' a list of ConversionLog and a template entry. The tests check that a setter appends a filled
' copy of the template and leaves the template itself unchanged, and that Validate later returns
' the fitted values. The store tests read rows back through StandIn to confirm what reached the
' database.
Imports ConversionStorage
Imports ConversionStorage.Domain

' The rules and error paths the jobs rest on: cleaning and fitting text, dates and numbers, look-ups,
' notes, the document store and its refusals, the conversion log, and the file helpers.
<Collection("stand-in")>
Public Class RuleTests
    Public Sub New()
        ' The store test asserts exactly one ConversionLog row and the look-up test reads the only
        ' Documents row, so each test depends on starting from the state Reset leaves.
        StandIn.Reset()
    End Sub

    Private Shared Function Template() As ConversionLog
        ' Each setter call is given a fresh template, so no call can see a template changed by an
        ' earlier one. DocID 7 comes back as the string "7" in AssertLog.
        Return New ConversionLog With {.ConversionSection = ConversionSections.Documents.ToString, .DocNumber = "2024-7", .DocID = 7}
    End Function

    ' The log entry a setter added: a copy of the template with its type and values.
    Private Shared Sub AssertLog(log As ConversionLog, type As EventType, original As String, newValue As String)
        ' All six fields are compared as one string array, so a failure shows every field at once.
        ' DocID goes through CStr because the array holds strings.
        Assert.Equal({"Documents", "2024-7", "7", type.ToString, original, newValue},
                     {log.ConversionSection, log.DocNumber, CStr(log.DocID), log.Type, log.OriginalValue, log.NewValue})
    End Sub

    <Fact> Public Sub CleanTextTrimsAndLogsOnlyRemovedCharacters()
        Dim logs As New List(Of ConversionLog), t = Template()
        ' Leading spaces, trailing spaces and the tab are only trimmed, and trimming on its own
        ' adds no log entry.
        Assert.Equal("Smith, John", cleanText("  Smith, John " & vbTab, logs, t))
        Assert.Empty(logs)
        ' ChrW(1) and ChrW(&H2603) are both removed and the inner spaces stay, so the trimmed "
        ' A?no? Nuevo " becomes "Ano Nuevo".
        Assert.Equal("Ano Nuevo", cleanText(" A" & ChrW(1) & "no" & ChrW(&H2603) & " Nuevo ", logs, t))
        ' The logged original is the trimmed input that still holds both removed characters.
        ' Trimming therefore happens before the comparison that decides whether to log.
        AssertLog(Assert.Single(logs), EventType.Cleaned, "A" & ChrW(1) & "no" & ChrW(&H2603) & " Nuevo", "Ano Nuevo")
        ' The entry is a new object and the template's Type stays Nothing, so one template can
        ' serve many setters without carrying the last event type.
        Assert.NotSame(t, logs(0))
        Assert.Null(t.Type)
    End Sub

    <Fact> Public Sub TextSetterCutsToItsColumn()
        Dim logs As New List(Of ConversionLog), ok As Boolean = True
        Dim v As New DocumentsValidator, city = New String("x"c, 60)
        ' A 60-character city does not fit the 50-character ReturnCity field. The setter sets ok
        ' to False, and Validate returns the first 50 characters, which the Truncated entry also
        ' records as its new value.
        v.setReturnCity(city, ok, logs, Template())
        Assert.False(ok)
        Assert.Equal(50, v.Validate(logs).ReturnCity.Length)
        AssertLog(logs(0), EventType.Truncated, city, city.Substring(0, 50))
        ' ok is reassigned on every call: after the failed city, a fitting name sets it back to
        ' True.
        v.setReturnTo("Smith", ok, logs, Template())
        Assert.True(ok)
        ' Validate fits the number to its column with the last template.
        v.setDocNumber(New String("1"c, 25))
        Assert.Equal(New String("1"c, 20), v.Validate(logs).DocNumber)
        ' The city was already cut and logged by its setter, so the earlier Validate added
        ' nothing. Cutting the document number is the only entry Validate adds, which makes two in
        ' all.
        Assert.Equal(2, logs.Count)
    End Sub

    <Fact> Public Sub DateAndNumberSettersFallBackAndLog()
        Dim logs As New List(Of ConversionLog), ok As Boolean
        Dim v As New DocumentsValidator
        ' The format is passed with each call. "20240305" under yyyyMMdd is read back below as 5
        ' March 2024.
        v.setDocumentDate("20240305", "yyyyMMdd", ok, logs, Template())
        Assert.True(ok)
        ' Month 31 cannot parse, so the setter uses the default passed in and logs Invalid_Entry
        ' with that default as the new value. Validate shows the fallback as 1 January 1800.
        v.setRecordingDateTime("31/31/2024", modMain.DATE_FORMAT_TIME, modMain.DEFAULT_DATE, ok, logs, Template())
        Assert.False(ok)
        AssertLog(Assert.Single(logs), EventType.Invalid_Entry, "31/31/2024", modMain.DEFAULT_DATE)
        ' An unparsable date with no default is still logged, making two entries, and Validate
        ' leaves ValidationDate Nothing.
        v.setValidationDate("junk", modMain.DATE_FORMAT, ok, logs, Template())
        Assert.Equal(2, logs.Count)
        ' An empty date is not an error: ok is True, nothing is logged, and DateReturned stays
        ' Nothing.
        v.setDateReturned("", modMain.DATE_FORMAT, ok, logs, Template())
        Assert.True(ok)
        Assert.Equal(2, logs.Count)
        ' A non-numeric page count logs Invalid_Entry with an empty new value, and Pages stays
        ' Nothing.
        v.setPages("three", ok, logs, Template())
        Assert.False(ok)
        AssertLog(logs(2), EventType.Invalid_Entry, "three", "")
        ' The dollar sign and the thousands separator are accepted, so 1234.5 is stored with no
        ' entry and the count stays at three after Validate.
        v.setConsideration("$1,234.50", ok, logs, Template())
        Dim d = v.Validate(logs)
        Assert.Equal(Of Date?)(#3/5/2024#, d.DocumentDate)
        Assert.Equal(Of Date?)(#1/1/1800#, d.RecordDateTime)
        Assert.Null(d.ValidationDate)
        Assert.Null(d.DateReturned)
        Assert.Null(d.Pages)
        Assert.Equal(1234.5D, d.Consideration.Value)
        Assert.Equal(3, logs.Count)
    End Sub

    <Fact> Public Sub LookUpsFindAndMiss()
        StandIn.Dest("INSERT INTO Instruments (Code, Name) VALUES ('WD', 'WARRANTY DEED')")
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber) VALUES (1, 'D-1')")
        StandIn.Dest("INSERT INTO ConversionKeys (DocID, DocumentID) VALUES (5, 'OLD-9')")
        ' IDs are read back rather than assumed because the destination assigns them.
        Dim wd = CInt(StandIn.Dest("SELECT ID FROM Instruments WHERE Code = 'WD'")), doc = CInt(StandIn.Dest("SELECT DocID FROM Documents"))
        ' Two image pages and two type-1 parties give this document a page count of 2 and a last
        ' sort order of 2. Nothing exists for doc + 1 or for party type 2, and both of those
        ' return 0.
        StandIn.Dest("INSERT INTO Images (DocID, PageNumber) VALUES (@p0, 1), (@p0, 2)", doc)
        StandIn.Dest("INSERT INTO Parties (DocumentID, PartyType, SortOrder) VALUES (@p0, 1, 1), (@p0, 1, 2)", doc)
        Using con = StandIn.Connection("TalneVio")
            Dim logs As New List(Of ConversionLog), ok As Boolean
            Dim v As New DocumentsValidator
            ' The surrounding spaces do not stop " WD " from matching the WD instrument.
            v.setInstrumentCode(con, " WD ", ok, logs, Template())
            Assert.True(ok)
            ' The found ID is held in the validator until ValidateDocInstrument builds the
            ' DocumentInstrument for the DocID passed in (9 here).
            Assert.Equal(wd, v.ValidateDocInstrument(9).InstrumentID)
            ' A fresh validator ensures the name look-up cannot reuse the ID that the code look-up
            ' found.
            v = New DocumentsValidator
            v.setInstrumentName(con, "WARRANTY DEED", ok, logs, Template())
            Assert.Equal(wd, v.ValidateDocInstrument(9).InstrumentID)
            Assert.Empty(logs)
            ' On the reused validator, a missing name sets ok False and replaces the earlier ID
            ' with 0. It logs Not_Found with an empty new value, while the earlier successful
            ' look-ups logged nothing.
            v.setInstrumentName(con, "NO SUCH", ok, logs, Template())
            Assert.False(ok)
            Assert.Equal(0, v.ValidateDocInstrument(9).InstrumentID)
            AssertLog(Assert.Single(logs), EventType.Not_Found, "NO SUCH", "")

            ' The values pair up as a hit followed by a miss, and each miss returns 0 rather than
            ' throwing. GetDocID with department 2 misses because D-1 is stored under department
            ' 1.
            Assert.Equal({1, 0, wd, 0, doc, 0, 5, 0, 2, 0, 2, 0},
                         {GetDepartmentID(con, "Recorder"), GetDepartmentID(con, "Nowhere"), GetInstID(con, "WARRANTY DEED"), GetInstID(con, "NO SUCH"),
                          GetDocID(con, "D-1", 1), GetDocID(con, "D-1", 2), GetKeyId(con, "OLD-9"), GetKeyId(con, "OLD-0"),
                          GetDocPages(con, doc), GetDocPages(con, doc + 1), GetPartySort(con, doc, 1), GetPartySort(con, doc, 2)})
        End Using
        ' A DataTable reader tests GetDataField without a database. Text is trimmed, and both an
        ' empty column name and DBNull give an empty string.
        Dim t As New DataTable
        t.Columns.Add("A") : t.Columns.Add("B")
        t.Rows.Add(" x ", DBNull.Value)
        Using r = t.CreateDataReader()
            r.Read()
            Assert.Equal({"x", "", ""}, {GetDataField(r, "A"), GetDataField(r, ""), GetDataField(r, "B")})
        End Using
    End Sub

    <Fact> Public Sub NotesAddALineEachTime()
        Dim v As New DocumentsValidator, l As New LegalsValidator
        ' The empty middle note adds nothing, so the two remaining notes join with one CrLf and no
        ' blank or trailing line.
        For Each s In {"first", "", "second"}
            v.setNotes(s, New List(Of ConversionLog), Template())
            l.setNotes(s)
        Next
        ' Validate is given Nothing for the log list and still returns the notes.
        Assert.Equal("first" & vbCrLf & "second", v.Validate(Nothing).Notes)
        Assert.Equal("first" & vbCrLf & "second", l.Validate().Notes)
    End Sub

    <Fact> Public Sub StoredDocumentsReadBackAndDuplicatesAreRefused()
        ' RecordDateTime carries seconds, so the read-back checks that the full time survives, not
        ' only the date.
        Dim doc As New Document With {.DepartmentID = 1, .DocNumber = "2024-1", .RecordDateTime = #3/5/2024 2:07:09 PM#, .Exempt = True,
                                      .ReturnTo = "Smith", .Pages = 3, .Consideration = 1234.5D, .Paid = 12.25D}
        Using con = StandIn.Connection("TalneVio")
            Dim id = modMain.InsertDocRecord(con, doc)
            Assert.True(id > 0)
            ' GetDocument finds the row by number and department without being given con.
            Dim got = DataController.Documents.GetDocument("2024-1", 1)
            Assert.Equal(id, got.DocID)
            Assert.Equal(Of Date?)(#3/5/2024 2:07:09 PM#, got.RecordDateTime)
            ' The decimals are compared as fixed two-place strings, so 1234.5 and 1234.50 read the
            ' same.
            Assert.Equal({"Smith", "True", "3", "1234.50", "12.25"}, {got.ReturnTo, CStr(got.Exempt), CStr(got.Pages), got.Consideration.Value.ToString("0.00"), got.Paid.ToString("0.00")})
            Assert.Null(got.DocumentDate)
            Assert.Null(got.FilingFee)
            Assert.Null(got.Notes)
            ' An unstored number returns Nothing rather than throwing.
            Assert.Null(DataController.Documents.GetDocument("2024-2", 1))

            ' A second 2024-1 in department 1 is refused. StoreDocument lets the SqlException
            ' through, while InsertDocRecord catches it, returns 0 and writes one Exception row
            ' under Documents.
            Assert.Throws(Of SqlClient.SqlException)(Sub() DataController.Documents.StoreDocument(New Document With {.DepartmentID = 1, .DocNumber = "2024-1"}))
            Assert.Equal(0, modMain.InsertDocRecord(con, New Document With {.DepartmentID = 1, .DocNumber = "2024-1"}))
            Dim log = Assert.Single(StandIn.Rows("SELECT DocNumber, ConversionSection, [Type] FROM ConversionLog").Cast(Of DataRow))
            Assert.Equal({"2024-1", "Documents", "Exception"}, log.ItemArray)
            ' The same number in department 2 is accepted, so the refusal applies within one
            ' department only.
            Assert.True(modMain.InsertDocRecord(con, New Document With {.DepartmentID = 2, .DocNumber = "2024-1"}) > id)

            DataController.DocumentInstruments.StoreDocumentInstrument(New DocumentInstrument With {.DocID = id, .InstrumentID = 2, .Book = "B1", .Page = "P7"})
            ' The stored row is found again through GetNewRecordID on DocInstruments, and the
            ' Volume that was never set reads back Nothing.
            Dim inst = DataController.DocumentInstruments.GetDocInstrument(GetNewRecordID(con, "DocInstruments"))
            Assert.Equal({id, 2}, {inst.DocID, inst.InstrumentID})
            Assert.Equal({"B1", "P7", Nothing}, {inst.Book, inst.Page, inst.Volume})
        End Using
    End Sub

    <Fact> Public Sub ConversionLogWriterLeavesRows()
        ' The first six columns of the row line up with LogError's arguments: DocID, number,
        ' section name as text, type, comment and original value.
        ConversionLogWriter.LogError(3, "D-3", ConversionSections.Legals, "bad lot", "L 1", "L", "", "", EventType.Truncated)
        ' LogException stores the outer message in Exception and keeps DocID 0 as given.
        ' InnerException is only checked for containing the inner message, so its full text is not
        ' fixed by this test.
        ConversionLogWriter.LogException(0, "D-4", ConversionSections.Images, "failed", New Exception("boom", New Exception("inner")), EventType.Exception)
        Dim r = StandIn.Rows("SELECT DocID, DocNumber, ConversionSection, [Type], Comment, OriginalValue, [Exception], InnerException FROM ConversionLog ORDER BY ID")
        Assert.Equal(New Object() {3, "D-3", "Legals", "Truncated", "bad lot", "L 1"}, r(0).ItemArray.Take(6).ToArray())
        Assert.Equal({0, "D-4", "Images", "Exception", "failed", "boom"}, {r(1)(0), r(1)(1), r(1)(2), r(1)(3), r(1)(4), r(1)(6)})
        Assert.Contains("inner", CStr(r(1)(7)))
    End Sub

    <Fact> Public Sub StoreBookVaultImageCopiesSkipsAndMoves()
        ' StandIn.Form is called first because the skip message is read from frmMain's lstLog
        ' below.
        StandIn.Form()
        Dim src = Path.Combine(StandIn.Source, "a.tif"), dest = Path.Combine(StandIn.Source, "b.tif"), moved = Path.Combine(StandIn.Source, "c.tif")
        File.WriteAllText(src, "new") : File.WriteAllText(dest, "old")
        ' CopySkip leaves the existing target untouched and adds an "already exists" line to that
        ' list.
        StoreBookVaultImage(src, dest, CopyOrMoveImage.CopySkip)
        Assert.Equal("old", File.ReadAllText(dest))
        Assert.Contains("already exists", String.Join(vbLf, TalneVio.My.MyProject.Forms.frmMain.lstLog.Items.Cast(Of Object)))
        ' CopyOverwrite replaces the target's content. Move then deletes the source and writes its
        ' content to the new name.
        StoreBookVaultImage(src, dest, CopyOrMoveImage.CopyOverwrite)
        Assert.Equal("new", File.ReadAllText(dest))
        StoreBookVaultImage(src, moved, CopyOrMoveImage.Move)
        Assert.False(File.Exists(src))
        Assert.Equal("new", File.ReadAllText(moved))
    End Sub
End Class
