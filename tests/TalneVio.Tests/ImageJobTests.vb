' The jobs that carry images: plat maps and their parties, vitals, images with redactions, alpha-page images,
' the image data file and the extra pages read back from it.
<Collection("stand-in")>
Public Class ImageJobTests
    Public Sub New()
        StandIn.Reset()
    End Sub

    ' A file under the image store (resource_path\Images\...).
    Private Shared Function Stored(ParamArray parts() As String) As String
        ' Joins the resources folder, "Images" and the given parts, so Stored("Recorder", "2001",
        ' "Mar", "07", "X-0001.tif") names the day folder that the converted pages are expected
        ' in.
        Return Path.Combine({StandIn.Resources, "Images"}.Concat(parts).ToArray())
    End Function

    ' A source file whose text tells which one was copied.
    Private Shared Sub Put(file As String, text As String)
        ' File.WriteAllText does not create folders, so the parent directory is made first for
        ' nested source paths such as Source\Sub\m1.tif.
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, text)
    End Sub

    Private Shared Function IsBlack(file As String, x As Integer, y As Integer) As Boolean
        ' The Using block disposes the bitmap, so the file is not left locked for later checks on
        ' the same path.
        Using b As New Drawing.Bitmap(file)
            ' Compares ARGB values rather than the Color structures, because Color equality also
            ' compares names and a pixel read back is never the named Black.
            Return b.GetPixel(x, y).ToArgb() = Drawing.Color.Black.ToArgb()
        End Using
    End Function

    Private Shared Function Logged(where As String) As Integer
        ' The where text goes into the SQL as given, so callers pass complete conditions with
        ' their own quoted literals.
        Return CInt(StandIn.Dest("SELECT COUNT(*) FROM ConversionLog WHERE " & where))
    End Function

    <Fact> Public Sub PlatMaps()
        ' The plat job looks its instrument up by the name chosen in cboInstruments below, so the
        ' instrument row must exist before the run.
        StandIn.Dest("INSERT INTO Instruments (Code, Name) VALUES ('PL', 'PLAT')")
        ' Rows in Key1 order: no image file; the plat; a second row whose number, cut to 20, is the same.
        StandIn.LegacyObjects("A1 varchar(20), A3 varchar(20), E1 varchar(50), D1 varchar(100), CreationDate int, CreationTime int",
            "1, 2010, 0, 'NONE', '', 'P2', '', '', '', 'X:\client\Images\Plats\gone.tif', 73118, 0",
            "2, 2010, 0, 'SMITH', '', '  PLAT-0001-ABCDEFGHIJKLMNOP ', '12-34', 'NORTH', 'corner lot', 'X:\client\Images\Plats\Sub\m1.tif', 73118, 360000",
            "3, 2010, 0, 'ZED', '', 'PLAT-0001-ABCDEFGHIJ', '', '', '', 'X:\client\Images\Plats\Sub\m2.tif', 73118, 0",
            "4, 2010, 0, 'ZZ', '', 'PLAT-0002', NULL, '', '', 'X:\client\Images\Plats\Sub\m3.tif', 73118, 0")
        ' Only m1 to m3 are placed, so the first row's gone.tif is missing on purpose and must
        ' produce a File_Not_Found entry rather than stop the run.
        Put(Path.Combine(StandIn.Source, "Sub", "m1.tif"), "m1")
        Put(Path.Combine(StandIn.Source, "Sub", "m2.tif"), "m2")
        Put(Path.Combine(StandIn.Source, "Sub", "m3.tif"), "m3")
        ' A page-numbered decoy beside the mapped files: the assertions expect the content of the
        ' file named in D1, never this one.
        Put(Path.Combine(StandIn.Source, "Sub", "0001.tif"), "page-numbered")
        ' The chosen instrument name is what links each plat document to PLAT in DocInstruments.
        StandIn.Form().cboInstruments.Text = "PLAT"
        StandIn.Run("Plat Maps")
        ' The expected number is "I-" plus the trimmed legacy number, cut to 20 characters: both
        ' "PLAT-0001-ABCDEFGHIJKLMNOP" and "PLAT-0001-ABCDEFGHIJ" become this value, which is why
        ' the third row collides.
        Const num = "I-PLAT-0001-ABCDEFGH"
        ' Two documents: this plat and PLAT-0002. The duplicate is refused and the first row has
        ' no file.
        Assert.Equal(2, CInt(StandIn.Dest("SELECT COUNT(*) FROM Documents")))
        Dim d = StandIn.Rows("SELECT DocID, DepartmentID, RecordDateTime, Notes FROM Documents WHERE DocNumber = @p0", num)(0)
        Assert.Equal(1, CInt(d("DepartmentID")))
        ' Day 73118 with time 360000 lands on 7 March 2001 at 1:00, the time read as hundredths of
        ' a second (360000 / 100 = 3600 s).
        Assert.Equal(#3/7/2001 1:00:00 AM#, CDate(d("RecordDateTime")))
        Assert.Equal(String.Join(Environment.NewLine, "NAME: SMITH", "CITY GROUP: NORTH", "NOTES: corner lot", "BOOK-PAGE: 12-34"), d("Notes"))
        Dim id = CInt(d("DocID"))
        Assert.Equal(StandIn.Dest("SELECT ID FROM Instruments WHERE Name = 'PLAT'"), StandIn.Dest("SELECT InstrumentID FROM DocInstruments WHERE DocID = @p0", id))
        ' The conversion key records the department name and the cut number, so later jobs can
        ' find the document by it.
        Assert.Equal("Recorder", StandIn.Dest("SELECT Department FROM ConversionKeys WHERE DocID = @p0 AND DocumentID = @p1", id, num))
        Assert.Equal(1, CInt(StandIn.Dest("SELECT COUNT(*) FROM EventLogs WHERE DocID = @p0", id)))
        ' The duplicate is refused by the destination and logged; its file then replaces the plat's page 1.
        Assert.Equal(1, Logged("DocNumber = '" & num & "' AND Type = 'Exception' AND Comment = 'Exception occurred writing document record'"))
        ' Only one image row, even though two legacy rows map to this number: the duplicate's copy
        ' overwrites page 1 instead of adding a page.
        Dim i = StandIn.Rows("SELECT RelativePath, FileName, PageNumber FROM Images WHERE DocID = @p0", id)
        Assert.Equal(1, i.Count)
        ' The relative path is department, year, three-letter month and two-digit day, and the
        ' file name is the number plus a four-digit page.
        Assert.Equal({"Recorder\2001\Mar\07", num & "-0001.tif", "1"}, i(0).ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal("m2", IO.File.ReadAllText(Stored("Recorder", "2001", "Mar", "07", num & "-0001.tif")))
        ' The missing-file entry carries the prefixed number I-P2, although that row never became
        ' a document.
        Assert.Equal(1, Logged("DocNumber = 'I-P2' AND Type = 'File_Not_Found'"))
        ' A null deed book-page still gets its image.
        Assert.Equal("m3", IO.File.ReadAllText(Stored("Recorder", "2001", "Mar", "07", "I-PLAT-0002-0001.tif")))
    End Sub

    <Fact> Public Sub PlatParties()
        ' These inserts take DocIDs 1 and 2, which the assertions below rely on.
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber) VALUES (1, 'I-ABCDEFGHIJKLMNOPQR')")
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber) VALUES (2, 'I-B')")
        ' A row with no Key3, first; Key3 with spaces and over 18 characters; a row with no name; a document in
        ' another department.
        StandIn.LegacyObjects("D1 varchar(100)",
            "0, 2010, 0, NULL, '', NULL, 'X:\client\Images\Plats\z.tif'",
            "1, 2010, 0, ' JONES ', '', ' ABCDEFGHIJKLMNOPQRSTU ', 'X:\client\Images\Plats\a.tif'",
            "2, 2010, 0, '', '', 'ABCDEFGHIJKLMNOPQR', 'X:\client\Images\Plats\b.tif'",
            "3, 2010, 0, 'BROWN', '', 'B', 'X:\client\Images\Plats\c.tif'")
        StandIn.Form()
        ' The null Key3 row comes first, so the run must pass over it and still handle the later
        ' rows.
        StandIn.Run("Plat Parties")
        ' Only JONES becomes a party. Its Key3 is trimmed and cut to 18 characters, then prefixed
        ' with "I-" to match document 1. The nameless row adds nothing, and BROWN's "I-B" is in
        ' department 2.
        Dim p = StandIn.Rows("SELECT DocumentID, PartyName, PartyType, SortOrder FROM Parties")
        Assert.Equal(1, p.Count)
        ' The name is trimmed, and the party is stored with type 1 and sort order 1 against DocID
        ' 1.
        Assert.Equal({"1", "JONES", "1", "1"}, p(0).ItemArray.Select(Function(v) v.ToString()))
        ' Adding a party stamps the matched document's modification time, and the document in the
        ' other department keeps null.
        Assert.False(IsDBNull(StandIn.Dest("SELECT LastModDateTime FROM Documents WHERE DocID = 1")))
        Assert.True(IsDBNull(StandIn.Dest("SELECT LastModDateTime FROM Documents WHERE DocID = 2")))
    End Sub

    <Fact> Public Sub Vitals()
        ' After the six base columns, the row gives imagecount 2, number V-100, grantee, folder
        ' BK7 in A2, first page 12 in A3, the return-to name and its address. The second row has
        ' image count 0.
        StandIn.LegacyObjects("imagecount int, B15 varchar(20), A1 varchar(50), A2 varchar(20), A3 varchar(20), A17 varchar(50), A18 varchar(50), A20 varchar(50), B1 varchar(2), B2 varchar(10)",
            "1, 27, 0, '', '73118', '360000', 2, 'V-100', 'GRANTEE', 'BK7', '12', 'RETURN NAME', '1 MAIN ST', 'TOWN', 'OH', '44000'",
            "2, 27, 0, '', '73118', '0', 0, 'V-200', 'NOBODY', 'BK7', '1', '', '', '', '', ''")
        ' The run numbered from A3 in the A2 folder, beside files numbered from 1.
        For Each n In {"0001", "0002", "0012", "0013"}
            ' Files 0001 and 0002 sit beside the run on purpose: the expected pages come from 0012
            ' and 0013, the two images starting at A3.
            Put(Path.Combine(StandIn.Source, "BK7", n & ".tif"), n)
        Next
        StandIn.Form().cboInstruments.Text = "BIRTH CERTIFICATE"
        ' The instrument is picked by name, yet the images still go under the Recorder folder, as
        ' asserted below.
        StandIn.Run("Vitals")
        Dim d = StandIn.Rows("SELECT DocID, DocNumber, RecordDateTime, ReturnTo, Pages FROM Documents")
        ' One document only: the V-200 row, with image count 0, is not converted.
        Assert.Equal(1, d.Count)
        Assert.Equal("V-100", d(0)("DocNumber"))
        Assert.Equal(#3/7/2001 1:00:00 AM#, CDate(d(0)("RecordDateTime")))
        Assert.Equal("RETURN NAME", d(0)("ReturnTo"))
        ' Pages takes the legacy image count of 2.
        Assert.Equal(2, CInt(d(0)("Pages")))
        Dim id = CInt(d(0)("DocID"))
        Dim di = StandIn.Rows("SELECT InstrumentID, Book, Page FROM DocInstruments WHERE DocID = @p0", id)(0)
        ' Book and page come from A2 and A3, and the chosen certificate instrument has ID 1 here.
        Assert.Equal({"1", "BK7", "12"}, di.ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal("V-100", StandIn.Dest("SELECT DocumentID FROM ConversionKeys WHERE DocID = @p0", id))
        Assert.Equal("TOWN", StandIn.Dest("SELECT a.City FROM PartyAddresses a JOIN Parties p ON p.ID = a.PartyID WHERE p.PartyName = 'RETURN NAME' AND p.PartyType = 1"))
        Assert.Equal("GRANTEE", StandIn.Dest("SELECT PartyName FROM Parties WHERE DocumentID = @p0 AND PartyType = 2", id))
        ' The return-to name is stored as a type-1 party with its address, and the grantee as a
        ' type-2 party on the document.
        Assert.Equal(2, CInt(StandIn.Dest("SELECT COUNT(*) FROM Images WHERE DocID = @p0 AND RelativePath = 'Recorder\2001\Mar\07'", id)))
        Assert.Equal("0012", IO.File.ReadAllText(Stored("Recorder", "2001", "Mar", "07", "V-100-0001.tif")))
        Assert.Equal("0013", IO.File.ReadAllText(Stored("Recorder", "2001", "Mar", "07", "V-100-0002.tif")))
    End Sub

    <Fact> Public Sub Images()
        ' Department 1 before the cutoff: three pages expected, two in the source. Department 2 is left alone.
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber, RecordDateTime, Pages) VALUES (1, '2015000123X', '2015-03-07', 3)")
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber, RecordDateTime, Pages) VALUES (2, '2015000456X', '2015-03-07', 1)")
        StandIn.Dest("INSERT INTO DocInstruments (DocID, InstrumentID) VALUES (1, 1)")
        StandIn.Dest("INSERT INTO DocInstruments (DocID, InstrumentID) VALUES (2, 1)")
        ' The redaction is keyed by the source path relative to the source folder, with forward
        ' slashes, plus the page. It covers pixels 0 to 9 of page 1.
        StandIn.Dest("INSERT INTO BralaliaRedactionData (RelativePath, Page, X, Y, Width, Height) VALUES ('2015000123/2015000123X_001.tif', 1, 0, 0, 10, 10)")
        Dim src = Path.Combine(StandIn.Source, "2015000123", "2015000123X_001.tif")
        ' The source pages are written by WriteTiff, so before conversion pixel (5,5) is not
        ' black, as the check on src confirms afterwards.
        StandIn.WriteTiff(src)
        StandIn.WriteTiff(Path.Combine(StandIn.Source, "2015000123", "2015000123X_002.tif"))
        StandIn.WriteTiff(Path.Combine(StandIn.Source, "2015000456", "2015000456X_001.tif"))
        StandIn.Form()
        StandIn.Run("Images")
        ' Source names like 2015000123X_001.tif become the number plus a dash and a four-digit
        ' page, ordered by page.
        Assert.Equal({"2015000123X-0001.tif", "2015000123X-0002.tif"},
            StandIn.Rows("SELECT FileName FROM Images WHERE DocID = 1 AND RelativePath = 'Recorder\2015\Mar\07' ORDER BY PageNumber").Cast(Of DataRow).Select(Function(r) r(0).ToString()))
        ' Department 2 has a source file as well, yet it gets no image rows.
        Assert.Equal(0, CInt(StandIn.Dest("SELECT COUNT(*) FROM Images WHERE DocID = 2")))
        ' The redaction is burnt into the converted page 1 only.
        Dim page1 = Stored("Recorder", "2015", "Mar", "07", "2015000123X-0001.tif")
        ' (5,5) lies inside the 10×10 box and (20,20) outside it. The source file and page 2 stay
        ' untouched.
        Assert.True(IsBlack(page1, 5, 5))
        Assert.False(IsBlack(page1, 20, 20))
        Assert.False(IsBlack(src, 5, 5))
        Assert.False(IsBlack(Stored("Recorder", "2015", "Mar", "07", "2015000123X-0002.tif"), 5, 5))
        ' The comment records the expected count of 3 and the processed count of 2.
        Assert.Equal(1, Logged("DocID = 1 AND Type = 'Invalid_Entry' AND Comment = 'Mismatch pages for document Document no pages: 3 Pages Processed: 2'"))
    End Sub

    <Fact> Public Sub AlphaPageImages()
        ' Pages 0120, 0120A .. 0120N in the Book folder; a one-page document whose page has a letter.
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber, RecordDateTime, Pages) VALUES (1, 'AP-1', '2015-03-07', 15)")
        ' Department 2's day folder is Birth rather than Recorder, as the AP-2 check shows.
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber, RecordDateTime, Pages) VALUES (2, 'AP-2', '2015-03-07', 1)")
        StandIn.Dest("INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) VALUES (1, 1, 'B12', '0120')")
        StandIn.Dest("INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) VALUES (2, 1, 'B12', '0123A')")
        ' A document converted with no page, first in DocNumber order, is logged and the pass goes on.
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber, RecordDateTime, Pages) VALUES (1, 'AP-0', '2015-03-07', 1)")
        ' An empty page gives no file to look up. The entry goes under Images-Exception and the
        ' later documents are still processed.
        StandIn.Dest("INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) VALUES (3, 1, 'B12', '')")
        ' Prepends the empty suffix so the loop writes 0120.tif first, then 0120A.tif to
        ' 0120N.tif.
        For Each s In {""}.Concat("ABCDEFGHIJKLMN".Select(Function(c) c.ToString()))
            Put(Path.Combine(StandIn.Source, "B12", "0120" & s & ".tif"), "0120" & s)
        Next
        Put(Path.Combine(StandIn.Source, "B12", "0123A.tif"), "0123A")
        ' Two-page documents whose page has a letter: the raw page's file is page 2, taken once.
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber, RecordDateTime, Pages) VALUES (1, 'AP-3', '2015-03-07', 2)")
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber, RecordDateTime, Pages) VALUES (1, 'AP-4', '2015-03-07', 2)")
        StandIn.Dest("INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) VALUES (4, 1, 'B13', '0130C')")
        StandIn.Dest("INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) VALUES (5, 1, 'B13', '0140A')")
        For Each n In {"0130", "0130C", "0140", "0140A"}
            Put(Path.Combine(StandIn.Source, "B13", n & ".tif"), n)
        Next
        StandIn.Form()
        StandIn.Run("Alpha-Page Images")
        ' Fifteen image rows in the Recorder day folder for the 15-page document.
        Assert.Equal(15, CInt(StandIn.Dest("SELECT COUNT(*) FROM Images WHERE DocID = 1 AND RelativePath = 'Recorder\2015\Mar\07'")))
        Dim day = {"Recorder", "2015", "Mar", "07"}
        Assert.Equal("0120", IO.File.ReadAllText(Stored(day.Concat({"AP-1-0001.tif"}).ToArray())))
        Assert.Equal("0120M", IO.File.ReadAllText(Stored(day.Concat({"AP-1-0014.tif"}).ToArray())))
        Assert.Equal("0120N", IO.File.ReadAllText(Stored(day.Concat({"AP-1-0015.tif"}).ToArray())))
        ' All fifteen come from page 0120, so the count is reached before the page range ends.
        Assert.Equal(1, Logged("DocID = 1 AND Comment LIKE 'Hit expected Doc # Pages 15 and # of Images 15 %'"))
        ' A single-page document whose page carries a letter takes exactly that lettered file.
        Assert.Equal("0123A", IO.File.ReadAllText(Stored("Birth", "2015", "Mar", "07", "AP-2-0001.tif")))
        ' The letter is stripped for the log: 0123A is logged as 0123 under the Alpha Pages type.
        Assert.Equal(1, Logged("DocID = 2 AND Type = 'Alpha Pages' AND OriginalValue = '0123A' AND NewValue = '0123'"))
        Assert.Equal(1, Logged("DocID = 3 AND ConversionSection = 'Images-Exception'"))
        ' For 0130C, the bare 0130 becomes page 1 and the lettered file page 2, each taken once,
        ' so two pages each for AP-3 and AP-4.
        Assert.Equal("0130C", IO.File.ReadAllText(Stored(day.Concat({"AP-3-0002.tif"}).ToArray())))
        Assert.Equal("0140A", IO.File.ReadAllText(Stored(day.Concat({"AP-4-0002.tif"}).ToArray())))
        ' Four images with no mismatch entry show that the page counts of 2 were met exactly.
        Assert.Equal(4, CInt(StandIn.Dest("SELECT COUNT(*) FROM Images WHERE DocID IN (4, 5)")))
        Assert.Equal(0, Logged("DocID IN (4, 5) AND Type = 'Page/Image Mismatch'"))
    End Sub

    <Fact> Public Sub ImageDataFile()
        ' Covers a short name, the bare four-digit name, a lettered name in upper-case extension,
        ' an underscore suffix and a non-image file.
        For Each n In {"67.tif", "0067.tif", "0067A.TIF", "0067_1.tif", "0067B.txt"}
            Put(Path.Combine(StandIn.Source, "TRACTS", n), n)
        Next
        Dim f = StandIn.Form()
        Dim kp = Path.Combine(StandIn.Source, "KPImages.txt")
        StandIn.Run("Image Data File")
        ' By default only names with a suffix after the four digits are listed, as "name, folder,
        ' file". 67.tif, 0067.tif and the .txt file are left out.
        Assert.Equal({"0067_1, TRACTS, 0067_1.tif", "0067A, TRACTS, 0067A.TIF"}, IO.File.ReadAllLines(kp).OrderBy(Function(l) l))
        ' With Related checked, names of eight characters are listed too.
        f.chkRelated.Checked = True
        ' The second run rewrites KPImages.txt rather than appending, since exactly three lines
        ' come back.
        StandIn.Run("Image Data File")
        ' 0067.tif, eight characters long, now joins the list.
        Assert.Equal({"0067, TRACTS, 0067.tif", "0067_1, TRACTS, 0067_1.tif", "0067A, TRACTS, 0067A.TIF"}, IO.File.ReadAllLines(kp).OrderBy(Function(l) l))
    End Sub

    <Fact> Public Sub ExtraPagesFromFile()
        ' Found by the page's first four characters, by the whole page, and not at all.
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber) VALUES (1, 'D-67')")
        StandIn.Dest("INSERT INTO Documents (DepartmentID, DocNumber) VALUES (1, 'D-99')")
        ' Book TRACTS matches the folder column of the file lines, and the page is matched against
        ' the listed names.
        StandIn.Dest("INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) VALUES (1, 1, 'TRACTS', '0067')")
        StandIn.Dest("INSERT INTO DocInstruments (DocID, InstrumentID, Book, Page) VALUES (2, 1, 'TRACTS', '0099B')")
        ' 0067A matches document 1 by its first four characters, 0099B matches document 2's whole
        ' page, and 0500A matches nothing.
        StandIn.WriteText("KPImages.txt", "0067A, TRACTS, 0067A.tif", "0099B, TRACTS, 0099B.tif", "0500A, TRACTS, 0500A.tif")
        StandIn.Form()
        StandIn.Run("Extra Pages From File")
        Dim r = StandIn.Rows("SELECT DocID, DocNumber, OriginalValue, NewValue, InnerException FROM ConversionLog WHERE ConversionSection = 'Images-Extra' AND Type = 'Extra Pages' ORDER BY OriginalValue")
        Assert.Equal(3, r.Count)
        ' Each entry keeps the listed name as OriginalValue and its first four characters as
        ' NewValue, and InnerException holds the full source path under the book folder.
        Assert.Equal({"1", "D-67", "0067A", "0067", StandIn.Source & "\TRACTS\0067A.tif"}, r(0).ItemArray.Select(Function(v) v.ToString()))
        Assert.Equal({"2", "D-99", "0099B", "0099"}, r(1).ItemArray.Take(4).Select(Function(v) v.ToString()))
        ' An unmatched name is still logged, with DocID 0 and an empty number.
        Assert.Equal({"0", ""}, r(2).ItemArray.Take(2).Select(Function(v) v.ToString()))
    End Sub
End Class
