' Converts rows from source databases into destination storage. One part covers book vault and
' historical index image rows: each row's relative folder path becomes a chain of nested listing
' records, and its image file is copied or moved under the configured resource folder. The other
' part covers birth and death rows from text tables. Each Convert sub first fills a DataTable only
' to count the rows, then reads them again with a data reader and passes each row to a Process
' sub, along with a running count for status and a logs list shared across rows. ProcessBirth adds
' logs to that list, stamps them with the new document ID, stores them and clears the list, so
' each row starts with an empty list unless storing fails.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.IO

Partial Module modMain
    ''' <summary>
    ''' Format used to parse birth and death dates; the format below, with time, is used for the
    ''' document recording date.
    ''' </summary>
    Public Const DATE_FORMAT As String = "M/d/yyyy"
    Public Const DATE_FORMAT_TIME As String = "M/d/yyyy h:mm:ss tt"
    ''' <summary>
    ''' Passed as the default argument when the recording date is set; birth and death dates pass
    ''' Nothing instead.
    ''' </summary>
    Public Const DEFAULT_DATE As String = "01/01/1800"

    ''' <summary>
    ''' Handles one book vault row: it resolves or creates a listing for each folder in the row's
    ''' relative path, then places the row's image under the resource folder and stores an image
    ''' record linked to the deepest listing.
    ''' </summary>
    Public Sub ProcessBookVault(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection, ByVal cmdDest As SqlCommand, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal file As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim validator As New BookVaultValidator()
        Dim vaultListing As ConversionStorage.Domain.BookVaultListing
        Dim result As ConversionStorage.Domain.BookVaultImage
        Dim bookvaultIDX, parentIDX, numRecordsTravelled As Integer
        Dim resourcePath, resourceGUIDImagePath, gotoPath As String
        Dim sourceImagesFolder As String
        Dim fileName, first, second, catalogPageNumber, firstIndexValue, secondIndexValue, idxName As String
        Dim relativePath As String
        Dim logicalFileNumber As String
        Dim database As String
        Dim multiples As Boolean = False
        Dim theseSubfolders As List(Of String)
        Dim subfolderPath As String
        Dim isFirstLevel As Boolean
        Dim messageStr As String
        Dim pageNumber As Integer
        logicalFileNumber = String.Empty
        ' The counter from the caller becomes the file name, padded to at least four digits: 7
        ' gives "0007.tif", while 12345 gives "12345.tif" because PadLeft never truncates.
        fileName = file.ToString.PadLeft(4, "0"c) + ".tif"
        firstIndexValue = String.Empty
        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                firstIndexValue = Trim(dr(""))
            End If
        End If
        secondIndexValue = String.Empty
        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                secondIndexValue = Trim(dr(""))
            End If
        End If
        If firstIndexValue = secondIndexValue Then
            logicalFileNumber = firstIndexValue
        Else
            If Not String.IsNullOrEmpty(firstIndexValue) AndAlso Not String.IsNullOrEmpty(secondIndexValue) Then
                logicalFileNumber = firstIndexValue + " - " + secondIndexValue
            End If
        End If
        relativePath = String.Empty
        ' A DBNull value leaves the relative path empty; otherwise the value is trimmed of
        ' surrounding spaces.
        If Not IsDBNull(dr("")) Then relativePath = Trim(dr(""))
        ' gotoPath is built before the trailing backslash is added, so it keeps the source's form;
        ' it serves both as the destination subfolder and as the relative path stored on the image
        ' record.
        gotoPath = "Book Vault\" + relativePath
        ' The trailing backslash lets the split loop below emit the last segment itself, and lets
        ' the image name be appended directly when the source file path is built.
        If Not relativePath.EndsWith("\") Then relativePath += "\"
        theseSubfolders = New List(Of String)
        If Not String.IsNullOrEmpty(relativePath) Then
            subfolderPath = relativePath
            If subfolderPath.Contains("\") Then
                ' Splits the path into folder names in order: "A\B\C" becomes "A\B\C\" above and
                ' yields "A", "B", "C". Consecutive backslashes, as in "A\\B", yield an empty
                ' entry between "A" and "B".
                Do While subfolderPath.Contains("\")
                    ' Takes the text up to and including the first backslash; the next line drops
                    ' that piece from the remainder.
                    Dim idxNameAppend As String = subfolderPath.Substring(0, subfolderPath.IndexOf("\") + 1)
                    subfolderPath = subfolderPath.Substring(idxNameAppend.Length, subfolderPath.Length - idxNameAppend.Length)
                    If idxNameAppend.EndsWith("\") Then
                        idxNameAppend = idxNameAppend.Substring(0, idxNameAppend.Length - 1)
                    End If
                    theseSubfolders.Add(idxNameAppend)
                Loop
                If Not String.IsNullOrEmpty(subfolderPath) Then
                    theseSubfolders.Add(subfolderPath)
                End If
            End If
        End If
        parentIDX = 0
        bookvaultIDX = 0
        numRecordsTravelled = 0
        UpdateStatus("Converting Book Vault records from " + relativePath, False)
        ' Walks the folders from the top down. The first folder is looked up by name alone; each
        ' later one is looked up as a child of the ID found or created for the folder before it.
        ' For "A\B", A resolves to, say, 5, and B is then searched only under parent 5. The order
        ' matters because each new child needs its parent's ID.
        For Each subfolder As String In theseSubfolders
            numRecordsTravelled += 1

            If numRecordsTravelled = 1 Then
                bookvaultIDX = GetBookVaultFolderID(conDest, subfolder)
                If bookvaultIDX = 0 Then
                    'insert bookvaultlisting record
                    validator.setName(subfolder)
                    vaultListing = validator.Validate()
                    If Not IsNothing(vaultListing) Then
                        ConversionStorage.DataController.BookVaultListing.StoreBookVaultListing(vaultListing)
                    End If
                    ' Read right after the store, so it names the listing just written; that ID
                    ' becomes the parent for the next folder.
                    bookvaultIDX = GetNewRecordID(conDest, "BookVault")
                End If
            Else
                ' The previous folder's ID becomes this folder's parent, both for the lookup and
                ' for a new listing.
                parentIDX = bookvaultIDX
                bookvaultIDX = GetBookVaultFolderID(conDest, subfolder, parentIDX)
                If bookvaultIDX = 0 Then
                    validator.setName(subfolder)
                    validator.setParentID(parentIDX)
                    vaultListing = validator.Validate()
                    If Not IsNothing(vaultListing) Then
                        ConversionStorage.DataController.BookVaultListing.StoreBookVaultListings({vaultListing})
                    End If

                    bookvaultIDX = GetNewRecordID(conDest, "BookVault")
                End If
            End If
        Next
        ' The source image root comes from the form's text box; a trailing backslash is ensured so
        ' it joins the relative path correctly.
        sourceImagesFolder = frmMain.txtSrcImages.Text
        If Not sourceImagesFolder.EndsWith("\") Then
            sourceImagesFolder += "\"
        End If
        'Set up destination folder for resource path
        'Get resource GUID path
        Dim operation As CopyOrMoveImage
        Dim ImageValidator As New BookVaultImageValidator
        ' radCopy overwrites existing targets, radCopySkip keeps them, and any other choice moves
        ' the file.
        If frmMain.radCopy.Checked Then
            operation = CopyOrMoveImage.CopyOverwrite
        ElseIf frmMain.radCopySkip.Checked Then
            operation = CopyOrMoveImage.CopySkip
        Else
            operation = CopyOrMoveImage.Move
        End If
        ' The destination Options table supplies the resource root. The caller's command is
        ' reused, so its CommandText is replaced on every call.
        Dim strQuery As String = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strQuery
        ' ExecuteScalar gives Nothing when no option row exists, and & turns that into an empty
        ' string, leaving just "\Images\".
        resourcePath = cmdDest.ExecuteScalar() & "\Images\"

        resourceGUIDImagePath = String.Empty
        If Not IsDBNull(dr("")) Then resourceGUIDImagePath = Trim(dr(""))
        pageNumber = 0
        ' Val reads the leading number of the text, so "12a" gives 12 and "abc" gives 0; appending
        ' "" turns the field into text first.
        If Not IsDBNull(dr("")) Then pageNumber = Val(dr("") & "")

        ' For "A\B" the target becomes the resource root, then "\Images\Book Vault\A\B";
        ' CreateDirectory also builds any missing parent folders. The folder is made even when the
        ' source image turns out to be missing.
        resourcePath += gotoPath
        If Not Directory.Exists(resourcePath) Then
            Directory.CreateDirectory(resourcePath)
        End If

        ' A row whose source image is missing stores no image record and writes no log; the folder
        ' listings created above remain.
        If System.IO.File.Exists(sourceImagesFolder + relativePath + resourceGUIDImagePath) Then
            Call StoreBookVaultImage(sourceImagesFolder + relativePath + resourceGUIDImagePath, resourcePath + "\" + fileName, operation)
            ' After the loop, bookvaultIDX holds the ID of the deepest folder, so the image is
            ' attached there.
            ImageValidator.setBookVaultListingID(bookvaultIDX)
            ImageValidator.setFileName(fileName)
            ImageValidator.setRelativePath(gotoPath)
            ImageValidator.setPageNumber(pageNumber)
            Dim vaultImage As New ConversionStorage.Domain.BookVaultImage()
            vaultImage = ImageValidator.Validate()
            ConversionStorage.DataController.BookVaultImages.StoreBookVaultImages({vaultImage})

        End If

    End Sub

    ''' <summary>
    ''' Converts every tblNewIndex row through ProcessHistoricalIndex. The table is read twice: once
    ''' into a DataTable only for the total used in status messages, and once through a reader for
    ''' processing.
    ''' </summary>
    Public Sub ConvertHistoricalIndex(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim da As New OleDbDataAdapter()
        Dim dr As OleDbDataReader
        Dim dt As DataTable = New DataTable()
        Dim currentCount As Integer
        Dim totalCount, dispCountFolder As Integer
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)()
        Dim strReplace, strQuery, strFilePath, strFullPath, strPath As String
        Dim intReplace As Integer
        dispCountFolder = 0
        intReplace = 0

        'Set information for source command
        cmdSrc.Connection = conSrc

        'Set information for destination command
        cmdDest.Connection = conDest

        'Grab index.mdb folders
        strQuery = "SELECT * FROM tblNewIndex"
        cmdSrc.CommandText = strQuery

        da.SelectCommand = cmdSrc
        da.Fill(dt)
        totalCount = dt.Rows.Count
        currentCount = 0
        ' Runs the same query again, this time as a forward-only reader; rows are handled one at a
        ' time as they are read.
        dr = cmdSrc.ExecuteReader()

        Do While dr.Read()
            currentCount += 1

            ' The counter becomes the image's file name, so it never starts over: row 1000 gets
            ' 1000.tif rather than the name of an earlier row's image.
            dispCountFolder += 1

            ProcessHistoricalIndex(dr, conDest, cmdDest, currentCount, totalCount, dispCountFolder, logs)

        Loop
        ' The reader is closed before the commands are disposed; the connections belong to the
        ' caller and stay open.
        dr.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Same steps as ProcessBookVault, with "Historical Index" as the root folder and
    ''' HistoricalIndexListings as the listing table. Both first-level and nested listings are
    ''' stored through the single-record call, and so is the image.
    ''' </summary>
    Public Sub ProcessHistoricalIndex(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection, ByVal cmdDest As SqlCommand, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal file As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        Dim validator As New HistoricalIndexListingValidator()
        Dim indexListing As ConversionStorage.Domain.HistoricalIndexListing
        Dim result As ConversionStorage.Domain.HistoricalIndexImage
        Dim historicalIndexListingIDX, parentIDX, numRecordsTravelled As Integer
        Dim resourcePath, resourceGUIDImagePath, gotoPath As String
        Dim sourceImagesFolder As String
        Dim fileName, first, second, catalogPageNumber, firstIndexValue, secondIndexValue, idxName As String
        Dim relativePath As String
        Dim logicalFileNumber As String
        Dim database As String
        Dim multiples As Boolean = False
        Dim theseSubfolders As List(Of String)
        Dim subfolderPath As String
        Dim isFirstLevel As Boolean
        Dim messageStr As String
        Dim pageNumber As Integer
        logicalFileNumber = String.Empty
        ' With the counter from ConvertHistoricalIndex, the third row gives "0003.tif", and so on
        ' upward.
        fileName = file.ToString.PadLeft(4, "0"c) + ".tif"
        firstIndexValue = String.Empty
        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                firstIndexValue = Trim(dr(""))
            End If
        End If
        secondIndexValue = String.Empty
        If Not String.IsNullOrEmpty("") Then
            If Not IsDBNull(dr("")) Then
                secondIndexValue = Trim(dr(""))
            End If
        End If
        If firstIndexValue = secondIndexValue Then
            logicalFileNumber = firstIndexValue
        Else
            If Not String.IsNullOrEmpty(firstIndexValue) AndAlso Not String.IsNullOrEmpty(secondIndexValue) Then
                logicalFileNumber = firstIndexValue + " - " + secondIndexValue
            End If
        End If
        relativePath = String.Empty
        If Not IsDBNull(dr("")) Then relativePath = Trim(dr(""))
        ' The destination subfolder and the stored relative path both start under "Historical
        ' Index\".
        gotoPath = "Historical Index\" + relativePath
        If Not relativePath.EndsWith("\") Then relativePath += "\"
        theseSubfolders = New List(Of String)
        If Not String.IsNullOrEmpty(relativePath) Then
            subfolderPath = relativePath
            If subfolderPath.Contains("\") Then
                Do While subfolderPath.Contains("\")
                    Dim idxNameAppend As String = subfolderPath.Substring(0, subfolderPath.IndexOf("\") + 1)
                    subfolderPath = subfolderPath.Substring(idxNameAppend.Length, subfolderPath.Length - idxNameAppend.Length)
                    If idxNameAppend.EndsWith("\") Then
                        idxNameAppend = idxNameAppend.Substring(0, idxNameAppend.Length - 1)
                    End If
                    theseSubfolders.Add(idxNameAppend)
                Loop
                If Not String.IsNullOrEmpty(subfolderPath) Then
                    theseSubfolders.Add(subfolderPath)
                End If
            End If
        End If
        parentIDX = 0
        historicalIndexListingIDX = 0
        numRecordsTravelled = 0
        UpdateStatus("Converting Historical Index records from " + relativePath, False)
        ' Resolves the listing chain top-down exactly as in ProcessBookVault; each new child
        ' listing takes the ID of the folder before it as its parent.
        For Each subfolder As String In theseSubfolders
            numRecordsTravelled += 1

            If numRecordsTravelled = 1 Then
                historicalIndexListingIDX = GetHistoricalFolderID(conDest, subfolder)
                If historicalIndexListingIDX = 0 Then
                    'insert historical index listing record
                    validator.setName(subfolder)
                    indexListing = validator.Validate()
                    If Not IsNothing(indexListing) Then
                        ConversionStorage.DataController.HistoricalIndexListings.StoreHistoricalIndexListing(indexListing)
                    End If
                    ' Read immediately after the insert so the next folder's lookup uses this
                    ' listing as its parent.
                    historicalIndexListingIDX = GetNewRecordID(conDest, "HistoricalIndexListings")
                End If
            Else
                parentIDX = historicalIndexListingIDX
                historicalIndexListingIDX = GetHistoricalFolderID(conDest, subfolder, parentIDX)
                If historicalIndexListingIDX = 0 Then
                    validator.setName(subfolder)
                    validator.setParentID(parentIDX)
                    indexListing = validator.Validate()
                    If Not IsNothing(indexListing) Then
                        ConversionStorage.DataController.HistoricalIndexListings.StoreHistoricalIndexListing(indexListing)
                    End If

                    historicalIndexListingIDX = GetNewRecordID(conDest, "HistoricalIndexListings")
                End If
            End If
        Next
        sourceImagesFolder = frmMain.txtSrcImages.Text
        If Not sourceImagesFolder.EndsWith("\") Then
            sourceImagesFolder += "\"
        End If
        'Set up destination folder for resource path
        'Get resource GUID path
        Dim operation As CopyOrMoveImage
        Dim ImageValidator As New HistoricalIndexImageValidator
        If frmMain.radCopy.Checked Then
            operation = CopyOrMoveImage.CopyOverwrite
        ElseIf frmMain.radCopySkip.Checked Then
            operation = CopyOrMoveImage.CopySkip
        Else
            operation = CopyOrMoveImage.Move
        End If
        Dim strQuery As String = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strQuery
        ' Same resource_path lookup as for the book vault, with "\Images\" appended; the caller's
        ' command text is overwritten on every row.
        resourcePath = cmdDest.ExecuteScalar() & "\Images\"

        resourceGUIDImagePath = String.Empty
        If Not IsDBNull(dr("")) Then resourceGUIDImagePath = Trim(dr(""))
        pageNumber = 0
        If Not IsDBNull(dr("")) Then pageNumber = Val(dr("") & "")

        resourcePath += gotoPath
        If Not Directory.Exists(resourcePath) Then
            Directory.CreateDirectory(resourcePath)
        End If

        ' The image is copied or moved, and its record stored, only when the source file exists
        ' under the source root plus relative path plus the row's stored image name.
        If System.IO.File.Exists(sourceImagesFolder + relativePath + resourceGUIDImagePath) Then
            Call StoreHistoricalIndexImage(sourceImagesFolder + relativePath + resourceGUIDImagePath, resourcePath + "\" + fileName, operation)
            ImageValidator.setIndexListingID(historicalIndexListingIDX)
            ImageValidator.setFileName(fileName)
            ImageValidator.setRelativePath(gotoPath)
            ImageValidator.setPageNumber(pageNumber)
            Dim indexImage As New ConversionStorage.Domain.HistoricalIndexImage()
            indexImage = ImageValidator.Validate()
            ConversionStorage.DataController.HistoricalIndexImages.StoreHistoricalIndexImage(indexImage)

        End If

    End Sub
    ''' <summary>
    ''' The WHERE clause drops rows whose Key column holds the literal text KEY. The filled table is
    ''' used only for the status total; the rows are then streamed again through a reader.
    ''' </summary>
    Public Sub ConvertBirth(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim da As New Odbc.OdbcDataAdapter()
        Dim dr As Odbc.OdbcDataReader
        Dim dt As DataTable = New DataTable()
        Dim currentCount As Integer
        Dim totalCount As Integer
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)()
        'Set information for source command
        cmdSrc.Connection = conSrc

        'Set information for destination command
        cmdDest.Connection = conDest
        currentCount = 0
        'Declare Source strings
        Dim strQuery As String
        totalCount = 0
        strQuery = "SELECT * FROM BIRTH.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = strQuery

        da.SelectCommand = cmdSrc
        da.Fill(dt)
        totalCount = dt.Rows.Count
        dr = cmdSrc.ExecuteReader()
        Do While dr.Read()
            currentCount += 1
            ' The same logs list is passed for every row; ProcessBirth stores and clears it after
            ' each row.
            ProcessBirth(dr, conDest, currentCount, totalCount, logs)
        Loop
        dr.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Same read-twice pattern as ConvertBirth, applied to the death table with ProcessDeath.
    ''' </summary>
    Public Sub ConvertDeath(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim da As New Odbc.OdbcDataAdapter()
        Dim dr As Odbc.OdbcDataReader
        Dim dt As DataTable = New DataTable()
        Dim currentCount As Integer
        Dim totalCount As Integer
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)()
        'Set information for source command
        cmdSrc.Connection = conSrc

        'Set information for destination command
        cmdDest.Connection = conDest

        'Declare Source strings
        Dim strQuery As String
        currentCount = 0
        totalCount = 0
        strQuery = "SELECT * FROM Death.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = strQuery
        da.SelectCommand = cmdSrc
        da.Fill(dt)
        totalCount = dt.Rows.Count
        dr = cmdSrc.ExecuteReader()
        Do While dr.Read()
            currentCount += 1
            ProcessDeath(dr, conDest, currentCount, totalCount, logs)
        Loop
        dr.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Runs the birth pass and then the death pass on the same command, adapter and table objects.
    ''' </summary>
    Public Sub ConvertBirthAndDeath(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdDest As New SqlCommand
        Dim da As New Odbc.OdbcDataAdapter()
        Dim dr As Odbc.OdbcDataReader
        Dim dt As DataTable = New DataTable()
        Dim currentCount As Integer
        Dim totalCount As Integer
        Dim logs As New List(Of ConversionStorage.Domain.ConversionLog)()
        'Set information for source command
        cmdSrc.Connection = conSrc

        'Set information for destination command
        cmdDest.Connection = conDest
        currentCount = 0
        'Declare Source strings
        Dim strQuery As String
        totalCount = 0
        strQuery = "SELECT * FROM BIRTH.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = strQuery

        da.SelectCommand = cmdSrc
        da.Fill(dt)
        totalCount = dt.Rows.Count
        dr = cmdSrc.ExecuteReader()
        Do While dr.Read()
            currentCount += 1
            ProcessBirth(dr, conDest, currentCount, totalCount, logs)
        Loop
        dr.Close()

        ' Fill adds rows to a table that already has rows, so without Clear the death total would
        ' include the birth rows. The counters are also reset so death status messages start again
        ' at 1.
        dt.Clear()
        totalCount = 0
        currentCount = 0
        logs.Clear()

        strQuery = "SELECT * FROM DEATH.txt WHERE Key <> 'KEY'"
        cmdSrc.CommandText = strQuery
        da.SelectCommand = cmdSrc
        da.Fill(dt)
        totalCount = dt.Rows.Count
        dr = cmdSrc.ExecuteReader()
        Do While dr.Read()
            currentCount += 1
            ProcessDeath(dr, conDest, currentCount, totalCount, logs)
        Loop
        dr.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Converts one birth row. It inserts a document with its conversion key, instrument and
    ''' success event, then a birth record tied to that document ID, then any attached images. Any
    ''' exception is written as a single exception log, and pending logs are still stored
    ''' afterwards.
    ''' </summary>
    Public Sub ProcessBirth(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlConnection, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog))
        'Each table should have it's own Validator object for validating it's data.
        Dim docValidator As New DocumentsValidator()
        Dim bdValidator As New BirthAndDeathValidator()
        Dim temp As Integer
        Dim docID As Integer = 0
        Dim images() As String
        Dim attachedImages As String
        Dim docNumber As String
        Dim tempBDLog As ConversionStorage.Domain.ConversionLog
        Dim tempBD As ConversionStorage.Domain.BirthAndDeath
        Dim tempDoc As ConversionStorage.Domain.Document
        Dim srcDoc As String
        Dim rawDocNumber As String
        Dim tempDocInst As ConversionStorage.Domain.DocumentInstrument
        Dim tempCK As ConversionStorage.Domain.ConversionKey
        Dim tempLog As ConversionStorage.Domain.ConversionLog
        Dim log As ConversionStorage.Domain.ConversionLog
        Dim catFieldNum As String
        Dim attFieldNum As String
        Dim departmentID As Integer

        ' Starting with "Unknown" means a failure before the document number is read is still
        ' logged under a name.
        log = New ConversionStorage.Domain.ConversionLog()
        log.DocNumber = "Unknown"
        log.ConversionSection = ConversionSections.Birth.ToString
        tempBDLog = log
        temp = 0
        Try
            'Set the document's department ID
            departmentID = GetDepartmentID(conDest, "Birth")
            docValidator.setDepartmentID(departmentID)

            'IDs and basic doc fields
            docNumber = GetDataField(dr, "")
            ' rawDocNumber keeps the raw value for the image folder below. The log holds the raw
            ' number while cleanText runs, so cleaning messages carry it, and switches to the
            ' cleaned number afterwards.
            rawDocNumber = docNumber
            log.DocNumber = docNumber
            docNumber = Cleaner.cleanText(docNumber, logs, log)
            docValidator.setDocNumber(docNumber)
            log.DocNumber = docNumber
            docValidator.setRecordingDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, log)
            docValidator.setFileNumber(GetDataField(dr, ""), logs, log)
            docValidator.setExempt(False, True, logs, log)
            docValidator.setCharged(False, True, logs, log)
            docValidator.setNotes(GetDataField(dr, ""), logs, log)
            docValidator.setNotes("DOCUMENT: " + GetDataField(dr, ""), logs, log)
            docValidator.setNotes("CERTIFICATE NUMBER: " + GetDataField(dr, ""), logs, log)
            ' The instrument is always "BIRTH CERTIFICATE", resolved against the destination
            ' connection.
            docValidator.setInstrumentName(conDest, "BIRTH CERTIFICATE", True, logs, log)
            docValidator.setBook(GetDataField(dr, ""), logs, log)
            docValidator.setPage(GetDataField(dr, ""), logs, log)
            docValidator.setVolume(GetDataField(dr, ""), logs, log)

            'Validate doc fields
            tempDoc = docValidator.Validate(logs)

            ' tempDoc comes from the validator, so the status shows the cleaned document number.
            UpdateStatus("Converting Birth Cerificates " + tempDoc.DocNumber, currentCount, totalCount, False)

            'Insert doc, get the DocID and create validated object for doc instrument
            If InsertDocRecord(conDest, tempDoc) > 0 Then
                docID = GetNewRecordID(conDest, "Documents")

                'ConversionKey
                tempCK = New ConversionStorage.Domain.ConversionKey
                tempCK.DocID = docID
                ' Holds the cleaned number, since log.DocNumber was switched to it before
                ' validation.
                tempCK.DocumentID = log.DocNumber
                tempCK.Department = "Birth"
                tempCK.AttachmentID = String.Empty

                ConversionStorage.DataController.ConversionKeyProvider.StoreConversionKey(tempCK)

                tempDocInst = docValidator.ValidateDocInstrument(docID)

                ConversionStorage.DataController.DocumentInstruments.StoreDocumentInstrument(tempDocInst)

                'LogEventMap
                Call InsertEventLogs(conDest, docID, log.DocNumber, EventID.Success, 0)
            End If
            'Save any logs created during document insert, setting their DocID property with the new DocID
            If logs.Any() Then
                For Each tempLog In logs
                    'Assign all the new logs the new DocID
                    tempLog.DocID = docID
                Next
                ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

            'BirthAndDeath
            bdValidator.setDocID(docID)
            bdValidator.setRecordType("Birth", True, logs, log)
            bdValidator.setLastName(GetDataField(dr, ""), True, logs, log)
            bdValidator.setFirstName(GetDataField(dr, ""), True, logs, log)
            bdValidator.setMiddleName(GetDataField(dr, ""), True, logs, log)
            bdValidator.setFatherName(GetDataField(dr, ""), True, logs, log)
            bdValidator.setMotherName(GetDataField(dr, ""), True, logs, log)
            bdValidator.setGender(GetDataField(dr, ""), True, logs, log)
            ' Birth and death dates use the date-only format and pass Nothing as their default.
            bdValidator.setBirthDate(GetDataField(dr, ""), DATE_FORMAT, Nothing, True, logs, log)
            bdValidator.setDeathDate(GetDataField(dr, ""), DATE_FORMAT, Nothing, True, logs, log)
            bdValidator.setCity(GetDataField(dr, ""), True, logs, log)
            bdValidator.setCounty(GetDataField(dr, ""), True, logs, log)

            'Validate BirthAndDeath
            tempBD = bdValidator.Validate()

            'Store validated object
            ConversionStorage.DataController.BirthAndDeath.StoreBirthAndDeath(tempBD)

            'Process Images
            attachedImages = GetDataField(dr, "")
            If Not String.IsNullOrEmpty(attachedImages) Then
                ' Image names are separated by Chr(253), so a field holding "a.tif", Chr(253) and
                ' then "b.tif" yields two entries.
                images = attachedImages.Split(Chr(253))
                'Process the images themselves
                ProcessBDImages(conDest, docID, "Birth\" + rawDocNumber, images)
            End If

        Catch ex As Exception
            ' The exception log carries DocID 0 and whichever number the log held at the failure:
            ' "Unknown", the raw number during cleaning, or the cleaned number after it. Inner
            ' exception text is included only when present.
            WriteConversionLog(0, log.DocNumber, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, String.Empty), "Exception occurred creating birth record", ConversionSections.Birth.ToString, EventType.Exception.ToString)
        End Try

        ' Second flush: stores logs from the birth-record and image stages, or everything still
        ' pending if an exception came before the first flush. Entries are stamped with docID,
        ' which is 0 if the failure came before the ID was read.
        If logs.Any() Then
            For Each tempLog In logs
                'Assign all the new logs the new DocID
                tempLog.DocID = docID
            Next
            ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If


    End Sub


End Module
