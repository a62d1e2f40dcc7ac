' The jobs that read the legacy Object and inst tables into lookups, documents, parties and legals: one test a
' job, then the rules and error paths they rest on.
<Collection("stand-in")>
Public Class SourceJobTests
    Public Sub New()
        ' Doc inserts documents, and the assertions count or list every row in Parties, Legals and
        ' ConversionLog, so each test relies on starting from Reset.
        StandIn.Reset()
    End Sub

    Private Shared Function Count(sql As String, ParamArray values() As Object) As Integer
        Return CInt(StandIn.Dest(sql, values))
    End Function

    ' Each row of the destination's answer as its values joined with "|".
    Private Shared Function Flat(sql As String, ParamArray values() As Object) As String()
        ' DBNull converts to an empty string, so a null column shows as nothing between two bars,
        ' as in the Legals and Parties expectations.
        Return StandIn.Rows(sql, values).Cast(Of DataRow).Select(Function(r) String.Join("|", r.ItemArray)).ToArray
    End Function

    ' A destination document (Recorder unless told) with its conversion key; gives its DocID.
    Private Shared Function Doc(number As String, Optional dept As Integer = 1) As Integer
        ' The conversion key holds the document number itself, which is the text the legacy
        ' Parties and Legals rows carry in their last column ("D1", "D2").
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber) VALUES (@p0, @p1)", dept, number)
        ' The DocID is found by both number and department because the Consideration test puts D1
        ' in two departments.
        Dim id = CInt(StandIn.Dest("SELECT DocID FROM Documents WHERE DocNumber = @p0 AND DepartmentID = @p1", number, dept))
        StandIn.Dest("INSERT INTO ConversionKeys (DocID, DocumentID) VALUES (@p0, @p1)", id, number)
        Return id
    End Function

    <Fact> Public Sub Subdivisions()
        ' Only the type-13 rows feed this job, so the type-8 ELM PARK is ignored. Of the type-13
        ' names, the repeat of OAK ACRES, "12 OAK ACRES", the empty name and NULL produce no row,
        ' which leaves one.
        StandIn.LegacyObjects("A1 varchar(10)", "1, 13, 0, '', 'OAK ACRES', '', ''", "2, 13, 0, '', 'OAK ACRES', '', ''",
            "3, 13, 0, '', '12 OAK ACRES', '', ''", "4, 13, 0, '', '', '', ''", "5, 13, 0, '', NULL, '', ''", "6, 8, 0, '', 'ELM PARK', '', ''")
        StandIn.Form()
        StandIn.Run("Subdivisions")
        Dim r = StandIn.Rows("SELECT Name, Code FROM Subdivisions")
        Assert.Equal(1, r.Count)
        Assert.Equal("OAK ACRES", r(0)("Name"))
        ' Code is stored as an empty string, not NULL.
        Assert.Equal("", r(0)("Code"))
    End Sub

    <Fact> Public Sub Customers()
        ' Only the type-8 rows become customers. The empty name in row 3 is dropped, which leaves
        ' two.
        StandIn.LegacyObjects("A1 varchar(50), A2 varchar(50), A3 varchar(20)",
            "1, 8, 0, 'SMITH, JOHN A', '1 MAIN ST', 'APT 2', 'DALLAS', 'TX', '75001'",
            "2, 8, 0, 'ACME CO', 'PO BOX 9', NULL, 'AUSTIN', 'Texas', '78701'",
            "3, 8, 0, '', 'NO NAME', '', '', 'TX', ''", "4, 4, 0, 'WD', 'WARRANTY DEED', '', '', '', ''")
        StandIn.Form()
        StandIn.Run("Customers")
        Assert.Equal(2, Count("SELECT COUNT(*) FROM Customers"))
        ' "SMITH, JOHN A" is stored as "JOHN A SMITH", with the part after the comma moved to the
        ' front.
        Dim c = StandIn.Rows("SELECT * FROM Customers WHERE CustName = 'JOHN A SMITH'")(0)
        Assert.Equal({"1 MAIN ST", "APT 2", "DALLAS", "TX", "75001"}, {c("Address1"), c("Address2"), c("City"), c("State"), c("Zip")})
        ' The first customer's TX and 75001 stay in State and Zip, so Notes is left NULL.
        Assert.True(IsDBNull(c("Notes")))
        c = StandIn.Rows("SELECT * FROM Customers WHERE CustName = 'ACME CO'")(0)
        ' For ACME, "Texas" and "78701" are joined into Notes, and State and Zip stay NULL.
        Assert.Equal("Texas 78701", c("Notes"))
        Assert.True(IsDBNull(c("State")) AndAlso IsDBNull(c("Zip")))
    End Sub

    <Fact> Public Sub Consideration()
        StandIn.Legacy("CREATE TABLE inst (ID int, InstNo varchar(20), InstType varchar(10), A3 varchar(20))",
            "INSERT INTO inst VALUES (1, 'D1', 'WD', '1500.50')", "INSERT INTO inst VALUES (2, 'D2', 'MTG', '900')",
            "INSERT INTO inst VALUES (3, 'D3', 'QCD', '0')", "INSERT INTO inst VALUES (4, 'D4', 'SWD', '$100')")
        ' D1 exists in both departments, and the department 1 copy must stay untouched.
        Doc("D1")
        For Each n In {"D1", "D2", "D3", "D4"} : Doc(n, 2) : Next
        Dim f = StandIn.Form()
        ' With the data-table box cleared and "Birth" chosen, the job writes to the department 2
        ' documents, as the next query shows.
        f.chkDataTable.Checked = False : f.cboDepartments.Text = "Birth"
        StandIn.Run("Consideration")
        Dim r = StandIn.Rows("SELECT Consideration, LastModDateTime FROM Documents WHERE DocNumber = 'D1' AND DepartmentID = 2")(0)
        Assert.Equal(1500.5D, CDec(r("Consideration")))
        ' LastModDateTime is set to the time of the run, and five minutes leaves room for a slow
        ' run.
        Assert.True(Math.Abs((CDate(r("LastModDateTime")) - Now).TotalMinutes) < 5)
        ' D2, D3 and D4 in department 2, and D1 in department 1, end up with neither field set.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM Documents WHERE Consideration IS NOT NULL OR LastModDateTime IS NOT NULL"))
    End Sub

    <Fact> Public Sub SchoolRecords()
        ' The instrument must exist before the run because the form names it in cboInstruments and
        ' the new document is linked to it.
        StandIn.Dest("INSERT INTO Instruments (Name) VALUES ('SCHOOL CENSUS')")
        ' The type-28 row is the census record. The type-29 rows point back at record 5 through
        ' their third value, and only the "Child" rows become parties.
        StandIn.LegacyObjects("A2 varchar(50), A3 varchar(50), A9 varchar(10), A10 varchar(10)",
            "5, 28, 0, 'LINCOLN', 'JONES', '10', 'LINCOLN SCHOOL', 'DISTRICT 4', '2', '1921'",
            "6, 29, 5, 'ANNA JONES', '100', '', '', '', 'Child', ''", "7, 29, 5, 'BEN JONES', '', '', '', '', 'Child', ''",
            "8, 29, 5, 'NOT A CHILD', '', '', '', '', 'Parent', ''")
        Dim f = StandIn.Form()
        f.cboInstruments.Text = "SCHOOL CENSUS"
        StandIn.Run("School Records")
        ' The document number is "S-" followed by the legacy record ID, and it is stored in
        ' department 1.
        Dim d = StandIn.Rows("SELECT * FROM Documents WHERE DocNumber = 'S-5' AND DepartmentID = 1")(0), id = CInt(d("DocID"))
        ' Each note sits on its own line joined by Environment.NewLine: the school, the
        ' enumerator, the year from A10 and the children count from A9.
        Assert.Equal(String.Join(Environment.NewLine, "School: LINCOLN", "Enumerator: JONES", "Year: 1921", "Children: 2"), d("Notes"))
        Assert.Equal(#1/7/1801#, CDate(d("RecordDateTime")))
        Assert.Equal("S-5", StandIn.Dest("SELECT DocumentID FROM ConversionKeys WHERE DocID = @p0", id))
        Assert.Equal("SCHOOL CENSUS", StandIn.Dest("SELECT i.Name FROM DocInstruments d JOIN Instruments i ON i.ID = d.InstrumentID WHERE d.DocID = @p0", id))
        ' One EventLogs row with EventID 1 is written for the new document.
        Assert.Equal(1, Count("SELECT COUNT(*) FROM EventLogs WHERE DocID = @p0 AND DocNumber = 'S-5' AND EventID = 1", id))
        ' A2 and A3 become type-1 parties in that order. The children become type 2 in legacy
        ' order, and only ANNA, whose second value is set, gets a DOB.
        Assert.Equal({"LINCOLN SCHOOL|1|1", "DISTRICT 4|1|2", "ANNA JONES DOB: 4/7/1801|2|1", "BEN JONES|2|2"},
                     Flat("SELECT PartyName, PartyType, SortOrder FROM Parties WHERE DocumentID = @p0 ORDER BY PartyType, SortOrder", id))
    End Sub

    <Fact> Public Sub Parties()
        ' The legacy rows name their documents "D1" and "D2", which are the numbers Doc stores as
        ' conversion keys, so both documents must exist first.
        Dim d1 = Doc("D1"), d2 = Doc("D2")
        ' Issued Against, Grantor and Debtor give type 1 and Lienholder gives type 2. Witness and
        ' the empty name give no party, and within a type the sort order matches OLink3: DOE JANE
        ' 1 before SMITH JOHN 2.
        StandIn.LegacyObjects("OLink3 int, A1 varchar(50), A2 varchar(50), A3 varchar(20), A5 varchar(20), A6 varchar(20)",
            "1, 1, 0, 'SMITH JOHN', NULL, NULL, 2, NULL, NULL, NULL, 'Grantor', 'D1'",
            "2, 1, 0, 'DOE JANE', '1 MAIN ST', NULL, 1, 'DALLAS', 'TX', '75001', 'Issued Against', 'D1'",
            "3, 1, 0, 'FIRST BANK', NULL, NULL, 1, NULL, NULL, NULL, 'Lienholder', 'D1'",
            "4, 1, 0, 'ROE RICH', NULL, NULL, 1, NULL, NULL, NULL, 'Debtor', 'D2'",
            "5, 1, 0, 'WIT NESS', NULL, NULL, 1, NULL, NULL, NULL, 'Witness', 'D2'",
            "6, 1, 0, '', NULL, NULL, 1, NULL, NULL, NULL, 'Grantee', 'D2'")
        ' A name with no character that can be stored gives no party, and its address goes nowhere.
        StandIn.Query("Legacy", "INSERT INTO Object VALUES (7, 1, 0, @p0, '2 ELM', NULL, 3, 'ELMTOWN', NULL, NULL, 'Grantor', 'D1')", ChrW(&H674E))
        StandIn.Form()
        StandIn.Run("Parties")
        Assert.Equal({d1 & "|DOE JANE|1|1", d1 & "|SMITH JOHN|1|2", d1 & "|FIRST BANK|2|1", d2 & "|ROE RICH|1|1"},
                     Flat("SELECT DocumentID, PartyName, PartyType, SortOrder FROM Parties ORDER BY DocumentID, PartyType, SortOrder"))
        ' Only DOE JANE has an address, so there is one PartyAddresses row, and its unset second
        ' line reads back empty.
        Assert.Equal({"DOE JANE|1 MAIN ST||DALLAS|TX|75001"},
                     Flat("SELECT p.PartyName, a.Address1, a.Address2, a.City, a.State, a.Zip FROM PartyAddresses a JOIN Parties p ON p.ID = a.PartyID"))
    End Sub

    <Fact> Public Sub Legals()
        Dim d1 = Doc("D1"), d2 = Doc("D2")
        ' Subdivision OAK ACRES belongs to city 1, so its legals get CityID 1 and SubdivisionID 1.
        StandIn.Dest("INSERT INTO Cities (Name) VALUES ('SPRINGFIELD')")
        StandIn.Dest("INSERT INTO Subdivisions (Name, CityID) VALUES ('OAK ACRES', 1)")
        ' After the run the OLD legal is gone and the sort restarts at 1, so the job replaces a
        ' document's legals rather than adding to them.
        StandIn.Dest("INSERT INTO Legals (DocID, Lot, LegalSort) VALUES (@p0, 'OLD', 1)", d1)
        ' Row 2 repeats row 1 and yields no second legal. NOWHERE matches no subdivision, which
        ' gives 0 for both IDs, and row 5 names no document and is dropped.
        StandIn.LegacyObjects("A3 varchar(20), A4 varchar(20), A9 varchar(20), C1 varchar(20), C8 varchar(20), C9 varchar(20), C10 varchar(20), D1 varchar(100)",
            "1, 13, 0, '', 'OAK ACRES', '', 'B1', 'L1', 'D1', '', '12', '5N', 'LONGRANGE9', 'NE CORNER'",
            "2, 13, 0, '', 'OAK ACRES', '', 'B1', 'L1', 'D1', '', '12', '5N', 'LONGRANGE9', 'NE CORNER'",
            "3, 13, 0, '', 'OAK ACRES', '', 'B1', 'L2', 'D1', '', '12', '5N', '3W', ''",
            "4, 13, 0, '', 'NOWHERE', '', '', '7', 'D2', '', '', '', '', NULL", "5, 13, 0, '', 'OAK ACRES', '', '', '9', '', '', '', '', '', ''")
        StandIn.Form()
        StandIn.Run("Legals")
        ' The ten-character range LONGRANGE9 is not stored in Rge but is added to the notes after
        ' a CrLf, while 3W is kept in Rge.
        Assert.Equal({d1 & "|1|1|B1|L1|5N||12|NE CORNER" & vbCrLf & "LONGRANGE9", d1 & "|1|1|B1|L2|5N|3W|12|", d2 & "|0|0||7||||"},
                     Flat("SELECT DocID, CityID, SubdivisionID, Block, Lot, Twp, Rge, Sec, Notes FROM Legals ORDER BY DocID, Lot"))
        Assert.Equal({"1", "2"}, Flat("SELECT LegalSort FROM Legals WHERE DocID = @p0 ORDER BY LegalSort", d1))
    End Sub

    ' Names reordered at the first comma only; a zip over 10 characters sends state and zip to the notes; each
    ' problem (name cut, state not in States, name cleaned) logged once under Customers: the shared list is
    ' emptied after each row.
    <Fact> Public Sub CustomerRules()
        ' TX is in States, so only ZZ is logged as Not_Found.
        StandIn.Dest("INSERT INTO States (Code, Name) VALUES ('TX', 'Texas')")
        ' "SMITH, JR, JOHN" splits at its first comma only, into "JR, JOHN SMITH". The
        ' 12-character zip moves "TX 75001-123456" into Notes and leaves State NULL.
        StandIn.LegacyObjects("A1 varchar(50), A2 varchar(50), A3 varchar(20)",
            "1, 8, 0, 'SMITH, JR, JOHN', '', '', '', 'TX', '75001-123456'", "2, 8, 0, '" & New String("N"c, 105) & "', '', '', '', 'ZZ', '1'")
        ' The name is written into Key1 as a parameter with a real tab, and cleaning turns it into
        ' "BADNAME".
        StandIn.Query("Legacy", "INSERT INTO Object (ID, Typ, Key1, A2, A3) VALUES (3, 8, @p0, 'TX', '2')", "BAD" & vbTab & "NAME")
        StandIn.Form()
        StandIn.Run("Customers")
        ' Row 2's 105 Ns are cut to 100, and its unknown state ZZ is still kept in State although
        ' it is logged.
        Assert.Equal({"JR, JOHN SMITH||TX 75001-123456", New String("N"c, 100) & "|ZZ|", "BADNAME|TX|"},
                     Flat("SELECT CustName, State, Notes FROM Customers ORDER BY ID"))
        Assert.Equal({"Truncated|" & New String("N"c, 105), "Not_Found|ZZ", "Cleaned|BAD" & vbTab & "NAME"},
                     Flat("SELECT Type, OriginalValue FROM ConversionLog WHERE ConversionSection = 'Customers' ORDER BY ID"))
    End Sub

    ' Without a school line the enumerator has no label; A9 "0" gives no Children line; no Key3 gives the default
    ' record date; a child's long name is cut to 54 so its birth date stays; a census record whose document
    ' number the department already holds is logged and gets no parties.
    <Fact> Public Sub SchoolRecordRules()
        ' S-11 already exists in department 1, so record 11 fails at the document insert. It is
        ' logged with DocID 0, no conversion key is written, and DUP CHILD gets no party.
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber) VALUES (1, 'S-11')")
        StandIn.LegacyObjects("A2 varchar(50), A3 varchar(50), A9 varchar(10), A10 varchar(10)",
            "9, 28, 0, NULL, 'SMITH', NULL, NULL, '', '0', '1930'", "10, 29, 9, '" & New String("X"c, 60) & "', '100', '', '', '', 'Child', ''",
            "11, 28, 0, 'DUP', '', '5', 'DUP SCHOOL', '', '3', ''", "12, 29, 11, 'DUP CHILD', '', '', '', '', 'Child', ''")
        StandIn.Form()
        StandIn.Run("School Records")
        Dim d = StandIn.Rows("SELECT * FROM Documents WHERE DocNumber = 'S-9'")(0)
        ' Record 9's school column is NULL, so Notes holds only the unlabelled enumerator and the
        ' year.
        Assert.Equal("SMITH" & Environment.NewLine & "Year: 1930", d("Notes"))
        Assert.Equal(#1/1/1800#, CDate(d("RecordDateTime")))
        ' The only party is record 9's child: 60 Xs cut to 54, followed by the DOB suffix.
        Assert.Equal({d("DocID") & "|" & New String("X"c, 54) & " DOB: 4/7/1801|2"}, Flat("SELECT DocumentID, PartyName, PartyType FROM Parties"))
        Assert.Equal({"0|S-11|Exception occurred writing document record|Exception"},
                     Flat("SELECT DocID, DocNumber, Comment, Type FROM ConversionLog WHERE ConversionSection = 'Documents'"))
        Assert.Equal(0, Count("SELECT COUNT(*) FROM ConversionKeys WHERE DocumentID = 'S-11'"))
    End Sub

    ' A party name cut to its 70 characters and an address state cut to 2 are logged under Parties with the
    ' document's number (and, for the address, its DocID).
    <Fact> Public Sub PartyRules()
        Dim d1 = Doc("D1")
        StandIn.LegacyObjects("OLink3 int, A1 varchar(50), A2 varchar(50), A3 varchar(20), A5 varchar(20), A6 varchar(20)",
            "1, 1, 0, '" & New String("P"c, 75) & "', NULL, NULL, 1, 'DALLAS', 'Texas', NULL, 'Grantee', 'D1'")
        StandIn.Form()
        StandIn.Run("Parties")
        ' The name is cut to 70 characters and the address state "Texas" to "Te".
        Assert.Equal({New String("P"c, 70) & "|DALLAS|Te"}, Flat("SELECT p.PartyName, a.City, a.State FROM Parties p JOIN PartyAddresses a ON a.PartyID = p.ID"))
        ' The name entry has no DocID, which COALESCE shows as 0, while the address entry carries
        ' d1, so ordering by DocID puts the name first.
        Assert.Equal({"0|D1|Truncated|" & New String("P"c, 75), d1 & "|D1|Truncated|Texas"},
                     Flat("SELECT COALESCE(DocID, 0), DocNumber, Type, OriginalValue FROM ConversionLog WHERE ConversionSection = 'Parties' ORDER BY DocID"))
    End Sub

    ' A city named as the subdivision (ID above 1) is kept over the subdivision's; a township of 8 characters
    ' or more goes to the notes; a block over 20 characters is cut.
    <Fact> Public Sub LegalRules()
        Dim d1 = Doc("D1")
        StandIn.Dest("INSERT INTO Cities (Name) VALUES ('SPRINGFIELD')")
        ' OAK ACRES is also city 2, so CityID comes out as 2 rather than the subdivision's city 1.
        StandIn.Dest("INSERT INTO Cities (Name) VALUES ('OAK ACRES')")
        StandIn.Dest("INSERT INTO Subdivisions (Name, CityID) VALUES ('OAK ACRES', 1)")
        ' The 25 Bs in the block are cut to 20. TOWNSHIP8 leaves Twp empty and is stored in Notes.
        StandIn.LegacyObjects("A3 varchar(30), A4 varchar(20), A9 varchar(20), C1 varchar(20), C8 varchar(20), C9 varchar(20), C10 varchar(20), D1 varchar(100)",
            "1, 13, 0, '', 'OAK ACRES', '', '" & New String("B"c, 25) & "', '1', 'D1', '', '', 'TOWNSHIP8', '', ''")
        StandIn.Form()
        StandIn.Run("Legals")
        Assert.Equal({d1 & "|2|1|" & New String("B"c, 20) & "||TOWNSHIP8"}, Flat("SELECT DocID, CityID, SubdivisionID, Block, Twp, Notes FROM Legals"))
        ' There is only one log row, for the cut block with its 20 Bs as NewValue, so moving the
        ' township to the notes is not logged.
        Assert.Equal({New String("B"c, 20) & "|Legals|Truncated"}, Flat("SELECT NewValue, ConversionSection, Type FROM ConversionLog"))
    End Sub
End Class
