' Converts rows of a source OLE DB table named Object into documents in the destination SQL Server
' database. Each document gets a conversion key, an instrument link, an event log entry and
' parties. ProcessSchoolRecords handles one school census row handed in by its caller and adds
' child rows linked through Link1 as grantees. ConvertPlatMaps walks every plat map row, builds
' notes, finds the row's image file and passes the images to processPlatImages. UpdatePlatMaps
' reads the same rows again and adds each Key1 name as a grantor to the "I-" documents that
' ConvertPlatMaps created, so it finds documents only after that conversion has run. Dates
' throughout are day counts added to dtSystemStartDate, and department, instrument and image
' options are read from controls on frmMain.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController

Partial Module modMain

    ''' <summary>
    ''' Builds one "S-" document from a school census row, with its conversion key, instrument,
    ''' event log, school parties and child parties. Any exception ends this record and is logged,
    ''' and parties already stored are kept.
    ''' </summary>
    Public Sub ProcessSchoolRecords(ByVal dr As OleDbDataReader, ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection, _
                              ByVal cmdDest As SqlCommand, ByVal inst As Integer, ByVal dept As Integer, _
                              ByVal currentCount As Integer, ByVal totalCount As Integer, ByVal logs As List(Of ConversionLog))

        ' These are declared outside the Try so the Catch can log recordId, which is still 0 when
        ' the failure comes before the document insert.
        Dim recordDate As Date
        Dim recordId As Integer
        Dim dtDoc As Document
        Dim dtDoI As DocumentInstrument
        Dim ck As ConversionKey
        Try
            '---------- documents table ----------

            'get the object table id
            Dim objectId As Integer = Val(dr("ID") & "")
            'use this for the doc number
            Dim docNumber As String = "S-" & objectId.ToString
            ' Reset before any insert, because later steps test recordId > 0 to know that a
            ' document row now exists for this census row.
            recordId = 0
            Dim recordDay As Integer = 0

            ' defaultRecordDate is the fallback when Key3 is null, non-numeric or not positive.
            ' Otherwise Key3 counts days after dtSystemStartDate, so Key3 = 10 gives the start
            ' date plus ten days.
            recordDate = DateValue(defaultRecordDate)

            If Not IsDBNull(dr("Key3")) Then
                recordDay = Val(dr("Key3") & "")
                If recordDay > 0 Then
                    recordDate = dtSystemStartDate.AddDays(recordDay)
                End If
            End If

            Dim key1 As String = String.Empty
            If Not IsDBNull(dr("Key1")) Then key1 = Trim(dr("Key1"))

            Dim key2 As String = String.Empty
            If Not IsDBNull(dr("Key2")) Then key2 = Trim(dr("Key2"))

            Dim schoolYear As String = String.Empty
            If Not IsDBNull(dr("A10")) Then schoolYear = Trim(dr("A10"))

            Dim childCount As String = String.Empty
            If Not IsDBNull(dr("A9")) Then childCount = Trim(dr("A9"))

            Dim notesSchool As String = String.Empty
            ' School, enumerator, year and children are appended in that order, with a newline
            ' only between entries. When Key1 is empty, Key2 goes in without its Enumerator label.
            If Not String.IsNullOrEmpty(key1) Then notesSchool = "School: " & key1
            If Not String.IsNullOrEmpty(key2) Then
                If Not String.IsNullOrEmpty(notesSchool) Then
                    notesSchool &= Environment.NewLine & "Enumerator: " & key2
                Else
                    notesSchool &= key2
                End If
            End If
            If Not String.IsNullOrEmpty(schoolYear) Then
                If Not String.IsNullOrEmpty(notesSchool) Then
                    notesSchool &= Environment.NewLine & "Year: " & schoolYear
                Else
                    notesSchool &= "Year: " & schoolYear
                End If
            End If
            ' A Children line is added unless A9 is empty or "0".
            If Not String.IsNullOrEmpty(childCount) AndAlso childCount <> "0" Then
                If Not String.IsNullOrEmpty(notesSchool) Then
                    notesSchool &= Environment.NewLine & "Children: " & childCount
                Else
                    notesSchool &= "Children: " & childCount
                End If
            End If

            ' A2 and A3 become up to two grantor parties on the document, and empty values are
            ' skipped.
            Dim school1 As String = String.Empty
            If Not IsDBNull(dr("A2")) Then school1 = Trim(dr("A2"))

            Dim school2 As String = String.Empty
            If Not IsDBNull(dr("A3")) Then school2 = Trim(dr("A3"))


            UpdateStatus("Converting school records " & docNumber, False)

            ' docNumber always starts with "S-" and recordDate is a Date value, so this test holds
            ' for every row that reaches it.
            If Not String.IsNullOrEmpty(docNumber) AndAlso Not IsNothing(recordDate) Then

                dtDoc = New Document
                With dtDoc
                    .DocNumber = docNumber
                    .RecordDateTime = recordDate
                    .DepartmentID = dept
                    .Notes = notesSchool
                End With
                ' GetNewRecordID is read right after a successful insert to get the new DocID. The
                ' key, instrument link and event log all hang off that id, so they are written
                ' only when the insert reports a row.
                If InsertDocRecord(conDest, dtDoc) > 0 Then
                    'get the record ID for the last doc inserted
                    recordId = GetNewRecordID(conDest, "Documents")

                    ck = New ConversionKey
                    With ck
                        .DocID = recordId
                        .DocumentID = docNumber
                        .Department = String.Empty
                        .AttachmentID = String.Empty
                    End With
                    ConversionKeyProvider.StoreConversionKey(ck)

                    dtDoI = New DocumentInstrument
                    With dtDoI
                        .DocumentId = recordId
                        .InstrumentId = inst
                        .Book = String.Empty
                        .Page = String.Empty
                    End With
                    DocumentInstruments.StoreDocumentInstrument(dtDoI)

                    InsertEventLogs(conDest, recordId, docNumber, EventID.Success, 0)
                End If

                ' Parties are added only when a document was inserted for this row. If the insert
                ' failed, recordId is still 0 and the row ends here without a log entry.
                If recordId > 0 Then
                    'add parties
                    'add school1
                    If Not String.IsNullOrEmpty(school1) Then
                        Dim schoolParty As Party
                        schoolParty = New Party
                        With schoolParty
                            .DocumentID = recordId
                            .PartyName = school1
                            .PartyType = PartiesValidator.PartyType.Grantor
                            ' The sort order is one above what GetPartySort returns for this
                            ' document's grantors. That value is read again for each party after
                            ' the previous one has been stored, so school2 is asked for only after
                            ' school1 is saved.
                            .SortOrder = GetPartySort(conDest, recordId, PartiesValidator.PartyType.Grantor) + 1
                        End With
                        Parties.StoreParty(schoolParty)
                    End If
                    'add school2
                    If Not String.IsNullOrEmpty(school2) Then
                        Dim schoolParty As Party
                        schoolParty = New Party
                        With schoolParty
                            .DocumentID = recordId
                            .PartyName = school2
                            .PartyType = PartiesValidator.PartyType.Grantor
                            .SortOrder = GetPartySort(conDest, recordId, PartiesValidator.PartyType.Grantor) + 1
                        End With
                        Parties.StoreParty(schoolParty)
                    End If

                    'add students as grantees
                    'open a command object from the source db
                    Dim cmd As New OleDbCommand
                    ' Children are read through the source connection passed in by the caller. The
                    ' query selects rows whose Link1 equals this record's ID and whose A9 is
                    ' 'Child', the same column that holds the child count on the census row.
                    cmd.Connection = conSrc
                    'open a data adapter
                    Dim adp As New OleDbDataAdapter
                    'open a data table
                    Dim tbl As New DataTable
                    Dim strSQL As String
                    strSQL = "SELECT * FROM Object WHERE Link1 = " & objectId & " AND A9 = 'Child'"
                    cmd.CommandText = strSQL
                    'execute the sql
                    adp.SelectCommand = cmd
                    adp.Fill(tbl)

                    For Each row In tbl.Rows
                        Dim studentParty As Party
                        Dim studentName, studentDOB As String
                        studentName = row("Key1") & ""
                        ' Key2 on a child row is a day count from dtSystemStartDate, and zero or
                        ' non-numeric means no birth date is added.
                        Dim birthDate As Integer = Val(row("Key2") & "")
                        studentDOB = String.Empty
                        If birthDate > 0 Then
                            studentDOB = "DOB: " & dtSystemStartDate.AddDays(birthDate)
                            ' The name is cut to 54 characters so the DOB text still fits. A
                            ' 60-character name becomes 54 characters plus a space plus "DOB: "
                            ' and the date, and the 70-character cap below then trims whatever of
                            ' the date runs past the fifteen characters left.
                            If studentName.Length > 54 Then
                                studentName = studentName.Substring(0, 54) & " " & studentDOB
                            Else
                                studentName &= " " & studentDOB
                            End If
                        End If
                        ' 70 characters is the cap on every child party name, whether or not a DOB
                        ' was appended.
                        If studentName.Length > 70 Then studentName = studentName.Substring(0, 70)

                        ' A child row with a null Key1 and no positive Key2 yields an empty name
                        ' and is skipped.
                        If Not String.IsNullOrEmpty(studentName) Then
                            studentParty = New Party
                            With studentParty
                                .DocumentID = recordId
                                .PartyName = studentName
                                .PartyType = PartiesValidator.PartyType.Grantee
                                .SortOrder = GetPartySort(conDest, recordId, PartiesValidator.PartyType.Grantee) + 1
                            End With
                            Parties.StoreParty(studentParty)
                        End If
                    Next

                End If


            End If

        Catch ex As Exception
            ' docNumber is declared inside the Try and cannot be seen here, so the "S-" number is
            ' rebuilt from the reader's ID column.
            WriteConversionLog(recordId, "S-" & Val(dr("ID") & ""), String.Empty, String.Empty, ex.Message, If(ex.InnerException Is Nothing, String.Empty, ex.InnerException.ToString()),
                               "Exception occurred processing school record", ConversionSections.Documents.ToString(), EventType.Exception.ToString())
        End Try

    End Sub

    ''' <summary>
    ''' Adds each plat map row's Key1 as a grantor to the document ConvertPlatMaps created for it,
    ''' and stamps that document's LastModDateTime. Rows whose document is not found in the selected
    ''' department, or whose Key1 is empty, are passed over without a log entry.
    ''' </summary>
    Public Sub UpdatePlatMaps(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        'open a command object from the source db
        Dim cmd As New OleDbCommand
        'open a command object from the dest db
        Dim cmdDest As New SqlCommand
        'open a data adapter
        Dim adp As New OleDbDataAdapter
        'open a data reader
        Dim dr As OleDbDataReader
        'open a data table
        Dim tbl As New DataTable

        Dim recordId, inst, dept As Integer
        Dim importedList As New List(Of ConversionLog)
        Dim importedFile As String = String.Empty
        Dim importedFilePath As String = String.Empty
        Dim docNumber, strSQL As String
        Dim dtPI As Party

        'setup db connections
        cmd.Connection = conSrc
        cmdDest.Connection = conDest

        Dim departmentName As String = frmMain.cboDepartments.Text
        Dim instrumentName As String = frmMain.cboInstruments.Text
        inst = GetInstID(conDest, instrumentName)
        dept = GetDepartmentID(conDest, departmentName)

        ' This query matches the one in ConvertPlatMaps so both routines walk the same rows.
        strSQL = "SELECT * FROM Object WHERE typ = 2010 and D1 like '%\client\Images\Plats\%' ORDER BY Key1"
        cmd.CommandText = strSQL
        'execute the sql
        adp.SelectCommand = cmd
        adp.Fill(tbl)

        ' The reader stays open on the source connection for the whole loop, while every write
        ' goes through cmdDest on the separate destination connection.
        dr = cmd.ExecuteReader

        While dr.Read

            ' A null Key3 gives "I-", which matches no document. The number must match what
            ' ConvertPlatMaps stored, so it is trimmed and cut to 20 characters as there.
            docNumber = dr("Key3") & ""
            docNumber = Left("I-" & Trim(docNumber), 20)
            ' GetDocID looks the number up within the selected department, so that department must
            ' be the one the plat maps were converted into.
            recordId = GetDocID(conDest, docNumber, dept)

            Dim partyName = ""
            If Not IsDBNull(dr("Key1")) Then partyName = Trim(dr("Key1"))

            If Not String.IsNullOrEmpty(partyName) AndAlso recordId > 0 Then
                'add grantor
                dtPI = New Party
                With dtPI
                    .DocumentID = recordId
                    .PartyName = partyName
                    .PartyType = PartiesValidator.PartyType.Grantor
                    ' Sort order is fixed at 1 here rather than read from GetPartySort.
                    .SortOrder = 1
                End With
                Parties.StoreParty(dtPI)
                'update the rec mod
                strSQL = "UPDATE Documents SET LastModDateTime = '" & Now & "' WHERE DocID = " & recordId
                cmdDest.CommandText = strSQL
                cmdDest.ExecuteNonQuery()
            End If

        End While


        ' The reader is closed before the commands are disposed.
        dr.Close()

        cmd.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Converts every plat map row into an "I-" document with notes, a conversion key and an
    ''' instrument link, then brings in its image. In one path it reuses an existing document and
    ''' redoes its images instead. Each row has its own Try, so a failing row is logged and the loop
    ''' goes on.
    ''' </summary>
    Public Sub ConvertPlatMaps(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        'open a command object from the source db
        Dim cmd As New OleDbCommand
        'open a command object from the dest db
        Dim cmdDest As New SqlCommand
        Dim imageMode As CopyOrMoveImage
        'open a data adapter
        Dim adp As New OleDbDataAdapter
        'open a data reader
        Dim dr As OleDbDataReader
        'open a data table
        Dim tbl As New DataTable
        Dim strSQL As String
        Dim resImage As String

        Dim inst, dept As Integer
        Dim imageCount As Integer
        Dim importedList As New List(Of ConversionLog)
        Dim importedFile As String = String.Empty
        Dim importedFilePath As String = String.Empty
        Dim deedBook As String
        Dim deedPage As String
        Dim recordId As Integer
        Dim recordDate As Date
        Dim dtDoc As Document
        Dim dtDoI As DocumentInstrument
        Dim docNumber, subPath, notes, imageFileName As String
        Dim imageFilePath, updateMode As String
        Dim folderInfo As DirectoryInfo
        Dim deedKey As ConversionKey

        'setup db connections
        cmd.Connection = conSrc
        cmdDest.Connection = conDest

        Dim departmentName As String = frmMain.cboDepartments.Text
        Dim instrumentName As String = frmMain.cboInstruments.Text
        inst = GetInstID(conDest, instrumentName)
        dept = GetDepartmentID(conDest, departmentName)

        'determine if we need to move or just copy the images
        If frmMain.radMove.Checked Then
            imageMode = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            imageMode = CopyOrMoveImage.CopySkip
        Else
            imageMode = CopyOrMoveImage.CopyOverwrite
        End If

        'get the images folder
        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' resImage is the destination's resource_path option plus "\Images\". If the option is
        ' missing, ExecuteScalar returns Nothing and the concatenation leaves just "\Images\".
        resImage = cmdDest.ExecuteScalar & "\Images\"

        strSQL = "SELECT * FROM Object WHERE typ = 2010 and D1 like '%\client\Images\Plats\%' ORDER BY Key1"
        cmd.CommandText = strSQL
        'execute the sql
        adp.SelectCommand = cmd
        adp.Fill(tbl)

        dr = cmd.ExecuteReader

        While dr.Read

            ' These are declared outside the loop, so each row resets them to keep values from the
            ' previous row out of this one.
            deedPage = String.Empty
            deedBook = String.Empty
            recordId = 0
            docNumber = String.Empty
            'docNumber must contain the Type 1 Sub 3 (key3) field
            If Not IsDBNull(dr("Key3")) Then
                docNumber = Trim(dr("Key3"))
                docNumber = "I-" & docNumber
                ' An empty docNumber means Key3 was null. Numbers are capped at 20 characters, including
                ' the "I-" prefix.
                If docNumber.Length > 20 Then docNumber = docNumber.Substring(0, 20)
            End If

            'set rec date
            Dim recDate As Integer = Val(dr("CreationDate") & "")
            ' CreationDate is added as days, and CreationTime is divided by 100, rounded by CInt
            ' and added as seconds, so a CreationTime of 12345 becomes 123 seconds. Null values
            ' count as 0, which leaves dtSystemStartDate itself.
            Dim recTime = CInt(Val(dr("CreationTime") & "") / 100)
            recordDate = dtSystemStartDate.AddDays(recDate)
            recordDate = recordDate.AddSeconds(recTime)
            notes = String.Empty

            ' Notes collect name, city group, notes text and book-page in that order, each
            ' labelled and on its own line, with empty fields skipped.
            Dim key1value = String.Empty
            If Not IsDBNull(dr("Key1")) Then
                key1value = Trim(dr("Key1"))
                If Not String.IsNullOrEmpty(key1value) Then
                    key1value = "NAME: " & key1value
                    'add to notes
                    If Not String.IsNullOrEmpty(notes) Then
                        notes &= Environment.NewLine & key1value
                    Else
                        notes &= key1value
                    End If
                End If
            End If

            Dim a3 = String.Empty
            If Not IsDBNull(dr("A3")) Then
                a3 = Trim(dr("A3"))
                If Not String.IsNullOrEmpty(a3) Then
                    a3 = "CITY GROUP: " & a3
                    'add to notes
                    If Not String.IsNullOrEmpty(notes) Then
                        notes &= Environment.NewLine & a3
                    Else
                        notes &= a3
                    End If
                End If
            End If

            Dim e1 = String.Empty
            If Not IsDBNull(dr("E1")) Then
                e1 = Trim(dr("E1"))
                If Not String.IsNullOrEmpty(e1) Then
                    e1 = "NOTES: " & e1
                    'add to notes
                    If Not String.IsNullOrEmpty(notes) Then
                        notes &= Environment.NewLine & e1
                    Else
                        notes &= e1
                    End If
                End If
            End If


            ' deedBook holds only the labelled notes line here. deedPage is never filled, so the
            ' instrument link below gets an empty Page.
            If Not IsDBNull(dr("A1")) Then
                deedBook = Trim(dr("A1"))
                If Not String.IsNullOrEmpty(deedBook) Then
                    deedBook = "BOOK-PAGE: " & deedBook
                    'add to notes
                    If Not String.IsNullOrEmpty(notes) Then
                        notes &= Environment.NewLine & deedBook
                    Else
                        notes &= deedBook
                    End If
                End If
            End If

            subPath = String.Empty
            imageFileName = String.Empty
            If Not IsDBNull(dr("D1")) Then
                subPath = Trim(dr("D1"))
                ' The LIKE in the query means every D1 here is longer than three characters, so
                ' Substring always has characters to take. It drops the first three characters,
                ' and the Replace strips the plats folder, so "X:\client\Images\Plats\Sub\m1.tif"
                ' becomes "Sub\m1.tif".
                subPath = subPath.Substring(3, subPath.Length - 3)
                subPath = subPath.Replace("client\Images\Plats\", "")
            End If

            'determine folder for any subfolders stored in d1
            If subPath.Contains("\") Then
                ' Split into the file name and its subfolder. "Sub\m1.tif" gives imageFileName "m1.tif"
                ' and subPath "Sub\", while a bare "m1.tif" leaves subPath empty.
                imageFileName = subPath.Substring(subPath.LastIndexOf("\") + 1, subPath.Length - (subPath.LastIndexOf("\") + 1))
                subPath = subPath.Substring(0, subPath.Length - imageFileName.Length)
            Else
                imageFileName = subPath
                subPath = ""
            End If

            'find the image file path from the source selected
            imageFilePath = frmMain.txtSrcImages.Text & String.Empty
            ' Root and subfolder each get a trailing "\" so imageFileName can be appended directly. An
            ' empty root with no subfolder leaves the path empty, so the file is looked for
            ' relative to the working directory.
            If Not String.IsNullOrEmpty(imageFilePath) AndAlso Not imageFilePath.EndsWith("\") Then imageFilePath &= "\"
            imageFilePath &= subPath
            If Not String.IsNullOrEmpty(imageFilePath) AndAlso Not imageFilePath.EndsWith("\") Then imageFilePath &= "\"

            updateMode = String.Empty
            If frmMain.radAddDocs.Checked Then
                updateMode = "Add Records"
            Else
                updateMode = "Update Records"
            End If

            'check the file 
            Dim cl As New ConversionLog
            With cl
                .DocNumber = docNumber
                .ConversionSection = ConversionSections.Documents.ToString
            End With

            Try
                'check for source image(s)
                If File.Exists(imageFilePath & imageFileName) Then
                    'add the record
                    If updateMode = "Add Records" Then
                        UpdateStatus("Creating Plat Map doc " & docNumber, False)
                        dtDoc = New Document
                        With dtDoc
                            .DocNumber = docNumber
                            .RecordDateTime = recordDate
                            .DepartmentID = dept
                            .Notes = notes
                            .CreateDateTime = Now
                            .LastModDateTime = Now
                        End With
                        If InsertDocRecord(conDest, dtDoc) > 0 Then
                            'get the record ID for the last doc inserted
                            recordId = GetNewRecordID(conDest, "Documents")

                            deedKey = New ConversionKey
                            With deedKey
                                .DocID = recordId
                                .DocumentID = docNumber
                                ' Unlike school records, the conversion key here records the
                                ' selected department's name.
                                .Department = frmMain.cboDepartments.Text
                                .AttachmentID = String.Empty
                            End With
                            ConversionKeyProvider.StoreConversionKey(deedKey)

                            'add a Instrument DocInst
                            dtDoI = New DocumentInstrument
                            With dtDoI
                                .InstrumentId = inst
                                .DocumentId = recordId
                                .Book = String.Empty
                                .Page = deedPage
                            End With
                            DocumentInstruments.StoreDocumentInstrument(dtDoI)

                            ' The event log is written before images are handled, so a document
                            ' can be logged as a success even if processPlatImages then throws and
                            ' the row's Catch logs the exception.
                            InsertEventLogs(conDest, recordId, docNumber, EventID.Success, 0)

                            'copy the images to the dest storage folders
                            folderInfo = New DirectoryInfo(imageFilePath)
                            ' An empty imageFilePath fails Directory.Exists, so a file found
                            ' relative to the working directory gives a document with no images
                            ' processed.
                            If Directory.Exists(imageFilePath) Then
                                'process and create image records
                                processPlatImages(dr, departmentName, conDest, cmdDest, imageFilePath, imageFileName, resImage, imageMode, 0, 0, importedList, recordId, imageCount, imageCount)
                            End If
                        Else
                            'find existing doc and update the file assignments
                            UpdateStatus("Updating images for Plat Map doc " & docNumber, False)
                            ' GetPlatDocId finds the document by number alone, and
                            ' DeletePlatImages runs for it before processPlatImages is called
                            ' again.
                            recordId = GetPlatDocId(conDest, docNumber)
                            If recordId > 0 Then
                                DeletePlatImages(conDest, recordId)
                                strSQL = "SELECT DepartmentID FROM Documents WHERE DocID = " & recordId
                                cmdDest.CommandText = strSQL
                                Dim currDocDept As Integer
                                ' The document's own department is used for its images rather than
                                ' the selected one, and a missing row gives 0 through Val.
                                currDocDept = Val(cmdDest.ExecuteScalar & "")
                                'copy the images to the dest storage folders
                                Dim currFolderInfo As DirectoryInfo
                                currFolderInfo = New DirectoryInfo(imageFilePath)
                                If Directory.Exists(imageFilePath) Then
                                    'process and create image records
                                    processPlatImages(dr, currDocDept, conDest, cmdDest, imageFilePath, imageFileName, resImage, imageMode, 0, 0, importedList, recordId, imageCount, imageCount)
                                End If
                            Else
                                'write a log
                                WriteConversionLog(0, cl.DocNumber, docNumber, "Plat Map", "Unable to find existing docId for Plat Map", "No DocID found", "Unable to find document docId to do image updates", ConversionSections.Documents.ToString, EventType.Invalid_Entry.ToString)
                            End If
                        End If
                    End If
                Else
                    'write a log
                    WriteConversionLog(0, cl.DocNumber, docNumber, "Plat Map", "Unable to find images Plat Map", "No Image found", imageFilePath & imageFileName, ConversionSections.Documents.ToString, EventType.File_Not_Found.ToString)
                End If

            Catch ex As Exception
                'write a log
                WriteConversionLog(0, cl.DocNumber, docNumber, "Plat Map", "Unable to find existing docId for Plat Map", "Exception Processing Plat Maps", ex.ToString, ConversionSections.Documents.ToString, EventType.Exception.ToString)
            End Try

        End While
        ' Closing the reader frees the source connection for the caller.
        dr.Close()

        cmd.Dispose()
        cmdDest.Dispose()
    End Sub

End Module
