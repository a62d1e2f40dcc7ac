Imports TalneVio.ZENRATORImaging
Imports TalneVio.GlobalMethods
Imports System.Deployment.Application
Imports System.Drawing.Imaging
Imports System.IO

Partial Module modMain
    ''' <summary>
    ''' Column of the source inst rows used as the instrument number when matching consideration
    ''' rows to destination documents.
    ''' </summary>
    Private Const sDocNumberField As String = "InstNo"

    ''' <summary>
    ''' Converts one death-certificate row in four stages. It builds and inserts the Documents row
    ''' with its conversion key, instrument link and event log, flushes the validation logs stamped
    ''' with the new DocID, stores the birth-and-death record tied to that DocID, and then files the
    ''' images. Any exception ends the row and is written as one Exception log under the Death
    ''' section, and records already stored stay stored.
    ''' </summary>
    Public Sub ProcessDeath(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlClient.SqlConnection, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim validator As New DocumentsValidator
        Dim bdValidator As New BirthAndDeathValidator

        Dim conversionKey As ConversionStorage.Domain.ConversionKey
        Dim docInstrument As ConversionStorage.Domain.DocumentInstrument
        Dim bdrecord As ConversionStorage.Domain.BirthAndDeath
        Dim doc As ConversionStorage.Domain.Document

        Dim docNumber As String
        Dim attachedImages As String
        Dim key As String
        Dim arrImages() As String

        Dim NewDocID As Integer = 0
        Dim myLog As New ConversionStorage.Domain.ConversionLog
        myLog.DocNumber = "Unknown"
        myLog.ConversionSection = ConversionSections.Death.ToString

        ' docLog and myLog start as the same object, so the DocNumber set below shows in both. The
        ' later For Each reassigns only the myLog variable, which leaves docLog on this original
        ' log for the error handler.
        Dim docLog As ConversionStorage.Domain.ConversionLog = myLog

        Dim iDeptID As Integer = 0
        Try
            iDeptID = GetDepartmentID(conDest, "Death")
            validator.setDepartmentID(iDeptID)

            ' The raw value is kept in key before cleaning because the image folder is named from
            ' the uncleaned text, while the validator's document number uses the cleaned text.
            docNumber = GetDataField(dr, "")
            key = docNumber
            docLog.DocNumber = docNumber
            docNumber = Cleaner.cleanText(docNumber, logs, docLog)
            validator.setDocNumber(docNumber)
            validator.setRecordingDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, docLog)

            validator.setFileNumber(GetDataField(dr, ""), logs, docLog)
            validator.setNotes(GetDataField(dr, ""), logs, docLog)

            ' Each optional field becomes a labelled line passed to setNotes only when it is
            ' present. Some also feed the birth-and-death validator, so the value is kept in both
            ' records.
            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                validator.setNotes("DOCUMENT: " & GetDataField(dr, ""), logs, docLog)
            End If

            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                validator.setNotes("Place of Death: " & GetDataField(dr, ""), logs, docLog)
                bdValidator.setPlaceOfDeath(GetDataField(dr, ""), True, logs, docLog)
            End If

            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                validator.setNotes("Cemetary: " & GetDataField(dr, ""), logs, docLog)
                bdValidator.setCemetery(GetDataField(dr, ""), True, logs, docLog)
            End If

            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                validator.setNotes("Plot: " & GetDataField(dr, ""), logs, docLog)
                bdValidator.setPlot(GetDataField(dr, ""), True, logs, docLog)
            End If

            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                validator.setNotes("Occupation: " & GetDataField(dr, ""), logs, docLog)
            End If

            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                validator.setNotes("Address: " & GetDataField(dr, ""), logs, docLog)
            End If

            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                validator.setNotes("Informant: " & GetDataField(dr, ""), logs, docLog)
                bdValidator.setInformant(GetDataField(dr, ""), True, logs, docLog)
            End If

            If Not String.IsNullOrEmpty(GetDataField(dr, "")) Then
                validator.setNotes("Maiden Name: " & GetDataField(dr, ""), logs, docLog)
            End If

            ' The instrument is fixed for this section rather than read from the row.
            validator.setInstrumentName(conDest, "DEATH CERTIFICATE", True, logs, docLog)
            validator.setBook(GetDataField(dr, ""), logs, docLog)
            validator.setPage(GetDataField(dr, ""), logs, docLog)
            validator.setVolume(GetDataField(dr, ""), logs, docLog)

            doc = validator.Validate(logs)
            ' Progress shows the validated document number directly after the label text.
            UpdateStatus("Converting Death Certificates" & doc.DocNumber, currentCount, totalCount, False)
            ' When the insert reports no rows, NewDocID stays 0, so no key, instrument or event
            ' log is written and every later record for this row carries DocID 0.
            If InsertDocRecord(conDest, doc) > 0 Then
                NewDocID = GetNewRecordID(conDest, "Documents")

                ' The key links the new DocID to docLog's DocNumber, which was set from the raw
                ' value above, under the Death department.
                conversionKey = New ConversionStorage.Domain.ConversionKey With {.DocID = NewDocID, .DocumentID = docLog.DocNumber, .Department = "Death", .AttachmentID = String.Empty}
                ConversionStorage.DataController.ConversionKeyProvider.StoreConversionKey(conversionKey)
                'insert document instrument record
                docInstrument = validator.ValidateDocInstrument(NewDocID)
                ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(docInstrument)
                InsertEventLogs(conDest, NewDocID, docLog.DocNumber, EventID.Success, 0)
            End If

            ' Issues gathered so far are stamped with the DocID (0 if the insert failed), stored
            ' and cleared, so the caller's shared list starts empty for the birth-and-death stage.
            ' Issues logged after this point stay in that list.
            If logs.Any Then
                'there were document validation issues, set the DocID
                For Each myLog In logs
                    myLog.DocID = NewDocID
                Next
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

            ' The birth-and-death record is built even when the document insert failed, and in
            ' that case it is tied to DocID 0.
            bdValidator.setDocID(NewDocID)
            bdValidator.setRecordType("Death", True, logs, docLog)
            bdValidator.setLastName(GetDataField(dr, ""), True, logs, docLog)
            bdValidator.setFirstName(GetDataField(dr, ""), True, logs, docLog)
            bdValidator.setMiddleName(GetDataField(dr, ""), True, logs, docLog)
            bdValidator.setFatherName(GetDataField(dr, ""), True, logs, docLog)
            bdValidator.setMotherName(GetDataField(dr, ""), True, logs, docLog)
            bdValidator.setGender(GetDataField(dr, ""), True, logs, docLog)
            bdValidator.setSSN(GetDataField(dr, ""), True, logs, docLog)
            bdValidator.setBirthDate(GetDataField(dr, ""), DATE_FORMAT, Nothing, True, logs, docLog)
            bdValidator.setDeathDate(GetDataField(dr, ""), DATE_FORMAT, Nothing, True, logs, docLog)
            bdValidator.setCity(GetDataField(dr, ""), True, logs, docLog)
            bdValidator.setCounty(GetDataField(dr, ""), True, logs, docLog)

            bdrecord = bdValidator.Validate
            ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(bdrecord)
            ' The image field holds file names without extension, separated by Chr(253). For
            ' example, A, Chr(253), B gives two names that ProcessBDImages looks up as A.TIF and
            ' B.TIF in the Death\key folder under the source image path.
            attachedImages = GetDataField(dr, "")
            If Not String.IsNullOrEmpty(attachedImages) Then
                arrImages = attachedImages.Split(Chr(253))
                ProcessBDImages(conDest, NewDocID, "Death" & "\" & key, arrImages)
            End If
        Catch ex As Exception
            ' The failure is logged under the raw document number with DocID 0 and type Exception
            ' in the Death section.
            WriteConversionLog(0, docLog.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred creating death record", ConversionSections.Death.ToString, EventType.Exception.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Files the TIFF images named in srcFile for document doc. Each file is looked for in
    ''' srcFolder under the source image path from the form, numbered after the document's existing
    ''' pages, and transferred into rootFolder\Node, where Node is the department name followed by
    ''' year, month and day folders from the document's record date. Names not found on disk are
    ''' skipped.
    ''' </summary>
    Public Sub ProcessBDImages(con As SqlClient.SqlConnection, doc As Integer, srcFolder As String, srcFile As String())

        Dim cmd As New SqlClient.SqlCommand
        cmd.Connection = con
        Dim rootFolder As String
        Dim strFolder As String
        Dim SQL As String

        Dim deptID As Integer
        Dim recordDate As DateTime
        Dim imageRecord As ConversionStorage.Domain.Image


        Dim MoveImage As CopyOrMoveImage
        Dim imgValidator As ImagesValidator

        Dim Node As String
        Dim pageRange As Integer
        Dim upperBound As Integer

        'create image task with new directory
        '	if multi page tiff file - associate doc with each page and move img to dest
        '	else associate doc with file and move to dest
        'Get the source images path
        Dim sourceImagesPath As String = frmMain.txtSrcImages.Text & String.Empty
        'If the last character of the path is not a \ append it to the path
        If Not String.IsNullOrEmpty(sourceImagesPath) Then
            If Not sourceImagesPath.EndsWith("\") Then
                sourceImagesPath = sourceImagesPath & "\"
            End If
        End If
        ' The form's radio buttons pick the transfer mode for single-page files; pages split from
        ' multi-page files are always moved.
        If frmMain.radMove.Checked = True Then
            MoveImage = CopyOrMoveImage.Move
        Else
            If frmMain.radCopySkip.Checked Then
                MoveImage = CopyOrMoveImage.CopySkip
            Else
                MoveImage = CopyOrMoveImage.CopyOverwrite
            End If
        End If
        SQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmd.CommandText = SQL
        ' The destination root is the resource_path option plus \Images\, so Node is appended to
        ' it directly.
        rootFolder = cmd.ExecuteScalar & "\Images\"
        SQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & doc
        cmd.CommandText = SQL

        Dim listOfImages As New List(Of ConversionStorage.Domain.Image)
        ' Val turns an empty or null result into 0.
        deptID = Val(cmd.ExecuteScalar & "")

        strFolder = GetDeptName(con, deptID)

        recordDate = GetRecordDate(con, doc)
        ' The backslashes in the format are escaped, so each part becomes its own folder level:
        ' four-digit year, abbreviated month name, two-digit day.
        Node = strFolder & "\" & Format(recordDate, "yyyy\\MMM\\dd")

        For Each fileName As String In srcFile
            ' The page count is re-read for every file and incremented, so each file's pages
            ' continue after those the document already has; if GetDocPages returns 3, this file
            ' starts at page 4.
            pageRange = GetDocPages(con, doc)
            fileName = fileName & ".TIF"
            pageRange += 1
            Dim mTiff As New ZENRATORImaging.TIFFUtility
            Dim img As Bitmap
            Dim strFolderPath As String = sourceImagesPath & srcFolder & "\"

            If File.Exists(strFolderPath & fileName) Then
                ' The bitmap is opened only to count frames and is disposed at once, because GDI+
                ' keeps a file opened by FromFile locked until disposal, which would block
                ' splitting or moving it.
                img = Bitmap.FromFile((sourceImagesPath & srcFolder & "\" & fileName).Replace("\", IO.Path.DirectorySeparatorChar))
                upperBound = img.GetFrameCount(FrameDimension.Page)
                img.Dispose()
                If upperBound > 1 Then 'multi page tiff file
                    ' The split pages are then looked for in the same folder, each named from
                    ' fNumber and a four-digit page number. A page whose file isn't there is
                    ' skipped without calling SetAndMoveImages.
                    mTiff.SplitMultiPageTiff(strFolderPath & fileName, srcFolder, pageRange, strFolderPath)
                    Dim fNumber As String
                    For f As Integer = pageRange To pageRange + (upperBound - 1)
                        ' fNumber is the text after the first backslash of srcFolder: for Death\K
                        ' it is K, so page 4 becomes K-0004.tif. With no backslash, IndexOf gives
                        ' -1 and the whole folder name is used.
                        fNumber = srcFolder.Substring(srcFolder.IndexOf("\") + 1, srcFolder.Length - (srcFolder.IndexOf("\") + 1))
                        Dim fileNameFull As String
                        fileNameFull = fNumber & "-" & f.ToString.PadLeft(4, "0"c) & ".tif"

                        'Update Image instance with multi tif page number and new file name'
                        imgValidator = New ImagesValidator
                        imgValidator.setDocID(doc)
                        imgValidator.setPageNumber(f)
                        imgValidator.setFileName(fileNameFull)
                        imgValidator.setRelativePath(Node)
                        imageRecord = New ConversionStorage.Domain.Image
                        imageRecord = imgValidator.Validate()
                        If File.Exists(strFolderPath & fileNameFull) Then
                            ' Here the source file and the record's file name are the same
                            ' split-page name.
                            SetAndMoveImages(imageRecord, strFolderPath & fileNameFull, rootFolder & Node, con, CopyOrMoveImage.Move)
                        End If
                    Next
                Else 'a single page tiff file
                    Dim fNumber As String
                    fNumber = srcFolder.Substring(srcFolder.IndexOf("\") + 1, srcFolder.Length - (srcFolder.IndexOf("\") + 1))
                    Dim fileNameFull As String
                    fileNameFull = fNumber & "-" & (pageRange).ToString.PadLeft(4, "0"c) & ".tif"

                    'Update Image instance with page number and new file name'
                    imgValidator = New ImagesValidator
                    imgValidator.setDocID(doc)
                    imgValidator.setPageNumber(pageRange)
                    imgValidator.setFileName(fileNameFull)
                    imgValidator.setRelativePath(Node)
                    imageRecord = New ConversionStorage.Domain.Image
                    imageRecord = imgValidator.Validate()
                    ' A single-page file is read from its original name on disk, while the image
                    ' record carries the renumbered fileNameFull, and it is transferred with the
                    ' mode chosen on the form.
                    SetAndMoveImages(imageRecord, strFolderPath & fileName, rootFolder & Node, con, MoveImage)
                End If

            End If
        Next

    End Sub

    ''' <summary>
    ''' Sets Consideration on already converted deed-type documents in the department chosen on the
    ''' form. Each source inst row with one of the listed instrument types is matched to its
    ''' destination DocID by instrument number and department, and its A3 value is written when
    ''' positive. Rows with no instrument number, or with a blank, zero or non-numeric A3, are left
    ''' alone.
    ''' </summary>
    Public Sub UpdateDocConsideration(ByVal conSrc As OleDb.OleDbConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim CmdSrc As New OleDb.OleDbCommand
        Dim CmdSrc2 As New OleDb.OleDbCommand
        Dim CmdDest As New SqlClient.SqlCommand
        Dim SQL As String
        Dim i As Integer
        Dim TotalCount As Integer
        Dim daSrc As New Odbc.OdbcDataAdapter
        Dim daSource As New OleDb.OleDbDataAdapter
        Dim dtSource As New DataTable
        Dim dtDest As New DataTable
        Dim docNumber As String
        Dim DocID As Integer
        Dim rtSrc As OleDb.OleDbDataReader
        Dim DeptID As Integer
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)

        CmdSrc.Connection = conSrc
        CmdSrc2.Connection = conSrc
        CmdDest.Connection = conDest

        Dim DeptName As String
        DeptName = frmMain.cboDepartments.Text
        DeptID = GetDepartmentID(conDest, DeptName)
        i = 0

        Dim Cons As Decimal
        SQL = "SELECT * FROM inst WHERE InstType IN ('ADD','DE','GWD','MD','QCD','QCMD','SD','SWD','WD','WDE','WRD') ORDER BY InstNo"

        CmdSrc.CommandText = SQL
        'if the application is network deployed or the chkDataTable checkbox is unchecked
        'then execute a sql count on the table and store result in TotalCount
        If ApplicationDeployment.IsNetworkDeployed = True Or frmMain.chkDataTable.Checked = False Then
            SQL = "SELECT COUNT(*) FROM inst"
            CmdSrc2.CommandText = SQL
            TotalCount = Val(CmdSrc2.ExecuteScalar & "")
        Else
            daSource.SelectCommand = CmdSrc
            daSource.Fill(dtSource)
            TotalCount = dtSource.Rows.Count
        End If

        rtSrc = CmdSrc.ExecuteReader
        Do While rtSrc.Read
            docNumber = String.Empty
            If Not IsDBNull(rtSrc(sDocNumberField)) Then docNumber = Trim(rtSrc(sDocNumberField))
            DocID = GetDocID(conDest, docNumber, DeptID)

            Cons = 0
            ' Val reads only the leading number: 1500.50 gives 1500.5, 1,500 gives 1, and a value
            ' starting with a currency sign gives 0, which skips the update.
            If Not IsDBNull(rtSrc("A3")) Then Cons = Val((rtSrc("A3") & ""))
            If Not String.IsNullOrEmpty(docNumber) AndAlso Cons > 0 Then
                ' LastModDateTime is stamped with the current time along with the new amount.
                ' Parameters are cleared first because the same command is reused for every row.
                SQL = "UPDATE Documents SET Consideration = @Consideration, LastModDateTime = @LastModDateTime WHERE DocID = @DocID"
                CmdDest.CommandText = SQL
                CmdDest.Parameters.Clear()
                CmdDest.Parameters.AddWithValue("@Consideration", Cons)
                CmdDest.Parameters.AddWithValue("@LastModDateTime", Now)
                CmdDest.Parameters.AddWithValue("@DocID", DocID)

                Try
                    CmdDest.ExecuteNonQuery()
                Catch ex As Exception
                    WriteConversionLog(DocID, docNumber, String.Empty, CStr(Cons), ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString), "Exception occurred updating consideration", ConversionSections.Documents.ToString, EventType.Exception.ToString)
                End Try
            End If
        Loop

        rtSrc.Close()
        CmdDest.Dispose()
        CmdSrc.Dispose()
        CmdSrc2.Dispose()

    End Sub
    ''' <summary>
    ''' Converts rows of the source inst table, passing each one to ProcessDocumentRecords with a
    ''' progress position, a shared log list and an old-to-new instrument code map read from a CSV
    ''' through the text connection. With the form's convert-from-log option set, only documents
    ''' that earlier failed with an exception before getting a DocID are re-read and converted
    ''' again. Otherwise every inst row is converted in InstNo order. CmdDest is shared with
    ''' ProcessDocumentRecords, so its parameters are cleared around each use.
    ''' </summary>
    Public Sub ConvertDocuments(ByVal conSrc As OleDb.OleDbConnection, ByVal conText As Odbc.OdbcConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim CmdSrc As New OleDb.OleDbCommand
        Dim CmdSrc2 As New OleDb.OleDbCommand
        Dim CmdDest As New SqlClient.SqlCommand
        Dim cmdText As New Odbc.OdbcCommand
        Dim SQL As String
        Dim i As Integer
        Dim TotalCount As Integer
        Dim daSrc As New Odbc.OdbcDataAdapter
        Dim daSource As New OleDb.OleDbDataAdapter
        Dim dtSource As New DataTable
        Dim dtMapping As New DataTable
        Dim rtSrc As OleDb.OleDbDataReader
        Dim rtText As Odbc.OdbcDataReader
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)
        Dim instrumentMap As New Dictionary(Of String, String)

        CmdSrc.Connection = conSrc
        CmdSrc2.Connection = conSrc
        CmdDest.Connection = conDest
        cmdText.Connection = conText

        Dim sourceInstrument As String = ""
        Dim destinationInstrument As String = ""
        Dim rowCount As Integer = 0

        SQL = "SELECT OldCode, NewCode FROM [Instrument Mapping.csv] where OldCode IS NOT NULL"
        cmdText.CommandText = SQL
        daSrc.SelectCommand = cmdText
        daSrc.Fill(dtMapping)

        rtText = cmdText.ExecuteReader
        rowCount = 0
        Do While rtText.Read()
            rowCount = rowCount + 1
            sourceInstrument = ""
            destinationInstrument = ""
            sourceInstrument = rtText("OldCode")
            destinationInstrument = rtText("NewCode") & ""
            ' Dictionary.Add throws on a repeated OldCode, which ends the method before any
            ' document is converted, so the CSV needs unique old codes.
            instrumentMap.Add(sourceInstrument, destinationInstrument)
        Loop
        rtText.Close()
        i = 0
        If frmMain.chkConvertFromLog.Checked Then
            Dim logList As New List(Of String)
            ' Only Exception logs with DocID 0 are selected, which marks documents that failed
            ' before a destination record was created. DISTINCT keeps one retry per document
            ' number.
            SQL = "SELECT DISTINCT DocNumber FROM ConversionLog WHERE ConversionSection = 'Documents' AND Type = 'Exception' AND DocID = 0"
            Dim dr As SqlClient.SqlDataReader
            CmdDest.CommandText = SQL
            dr = CmdDest.ExecuteReader
            Do While dr.Read
                Dim logInstrument As String = dr("DocNumber") & ""
                If Not String.IsNullOrEmpty(logInstrument) Then
                    logList.Add(logInstrument)
                End If
            Loop
            ' The numbers are kept in a list and the reader is closed before the loop, because a
            ' connection without multiple active result sets allows only one open reader, and
            ' CmdDest runs further commands on this connection.
            dr.Close()
            TotalCount = logList.Count
            For Each instr As String In logList
                i = i + 1

                ' OleDb binds parameters by position, so the ? placeholder takes the single
                ' parameter and its name is ignored.
                SQL = "SELECT * FROM inst WHERE InstNo = ?"
                CmdSrc.CommandText = SQL
                CmdSrc.Parameters.Clear()
                CmdSrc.Parameters.AddWithValue("@InstNo", instr)
                daSource.SelectCommand = CmdSrc
                daSource.Fill(dtSource)
                rtSrc = CmdSrc.ExecuteReader
                If rtSrc.Read Then
                    ' The old exception logs for this number are deleted before reprocessing, so a
                    ' success leaves none behind and a new failure shows only its own entries.
                    ' Numbers no longer found in inst keep their logs.
                    SQL = "DELETE FROM ConversionLog WHERE DocNumber = @DocNumber AND ConversionSection = 'Documents' AND Type = 'Exception'"
                    CmdDest.CommandText = SQL
                    CmdDest.Parameters.Clear()
                    CmdDest.Parameters.AddWithValue("@DocNumber", instr)
                    CmdDest.ExecuteNonQuery()
                    CmdDest.Parameters.Clear()
                    ProcessDocumentRecords(rtSrc, conDest, CmdDest, i, TotalCount, logs, instrumentMap)
                End If
                ' Closing the reader on every pass lets CmdSrc run the next lookup on the same
                ' connection.
                rtSrc.Close()
            Next
        Else
            SQL = "SELECT * FROM inst ORDER BY InstNo"
            CmdSrc.CommandText = SQL
            'if the application is network deployed or the chkDataTable checkbox is unchecked
            'then execute a sql count on the table and store result in TotalCount
            If ApplicationDeployment.IsNetworkDeployed = True Or frmMain.chkDataTable.Checked = False Then
                SQL = "SELECT COUNT(*) FROM inst"
                CmdSrc2.CommandText = SQL
                TotalCount = Val(CmdSrc2.ExecuteScalar & "")
            Else
                daSource.SelectCommand = CmdSrc
                daSource.Fill(dtSource)
                TotalCount = dtSource.Rows.Count
            End If
            rtSrc = CmdSrc.ExecuteReader

            Do While rtSrc.Read
                i = i + 1

                ' i is the one-based position of the row and is used with TotalCount for progress.
                ProcessDocumentRecords(rtSrc, conDest, CmdDest, i, TotalCount, logs, instrumentMap)
            Loop

            rtSrc.Close()
        End If

        CmdSrc2.Dispose()
        CmdSrc.Dispose()
        CmdDest.Dispose()
    End Sub

End Module
