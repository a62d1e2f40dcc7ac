' Moves data from an OLE DB source into a SQL Server destination: documents with their page
' images, then parties, then legal descriptions. ConvertVitals reads each source row, inserts a
' Document and records tied to it, and passes each page image to ProcessImagesOnly. ConvertParties
' and ConvertLegals stream reader rows into ProcessParties and ProcessLegalRecords, which validate
' each row, number it after the rows already stored for its document, and store it. Parties and
' legals find their document by document number, so the documents must be converted first. Ids are
' read back with GetNewRecordID straight after each insert, so that read must come before the next
' insert.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports TalneVio.modMain

Partial Module modMain

    ''' <summary>
    ''' Options for the run come from frmMain: instrument, department, image mode and source image
    ''' folder. Every row read here becomes one document under that instrument and department.
    ''' </summary>
    Public Sub ConvertVitals(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand, cmdDest As New SqlCommand, sSQL As String
        Dim imageMode As GlobalMethods.CopyOrMoveImage
        Dim logs As New List(Of ConversionLog)
        cmdDest.Connection = conDest
        Dim sInstName As String = frmMain.cboInstruments.Text
        Dim sDeptName As String = frmMain.cboDepartments.Text
        Dim nInstID As Integer = GetInstID(conDest, sInstName)
        Dim nDepartmentID As Integer

        nDepartmentID = GlobalMethods.GetDepartmentID(conDest, sDeptName)
        ' Move takes priority over CopySkip, and CopyOverwrite applies when neither button is
        ' checked.
        If frmMain.radMove.Checked Then
            imageMode = GlobalMethods.CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            imageMode = GlobalMethods.CopyOrMoveImage.CopySkip
        Else
            imageMode = GlobalMethods.CopyOrMoveImage.CopyOverwrite
        End If

        sSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = sSQL
        ' Images go under the destination's resource_path with "\Images\" appended, so a path of
        ' "R" gives "R\Images\". ProcessImagesOnly adds the department and date folders below
        ' this.
        Dim sDestImgPath As String = cmdDest.ExecuteScalar & "\Images\"

        Dim sBook As String, sPage As String
        Dim nDocID As Integer = 0
        Dim nKey2 As Integer, nKey3 As Integer, dtRecordDate As DateTime
        Dim number_of_images As Integer
        Dim returnto As String
        Dim returnadd1 As String
        Dim returncity As String
        Dim returnstate As String
        Dim returnzipcode As String
        Dim sDocNumber As String
        Dim doc As Document
        Dim imageIndex As Integer
        Dim new_image_name As String
        Dim datasource_path As String
        Dim grantee As String
        Dim grantor As String
        Dim notes As String
        Dim conkey As ConversionKey
        Dim partyGrantee As Party
        Dim partyId As Integer
        Dim partyAddress As PartyAddress
        Dim num As Double
        Dim documentinst As DocumentInstrument

        Dim partyGrantor As Party


        cmdSrc.Connection = conSrc
        ' Rows are read in A2 order, and A2 is later taken as the book, so each book's rows are
        ' processed together.
        cmdSrc.CommandText = "SELECT * FROM Object WHERE typ = 27 and imagecount > 0 ORDER BY A2"
        Dim daSrcObj As New OleDbDataAdapter(cmdSrc)
        Dim drSrcObjs As OleDbDataReader
        Dim dtSrcObjs As New DataTable
        daSrcObj.Fill(dtSrcObjs)
        drSrcObjs = cmdSrc.ExecuteReader
        While drSrcObjs.Read

            ' Every per-row value is reset here so nothing carries over from the previous row.
            ' This includes nDocID, which otherwise keeps the last document's id.
            sBook = String.Empty
            sPage = String.Empty
            grantor = String.Empty
            nDocID = 0
            sDocNumber = String.Empty
            If Not IsDBNull(drSrcObjs("B15")) Then sDocNumber = Trim(drSrcObjs("B15"))
            nKey2 = Val(drSrcObjs("Key2") & "")
            ' Val returns a Double, and dividing it by 100 and storing the result in an Integer
            ' rounds it. Key3 = 150 gives 1.5, which rounds to 2 seconds.
            nKey3 = Val(drSrcObjs("Key3") & "") / 100
            ' Key2 counts days from dtSystemStartDate. Days are added first and then the seconds
            ' from Key3, so Key2 = 10 and Key3 = 360000 give ten days and one hour after that
            ' start.
            dtRecordDate = dtSystemStartDate.AddDays(nKey2)
            dtRecordDate = dtRecordDate.AddSeconds(nKey3)
            number_of_images = 0
            ' Without an imagecount value the page loop below runs zero times. The query already
            ' limits rows to imagecount > 0.
            If Not IsDBNull(drSrcObjs("imagecount")) Then number_of_images = Val(drSrcObjs("imagecount") & "")
            returnto = String.Empty
            If Not IsDBNull(drSrcObjs("A17")) Then returnto = Trim(drSrcObjs("A17"))
            returnadd1 = String.Empty
            If Not IsDBNull(drSrcObjs("A18")) Then returnadd1 = Trim(drSrcObjs("A18"))
            returncity = String.Empty
            If Not IsDBNull(drSrcObjs("A20")) Then returncity = Trim(drSrcObjs("A20"))
            returnstate = String.Empty
            If Not IsDBNull(drSrcObjs("B1")) Then returnstate = Trim(drSrcObjs("B1"))
            returnzipcode = String.Empty
            If Not IsDBNull(drSrcObjs("B2")) Then returnzipcode = Trim(drSrcObjs("B2"))
            notes = String.Empty
            grantee = String.Empty
            If Not IsDBNull(drSrcObjs("A1")) Then grantee = Trim(drSrcObjs("A1"))

            doc = New Document
            doc.DocNumber = sDocNumber
            doc.RecordDateTime = dtRecordDate
            doc.DepartmentID = nDepartmentID
            doc.ReturnTo = returnto
            doc.ReturnAdd1 = returnadd1
            doc.ReturnCity = returncity
            doc.ReturnState = returnstate
            doc.ReturnZip = returnzipcode
            doc.Notes = notes
            doc.Pages = number_of_images
            ' A3 and A2 are read without a DBNull check, unlike the fields above. They feed both
            ' the instrument's book and page and the image path below.
            sPage = drSrcObjs("A3")
            sBook = drSrcObjs("A2")

            ' The key, instrument link, event log and parties are written only when the insert
            ' reports at least one row. The new id is then read back from the Documents table.
            If InsertDocRecord(conDest, doc) > 0 Then
                nDocID = GetNewRecordID(conDest, "Documents")

                ' The conversion key maps the destination id to the source document number and
                ' department name. AttachmentID is left empty.
                conkey = New ConversionKey
                conkey.DocID = nDocID
                conkey.DocumentID = sDocNumber
                conkey.Department = frmMain.cboDepartments.Text
                conkey.AttachmentID = String.Empty
                ConversionKeyProvider.StoreConversionKey(conkey)

                documentinst = New DocumentInstrument
                documentinst.InstrumentId = nInstID
                documentinst.DocumentId = nDocID
                documentinst.Book = sBook
                documentinst.Page = sPage
                DocumentInstruments.StoreDocumentInstrument(documentinst)


                GlobalMethods.InsertEventLogs(conDest, nDocID, sDocNumber, EventID.Success, 0)

                ' The grantor takes its name from the return-to field, and both parties get sort
                ' order 1 because each document gets exactly one of each here.
                partyGrantor = New Party
                partyGrantor.DocumentID = nDocID
                partyGrantor.PartyName = returnto
                partyGrantor.PartyType = PartiesValidator.PartyType.Grantor
                partyGrantor.SortOrder = 1
                Parties.StoreParty(partyGrantor)
                ' This id is read right after the grantor is stored and before the grantee. The
                ' optional address below therefore attaches to the grantor.
                partyId = GlobalMethods.GetNewRecordID(conDest, "Parties")

                ' An address row is written when any one of the four return-address parts is
                ' non-empty. A name with no address produces only the party row.
                If ((Not String.IsNullOrEmpty(returnadd1)) Or (Not String.IsNullOrEmpty(returncity)) Or (Not String.IsNullOrEmpty(returnstate)) Or (Not String.IsNullOrEmpty(returnzipcode))) Then
                    partyAddress = New PartyAddress
                    partyAddress.Address1 = returnadd1
                    partyAddress.City = returncity
                    partyAddress.State = returnstate
                    partyAddress.Zip = returnzipcode
                    partyAddress.PartyID = partyId
                    PartyAddresses.StorePartyAddress(partyAddress)
                End If

                partyGrantee = New Party
                partyGrantee.DocumentID = nDocID
                partyGrantee.PartyName = grantee
                partyGrantee.PartyType = PartiesValidator.PartyType.Grantee
                partyGrantee.SortOrder = 1
                Parties.StoreParty(partyGrantee)
            End If

            ' The source folder is the configured image root plus the book as a subfolder. A
            ' backslash is added only when the root is non-empty and lacks one, so "S" with book
            ' "120" gives "S\120\".
            datasource_path = frmMain.txtSrcImages.Text & String.Empty
            If Not String.IsNullOrEmpty(datasource_path) AndAlso Not datasource_path.EndsWith("\") Then datasource_path += "\"
            datasource_path += sBook & "\"
            Dim dir As New DirectoryInfo(datasource_path)
            ' When the book folder is missing, the row's images are skipped without any log entry.
            If Directory.Exists(datasource_path) Then
                For imageIndex = 0 To number_of_images - 1
                    ' Each file is named by its number: the page value plus the image index,
                    ' padded to four digits. Page "12" with three images gives 0012.tif, 0013.tif
                    ' and 0014.tif.
                    num = Val(sPage & "") + imageIndex
                    new_image_name = num.ToString.PadLeft(4, "0") & ".tif"
                    ' The reader row, destination command, image root, mode and log list are
                    ' passed through. Counts and page arguments are passed as zero.
                    ProcessImagesOnly(drSrcObjs, sDeptName, conDest, cmdDest, datasource_path, new_image_name, sDestImgPath, imageMode, 0, 0, logs, nDocID, 0, 0)
                Next
            End If
        End While
        drSrcObjs.Close()

    End Sub
    Public Sub ConvertImageOnly(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)



    End Sub

    ''' <summary>
    ''' Copies or moves one source image into the destination tree for an existing document and
    ''' records it as that document's next page. Its steps match ProcessImagesOnly, except that the
    ''' reader value comes from A1 rather than A2.
    ''' </summary>
    Public Sub processPlatImages(ByVal dr As OleDb.OleDbDataReader, ByVal dept As String, ByVal conDest As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal srcPath As String, ByVal imgFile As String, ByVal destPath As String, ByVal cpymv As GlobalMethods.CopyOrMoveImage, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionLog), ByVal doc As Integer, ByVal page As Integer, ByVal pageCount As Integer)

        Dim nPageNumber As Integer, sFields As String = String.Empty, sValues As String = String.Empty
        Dim sSQL As String = String.Empty, pType As String, dtRecordDate As Date
        Dim nDocID As Integer, nDeptID As Integer, number_filed As String
        Dim relativePath As String, sDocNumber As String = String.Empty, msg As String
        Dim conLog As New ConversionLog, img As New Image, imgFolder As String, sDeptID As String, pageNum As String
        Dim sDeptName As String
        Dim sDeptLocation As String

        Try
            nDocID = doc
            pType = dr("A1") & ""
            dtRecordDate = Nothing
            sFields = vbNullString
            sValues = vbNullString
            ' The document number is read back from the destination row, so the image name uses
            ' the stored number rather than anything in the source row.
            sSQL = "SELECT DocNumber FROM Documents WHERE DocID = " & nDocID
            cmdDest.CommandText = sSQL
            sDocNumber = CStr(cmdDest.ExecuteScalar)
            conLog.DocID = nDocID
            conLog.DocNumber = sDocNumber
            conLog.ConversionSection = GlobalMethods.ConversionSections.Images.ToString

            'Get deptid from Document record
            sSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & nDocID
            cmdDest.CommandText = sSQL
            ' Appending "" before Val turns a missing department into 0 instead of an error.
            nDeptID = Val(cmdDest.ExecuteScalar & "")
            sDeptName = GlobalMethods.GetDeptName(conDest, nDeptID)
            dtRecordDate = GlobalMethods.GetRecordDate(conDest, nDocID)

            ' The escaped backslashes in the format give year, abbreviated month name and
            ' two-digit day as nested folders under the department name. The month name follows
            ' the current culture.
            relativePath = sDeptName & "\" & Format(dtRecordDate, "yyyy\\MMM\\dd")
            imgFolder = srcPath

            ' The destination's page count is read again on every call, so the number depends on
            ' what is already stored rather than on the page argument.
            pageNum = GetDocPages(conDest, nDocID) + 1

            img.DocID = nDocID
            img.FileName = sDocNumber & "-" & pageNum.ToString.PadLeft(4, "0") & ".tif"
            img.RelativePath = relativePath
            img.PageNumber = pageNum

            GlobalMethods.UpdateStatus("Converting images for doc " & sDocNumber)
            ' The full source path is srcPath joined directly to imgFile, so srcPath must end with
            ' a backslash. destPath must likewise end with one before relativePath is joined.
            SetAndMoveImages(img, srcPath & imgFile, destPath & relativePath, conDest, cpymv)

        Catch ex As Exception
            ' Failures are logged per image and not rethrown, so one bad file does not stop the
            ' caller's loop.
            ConversionLogWriter.LogException(nDocID, sDocNumber, ConversionSections.Images, "Exception occurred converting image " & imgFile, ex, EventType.Exception)
        End Try

    End Sub

    ''' <summary>
    ''' Stores one page image for a document created by ConvertVitals. It reads the document's
    ''' number, department and record date from the destination to build the target folder and file
    ''' name, then hands the file to SetAndMoveImages.
    ''' </summary>
    Public Sub ProcessImagesOnly(ByVal dr As OleDb.OleDbDataReader, ByVal dept As String, ByVal conDest As SqlClient.SqlConnection, ByVal cmdDest As SqlClient.SqlCommand, ByVal srcPath As String, ByVal imgFile As String, ByVal destPath As String, ByVal cpymv As GlobalMethods.CopyOrMoveImage, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionLog), ByVal doc As Integer, ByVal page As Integer, ByVal pageCount As Integer)

        Dim nPageNumber As Integer, sFields As String = String.Empty, sValues As String = String.Empty
        Dim sSQL As String = String.Empty, pType As String, dtRecordDate As Date
        Dim nDocID As Integer, nDeptID As Integer, number_filed As String
        Dim relativePath As String, sDocNumber As String = String.Empty, msg As String
        Dim conLog As New ConversionLog, img As New Image, imgFolder As String, sDeptID As String, pageNum As String
        Dim sDeptName As String
        Dim sDeptLocation As String

        Try
            nDocID = doc
            ' The value is read from the caller's reader, so the reader must still be on the row
            ' that produced this document.
            pType = dr("A2")
            dtRecordDate = Nothing
            sFields = vbNullString
            sValues = vbNullString
            sSQL = "SELECT DocNumber FROM Documents WHERE DocID = " & nDocID
            cmdDest.CommandText = sSQL
            sDocNumber = CStr(cmdDest.ExecuteScalar)
            conLog.DocID = nDocID
            conLog.DocNumber = sDocNumber
            conLog.ConversionSection = GlobalMethods.ConversionSections.Images.ToString

            'Get deptid from Document record
            sSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & nDocID
            cmdDest.CommandText = sSQL
            nDeptID = Val(cmdDest.ExecuteScalar & "")
            sDeptName = GlobalMethods.GetDeptName(conDest, nDeptID)
            dtRecordDate = GlobalMethods.GetRecordDate(conDest, nDocID)

            relativePath = sDeptName & "\" & Format(dtRecordDate, "yyyy\\MMM\\dd")
            imgFolder = srcPath

            ' The page number is one past the pages already recorded for this document in the
            ' destination. With two pages stored, the caller's imgFile is read from srcPath and
            ' stored as page 3.
            pageNum = GetDocPages(conDest, nDocID) + 1

            img.DocID = nDocID
            ' The document number is prefixed so that pages of different documents in the same day
            ' folder do not share names; the page is padded to four digits, so page 7 gives -0007.tif.
            img.FileName = sDocNumber & "-" & pageNum.ToString.PadLeft(4, "0") & ".tif"
            img.RelativePath = relativePath
            img.PageNumber = pageNum

            GlobalMethods.UpdateStatus("Converting images for doc " & sDocNumber)
            ' destPath plus relativePath gives, for example, "R\Images\" followed by the
            ' department and date folders.
            SetAndMoveImages(img, srcPath & imgFile, destPath & relativePath, conDest, cpymv)

        Catch ex As Exception
            ' The exception is logged under the Images section with the file name, and the
            ' caller's loop continues.
            ConversionLogWriter.LogException(nDocID, sDocNumber, ConversionSections.Images, "Exception occurred converting image " & imgFile, ex, EventType.Exception)
        End Try

    End Sub

    ''' <summary>
    ''' Converts parties in two passes: first the grantor-side roles (Grantor, Issued Against,
    ''' Debtor), then the grantee-side roles (Grantee, Lienholder, Secured Party). Each pass counts
    ''' its rows for progress, then streams rows to ProcessParties.
    ''' </summary>
    Public Sub ConvertParties(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim cmdSrc As New OleDbCommand, cmdDest As New SqlCommand, drSrc As OleDbDataReader, sSQL As String
        Dim daSrc As New OleDbDataAdapter, currentCount, TotalCount As Integer, dtSrc As New DataTable
        Dim logs As New List(Of ConversionLog)
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        sSQL = "SELECT COUNT(*) FROM dbo.Object where A5 IN('Grantor','Issued Against','Debtor') AND A6 <> '' and Key1 <> ''"
        Using cmdSrc
            cmdSrc.CommandText = sSQL
            ' This count is used only as the progress total for UpdateStatus.
            TotalCount = Val(cmdSrc.ExecuteScalar & "")
        End Using
        cmdSrc.Connection = conSrc
        ' Rows are ordered by InstNo and then Seq, so each instrument's parties arrive together in
        ' source order. ProcessParties assigns sort numbers in that order.
        sSQL = "SELECT A6 AS InstNo, Key1 AS PartyName, OLink3 AS Seq, Key2 AS Address1, Key3 AS Address2, A1 AS City, A2 AS State, A3 AS Zip FROM dbo.Object where A5 IN('Grantor','Issued Against','Debtor') AND Key1 <> '' ORDER BY A6, Olink3"
        cmdSrc.CommandText = sSQL
        currentCount = 0
        drSrc = cmdSrc.ExecuteReader
        While drSrc.Read
            currentCount += 1
            ' The party type is passed both as the enum used for validation and sorting and as the
            ' Integer type argument.
            ProcessParties(drSrc, conDest, PartiesValidator.PartyType.Grantor, currentCount, TotalCount, PartiesValidator.PartyType.Grantor, logs)
        End While
        drSrc.Close()

        sSQL = "SELECT COUNT(*) FROM dbo.Object where A5 IN('Grantee','Lienholder','Secured Party') AND A6 <> '' AND Key1 <> ''"
        Using cmdSrc
            cmdSrc.CommandText = sSQL
            TotalCount = Val(cmdSrc.ExecuteScalar & "")
        End Using
        cmdSrc.Connection = conSrc
        ' The second pass uses the same column aliases as the first, so ProcessParties reads both
        ' the same way.
        sSQL = "SELECT A6 AS InstNo, Key1 AS PartyName, OLink3 AS Seq, Key2 AS Address1, Key3 AS Address2, A1 AS City, A2 AS State, A3 AS Zip FROM dbo.Object where A5 IN('Grantee','Lienholder','Secured Party') AND Key1 <> '' ORDER BY A6, OLink3"
        cmdSrc.CommandText = sSQL
        currentCount = 0
        drSrc = cmdSrc.ExecuteReader
        While drSrc.Read
            currentCount += 1
            ProcessParties(drSrc, conDest, PartiesValidator.PartyType.Grantee, currentCount, TotalCount, PartiesValidator.PartyType.Grantee, logs)
        End While
        drSrc.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Stores one party from the current row with the next sort number for its document and type,
    ''' plus, once the party is stored, its address when any part is present.
    ''' </summary>
    Public Sub ProcessParties(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection, ByVal typ As PartiesValidator.PartyType, ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal type As Integer, ByVal logs As List(Of ConversionLog))
        Dim nDocID As Integer, sDocNumber As String, theLog As New ConversionLog, cLog As ConversionLog
        Dim nSort As Integer, sAddress1 As String, sAddress2 As String, sCity As String, sState As String, sZip As String
        Dim partyID As Integer, party As Party, partyAddress As PartyAddress
        Dim validator As New PartiesValidator


        ' Parties processing
        theLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString
        cLog = theLog

        Try
            sDocNumber = String.Empty
            ' The document number is taken from the column named by sDocNumberField. When that
            ' name is empty, nDocID stays 0 and the log has no document number.
            If Not String.IsNullOrEmpty(sDocNumberField) Then
                sDocNumber = Trim(CStr(dr(sDocNumberField)))
                nDocID = GetKeyId(conDest, sDocNumber)
                theLog.DocNumber = sDocNumber
            End If
            sAddress1 = String.Empty
            sAddress2 = String.Empty
            ' The validator receives the log list and the current log so name problems are
            ' recorded as conversion logs. Passing True lets it report what it changed.
            validator.setPartyName(GetDataField(dr, "PartyName"), True, logs, cLog)
            ' The sort number is one more than the parties of this type already stored for the
            ' document. With two grantors stored, the next grantor gets 3.
            nSort = GetPartySort(conDest, nDocID, typ) + 1
            validator.setSortOrder(nSort)
            validator.setPartyType(typ)
            validator.setDocID(nDocID)
            party = New Party
            ' Validate returns the party to store, or Nothing when the row is rejected. Storing is
            ' skipped in that case.
            party = validator.Validate()

            GlobalMethods.UpdateStatus("Converting parties for doc " & sDocNumber, currentCount, totalCount)

            If party IsNot Nothing Then
                Parties.StoreParty(party)
            End If

            ' The id is read straight after storing so the address below links to this party.
            partyID = GetNewRecordID(conDest, "Parties")

            sAddress1 = String.Empty
            sAddress2 = String.Empty
            sCity = String.Empty
            sState = String.Empty
            sZip = String.Empty

            ' Each address part starts empty and is filled only when its column is not DBNull, so
            ' missing parts are stored as empty strings.
            If Not IsDBNull(dr("Address1")) Then sAddress1 = GetDataField(dr, "Address1")
            If Not IsDBNull(dr("Address2")) Then sAddress2 = GetDataField(dr, "Address2")
            If Not IsDBNull(dr("City")) Then sCity = GetDataField(dr, "City")
            If Not IsDBNull(dr("State")) Then sState = GetDataField(dr, "State")
            If Not IsDBNull(dr("Zip")) Then sZip = GetDataField(dr, "Zip")

            ' An address is validated and stored only when its party was stored and at least one
            ' of its five parts is non-empty.
            If party IsNot Nothing AndAlso (Not String.IsNullOrEmpty(sAddress1) Or Not String.IsNullOrEmpty(sAddress2) Or Not String.IsNullOrEmpty(sCity) Or Not String.IsNullOrEmpty(sState) Or Not String.IsNullOrEmpty(sZip)) Then
                Dim addrValidator As New PartyAddressValidator
                addrValidator.setPartyID(partyID)
                addrValidator.setAddress1(sAddress1)
                addrValidator.setAddress2(sAddress2)
                addrValidator.setCity(sCity)
                addrValidator.setState(sState)
                addrValidator.setZip(sZip)
                ' The address validator takes the document id and number, which lets its messages
                ' be tied to the document. It returns Nothing to reject the address.
                partyAddress = addrValidator.Validate(nDocID, sDocNumber)
                If Not IsNothing(partyAddress) Then
                    PartyAddresses.StorePartyAddress(partyAddress)
                End If
            End If


        Catch ex As Exception
            ' A new log replaces the working one so the exception entry stands alone. It keeps the
            ' document number captured before the failure.
            theLog = New ConversionLog
            theLog.DocID = nDocID
            theLog.DocNumber = cLog.DocNumber
            theLog.OriginalValue = String.Empty
            theLog.NewValue = String.Empty
            theLog.Exception = ex.Message
            theLog.InnerException = String.Empty
            theLog.Comment = "Exception occurred writing party record"
            theLog.ConversionSection = GlobalMethods.ConversionSections.Parties.ToString
            theLog.Type = GlobalMethods.EventType.Exception.ToString
            logs.Add(theLog)
        End Try
        ' Logs are stored after every row and the list is cleared. This stops entries from being
        ' stored again when the next row is processed.
        If logs.Any Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub
    ''' <summary>
    ''' Converts legal descriptions for documents already in the destination. The first time a
    ''' document number appears, that document's existing legals are deleted, so a rerun replaces
    ''' them instead of adding copies.
    ''' </summary>
    Public Sub ConvertLegals(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim cmdSrc As New OleDbCommand, cmdDest As New SqlCommand, drSrc As OleDbDataReader, sSQL As String
        Dim daSrc As New OleDbDataAdapter, currentCount, TotalCount As Integer, dtSrc As New DataTable
        Dim nDocID As Integer, sDocNumber, sOldDocNo As String, nTotalLegals As Integer = 0

        currentCount = 0
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest
        ' DISTINCT removes duplicate source rows. Ordering by A9 keeps each document's legals
        ' together, which the delete-on-change logic below depends on.
        sSQL = "SELECT DISTINCT A9 AS DocNumber, D1 AS Notes, C8 AS Section, C9 AS Township, C10 AS Range, C1 AS TR, Key2 AS Subdivision, A3 AS Block, A4 AS Lot FROM dbo.Object WHERE Typ = 13 and A9 <> '' ORDER BY A9"
        cmdSrc.CommandText = sSQL

        daSrc.SelectCommand = cmdSrc
        ' The filled table is used only to count rows for the progress total.
        daSrc.Fill(dtSrc)
        nTotalLegals = dtSrc.Rows.Count
        drSrc = cmdSrc.ExecuteReader
        nDocID = 0
        sDocNumber = String.Empty
        sOldDocNo = String.Empty

        While drSrc.Read

            currentCount += 1
            sDocNumber = GetDataField(drSrc, "DocNumber")
            ' The delete runs once per document number. Because rows are sorted, documents X, X, Y
            ' delete X's legals before the first X row and Y's before the Y row.
            If Not sOldDocNo.Equals(sDocNumber) Then
                nDocID = GetDocID(conDest, sDocNumber)
                sSQL = "DELETE FROM Legals WHERE DocID = " & nDocID
                cmdDest.CommandText = sSQL
                ' ExecuteScalar runs the delete, and its return value is not used.
                cmdDest.ExecuteScalar()
                sOldDocNo = sDocNumber
            End If
            ' The reader stays on the current row while ProcessLegalRecords reads it, and the
            ' document is looked up again there.
            ProcessLegalRecords(drSrc, conDest, cmdDest, currentCount, nTotalLegals)

        End While
        drSrc.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Builds one legal from the current reader row through LegalsValidator and stores it with the
    ''' next sort number for its document. Validation messages are saved at the end, and exceptions
    ''' are logged without stopping the caller.
    ''' </summary>
    Public Sub ProcessLegalRecords(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection, ByVal cmdDest As SqlCommand, ByVal currentCount As Integer, ByVal totalCount As Integer)
        Dim logWriter As ConversionLogWriter
        Dim logs As List(Of ConversionLog)
        Dim nDocID As Integer = 0, sDocNumber As String = String.Empty
        Dim sSubName As String, nCityID As Integer, nSubID As Integer
        Dim sBlock As String, sLot As String, sTwp As String, sRge As String, sSection As String
        Dim nSortOrder As Integer, theLog As New ConversionLog, cnvLog As ConversionLog
        Dim validator As New LegalsValidator, legal As Legal
        theLog.ConversionSection = GlobalMethods.ConversionSections.Legals.ToString
        cnvLog = theLog
        ' Logs are local to this call, so each row's validation messages are stored on their own.
        logs = New List(Of ConversionLog)
        logWriter = New ConversionLogWriter(GlobalMethods.ConversionSections.Documents)
        Dim sParcel As String = String.Empty
        Try
            sDocNumber = GetDataField(dr, "DocNumber")
            nDocID = GetDocID(conDest, sDocNumber)
            validator.setDocID(nDocID)
            validator.setNotes(GetDataField(dr, "Notes"))
            sSubName = GetDataField(dr, "Subdivision")
            ' The city is first looked up from the subdivision name. When a subdivision is found
            ' and the city is 0 or 1, the city is taken from the subdivision instead.
            nCityID = GlobalMethods.GetCityID(conDest, sSubName)
            nSubID = GetSubID(conDest, sSubName)
            If nSubID > 0 And (nCityID = 0 Or nCityID.Equals(1)) Then nCityID = GetCityIDFromSubID(conDest, nSubID)
            validator.setCityID(nCityID)
            validator.setSubdivisionID(nSubID)
            sBlock = String.Empty
            If Not IsDBNull(dr("Block")) Then sBlock = Trim(dr("Block"))
            validator.setBlock(sBlock, True, logs, cnvLog)
            sLot = String.Empty
            If Not IsDBNull(dr("Lot")) Then sLot = Trim(dr("Lot"))
            validator.setLot(sLot, True, logs, cnvLog)
            sTwp = String.Empty
            If Not IsDBNull(dr("Township")) Then sTwp = Trim(dr("Township"))
            ' Township values of eight or more characters go to setNotes instead of setTwp. "12N"
            ' is treated as a township, while a longer phrase becomes a note.
            If sTwp.Length < 8 Then
                validator.setTwp(sTwp, True, logs, cnvLog)
            Else
                validator.setNotes(sTwp)
            End If
            sRge = String.Empty
            If Not IsDBNull(dr("Range")) Then sRge = Trim(dr("Range"))
            ' Range follows the same eight-character rule as township.
            If sRge.Length < 8 Then
                validator.setRge(sRge, True, logs, cnvLog)
            Else
                validator.setNotes(sRge)
            End If
            sSection = String.Empty
            If Not IsDBNull(dr("Section")) Then sSection = Trim(dr("Section"))
            validator.setSec(sSection, True, logs, cnvLog)
            ' The sort number is one more than the legals already stored for this document. After
            ' the delete in ConvertLegals, the first legal of a document gets 1.
            nSortOrder = GetLegalSort(conDest, nDocID) + 1
            validator.setLegalSort(nSortOrder)
            legal = validator.Validate()

            GlobalMethods.UpdateStatus("Converting legals for doc " & sDocNumber, currentCount, totalCount)

            Legals.StoreLegal(legal)
            ' Messages are stored only after the legal is stored, so an exception in StoreLegal
            ' leaves them unsaved.
            If logs.Any Then ConversionLogProvider.StoreConversionLogs(logs)
        Catch ex As Exception
            ' The writer was created for the Documents section, but the Legals section is passed
            ' explicitly here.
            logWriter.LogException(nDocID, sDocNumber, GlobalMethods.ConversionSections.Legals, "Exception occurred while writing legal record", ex, GlobalMethods.EventType.Exception)
        End Try
    End Sub
End Module
