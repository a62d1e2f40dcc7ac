' The documents jobs (add, update, convert from log: ConvertDocuments / ProcessDocumentRecords on the legacy inst
' table and Instrument Mapping.csv) and the birth / death jobs (BIRTH.txt, Death.txt, field names left blank).
<Collection("stand-in")>
Public Class DocumentJobTests
    Private Const Cols = "ID, InstNo, InstType, recdate, rectime, A4, A5, A6, A7, A8, B1, B9, D1, E1"

    Public Sub New()
        StandIn.Reset()
    End Sub

    ' inst with the columns ProcessDocumentRecords reads, one row a Cols list; the mapping DEED→WD, MORT→MTG
    ' and the instruments it names.
    Private Shared Sub Inst(ParamArray rows() As String)
        StandIn.Legacy("CREATE TABLE inst (ID int, InstNo varchar(20), InstType varchar(10), recdate int, rectime int, A3 varchar(20), " &
            "A4 varchar(20), A5 varchar(20), A6 varchar(20), A7 varchar(20), A8 varchar(20), A17 varchar(20), B1 varchar(50), B2 varchar(50), " &
            "B3 varchar(50), B4 varchar(50), B5 varchar(20), B6 varchar(20), B7 varchar(20), B8 varchar(20), B9 varchar(20), C6 varchar(20), " &
            "C7 varchar(20), D1 varchar(200), E1 varchar(200), E2 varchar(200))")
        For Each r In rows
            StandIn.Legacy("INSERT INTO inst (" & Cols & ") VALUES (" & r & ")")
        Next
        StandIn.WriteText("Instrument Mapping.csv", "OldCode,NewCode", "DEED,WD", "MORT,MTG")
        StandIn.Dest("INSERT INTO Instruments (Code, Name) VALUES ('WD', 'WARRANTY DEED')")
        StandIn.Dest("INSERT INTO Instruments (Code, Name) VALUES ('MTG', 'MORTGAGE')")
    End Sub

    Private Shared Function DocID(number As String) As Object
        Return StandIn.Dest("SELECT DocID FROM Documents WHERE DocNumber = @p0", number)
    End Function

    <Fact> Public Sub DocumentsAdd()
        Inst("1, '2001-1', 'DEED', 73000, 3600000, '12', '34', '2', '10.00', '2.50', 'JOHN DOE', '1500', 'LOT 1 BLOCK 2', 'first note'",
             "2, '2001-2', 'MORT', 73001, 0, '', '', '1', NULL, NULL, NULL, '5000', NULL, NULL",
             "3, '2001-3', 'LIEN', 73002, 0, '', '', 'x', '5.00', NULL, NULL, NULL, NULL, NULL",
             "4, '2001-4', 'DEED', 73002, 0, '', '', '1', NULL, NULL, NULL, NULL, NULL, NULL")
        StandIn.Dest("INSERT INTO Departments (Name) VALUES ('Land Records')")
        StandIn.Form().cboDepartments.Text = "Land Records"
        StandIn.Run("Documents")

        Dim d = StandIn.Rows("SELECT * FROM Documents WHERE DocNumber = '2001-1'")(0), id = d("DocID")
        Assert.Equal(5, CInt(d("DepartmentID")))
        Assert.Equal(New Date(1800, 12, 28).AddDays(73000).AddHours(10), CDate(d("RecordDateTime")))
        Assert.Equal(1500D, CDec(d("Consideration")))
        Assert.True(IsDBNull(d("MortgageAmount")))
        Assert.Equal(12.5D, CDec(d("Paid")))
        Assert.Equal("JOHN DOE", d("ReturnTo"))
        Assert.Equal("first note", d("Notes"))
        Dim di = StandIn.Rows("SELECT i.Code, d.Book, d.Page FROM DocInstruments d JOIN Instruments i ON i.ID = d.InstrumentID WHERE DocID = @p0", id)(0)
        Assert.Equal({"WD", "12", "34"}, di.ItemArray.Cast(Of String))
        Assert.Equal(CInt(id), CInt(StandIn.Dest("SELECT DocID FROM ConversionKeys WHERE DocumentID = '2001-1'")))
        Assert.Equal(1, CInt(StandIn.Dest("SELECT EventID FROM EventLogs WHERE DocID = @p0", id)))
        Assert.Equal("LOT 1 BLOCK 2", StandIn.Dest("SELECT Notes FROM Legals WHERE DocID = @p0 AND LegalSort = 1", id))
        ' The fee (A7 + A8) makes receipt CO000001 with its item and transaction.
        Dim rec = StandIn.Rows("SELECT ID, ReceiptNumber FROM Receipts")
        Assert.Equal(1, rec.Count)
        Assert.Equal("CO000001", rec(0)("ReceiptNumber"))
        Assert.Equal(CInt(rec(0)("ID")), CInt(d("ReceiptID")))
        Assert.Equal(12.5D, CDec(StandIn.Dest("SELECT Amount FROM ReceiptItems WHERE ReceiptID = @p0 AND DocID = @p1 AND InstrumentID = (SELECT ID FROM Instruments WHERE Code = 'WD')", rec(0)("ID"), id)))
        Assert.Equal(12.5D, CDec(StandIn.Dest("SELECT Amount FROM Transactions WHERE ReceiptID = @p0 AND DocID = @p1", rec(0)("ID"), id)))

        ' A mortgage code takes B9 as the mortgage amount; no fee, no receipt.
        Dim m = StandIn.Rows("SELECT * FROM Documents WHERE DocNumber = '2001-2'")(0)
        Assert.Equal(5000D, CDec(m("MortgageAmount")))
        Assert.True(IsDBNull(m("Consideration")))
        Assert.True(IsDBNull(m("ReceiptID")))

        ' An InstType the mapping lacks refuses the row: logged as Exception with DocID 0 and its number. Its
        ' page count's log keeps DocID 0 too, not the next document's.
        Assert.Null(DocID("2001-3"))
        Assert.Equal(0, CInt(StandIn.Dest("SELECT DocID FROM ConversionLog WHERE DocNumber = '2001-3' AND ConversionSection = 'Documents' AND Type = 'Exception'")))
        Assert.Equal(0, CInt(StandIn.Dest("SELECT DocID FROM ConversionLog WHERE DocNumber = '2001-3' AND Type = 'Invalid_Entry'")))
    End Sub

    ' Update mode changes the document its conversion key names; a number without a key is logged, not added.
    <Fact> Public Sub DocumentsUpdate()
        Inst("1, '2001-1', 'DEED', 73000, 0, '12', '34', '2', '10.00', '2.50', NULL, '1500', 'LOT 1', NULL")
        StandIn.Form()
        StandIn.Run("Documents")
        Dim id = DocID("2001-1")
        StandIn.Legacy("UPDATE inst SET InstType = 'MORT', A4 = '99', A7 = '20.00', B9 = '1750'",
                       "INSERT INTO inst (" & Cols & ") VALUES (2, '2001-9', 'DEED', 73000, 0, '', '', '1', NULL, NULL, NULL, NULL, NULL, NULL)")
        Dim f = StandIn.Form()
        f.radAddDocs.Checked = False : f.radUpdateDocs.Checked = True
        StandIn.Run("Documents")

        Dim d = StandIn.Rows("SELECT * FROM Documents WHERE DocNumber = '2001-1'")
        Assert.Equal(1, d.Count)
        Assert.Equal(CInt(id), CInt(d(0)("DocID")))
        Assert.Equal(1750D, CDec(d(0)("MortgageAmount")))
        Assert.Equal(1500D, CDec(d(0)("Consideration")))
        Assert.Equal(22.5D, CDec(d(0)("Paid")))
        Dim di = StandIn.Rows("SELECT i.Code, d.Book FROM DocInstruments d JOIN Instruments i ON i.ID = d.InstrumentID WHERE DocID = @p0", id)
        Assert.Equal({"MTG", "99"}, di(0).ItemArray.Cast(Of String))
        Assert.Equal(1, di.Count)
        ' The converted fee rows take the new amount and instrument; no second receipt. The legal is stored again.
        Assert.Equal(1, CInt(StandIn.Dest("SELECT COUNT(*) FROM Receipts")))
        Assert.Equal("MTG", StandIn.Dest("SELECT i.Code FROM ReceiptItems r JOIN Instruments i ON i.ID = r.InstrumentID WHERE DocID = @p0", id))
        Assert.Equal(22.5D, CDec(StandIn.Dest("SELECT Amount FROM ReceiptItems WHERE DocID = @p0", id)))
        Assert.Equal(22.5D, CDec(StandIn.Dest("SELECT Amount FROM Transactions WHERE DocID = @p0", id)))
        Assert.Equal(2, CInt(StandIn.Dest("SELECT COUNT(*) FROM Legals WHERE DocID = @p0 AND LegalSort = 1", id)))

        Assert.Null(DocID("2001-9"))
        Assert.Equal(0, CInt(StandIn.Dest("SELECT DocID FROM ConversionLog WHERE DocNumber = '2001-9' AND Type = 'Invalid_Entry'")))
    End Sub

    ' From the log: only numbers with a Documents Exception row of DocID 0 are converted (once), and those rows go.
    <Fact> Public Sub DocumentsFromLog()
        Inst("1, '2001-3', 'DEED', 73000, 0, '', '', '1', NULL, NULL, NULL, NULL, NULL, NULL",
             "2, '2001-4', 'DEED', 73000, 0, '', '', '1', NULL, NULL, NULL, NULL, NULL, NULL")
        For Each r In {"0, '2001-3', 'Exception'", "0, '2001-3', 'Exception'", "7, '2001-4', 'Exception'", "0, '2001-4', 'Invalid_Entry'", "0, '2001-5', 'Exception'"}
            StandIn.Dest("INSERT INTO ConversionLog (DocID, DocNumber, Type, ConversionSection) VALUES (" & r & ", 'Documents')")
        Next
        StandIn.Form().chkConvertFromLog.Checked = True
        StandIn.Run("Documents")

        Assert.Equal(1, CInt(StandIn.Dest("SELECT COUNT(*) FROM Documents")))
        Assert.NotNull(DocID("2001-3"))
        Assert.Equal(0, CInt(StandIn.Dest("SELECT COUNT(*) FROM ConversionLog WHERE DocNumber = '2001-3'")))
        Assert.Equal(3, CInt(StandIn.Dest("SELECT COUNT(*) FROM ConversionLog")))
    End Sub

    ' Birth / Death: every mapped field is blank, so each row is a document numbered "" with the section's instrument;
    ' the second is refused by the destination (one number a department) and logged with DocID 0.
    Private Shared Sub Vital(job As String, ParamArray types() As String)
        StandIn.Form()
        StandIn.Run(job)
        For Each t In types
            Dim d = StandIn.Rows("SELECT d.DocID, d.DocNumber, i.Name FROM Documents d JOIN Departments p ON p.ID = d.DepartmentID " &
                "JOIN DocInstruments x ON x.DocID = d.DocID JOIN Instruments i ON i.ID = x.InstrumentID WHERE p.Name = @p0", t)
            Assert.Equal(1, d.Count)
            Assert.Equal("", d(0)("DocNumber"))
            Assert.Equal(t.ToUpper & " CERTIFICATE", d(0)("Name"))
            Dim id = CInt(d(0)("DocID"))
            Assert.Equal(t, StandIn.Dest("SELECT Department FROM ConversionKeys WHERE DocID = @p0", id))
            Assert.Equal(1, CInt(StandIn.Dest("SELECT EventID FROM EventLogs WHERE DocID = @p0", id)))
            Assert.Equal(t, StandIn.Dest("SELECT RecordType FROM BirthAndDeath WHERE DocID = @p0", id))
        Next
        ' The refused row's birth-and-death record is kept with DocID 0; the store's refusal is logged under Documents.
        Assert.Equal(types.Length, CInt(StandIn.Dest("SELECT COUNT(*) FROM BirthAndDeath WHERE DocID = 0")))
        Dim logs = StandIn.Rows("SELECT DocID, DocNumber, ConversionSection FROM ConversionLog WHERE Type = 'Exception'")
        Assert.Equal(types.Length, logs.Count)
        Assert.All(logs.Cast(Of DataRow), Sub(r) Assert.Equal({"0", "", "Documents"}, r.ItemArray.Select(Function(v) v & "")))
    End Sub

    <Fact> Public Sub Birth()
        StandIn.WriteText("BIRTH.txt", "Key,Name", "1,ANN", "2,BOB", ",NO KEY") ' a row without Key is skipped
        Vital("Birth", "Birth")
    End Sub

    <Fact> Public Sub Death()
        StandIn.WriteText("Death.txt", "Key,Name", "1,ANN", "2,BOB")
        Vital("Death", "Death")
    End Sub

    <Fact> Public Sub BirthAndDeath()
        StandIn.WriteText("BIRTH.txt", "Key,Name", "1,ANN", "2,BOB")
        StandIn.WriteText("Death.txt", "Key,Name", "1,CAL", "2,DEE")
        Vital("Birth and Death", "Birth", "Death")
    End Sub

    ' A record that fails after its document is stored is logged with DocID 0 and its number, in its own section.
    <Fact> Public Sub BirthAndDeathFailuresAreLogged()
        StandIn.Dest("DROP TABLE BirthAndDeath")
        StandIn.WriteText("BIRTH.txt", "Key,Name", "1,ANN")
        StandIn.WriteText("Death.txt", "Key,Name", "1,CAL")
        StandIn.Form()
        StandIn.Run("Birth and Death")
        Dim logs = StandIn.Rows("SELECT DocID, DocNumber, ConversionSection, Comment FROM ConversionLog WHERE Type = 'Exception' ORDER BY ID")
        Assert.Equal({"0||Birth|Exception occurred creating birth record", "0||Death|Exception occurred creating death record"},
                     logs.Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)))
    End Sub
End Class
