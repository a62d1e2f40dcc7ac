' Converts source document rows, read through an OleDb reader, into documents in the SQL
' destination. ProcessDocumentRecords feeds each column through a DocumentsValidator to build a
' Document. It then either inserts the document with its receipt, fees, conversion key, instrument
' and event log, or merges the record into an existing document found by number. The caller's
' shared logs list collects validation entries; after each record they are stamped with the
' document id, stored and cleared. ConvertSchoolRecords counts the type 28 rows and then hands
' each one, with a running count, to ProcessSchoolRecords.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports ConversionStorage
Imports ConversionStorage.Domain

Partial Module modMain

#Region "Document table fields"
    ''' <summary>
    ''' This column is read into instName only after the instrument code has already been taken from
    ''' instMap, so it does not affect which code is used.
    ''' </summary>
    Private Const instrumentCodeField As String = "InstType"

    ''' <summary>
    ''' recdate holds a day count from dtSystemStartDate. rectime is divided by 100 before it is
    ''' added as seconds; for example, 360000 becomes 3600 seconds, which is 01:00.
    ''' </summary>
    Private Const recordDateField As String = "recdate"
    Private Const recordTimeField As String = "rectime"
    Private Const docInstNameField As String = "insttype"

#End Region

#Region "Support methods and routines"
    ''' <summary>
    ''' Converts one source row. It reads the mode and department from the main form, collects every
    ''' field into the validator, and then inserts or updates the document. Progress text uses
    ''' currentCount and totalCount. Entries added to logs during this call are stored and cleared
    ''' before it returns, on success and on failure.
    ''' </summary>
    Public Sub ProcessDocumentRecords(ByVal dr As OleDbDataReader, _
                                      ByVal conDest As SqlConnection, _
                                      ByVal cmdDest As SqlCommand, _
                                      ByVal currentCount As Integer, ByVal totalCount As Integer,
                                      ByVal logs As List(Of ConversionLog),
                                      ByVal instMap As Dictionary(Of String, String))
        ' Stays 0 unless an insert succeeds or an existing document is found. It is later stamped
        ' onto the log entries and decides whether the legal description is stored.
        Dim docId As Integer
        Dim updateMode As String = String.Empty
        ' The context entry handed to every validator setter. DocNumber starts as "Unknown" and is
        ' replaced once the source document number has been read.
        Dim cl As New ConversionLog()
        cl.DocNumber = "Unknown"
        cl.ConversionSection = ConversionSections.Documents.ToString()

        Dim l As ConversionLog
        Dim instCode As String = String.Empty
        Dim instName As String = String.Empty

        Dim docNumber As String
        Dim doc As Document
        Dim dv As New DocumentsValidator()
        Dim recordDateTime As DateTime
        Dim inst As DocumentInstrument
        Dim filingFee As Decimal
        Dim fee1 As Decimal
        Dim fee2 As Decimal
        Dim departmentId As Integer
        Dim recordDay As Integer
        Dim recordTime As Integer
        Dim newReceiptId As Integer
        Dim newAmount As Decimal
        Dim isValid As Boolean
        Dim deptName As String
        Dim recordId As Integer

        Dim documentDay As Integer
        Dim docDateTime As DateTime
        Dim releaseDay As Integer
        Dim releaseDateTime As DateTime
        Dim releaseDate As String

        ' These two mode strings are compared again further down, so any change to their text must
        ' be made everywhere they appear.
        If TalneVio.frmMain.radAddDocs.Checked Then
            updateMode = "Add Records"
        Else
            updateMode = "Update Records"
        End If

        Try

            Const searchField As String = "ID"
            recordId = dr(searchField)
            deptName = TalneVio.frmMain.cboDepartments.Text

            ' Falls back to department 1 when no department is selected on the form.
            departmentId = 1
            If Not String.IsNullOrEmpty(deptName) Then
                departmentId = GetDepartmentID(conDest, deptName)
            End If
            dv.setDepartmentID(departmentId)

            docNumber = String.Empty
            If Not String.IsNullOrEmpty(sDocNumberField) Then
                docNumber = GetDataField(dr, sDocNumberField)
                ' The raw value is kept in the log context before cleaning, so log entries show
                ' the text as it came from the source.
                cl.DocNumber = docNumber
                docNumber = Cleaner.cleanText(docNumber, logs, cl)
                dv.setDocNumber(docNumber)
            End If

            recordDay = GetDataField(dr, recordDateField)
            recordTime = GetDataField(dr, recordTimeField) / 100

            ' Source dates are day counts from dtSystemStartDate; for example, a day of 10 gives
            ' the start date plus 10 days, and the time of day is then added as seconds.
            recordDateTime = dtSystemStartDate.AddDays(recordDay)
            recordDateTime = recordDateTime.AddSeconds(recordTime)

            ' CStr formats the date using the current culture, and the validator then parses that
            ' text against DATE_FORMAT_TIME.
            dv.setRecordingDateTime(CStr(recordDateTime), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, cl)

            ' AndAlso keeps String.IsNullOrEmpty from seeing a DBNull. The document date is set
            ' only for a positive day count; otherwise it is left unset.
            If Not IsDBNull(dr("A17")) AndAlso Not String.IsNullOrEmpty(dr("A17")) Then
                documentDay = GetDataField(dr, "A17")
                If documentDay > 0 Then
                    docDateTime = dtSystemStartDate.AddDays(documentDay)
                    dv.setDocumentDate(CStr(docDateTime), DATE_FORMAT, True, logs, cl)
                End If
            End If
            dv.setValidationDate(GetDataField(dr, ""), DATE_FORMAT, True, logs, cl)
            dv.setReceivedFrom(GetDataField(dr, ""), True, logs, cl)
            If Not IsDBNull(dr("B5")) Then
                ' Val of the value joined with "" turns null or non-numeric text into 0, and 0
                ' skips the returned date.
                releaseDay = Val(GetDataField(dr, "B5") & "")
                If releaseDay > 0 Then
                    releaseDateTime = dtSystemStartDate.AddDays(releaseDay)
                    dv.setDateReturned(CStr(releaseDateTime), DATE_FORMAT, True, logs, cl)
                End If
            End If

            dv.setReturnTo(GetDataField(dr, "B1"), True, logs, cl)
            dv.setReturnAdd1(GetDataField(dr, "B2"), True, logs, cl)
            dv.setReturnAdd2(GetDataField(dr, "B3"), True, logs, cl)
            dv.setReturnCity(GetDataField(dr, "B4"), True, logs, cl)
            dv.setReturnState(GetDataField(dr, "C6"), True, logs, cl)
            dv.setReturnZip(GetDataField(dr, "C7"), True, logs, cl)

            ' False here and True on most other setters is the flag these setters take as their
            ' fourth-from-last argument.
            dv.setPages(GetDataField(dr, "A6"), False, logs, cl)

            filingFee = 0
            ' The nested checks keep DBNull away from String.IsNullOrEmpty, and a missing fee
            ' counts as 0. For example, A7 25.00 and A8 3.50 give a filing fee of 28.50.
            If Not IsDBNull(dr("A7")) Then
                If Not String.IsNullOrEmpty(dr("A7")) Then
                    filingFee = getDataFieldAsDecimal(dr, "A7")
                End If
            End If

            fee2 = 0
            If Not IsDBNull(dr("A8")) Then
                If Not String.IsNullOrEmpty(dr("A8")) Then
                    fee2 = getDataFieldAsDecimal(dr, "A8")
                End If
            End If
            newAmount = filingFee + fee2

            dv.setFilingFee(newAmount, logs, cl)

            instName = Cleaner.cleanText(GetDataField(dr, docInstNameField), logs, cl)
            ' The instMap indexer throws when the cleaned name has no entry. The Catch block then
            ' logs the record with an empty instrument code, and nothing is stored for it.
            instCode = instMap(instName)

            ' B9 is routed by instrument code. Mortgage-type codes set the mortgage amount,
            ' deed-type codes set the consideration, and any other code keeps the amount only as a
            ' note, and only when it is above 0. For example, "WD" with B9 150000 becomes the
            ' consideration.
            If Not IsDBNull(dr("B9")) Then
                If instCode = "AMM" _
                    Or instCode = "AMMO" _
                    Or instCode = "AMOD" _
                    Or instCode = "AMTG" _
                    Or instCode = "COD" _
                    Or instCode = "CCOD" _
                    Or instCode = "CMM" _
                    Or instCode = "CMTG" _
                    Or instCode = "MDL" _
                    Or instCode = "MDM" _
                    Or instCode = "MDMM" _
                    Or instCode = "MEXA" _
                    Or instCode = "MRTG" _
                    Or instCode = "MGAS" _
                    Or instCode = "MMTG" _
                    Or instCode = "MTG" _
                    Or instCode = "PM" _
                    Or instCode = "RMSA" _
                    Or instCode = "SMTG" Then

                    dv.setMortgageAmount(GetDataField(dr, "B9"), logs, cl)
                ElseIf instCode = "ADD" _
                    Or instCode = "DE" _
                    Or instCode = "GWD" _
                    Or instCode = "MD" _
                    Or instCode = "QCD" _
                    Or instCode = "QCMD" _
                    Or instCode = "SD" _
                    Or instCode = "SWD" _
                    Or instCode = "WD" _
                    Or instCode = "WDE" _
                    Or instCode = "WRD" Then

                    dv.setConsideration(GetDataField(dr, "B9"), True, logs, cl)
                Else
                    Dim amount As String = GetDataField(dr, "B9")
                    If Val(amount & "") > 0 Then
                        dv.setNotes("Amount: " & amount, logs, cl)
                    End If
                End If
            End If

            ' The creation time is set only when adding; the last-modified time is set in both
            ' modes.
            If updateMode = "Add Records" Then
                dv.setCreateDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, True, logs, cl)
            End If

            dv.setLastModDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, True, logs, cl)

            isValid = False
            instName = GetDataField(dr, instrumentCodeField)
            dv.setInstrumentCode(conDest, instCode, isValid, logs, cl)

            dv.setBook(GetDataField(dr, "A4"), logs, cl)
            dv.setPage(GetDataField(dr, "A5"), logs, cl)
            dv.setVolume(GetDataField(dr, ""), logs, cl)
            ' Notes are passed in this order: E2, then E1, then the release-date note below.
            dv.setNotes(Trim(GetDataField(dr, "E2")), logs, cl)
            dv.setNotes(Trim(GetDataField(dr, "E1")), logs, cl)

            If Not IsDBNull(dr("B6")) Then
                releaseDay = Val(GetDataField(dr, "B6") & "")
                If releaseDay > 0 Then
                    releaseDateTime = dtSystemStartDate.AddDays(releaseDay)
                    ' The B6 release date is kept only as note text, formatted by
                    ' ToShortDateString in the current culture.
                    releaseDate = releaseDateTime.ToShortDateString()
                    dv.setNotes("RELEASE DATE: " & releaseDate, logs, cl)
                End If
            End If


            dv.setCustomerID(GetDataField(dr, ""), conDest, logs, cl)
            dv.setUCCDesc(GetDataField(dr, ""), True, logs, cl)
            dv.setFileNumber(GetDataField(dr, ""), logs, cl)
            dv.setTitleNumber(GetDataField(dr, ""), True, logs, cl)
            dv.setReleasedBy(GetDataField(dr, ""), True, logs, cl)

            doc = dv.Validate(logs)
            ' Receipts and fees are driven by the validated document's Paid value, not by the
            ' summed fee columns directly.
            fee1 = doc.Paid
            If updateMode = "Update Records" Then
                UpdateStatus("Updating doc " & doc.DocNumber, currentCount, totalCount, False)

                ' Update mode only changes documents that already exist. A docId of 0 means
                ' nothing is changed, and that 0 is then used for the log entries; no legal record
                ' is stored.
                docId = GetKeyId(conDest, doc.DocNumber)
                If docId > 0 Then

                    Dim instId As Integer

                    ' The instrument id is looked up by docId before the document is changed, so
                    ' the matching instrument row can be merged afterwards.
                    instId = GetDocInstrumentID(conDest, docId)

                    'get existing records
                    Dim existingDoc As Document = DataController.Documents.GetDocument(docNumber, departmentId)
                    existingDoc = UpdateExistingDocFields(existingDoc, doc)
                    DataController.Documents.UpdateDocument(existingDoc)

                    'validate record
                    Dim dvInst As DocumentInstrument = dv.ValidateDocInstrument(docId)
                    ' Book and page are taken straight from the source columns, replacing the
                    ' validated values before the merge.
                    dvInst.Book = GetDataField(dr, "A4")
                    dvInst.Page = GetDataField(dr, "A5")

                    'get existing records
                    inst = DataController.DocumentInstruments.GetDocInstrument(instId)
                    inst = UpdateExistingDocInstrumentFields(inst, dvInst)
                    DataController.DocumentInstruments.UpdateDocumentInstrument(inst)

                    ' Existing receipt items and transactions are changed only when there is a
                    ' fee, and they reuse the existing document's receipt id.
                    If fee1 > 0 Then
                        UpdateConvertedReceiptItems(conDest, docId, existingDoc.ReceiptID, dvInst.InstrumentId, fee1)
                        UpdateConvertedTransactions(conDest, docId, existingDoc.ReceiptID, fee1)
                    End If
                Else
                    WriteConversionLog(0,
                                       cl.DocNumber,
                                       instName,
                                       instCode,
                                       "Unable to find existing docId",
                                       "No DocID found",
                                       "Unable to find document docId to do update",
                                       ConversionSections.Documents.ToString(),
                                       EventType.Invalid_Entry.ToString())
                End If
            Else
                newReceiptId = 0
                Dim newReceiptNumber As String = String.Empty
                ' The receipt is stored before the document so its id can be put on the document
                ' first. For example, 41 existing receipts give "CO000042". Without a fee,
                ' ReceiptID is left unset and newReceiptId stays 0.
                If fee1 > 0 Then
                    Dim feeReceiptCount As Integer = GetReceiptCount(conDest) + 1
                    newReceiptNumber = "CO" & feeReceiptCount.ToString().PadLeft(6, "0"c)
                    Dim rec As Receipt = New Receipt()
                    rec.ReceiptNumber = newReceiptNumber
                    rec.ReceiptDateTime = doc.RecordDateTime
                    rec.Amount = fee1

                    DataController.receipt.StoreReceipt(rec)
                    newReceiptId = GetNewRecordID(conDest, "Receipts")
                    doc.ReceiptID = newReceiptId
                End If

                UpdateStatus("Converting doc " & doc.DocNumber, currentCount, totalCount, False)
                'insert new record
                If InsertDocRecord(conDest, doc) > 0 Then
                    docId = GetNewRecordID(conDest, "Documents")

                    Dim convKey As New ConversionKey()
                    convKey.DocID = docId
                    ' Links the new destination id to the cleaned source document number;
                    ' department and attachment are left empty.
                    convKey.DocumentID = docNumber
                    convKey.Department = String.Empty
                    convKey.AttachmentID = String.Empty

                    DataController.ConversionKeyProvider.StoreConversionKey(convKey)

                    'validate record
                    Dim dvInst As DocumentInstrument = dv.ValidateDocInstrument(docId)
                    DataController.DocumentInstruments.StoreDocumentInstrument(dvInst)

                    'insert log
                    InsertEventLogs(conDest, docId, cl.DocNumber, EventID.Success, 0)

                    If fee1 > 0 Then
                        ' Fees are tied to the receipt created above, to the new document and to
                        ' its validated instrument.
                        InsertFees(conDest, newReceiptId, docId, dvInst.InstrumentId, fee1)
                    End If
                End If
            End If

            ' Every pending entry gets this record's docId, which is 0 when nothing was stored.
            ' Clearing the list keeps the entries from carrying over to the next record.
            If logs.Any() Then
                For Each l In logs
                    l.DocID = docId
                Next
                DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

            ' The legal description is stored in both modes, always as the first legal (sort 1) of
            ' the document, once the document has an id.
            If docId > 0 AndAlso Not IsDBNull(dr("D1")) Then
                Dim pDesc As String = GetDataField(dr, "D1")
                If Not String.IsNullOrEmpty(pDesc) Then
                    Dim newLegal = New Legal
                    newLegal.DocID = docId
                    newLegal.Notes = pDesc
                    newLegal.LegalSort = 1
                    DataController.legals.StoreLegal(newLegal)
                End If
            End If


        Catch ex As Exception
            ' Any exception stops the remaining steps for this record. The record is logged under
            ' "Unknown" if it failed before the document number was read. Its validation entries
            ' are stored as they stand and cleared, so the next record does not take them.
            If logs.Any() Then
                DataController.ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If
            WriteConversionLog(0,
                               cl.DocNumber,
                               instName,
                               instCode,
                               ex.Message,
                               If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                               "Exception occurred creating document record",
                               ConversionSections.Documents.ToString(),
                               EventType.Exception.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Stores the document and returns the latest id read for the Documents table. Any exception is
    ''' logged under the document number and gives 0, which callers treat as "not inserted".
    ''' </summary>
    Public Function InsertDocRecord(ByVal con As SqlConnection, ByVal d As Document) As Integer
        Dim retVal As Integer
        Try

            DataController.Documents.StoreDocument(d)
            retVal = GetNewRecordID(con, "Documents")
        Catch ex As Exception
            WriteConversionLog(0,
                               d.DocNumber,
                               String.Empty,
                               String.Empty,
                               ex.Message,
                               If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                               "Exception occurred writing document record",
                               ConversionSections.Documents.ToString(),
                               EventType.Exception.ToString())
            retVal = 0
        End Try
        Return retVal
    End Function

    ''' <summary>
    ''' The instrument and department chosen on the form are looked up once and used for every row.
    ''' A single logs list is shared by all rows of the run.
    ''' </summary>
    Public Sub ConvertSchoolRecords(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmd As New OleDbCommand()
        Dim cmdDest As New SqlCommand()
        Dim cnt As Integer
        Dim da As New OleDbDataAdapter()
        Dim dr As OleDbDataReader
        Dim dt As New DataTable
        Dim logs As New List(Of ConversionLog)

        cmd.Connection = conSrc
        cmdDest.Connection = conDest

        Dim department As String
        Dim sInstName As String

        Dim schoolRecordCount As Integer = 0
        department = TalneVio.frmMain.cboDepartments.Text
        sInstName = TalneVio.frmMain.cboInstruments.Text
        Dim instID As Integer = GetInstID(conDest, sInstName)
        Dim departmentId As Integer = GetDepartmentID(conDest, department)

        ' Uses the same typ = 28 filter as the row query below, so the total shown in progress
        ' matches the rows processed.
        Dim q As String = "SELECT COUNT(*) FROM Object WHERE typ = 28"
        Using c = cmd
            cmd.CommandText = q
            ' Val of the result joined with "" yields 0 when the count comes back null.
            schoolRecordCount = Val(cmd.ExecuteScalar & "")
        End Using

        cmd.Connection = conSrc

        ' Ordering by A10 fixes the order in which rows are processed and counted.
        q = "SELECT * FROM Object WHERE Typ = 28 ORDER BY A10"
        cmd.CommandText = q

        cnt = 0

        dr = cmd.ExecuteReader()

        While dr.Read()
            ' The count starts at 1 for the first row and is passed as the current position along
            ' with the total.
            cnt = cnt + 1

            ProcessSchoolRecords(dr, conSrc, conDest, cmdDest, instID, departmentId, cnt, schoolRecordCount, logs)
        End While
        dr.Close()

        cmd.Dispose()
        cmdDest.Dispose()

    End Sub

#End Region

End Module
