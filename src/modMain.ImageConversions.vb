' Converts scanned page images from a source folder tree into the destination image store, naming
' each page DocNumber-NNNN.tif under a department, year, month and day folder and logging anything
' unexpected. ConvertImages reads document rows from the source database and passes each row, with
' paths and copy/move mode, to a per-document routine; ProcessImagesForAlphaPages takes those same
' inputs and resolves plain, lettered and underscore-numbered page files in a book folder.
' CreateImageDataFile scans the source tree into a comma-separated list of .tif files.
' ConvertImagesFromFile reads a file of that name back through ODBC and logs each entry against
' its matching document. ProcessImagesFromFile places the pages of one listed document. The
' routines share the module-level data file, writer and warning flag, and read paths and options
' from the main form.
Partial Module modMain

#Region " Variables "

#End Region


#Region " Convert "

#Region " New Code "

    ''' <summary>
    ''' Places the images of one source document whose page may carry a letter suffix. It reads
    ''' DocID, DocNumber, Pages, Book and Page from the current reader row and resolves the
    ''' destination folder from the destination database. It then probes the book folder for page
    ''' files and hands each found file to SetAndMoveImages with consecutive destination page
    ''' numbers. Any exception is caught and logged with the record's identifiers, so the method
    ''' always returns normally to the caller's loop.
    ''' </summary>
    Public Sub ProcessImagesForAlphaPages(ByVal oleDataReader As OleDb.OleDbDataReader,
                                          ByVal sqlDestConnection As SqlClient.SqlConnection,
                                          ByVal sqlDestCommand As SqlClient.SqlCommand,
                                          ByVal sourcePath As String,
                                          ByVal destPath As String,
                                          ByVal copyMove As CopyOrMoveImage,
                                          ByVal currentCount As Integer,
                                          ByVal totalCount As Integer,
                                          ByVal logs As List(Of ConversionStorage.Domain.ConversionLog),
                                          ByVal count As Integer)

        Dim deptName As String

        Dim recordDate As Date

        Dim pageDestPath As String

        Dim cmdString As String = String.Empty

        Dim zDocID As Integer
        Dim zPages As Integer
        Dim zDocNumber As String
        Dim zBook As String
        Dim zPageRaw As String

        Dim controlLog As New ConversionStorage.Domain.ConversionLog

        ' Defaults are set before the Try so the exception log at the end has values even when
        ' reading the row itself fails.
        zDocID = 0
        zDocNumber = "Unknown"
        zPages = 0
        zBook = ""
        zPageRaw = ""

        Dim images As New List(Of ConversionStorage.Domain.Image)

        Try

            zDocID = CInt(GetDataField(oleDataReader, "DocID"))
            zDocNumber = GetDataField(oleDataReader, "DocNumber")
            ' Val of an empty or null Pages gives 0. With 0 pages the multi-page range runs from
            ' the start page to one less, so nothing is probed and no mismatch is logged.
            zPages = CInt(Val(oleDataReader("Pages") & ""))
            zBook = GetDataField(oleDataReader, "Book")
            zPageRaw = GetDataField(oleDataReader, "Page")

            Dim startPage As Integer = 0

            ' A numeric page such as "67" is used whole. Otherwise the first four characters are
            ' taken, so "0067A" gives start page 67; a non-numeric page shorter than four
            ' characters makes Substring throw, and the Catch logs it.
            If IsNumeric(zPageRaw) = True Then

                startPage = CInt(Val(zPageRaw))

            Else

                startPage = CInt(Val(zPageRaw.Substring(0, 4)))

                ' The suffix case is logged as a warning even when the images are later found,
                ' carrying the raw page and its first four characters.
                WriteConversionLog(zDocID, zDocNumber, zPageRaw, zPageRaw.Substring(0, 4), String.Empty, String.Empty, "Page Has an alpha character suffix, check to make sure the correct pages are attached to this record. There should be " & zPages & " Pages for this record.", "Images-Special", "Alpha Pages")

            End If

            controlLog.DocID = zDocID
            controlLog.DocNumber = zDocNumber
            controlLog.ConversionSection = ConversionSections.Images.ToString()

            ' The department comes from the destination copy of the document, not the source row;
            ' Val turns a missing result into department 0.
            cmdString = "SELECT DepartmentID FROM Documents WHERE DocID = " & zDocID
            sqlDestCommand.CommandText = cmdString

            Dim departID As Integer = CInt(Val(sqlDestCommand.ExecuteScalar & ""))

            deptName = GetDeptName(sqlDestConnection, departID)
            recordDate = GetRecordDate(sqlDestConnection, zDocID)

            ' The department name and record date form the relative folder, with year, abbreviated
            ' month name and two-digit day as nested levels; each doubled backslash is an escape
            ' in the format string and yields one literal separator.
            pageDestPath = deptName & "\" & Format(recordDate, "yyyy\\MMM\\dd")

            Dim pageDocID As Integer = 0

            ' testPage counts images actually found and is used as the destination page number, so
            ' destination pages run consecutively from 1 whatever source names matched.
            Dim testPage As Integer = 0

            Dim zFolder As String
            Dim zDestPath As String
            Dim imageFile As String = ""
            Dim absImagePath As String = ""
            Dim imageName As String = ""

            zFolder = zBook
            ' Images are looked up in a folder named by the Book value under the source root,
            ' which ConvertImages has ended with a backslash.
            zDestPath = sourcePath & zFolder

            UpdateStatus("Converting images for doc " & zDocNumber, currentCount, totalCount, False)

            ' A one-page document uses the raw page text unpadded, so "0067A" looks for 0067A.tif
            ' and "67" looks for 67.tif; if that file is absent only a missing-image log is
            ' written.
            If zPages = 1 Then

                imageFile = zPageRaw & ".tif"
                absImagePath = zDestPath & "\" & imageFile

                If IO.File.Exists(absImagePath) = True Then

                    testPage += 1
                    Dim pageImage As New ImagesValidator

                    pageImage.setDocID(zDocID)
                    pageImage.setRelativePath(pageDestPath)
                    pageImage.setPageNumber(testPage)
                    ' Destination names combine the document number with the found-image count
                    ' padded to four digits, so document 123 gives 123-0001.tif.
                    imageName = zDocNumber & "-" & testPage.ToString.PadLeft(4, "0"c) & ".tif"
                    pageImage.setFileName(imageName)

                    Dim pageImageFinal As New ConversionStorage.Domain.Image

                    ' Validate returns the Image record that goes to SetAndMoveImages together
                    ' with the source file, the target folder under destPath and the copy/move
                    ' mode.
                    pageImageFinal = pageImage.Validate()
                    SetAndMoveImages(pageImageFinal, absImagePath, destPath & pageDestPath, sqlDestConnection, copyMove)

                Else

                    WriteConversionLog(zDocID, zDocNumber, zBook, zPageRaw, String.Empty, String.Empty, "One Page Doc, Doc # Pages " & zPages & " and # of Images " & imageFile & " not found, check Images for this record.", "Images-Special", "Page/Image Missing Expected Image")

                End If


            Else

                ' For a multi-page document the source range covers Pages page numbers from the
                ' start page, so start 67 with 3 pages probes 67 to 69.
                Dim iniPage As Integer = startPage
                Dim endPage As Integer = startPage + zPages - 1

                For page As Integer = iniPage To endPage

                    ' Plain page files are four-digit zero-padded, so page 67 is 0067.tif.
                    imageFile = page.ToString.PadLeft(4, "0"c) & ".tif"
                    absImagePath = zDestPath & "\" & imageFile

                    If IO.File.Exists(absImagePath) = True Then

                        testPage += 1

                        Dim pageImage As New ImagesValidator

                        pageImage.setDocID(zDocID)
                        pageImage.setRelativePath(pageDestPath)
                        pageImage.setPageNumber(testPage)
                        imageName = zDocNumber & "-" & testPage.ToString.PadLeft(4, "0"c) & ".tif"
                        pageImage.setFileName(imageName)

                        Dim pageImageFinal As New ConversionStorage.Domain.Image

                        pageImageFinal = pageImage.Validate()
                        SetAndMoveImages(pageImageFinal, absImagePath, destPath & pageDestPath, sqlDestConnection, copyMove)

                    End If

                    ' Only on the first page, and only when the raw page is longer than four
                    ' characters, the exact raw file such as 0067A.tif is also taken; PadLeft
                    ' leaves a string of that length unchanged.
                    If page = startPage And zPageRaw.Length > 4 Then

                        imageFile = zPageRaw.PadLeft(4, "0"c) & ".tif"
                        absImagePath = zDestPath & "\" & imageFile

                        If IO.File.Exists(absImagePath) = True Then

                            testPage += 1

                            Dim pageImage As New ImagesValidator

                            pageImage = New ImagesValidator

                            pageImage.setDocID(zDocID)
                            pageImage.setRelativePath(pageDestPath)
                            pageImage.setPageNumber(testPage)
                            imageName = zDocNumber & "-" & testPage.ToString.PadLeft(4, "0"c) & ".tif"
                            pageImage.setFileName(imageName)

                            Dim pageImageFinal As New ConversionStorage.Domain.Image

                            pageImageFinal = pageImage.Validate()
                            SetAndMoveImages(pageImageFinal, absImagePath, destPath & pageDestPath, sqlDestConnection, copyMove)

                        End If

                    End If

                    ' Letters are tried in order, and the loop stops at the first letter with no
                    ' file. If A exists, B is missing and C exists, C is not picked up. The letter
                    ' already taken as the raw page is skipped.
                    For iLetters As Integer = 0 To LETTERS.Length - 1

                        ' Skipping the raw page here keeps the file already taken above from being
                        ' placed twice under two page numbers.
                        If zPageRaw <> page.ToString.PadLeft(4, "0"c) & LETTERS.Substring(iLetters, 1) Then

                            imageFile = page.ToString.PadLeft(4, "0"c) & LETTERS.Substring(iLetters, 1) & ".tif"
                            absImagePath = zDestPath & "\" & imageFile

                            'check if the image exists by chance, due to the sort of all the cases outlined above, it should appear before the first join on images.
                            'once it's joined it wont be reported and we can cycle out of the loop.

                            If IO.File.Exists(absImagePath) = True Then

                                testPage += 1

                                Dim pageImage As New ImagesValidator

                                pageImage = New ImagesValidator

                                pageImage.setDocID(zDocID)
                                pageImage.setRelativePath(pageDestPath)
                                pageImage.setPageNumber(testPage)
                                imageName = zDocNumber & "-" & testPage.ToString.PadLeft(4, "0"c) & ".tif"
                                pageImage.setFileName(imageName)

                                Dim pageImageFinal As New ConversionStorage.Domain.Image

                                pageImageFinal = New ConversionStorage.Domain.Image

                                pageImageFinal = pageImage.Validate()
                                SetAndMoveImages(pageImageFinal, absImagePath, destPath & pageDestPath, sqlDestConnection, copyMove)

                            Else

                                Exit For

                            End If

                        End If

                    Next


                    ' Up to six underscore variants follow each page, 0067_1.tif to 0067_6.tif,
                    ' tried in order and stopping at the first missing one, so a gap hides the
                    ' later numbers just as with letters.
                    For iImages As Integer = 1 To 6

                        imageFile = page.ToString.PadLeft(4, "0"c) & "_" & iImages & ".tif"
                        absImagePath = zDestPath & "\" & imageFile

                        'check if the image exists by chance, due to the sort of all the cases outlined above, it should appear before the first join on images.
                        'once it's joined it wont be reported and we can cycle out of the loop.

                        If IO.File.Exists(absImagePath) = True Then

                            testPage += 1

                            Dim pageImage As New ImagesValidator

                            pageImage = New ImagesValidator

                            pageImage.setDocID(zDocID)
                            pageImage.setRelativePath(pageDestPath)
                            pageImage.setPageNumber(testPage)
                            imageName = zDocNumber & "-" & testPage.ToString.PadLeft(4, "0"c) & ".tif"
                            pageImage.setFileName(imageName)

                            Dim pageImageFinal As New ConversionStorage.Domain.Image

                            pageImageFinal = New ConversionStorage.Domain.Image

                            pageImageFinal = pageImage.Validate()
                            SetAndMoveImages(pageImageFinal, absImagePath, destPath & pageDestPath, sqlDestConnection, copyMove)

                        Else

                            Exit For

                        End If

                    Next iImages

                    ' Once the found count reaches Pages the range stops. With 3 pages and start
                    ' 67, finding 0067.tif, 0067A.tif and 0067_1.tif reaches 3 on page 67 while
                    ' the range runs to 69, so the early-finish log is written. The count can
                    ' exceed Pages, since it is checked only after all variants of a page.
                    If testPage >= zPages Then

                        If page < startPage + zPages - 1 Then

                            WriteConversionLog(zDocID, zDocNumber, zBook, zPageRaw, String.Empty, String.Empty, "Hit expected Doc # Pages " & zPages & " and # of Images " & testPage & " before finishing page range, check Images for this record.", "Images-Special", "Page/Image Didn't Finish Page loop")

                        End If

                        Exit For

                    End If

                Next page

                ' Any remaining difference between the page count and the images found, too few or
                ' too many, is logged once per document.
                If zPages <> testPage Then

                    WriteConversionLog(zDocID, zDocNumber, zBook, zPageRaw, String.Empty, String.Empty, "Mismatch between Doc # Pages " & zPages & " and # of Images " & testPage & " check Images for this record.", "Images-Special", "Page/Image Mismatch")

                End If

            End If

        Catch ex As Exception

            ' Left is used here instead of Substring, so a page text shorter than four characters
            ' cannot throw again inside the handler.
            WriteConversionLog(zDocID, zDocNumber, zPageRaw, Left(zPageRaw, 4), String.Empty, ex.Message, "Exception processing this record. There should be " & zPages & " Pages for this record.", "Images-Exception", "Exception")

        End Try

    End Sub

    ''' <summary>
    ''' Drives the database-based image conversion. It normalises the source root, picks the
    ''' copy/move mode from the form and reads the resource path from the destination Options table.
    ''' It then streams the selected source document rows, passing each with its position and the
    ''' total to ProcessImages.
    ''' </summary>
    Public Sub ConvertImages(ByVal conSrc As OleDb.OleDbConnection,
                             ByVal conDest As SqlClient.SqlConnection)

        Dim totalCount As Integer, currentCount As Integer
        Dim cmdSrc As New OleDb.OleDbCommand, cmdDest As New SqlClient.SqlCommand
        Dim adpSrc As New OleDb.OleDbDataAdapter, dr As OleDb.OleDbDataReader, dt As New DataTable
        Dim copyMove As CopyOrMoveImage
        Dim rowNumber As Integer
        Dim needsTrailingSlash As Boolean
        Dim sourcePath As String, destPath As String
        Dim cmdString As String
        Dim currentPath As String = ""
        Dim currentFolder As String = ""

        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' mWarning is shared module state and is cleared at the start of each run.
        mWarning = False

        'Get the source and destination paths.
        sourcePath = frmMain.txtSrcImages.Text & ""

        ' A backslash is appended only to a non-empty root that lacks one, so concatenation with a
        ' book folder forms a path; an empty root stays empty.
        If (String.IsNullOrEmpty(sourcePath) OrElse sourcePath.EndsWith("\")) = True Then

            needsTrailingSlash = False

        Else

            needsTrailingSlash = True

        End If

        If needsTrailingSlash = True Then

            sourcePath = sourcePath & "\"

        End If

        'Set the copy or move enumeration.
        If frmMain.radMove.Checked = True Then
            copyMove = CopyOrMoveImage.Move
        Else
            ' CopySkip is used only when Move is off and CopySkip is checked; any other
            ' combination falls to CopyOverwrite.
            If frmMain.radCopySkip.Checked = True Then
                copyMove = CopyOrMoveImage.CopySkip
            Else
                '.. default to save if something went screwy.
                copyMove = CopyOrMoveImage.CopyOverwrite
            End If
        End If

        'Get the resource and destination paths. Append "Images" to the resource path.
        cmdString = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = cmdString

        ' If the option row is missing, ExecuteScalar returns Nothing, which concatenates as empty
        ' and leaves just "\Images\". The result ends in a backslash so the dated folder can be
        ' appended directly.
        destPath = CStr(cmdDest.ExecuteScalar & "\Images\")

        ' Only documents joined to their instrument row, in one department and recorded before a
        ' fixed cut-off, are selected, ordered by document number.
        cmdString = "SELECT Documents.DocId, Documents.DocNumber, Documents.Pages, DocInstruments.Book, DocInstruments.Page, Documents.RecordDateTime from Documents, DocInstruments where DocInstruments.DocId = Documents.DocId and Documents.RecordDateTime < '2016-05-18' and DepartmentID = 1    order by Documents.DocNumber"

        cmdSrc.CommandText = cmdString

        adpSrc.SelectCommand = cmdSrc

        ' The query runs once through the adapter only to count rows for progress, then again as a
        ' reader for the real pass. The count can differ from the rows read if the source changes
        ' between the two runs.
        adpSrc.Fill(dt)
        Dim count As Integer = dt.Rows.Count()

        rowNumber = 0
        'Execute a data reader query.
        dr = cmdSrc.ExecuteReader

        While dr.Read()

            rowNumber += 1


            ' rowNumber is the 1-based position of this row, shown against count in the status.
            ProcessImages(dr, conDest, cmdDest, sourcePath, destPath, copyMove, rowNumber, count, logs, currentCount)

            currentFolder = currentPath

            currentCount += totalCount

        End While
        ' The reader is closed before the commands are disposed; the connections belong to the
        ' caller and are left open.
        dr.Close()

        'Dispose of the dispensable.
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

#End Region

#End Region


#Region " Image Data Files "

    ''' <summary>
    ''' Appends one line to the module data file and flushes at once, so every written line reaches
    ''' the file even though CreateImageDataFile closes only the underlying stream. Once that stream
    ''' can no longer write, the line is dropped with a debug message.
    ''' </summary>
    Public Sub WriteDataFileLine(s As String)

        If mDataFile.CanWrite() = True Then
            mDataWriter.WriteLine(s)
            mDataWriter.Flush()
        Else
            Debug.WriteLine("Can't write to data file")
        End If

    End Sub

    ''' <summary>
    ''' Walks every file under the source root, subfolders included, and writes one line per
    ''' qualifying .tif into KPImages.txt in that root. Each line holds the name padded to four
    ''' characters, the folder path relative to the root and the file name. FileMode.Create replaces
    ''' any earlier list.
    ''' </summary>
    Public Sub CreateImageDataFile()

        Dim srcPath As String = frmMain.txtSrcImages.Text
        Dim folder As String = ""
        Dim currentFolder As String = ""
        Dim sourceFolder As String = ""
        Dim sourceFolderSave As String = ""
        Dim counter As Integer = 0

        'Begin writing the dat file
        'The datafile will have lines like this: PPPP, FOLDER, FILENAME
        'Eg: 0067, TRACTS, 001-2345678.tif. 
        'Folder indicates the top level folder
        mDataFile = New IO.FileStream(srcPath & "\KPImages.txt", IO.FileMode.Create)
        mDataWriter = New IO.StreamWriter(mDataFile)
        Dim dir As New IO.DirectoryInfo(srcPath)

        'read thru the source to build the file
        For Each file As IO.FileInfo In dir.GetFiles("*.*", IO.SearchOption.AllDirectories)

            ' On Windows the separator is already a backslash, so this leaves the path unchanged;
            ' all later parsing splits on backslashes only.
            Dim current As String = file.FullName.Replace(IO.Path.DirectorySeparatorChar, "\"c)

            If current.ToUpper().EndsWith(".TIF") Then

                Dim pad As String = ""
                Dim filename As String = current.Substring(current.LastIndexOf("\") + 1, current.Length - (current.LastIndexOf("\") + 1))

                ' relative is the folder path between the root and the file, so root Src and file
                ' Src\TRACTS\0067.tif give TRACTS. This assumes a root without a trailing
                ' backslash and a file inside a subfolder; a file directly in the root gives a
                ' negative length and Substring throws out of the scan.
                Dim relative As String = current.Substring(srcPath.Length + 1, current.LastIndexOf("\") - (srcPath.Length + 1))
                If relative.Contains("\") Then
                    ' For nested folders sourceFolder becomes the last folder name, so A\B gives
                    ' B.
                    sourceFolder = relative.Substring(relative.LastIndexOf("\") + 1, relative.Length - (relative.LastIndexOf("\") + 1))
                    sourceFolderSave = relative.Substring(0, CInt(relative.Length = sourceFolder.Length))
                Else
                    sourceFolder = relative
                    sourceFolderSave = ""
                End If

                If sourceFolder.Equals(currentFolder) = False AndAlso
                    sourceFolderSave.Equals(folder) = True Then
                    counter = 0
                End If
                counter += 1


                'Now write out for each file the PPPP, Filename parts
                pad = filename.Substring(0, filename.LastIndexOf(".")).PadLeft(4, "0"c)

                ' With the related option checked, names of eight or more characters are listed,
                ' so 0067.tif is included; otherwise only longer names such as 0067A.tif or
                ' 0067_1.tif are.
                If frmMain.chkRelated.Checked = True Then

                    If filename.Length >= 8 Then
                        frmMain.lblStatus.Text = "Creating file KPImages.txt. Current folder: " & sourceFolder
                        Dim line As String = pad & ", " & relative & ", " & filename
                        WriteDataFileLine(line)
                    End If

                Else

                    If filename.Length > 8 Then
                        frmMain.lblStatus.Text = "Creating file KPImages.txt. Current folder: " & sourceFolder
                        Dim line As String = pad & ", " & relative & ", " & filename
                        WriteDataFileLine(line)
                    End If

                End If

                currentFolder = sourceFolder
                folder = sourceFolderSave

            End If

        Next

        ' After the stream is closed and the writer released, a further WriteDataFileLine call
        ' finds CanWrite false and only writes a debug message.
        mDataFile.Close()
        mDataWriter = Nothing

    End Sub

    ''' <summary>
    ''' Reads the generated list of .tif files back through ODBC, ordered by Book and Page. For each
    ''' entry it finds the matching destination document and its page count and number, then writes
    ''' an Extra Pages log naming the source file. No image is copied or moved here.
    ''' </summary>
    Public Sub ConvertImagesFromFile(ByVal conText As Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)

        Dim cmdText As New Odbc.OdbcCommand, cmdDest As New SqlClient.SqlCommand
        Dim adpText As New Odbc.OdbcDataAdapter, dr As Odbc.OdbcDataReader, dt As New DataTable
        Dim copyMove As CopyOrMoveImage
        Dim rowNumber As Integer
        Dim needsTrailingSlash As Boolean
        Dim sourcePath As String, destPath As String
        Dim docNumber As String, imageTextPath As String
        Dim cmdString As String
        Dim recbook As String, rowCount As Integer
        Dim recPage As String, recImage As String, recImage4 As String

        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)

        cmdText.Connection = conText
        cmdDest.Connection = conDest

        mWarning = False

        'Get the source and destination paths.
        sourcePath = frmMain.txtSrcImages.Text & ""

        If (String.IsNullOrEmpty(sourcePath) OrElse sourcePath.EndsWith("\")) = True Then

            needsTrailingSlash = False

        Else

            needsTrailingSlash = True

        End If

        If needsTrailingSlash = True Then

            sourcePath = sourcePath & "\"

        End If

        'Set the copy or move enumeration.
        If frmMain.radMove.Checked = True Then
            copyMove = CopyOrMoveImage.Move
        Else
            If frmMain.radCopySkip.Checked = True Then
                copyMove = CopyOrMoveImage.CopySkip
            Else
                '.. default to save if something went screwy.
                copyMove = CopyOrMoveImage.CopyOverwrite
            End If
        End If

        'Get the resource and destination paths. Append "Images" to the resource path.
        cmdString = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = cmdString

        destPath = CStr(cmdDest.ExecuteScalar & "\Images\")

        cmdString = "SELECT * FROM [KPImages.txt] ORDER BY Book, Page"

        cmdText.CommandText = cmdString

        adpText.SelectCommand = cmdText
        adpText.Fill(dt)
        ' The adapter runs the query once only to count rows; the reader below runs it again for
        ' the actual pass.
        rowCount = dt.Rows.Count()

        rowNumber = 0
        Dim docID As Integer = 0
        recbook = ""
        recPage = ""
        recImage = ""
        recImage4 = ""
        docNumber = ""
        imageTextPath = frmMain.txtSrcImages.Text

        'Execute a data reader query.
        dr = cmdText.ExecuteReader


        Dim pageCount As Integer

        While dr.Read()

            rowNumber += 1

            docID = 0
            recbook = CStr(dr("Book"))
            recPage = CStr(dr("Page"))
            ' The first four characters of Page are taken as the plain page number; a Page shorter
            ' than four characters throws here, and with no handler in this method the exception
            ' reaches the caller and ends the loop.
            recImage4 = recPage.Substring(0, 4)
            recImage = recImage4 & ".TIF"
            recImage = CStr(dr("ImageFileName"))

            ' The lookup first tries the book with the four-character page, so entry 0067A matches
            ' the instrument whose page is 0067; the full text 0067A is tried only when that finds
            ' nothing.
            cmdString = "SELECT DocID FROM DocInstruments WHERE Book = @Book AND Page = @Page"
            cmdDest.CommandText = cmdString
            cmdDest.Parameters.Clear()
            cmdDest.Parameters.AddWithValue("@Book", recbook)
            cmdDest.Parameters.AddWithValue("@Page", recImage4)

            ' Val turns a null or missing result into 0, which marks no match.
            docID = CInt(Val(cmdDest.ExecuteScalar() & ""))

            If docID = 0 Then

                cmdString = "SELECT DocID FROM DocInstruments WHERE Book = @Book AND Page = @Page"
                cmdDest.CommandText = cmdString
                cmdDest.Parameters("@Page").Value = recPage

                docID = CInt(Val(cmdDest.ExecuteScalar() & ""))

            End If

            ' Parameters are cleared because the following commands embed the DocID in their text.
            cmdDest.Parameters.Clear()

            pageCount = 0
            ' If neither lookup matched, docID is 0 and both queries below run with DocID 0.
            cmdString = "SELECT Pages FROM Documents WHERE DocID = " & docID
            cmdDest.CommandText = cmdString

            ' A document that is not found gives a page count of 0 and an empty document number.
            pageCount = CInt(Val(cmdDest.ExecuteScalar & ""))

            cmdString = "SELECT DocNumber FROM Documents WHERE DocID = " & docID
            cmdDest.CommandText = cmdString

            docNumber = CStr((cmdDest.ExecuteScalar & ""))

            ' Every entry in the list is logged, matched or not, with a source path built from the
            ' form's folder, the book and the listed file name.
            WriteConversionLog(docID, docNumber, recPage, recImage4, String.Empty, imageTextPath & "\" & recbook & "\" & recImage, "Extra page in document record. Check to see if this belongs in place of another image attached.", "Images-Extra", "Extra Pages")

        End While

        dr.Close()

        'Dispose of the dispensable.
        dr.Close()
        cmdText.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Copies or moves the pages of one document described by a KPImages row, naming them
    ''' DocNumber-NNNN.tif under the department and record-date folder. Any exception ends processing
    ''' of this document and is logged.
    ''' </summary>
    Public Sub ProcessImagesFromFile(ByVal dr As Odbc.OdbcDataReader,
                               ByVal conDest As SqlClient.SqlConnection,
                               ByVal cmdDest As SqlClient.SqlCommand,
                               ByVal srcPath As String,
                               ByVal imgFile As String,
                               ByVal destPath As String,
                               ByVal cpymv As CopyOrMoveImage,
                               ByVal currentCount As Integer,
                               ByVal totalCount As Integer,
                               ByVal logs As List(Of ConversionStorage.Domain.ConversionLog),
                               ByVal doc As Integer,
                               ByVal page As Integer,
                               ByVal pageCount As Integer)

        Dim imageName As String, isImages As Boolean
        Dim relDir As String, relImage As String
        Dim controlLog As New ConversionStorage.Domain.ConversionLog
        Dim cmdString As String = String.Empty

        Dim zDocID As Integer
        Dim zDocNumber As String
        Dim zBook As String

        Dim images As New List(Of ConversionStorage.Domain.Image)

        Try

            'Update variables from table fields.
            zDocNumber = String.Empty
            ' The document id comes from the caller; the reader row supplies only the book.
            zDocID = doc
            zBook = CStr(dr("Book"))

            relImage = ""

            'Retrieve DocNumber
            cmdString = "SELECT DocNumber FROM Documents WHERE DocID = " & zDocID
            cmdDest.CommandText = cmdString
            ' CStr of Nothing gives an empty string when no document row exists, so destination
            ' names would then start with "-", as in -0001.tif.
            zDocNumber = CStr(cmdDest.ExecuteScalar())

            controlLog.DocID = zDocID
            controlLog.DocNumber = zDocNumber
            controlLog.ConversionSection = ConversionSections.Images.ToString()

            Dim departID As Integer

            'Get department id for doc.
            cmdString = "SELECT DepartmentID FROM Documents WHERE DocID = " & zDocID
            cmdDest.CommandText = cmdString

            departID = CInt(Val(cmdDest.ExecuteScalar & ""))

            Dim recordDate As Date
            Dim recordDir As String

            Dim deptName As String = GetDeptName(conDest, departID)
            recordDate = GetRecordDate(conDest, zDocID)
            ' The dated folder is built the same way as in ProcessImagesForAlphaPages.
            recordDir = deptName & "\" & Format(recordDate, "yyyy\\MMM\\dd")

            relDir = ""
            relDir = GetDataField(dr, "Book")

            'fix up relative image path
            relDir = Cleaner.cleanText(relDir, logs, controlLog)

            ' Only the part up to and including the last backslash is kept, so TRACTS\0067 becomes
            ' TRACTS\; a lone "\" becomes empty, and a book with no backslash is used whole.
            If relDir.Contains("\") = True Then

                relDir = relDir.Substring(0, relDir.LastIndexOf("\") + 1)

                If relDir.Length = 1 Then relDir = ""

            End If

            ' pageCount pages are placed with destination numbers 1 to pageCount; a pageCount of 0
            ' or less skips the loop.
            For curPage As Integer = 1 To pageCount

                Dim pageSource As String = srcPath & "\" & relDir
                ' The first four characters of the listed file name give the start page, so
                ' 0067A.TIF yields "0067" and 67; a shorter name throws and is logged by the
                ' handler.
                Dim pageStarter As String = imgFile.Substring(0, 4)
                Dim sourcePage As Integer = CInt(Val(pageStarter))

                Dim isFirstImage As Boolean = False

                Select Case curPage

                    ' Page 1 prefers the plain four-digit file when it exists and otherwise falls
                    ' back to the listed file itself.
                    Case 1
                        imageName = pageStarter & ".TIF"
                        isImages = IO.File.Exists(pageSource & "\" & imageName)

                        If isImages = True Then
                            isFirstImage = True
                            relImage = imageName
                        Else
                            relImage = imgFile
                        End If

                    ' Each later page is the next plain page file, so page 2 of "0067" is "0068.TIF".
                    Case Else
                        relImage = (sourcePage + curPage - 1).ToString.PadLeft(4, "0"c) & ".TIF"

                End Select

                Dim pageImage As New ImagesValidator

                pageImage.setDocID(zDocID)
                ' As in ProcessImagesForAlphaPages, the destination name ends in ".tif".
                imageName = zDocNumber & "-" & curPage.ToString.PadLeft(4, "0"c) & ".tif"
                pageImage.setFileName(imageName)
                pageImage.setPageNumber(curPage)
                pageImage.setRelativePath(recordDir)

                Dim image As ConversionStorage.Domain.Image

                image = pageImage.Validate()
                UpdateStatus("Converting images for doc " & zDocNumber, currentCount, totalCount, False)
                ' Each page's source is the book folder under srcPath followed by the chosen file
                ' name, and the target is destPath plus the dated folder.
                SetAndMoveImages(image, pageSource & "\" & relImage, destPath & recordDir, conDest, cpymv)

            Next

            ' After the loop, page 1 places the plain four-digit file as destination page 1 and
            ' the listed file as page 2; any other page value places the listed file under that
            ' page number. These use the same DocNumber-NNNN names the loop may already have used.
            If page = 1 Then
                For currPage As Integer = 1 To 2
                    If currPage = 1 Then
                        Dim pageImage2 As New ImagesValidator
                        pageImage2.setDocID(zDocID)
                        relImage = imgFile.Substring(0, 4) & ".TIF"
                        imageName = zDocNumber & "-" & currPage.ToString.PadLeft(4, "0"c) & ".tif"
                        pageImage2.setFileName(imageName)
                        pageImage2.setPageNumber(currPage)
                        pageImage2.setRelativePath(recordDir)

                        Dim image2 As New ConversionStorage.Domain.Image

                        image2 = pageImage2.Validate()
                        UpdateStatus("Converting images for doc " & zDocNumber, currentCount, totalCount, False)
                        Dim imageSource As String = srcPath & relDir
                        SetAndMoveImages(image2, imageSource & "\" & relImage, destPath & recordDir, conDest, cpymv)

                    Else
                        Dim pageImage3 As New ImagesValidator
                        pageImage3.setDocID(zDocID)
                        relImage = imgFile
                        imageName = zDocNumber & "-" & currPage.ToString.PadLeft(4, "0"c) & ".tif"
                        pageImage3.setFileName(imageName)
                        pageImage3.setPageNumber(currPage)
                        pageImage3.setRelativePath(recordDir)

                        Dim image3 As New ConversionStorage.Domain.Image

                        image3 = pageImage3.Validate()
                        UpdateStatus("Converting images for doc " & zDocNumber, currentCount, totalCount, False)

                        Dim imageSource As String = srcPath & relDir
                        SetAndMoveImages(image3, imageSource & "\" & relImage, destPath & recordDir, conDest, cpymv)
                    End If
                Next
            Else
                Dim pageImage4 As New ImagesValidator
                pageImage4.setDocID(zDocID)
                relImage = imgFile
                imageName = zDocNumber & "-" & page.ToString.PadLeft(4, "0"c) & ".tif"
                pageImage4.setFileName(imageName)
                pageImage4.setPageNumber(page)
                pageImage4.setRelativePath(recordDir)

                Dim image4 As New ConversionStorage.Domain.Image

                image4 = pageImage4.Validate()
                UpdateStatus("Converting images for doc " & zDocNumber, currentCount, totalCount, False)

                Dim imageSource As String = srcPath & relDir

                SetAndMoveImages(image4, imageSource & "\" & relImage, destPath & recordDir, conDest, cpymv)
            End If

        Catch ex As Exception
            ' The handler logs through ConversionLogWriter and names the listed file; zDocID is
            ' set from the caller near the start of the Try, so it is usually known even when a
            ' later query fails.
            ConversionLogWriter.LogException(zDocID, zDocNumber, ConversionSections.Images, "Exception occurred converting images from file " & imgFile, ex, EventType.Exception)
        End Try

    End Sub

#End Region

End Module
