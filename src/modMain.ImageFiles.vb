' Copies or moves scanned page images from a source tree into a destination tree organised by
' department and record date, records each page in the Images table, and applies stored redaction
' rectangles to the copied files. Each ProcessImages overload builds the destination folder from
' the document's department name and record date, asks an ImagesValidator for an Image, and hands
' it to SetAndMoveImages, which performs the file operation chosen by CopyOrMoveImage and stores
' the Image row only when ImageExists finds none for that document and page. The OLE DB overload
' walks numbered source pages and calls LoadAndApplyRedactions after each copy, while
' ProcessByteImage splits a length-prefixed byte block into separate page files.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports ConversionStorage
Imports ConversionStorage.Domain


Partial Module modMain


    ''' <summary>
    ''' Converts a single page of the document given by doc. The document number and department come
    ''' from the destination database through cmdDest, whose CommandText is replaced by each query
    ''' in turn, and the source file is found under the folder part of the reader's Book value using
    ''' its ImageFileName. Any failure is logged against the page and the method returns without
    ''' rethrowing.
    ''' </summary>
    Public Sub ProcessImages(ByVal dr As OdbcDataReader, ByVal conDest As SqlConnection, ByVal cmdDest As SqlCommand _
                             , ByVal srcPath As String, ByVal destPath As String, ByVal cpymv As GlobalMethods.CopyOrMoveImage, ByVal currentCount As Integer, ByVal totalCount As Integer _
                             , ByVal logs As List(Of ConversionLog), ByVal fileCount As Integer, ByVal doc As Integer, ByVal page As Integer)

        Dim sqlQuery As String = String.Empty
        Dim cl As New ConversionLog
        Dim Images As New List(Of Image)


        Try

            Dim DocNumber As String = String.Empty
            Dim intDepartmentID As Integer
            Dim DeptName As String
            Dim recordDate As Date
            Dim DocID As Integer

            DocID = doc

            Dim Book As String = dr("Book")
            Dim Page1 As String = dr("Page")
            Dim ImageFileName As String = dr("ImageFileName")
            sqlQuery = "SELECT DocNumber FROM Documents WHERE DocID = " & DocID


            cmdDest.CommandText = sqlQuery
            DocNumber = cmdDest.ExecuteScalar()
            cl.DocID = DocID
            cl.DocNumber = DocNumber
            cl.ConversionSection = ConversionSections.Images.ToString

            sqlQuery = "SELECT DepartmentID FROM Documents WHERE DocID = " & DocID
            cmdDest.CommandText = sqlQuery
            ' Appending an empty string before Val makes a query that returns no row give 0
            ' instead of raising.
            intDepartmentID = Val(cmdDest.ExecuteScalar() & "")

            DeptName = GetDeptName(conDest, intDepartmentID)
            recordDate = GetRecordDate(conDest, DocID)

            ' With department Deeds and a record date of 7 March 2015, the escaped format gives
            ' Deeds\2015\Mar\07; the month abbreviation follows the current culture.
            Dim relativePath As String = DeptName & "\" & Format(recordDate, "yyyy\\MMM\\dd")

            Dim imgValidator As New ImagesValidator
            imgValidator.setDocID(DocID)
            ' Page 7 gives "<DocNumber>-0007.tif".
            Dim fileName As String = DocNumber & "-" & page.ToString().PadLeft(4, "0") & ".tif"
            imgValidator.setFileName(fileName)
            imgValidator.setPageNumber(page)
            imgValidator.setRelativePath(relativePath)

            Dim img As New Image
            ' The Image returned here supplies the destination file name and the database row that
            ' SetAndMoveImages uses.
            img = imgValidator.Validate()

            Dim relDir As String = String.Empty
            relDir = GetDataField(dr, "Book")

            relDir = Cleaner.cleanText(relDir, logs, cl)
            ' Keeps only the folder part of the Book value, trailing separator included, so
            ' A\B\scan becomes A\B\. A value that reduces to a lone backslash is cleared so the
            ' source path gains no extra separator.
            If relDir.Contains("\") Then
                relDir = relDir.Substring(0, relDir.LastIndexOf("\") + 1)
                If relDir.Length = 1 Then
                    relDir = String.Empty
                End If
            End If
            UpdateStatus("Converting images for doc " & DocNumber, currentCount, totalCount, False)
            Dim fullsrc As String = srcPath & relDir
            ' destPath is joined to the department and date path without a separator, so it is
            ' expected to end with one.
            SetAndMoveImages(img, (fullsrc & "\" & ImageFileName), destPath & relativePath, conDest, cpymv)
        Catch ex As Exception
            ConversionLogWriter.LogException(doc, cl.DocNumber, ConversionSections.Images, String.Format("Exception occurred while converting image record (Page: {0})", page), ex, EventType.Exception)

        End Try

    End Sub

    ' currentPage is the actual page number of the document (one based)
    Public Sub ProcessImages(ByVal dr As OleDb.OleDbDataReader, ByVal conDest As SqlConnection, ByVal cmdDest As SqlCommand _
                             , ByVal srcPath As String, ByVal destPath As String, ByVal cpymv As GlobalMethods.CopyOrMoveImage, ByVal currentCount As Integer, ByVal totalCount As Integer _
                             , ByVal logs As List(Of ConversionLog), ByVal fileCount As Integer)

        ' Converts every page of the document named by the reader's DocNumber and DocID fields,
        ' stopping at the first missing source page. Existing Images rows and destination files
        ' for the document are removed first, each page is copied and then redacted, and a
        ' page-count mismatch against the reader's Pages field is logged at the end.
        Dim sqlQuery As String = String.Empty
        Dim cl As New ConversionLog
        Dim Images As New List(Of Image)
        Dim DocNumber As String = String.Empty
        Dim DocID As Integer = 0


        Try

            Dim intDepartmentID As Integer
            Dim DeptName As String
            Dim recordDate As Date

            DocNumber = GetDataField(dr, "DocNumber")

            ' A missing DocID gives 0 because the empty concatenated string passes through Val.
            DocID = Val(dr("DocID") & "")

            cl.DocID = DocID
            cl.DocNumber = DocNumber
            cl.ConversionSection = ConversionSections.Images.ToString
            UpdateStatus("Converting images for doc " & DocNumber, currentCount, totalCount, False)

            sqlQuery = "SELECT DepartmentID FROM Documents WHERE DocID = " & DocID
            cmdDest.CommandText = sqlQuery
            intDepartmentID = Val(cmdDest.ExecuteScalar() & "")

            DeptName = GetDeptName(conDest, intDepartmentID)
            recordDate = GetRecordDate(conDest, DocID)

            Dim relativePath As String = DeptName & "\" & Format(recordDate, "yyyy\\MMM\\dd")

            Dim pages As Integer = 0
            Dim totalPages As Integer = Val(dr("Pages") & "")
            Dim currentPage As Integer = 1

            ' The first ten characters of the document number name the source subfolder; a number
            ' shorter than ten characters throws here and the outer handler logs it.
            Dim directoryFromDocNumber As String = DocNumber.Substring(0, 10)
            ' Source pages use an underscore and three digits while destination names use a hyphen
            ' and four: page 1 of 1234567890AB is read from 1234567890\1234567890AB_001.tif and
            ' written as 1234567890AB-0001.tif.
            Dim firstPageRelative As String = directoryFromDocNumber + "\" + DocNumber + "_" + currentPage.ToString.PadLeft(3, "0") + ".tif"
            Dim firstPage As String = String.Concat(srcPath, firstPageRelative)

            ' A missing first page is logged, and when the document has more than one page the
            ' search moves on to page 2; only this one leading gap is stepped over.
            If (Not File.Exists(firstPage)) Then
                ConversionLogWriter.LogError(DocID, DocNumber, ConversionSections.Images, "Missing page 1 of document", "", "", String.Empty, String.Empty, EventType.File_Not_Found)
                If (totalPages > 1) Then
                    currentPage = currentPage + 1
                    firstPageRelative = directoryFromDocNumber + "\" + DocNumber + "_" + currentPage.ToString.PadLeft(3, "0") + ".tif"
                    firstPage = String.Concat(srcPath, firstPageRelative)
                End If
            End If

            ' Earlier output for the document is cleared only when at least one source page is
            ' found, so a document with no source images keeps its previous Images rows and files.
            If File.Exists(firstPage) Then
                sqlQuery = "DELETE FROM Images WHERE DocID = " & DocID

                cmdDest.CommandText = sqlQuery
                cmdDest.ExecuteScalar()

                Try
                    ' Kill removes every file in the destination folder whose name starts with the
                    ' document number and a hyphen; a failure here is logged and the conversion
                    ' continues.
                    Kill(destPath & relativePath & "\" & DocNumber & "-*")
                Catch ex As Exception
                    ConversionLogWriter.LogException(DocID, DocNumber, ConversionSections.Images, String.Format("Exception deleting previous images record (Page: {0}", currentPage.ToString), ex, EventType.Exception)
                End Try

                ' Pages are taken in sequence until the first number with no source file, so any
                ' gap after the first page ends the document.
                While (File.Exists(firstPage))

                    Dim imgValidator As New ImagesValidator
                    Dim recordDateString As String = String.Empty
                    imgValidator.setDocID(DocID)
                    Dim filePageName As String = DocNumber & "-" & currentPage.ToString().PadLeft(4, "0") & ".tif"
                    imgValidator.setFileName(filePageName)
                    imgValidator.setPageNumber(currentPage)
                    imgValidator.setRelativePath(relativePath)

                    Dim img As New Image
                    img = imgValidator.Validate()

                    SetAndMoveImages(img, firstPage, destPath & relativePath, conDest, cpymv)

                    Try
                        ' Redactions are matched by the source-relative path but drawn on the
                        ' newly copied destination file; a redaction failure is logged without
                        ' stopping later pages.
                        LoadAndApplyRedactions(conDest, destPath & relativePath & "\" & filePageName, firstPageRelative, currentPage, DocID, DocNumber)
                    Catch ex As Exception
                        ConversionLogWriter.LogException(DocID, DocNumber, ConversionSections.Images, String.Format("Exception occurred while applying redactions for image record (Page: {0}", currentPage.ToString), ex, EventType.Exception)
                    End Try


                    currentPage = currentPage + 1
                    firstPageRelative = directoryFromDocNumber + "\" + DocNumber + "_" + currentPage.ToString.PadLeft(3, "0") + ".tif"
                    firstPage = String.Concat(srcPath, firstPageRelative)

                End While

            End If

            ' After the loop currentPage is one past the last page found, so stepping back gives
            ' the last page number reached: with three pages present and Pages = 3, the loop exits
            ' at 4 and 3 matches. With no source pages the value is 0, or 1 when page 2 was tried,
            ' and the mismatch is logged.
            currentPage = currentPage - 1
            If (Not currentPage = totalPages) Then
                ConversionLogWriter.LogError(DocID, DocNumber, ConversionSections.Images, "Mismatch pages for document Document no pages: " + totalPages.ToString + " Pages Processed: " + currentPage.ToString, "", "", String.Empty, String.Empty, EventType.Invalid_Entry)
            End If

        Catch ex As Exception
            ConversionLogWriter.LogException(DocID, DocNumber, ConversionSections.Images, String.Format("Exception occurred while converting redactions for image record"), ex, EventType.Exception)

        End Try

    End Sub


    ''' <summary>
    ''' Looks up the redaction rectangles stored for one source page and draws them on the
    ''' destination image. The source path is switched to forward slashes before matching, so
    ''' 1234567890\1234567890AB_001.tif is looked up as 1234567890/1234567890AB_001.tif.
    ''' </summary>
    Public Sub LoadAndApplyRedactions(ByVal conDest As SqlConnection, ByVal fullImagePath As String, ByVal relativeFilePath As String, ByVal currentPage As Integer, ByVal DocID As Integer, ByVal DocNum As String)

        Dim sqlCmd As New SqlCommand()
        Dim dp As New SqlDataAdapter()
        Dim rdr As SqlDataReader
        Dim dt As New DataTable()
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)

        sqlCmd.Connection = conDest
        relativeFilePath = relativeFilePath.Replace("\", "/")
        Dim sql1 As String = "SELECT RelativePath,Page,X,Y,Width,Height from BralaliaRedactionData where RelativePath = @RelativePath "
        sqlCmd.CommandText = sql1
        sqlCmd.Parameters.AddWithValue("@RelativePath", relativeFilePath)
        dp.SelectCommand = sqlCmd
        ' The filled table only decides whether any rows match; the rectangle values are read
        ' through a second execution of the same command. Errors from these queries occur outside
        ' the Try and reach the caller, which logs them per page.
        dp.Fill(dt)
        rdr = sqlCmd.ExecuteReader()

        Try
            If dt.Rows.Count > 0 Then
                Dim redactions As New List(Of CSA.Redaction)
                Dim width As String, height As String, x As String, y As String


                While (rdr.Read())

                    x = GetDataField(rdr, "X")
                    y = GetDataField(rdr, "Y")
                    width = GetDataField(rdr, "Width")
                    height = GetDataField(rdr, "Height")

                    Dim red As New CSA.Redaction
                    ' Each of X, Y, Width and Height must convert to an integer; a value that
                    ' doesn't throws, and the outer handler logs it with no redaction written for
                    ' the page.
                    red.width = CInt(width)
                    red.height = CInt(height)
                    red.x = CInt(x)
                    red.y = CInt(y)

                    redactions.Add(red)

                End While

                Try
                    If redactions.Count > 0 Then
                        ' WriteRedactions receives the full destination path and every rectangle
                        ' for the page in one call.
                        CSA.ImageRedactions.WriteRedactions(fullImagePath, redactions)
                    End If
                Catch ex As Exception
                    ConversionLogWriter.LogException(DocID, DocNum, ConversionSections.Images, String.Format("Exception occurred while applying redactions for image record"), ex, EventType.Exception)
                End Try

            End If

        Catch ex As Exception
            ConversionLogWriter.LogException(DocID, DocNum, ConversionSections.Images, String.Format("Exception occurred while applying redactions for image record"), ex, EventType.Exception)

        End Try

        ' Closing the reader frees conDest for the caller's next command on the same connection.
        rdr.Close()
        sqlCmd.Dispose()

    End Sub

    ''' <summary>
    ''' Places one page file from src into dest under the Image's FileName using the chosen mode,
    ''' creating dest if needed, then stores the Image row unless ImageExists reports one for the
    ''' same document and page. Nothing is moved, copied or stored when src does not exist.
    ''' </summary>
    Public Sub SetAndMoveImages(ByVal img As Image, ByVal src As String, ByVal dest As String, ByVal con As SqlConnection, ByVal cpymv As GlobalMethods.CopyOrMoveImage)
        Dim filename As String = img.FileName
        Dim docID As Integer = img.DocID
        Dim relativePath As String = img.RelativePath
        Dim pageNumber As Integer = img.PageNumber
        Dim fName As String = img.FileName
        If Directory.Exists(dest) = False Then
            Directory.CreateDirectory(dest)
        End If

        ' can occur that corresponding image doesn't exist or dated image was missing for redactions
        If File.Exists(src) Then
            If cpymv = GlobalMethods.CopyOrMoveImage.Move Then
                Try
                    ' The source folder is captured before the move so it can be deleted once it
                    ' holds no files; for C:\in\A\p1.tif that folder is C:\in\A.
                    Dim srcDir As New DirectoryInfo(src.Substring(0, src.LastIndexOf("\")))
                    ' Move the file 
                    File.Move(src, dest + "\" + fName)
                    If (srcDir.GetFiles().Count() = 0) Then
                        srcDir.Delete()
                    End If

                Catch ex As Exception
                    ' Any failure in the move branch, including the folder removal, is logged
                    ' under the file name and processing continues.
                    frmMain.WriteLogEntry(fName + " image file already exists")
                End Try
            ElseIf cpymv = GlobalMethods.CopyOrMoveImage.CopySkip Then
                Try
                    ' Copy the file without overwriting
                    File.Copy(src, dest + "\" + fName, False)
                Catch ex As Exception
                    frmMain.WriteLogEntry(fName + " image file already exists")
                End Try
            Else
                ' The remaining mode overwrites, so an existing destination file is replaced.
                Dim destFile As String = dest + "\" + fName
                If (File.Exists(destFile)) Then
                    'FILE ALREADY EXISTS
                    ' Copy the file and overwrite if it exists
                    Try
                        File.Copy(src, dest + "\" + fName, True)
                    Catch ex As Exception
                        frmMain.WriteLogEntry("Overwriting file " + fName)
                    End Try
                Else
                    File.Copy(src, dest + "\" + fName, True)
                End If

            End If
            ' The row is stored whenever the source file exists, even if the file operation above
            ' failed and was only logged.
            If Not ImageExists(con, docID, pageNumber) Then
                ConversionStorage.DataController.Images.StoreImage(img)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Batch variant that matches source files to the images in list order, numbering them from
    ''' srcFileVal with eight-digit names. With srcFileVal 5 and three images it reads 00000005.tif,
    ''' 00000006.tif and 00000007.tif; src is joined to those names directly, so it must end with a
    ''' separator.
    ''' </summary>
    Public Sub SetAndMoveImages(ByVal images As List(Of Image), ByVal srcFileVal As Integer, ByVal src As String, ByVal dest As String, ByVal con As SqlConnection, ByVal cpymv As GlobalMethods.CopyOrMoveImage)
        Dim count As Integer = srcFileVal - 1
        For Each img As Image In images
            count = count + 1
            Dim srcfile As String = count.ToString.PadLeft(8, "0") & ".tif"

            Dim docID As Integer = img.DocID
            Dim relativePath As String = img.RelativePath
            Dim pageNumber As Integer = img.PageNumber
            Dim fName As String = img.FileName
            If Directory.Exists(dest) = False Then
                Directory.CreateDirectory(dest)
            End If

            ' can occur that corresponding image doesn't exist or dated image was missing for redactions
            If File.Exists(src & srcfile) Then
                If cpymv = GlobalMethods.CopyOrMoveImage.Move Then
                    Try
                        ' Move the file
                        File.Move(src & srcfile, dest + "\" + fName)
                    Catch ex As Exception
                        frmMain.WriteLogEntry(fName + " image file already exists")
                    End Try
                ElseIf cpymv = GlobalMethods.CopyOrMoveImage.CopySkip Then
                    Try
                        ' Copy the file without overwriting
                        File.Copy(src & srcfile, dest + "\" + fName, False)
                    Catch ex As Exception
                        frmMain.WriteLogEntry(fName + " image file already exists")
                    End Try
                Else
                    Dim destFile As String = dest + "\" + fName
                    If (File.Exists(destFile)) Then
                        'FILE ALREADY EXISTS
                        ' Copy the file and overwrite if it exists
                        Try
                            File.Copy(src & srcfile, dest + "\" + fName, True)
                        Catch ex As Exception
                            frmMain.WriteLogEntry("Overwriting file " + fName)
                        End Try
                    Else
                        File.Copy(src & srcfile, dest + "\" + fName, True)
                    End If

                End If
                If Not ImageExists(con, docID, pageNumber) Then
                    ConversionStorage.DataController.Images.StoreImage(img)
                    ' After a new row is stored, the document's page count is reset from
                    ' GetDocPages so it follows each added page.
                    UpdateDocPages(con, docID, GetDocPages(con, docID))
                End If
            End If


        Next

    End Sub

    ''' <summary>
    ''' Splits a byte block into page files: a header of big-endian integers holding a page count,
    ''' two page lengths and a total length, followed by the page bytes back to back. Each page is
    ''' written into dest as 0001.tif, 0002.tif and so on, and an Images row is inserted for
    ''' document 1 with a fixed relative path.
    ''' </summary>
    Public Sub ProcessByteImage(ByVal img As Byte(), ByVal con As SqlConnection, ByVal dest As String)

        Dim br As BinaryReader
        Dim cmd As New SqlCommand
        Dim sqlQuery As String
        Dim pageIndicator As String = String.Empty
        Dim enc As Atalasoft.Imaging.Codec.TiffEncoder
        Dim pageString As String = String.Empty
        Dim pageNum As Integer = 0
        Dim pages As Integer = 0
        Dim dirPath As String = String.Empty
        Dim fileLength As Integer
        Dim pageLengths As List(Of Integer)
        Dim dict As New Dictionary(Of Integer, String)
        Dim TiffChunk() As Byte
        Dim sectionLength As Integer

        cmd.Connection = con
        Dim ms As New MemoryStream(img)

        ' This folder is created, but the page files themselves are written directly into dest.
        dirPath = dest & "Test\1900\1\1"
        If Directory.Exists(dirPath) = False Then
            Directory.CreateDirectory(dirPath)
        End If

        enc = New Atalasoft.Imaging.Codec.TiffEncoder(CType(2, Atalasoft.Imaging.Codec.TiffCompression))

        br = New BinaryReader(ms, System.Text.Encoding.UTF7)


        ' BinaryReader reads little-endian values, so each header field passes through
        ' GetBigEndianInt.
        pages = GlobalMethods.GetBigEndianInt(br.ReadInt32())

        pageLengths = New List(Of Integer)

        For i = 1 To 2
            pageLengths.Add(GlobalMethods.GetBigEndianInt(br.ReadInt32()))
        Next

        fileLength = GlobalMethods.GetBigEndianInt(br.ReadInt32())
        ' Four four-byte fields make up the 16-byte header that comes before the first page.
        sectionLength = 16

        ReDim TiffChunk(0)

        ' One file is written per length read from the header, two in all; ReadBytes returns a new
        ' array of that length, or fewer bytes if the stream ends early.
        For i = 0 To pageLengths.Count - 1
            Array.Resize(TiffChunk, pageLengths(i))
            TiffChunk = br.ReadBytes(pageLengths(i))
            dirPath = dest

            pageNum = i + 1
            pageString = pageNum.ToString.PadLeft(4, "0")
            pageIndicator = pageString + ".tif"

            dirPath = dirPath & pageIndicator
            ' FileMode.Create replaces any existing file of the same name, so repeated calls with
            ' the same dest overwrite earlier pages.
            Using fs As New FileStream(dirPath, FileMode.Create)
                fs.Write(TiffChunk, 0, TiffChunk.Length)
            End Using
            dict.Add(pageNum, dirPath)

            ' The text values pass through SqlSafe before they are placed in the statement, and a
            ' failed insert is ignored so the next page is still written.
            sqlQuery = "INSERT INTO Images ([DocID], [RelativePath], [FileName], [PageNumber]) VALUES (" & 1 & ", '" & GlobalMethods.SqlSafe("Test\Jan\1\1") & "', '" & GlobalMethods.SqlSafe(pageIndicator) & "', " & pageNum & ")"
            cmd.CommandText = sqlQuery

            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception

            End Try

        Next

    End Sub


End Module
