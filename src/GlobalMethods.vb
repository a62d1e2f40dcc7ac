' Shared helpers for the conversion: status display on frmMain, typed values from source records,
' look-ups and updates on the destination, and image file copies. The database helpers run on a
' connection the caller opens and go through Scalar and ScalarInt, so a result of 0 means not
' found. The stores open their own connections, so IDs read here match rows just stored only when
' both connections reach the same database.
Imports System.Data.SqlClient
Imports ConversionStorage.Domain

Public Module GlobalMethods

    ''' <summary>
    ''' Chooses what CopyOrMoveFile does: Move takes the file away from its source, CopySkip keeps
    ''' an existing destination file and logs it, and CopyOverwrite replaces it.
    ''' </summary>
    Public Enum CopyOrMoveImage
        Move
        CopySkip
        CopyOverwrite
    End Enum

    Public Enum ConversionSections
        Instruments
        Customers
        Lookups
        Documents
        Birth
        Death
        Images
        Legals
        Parties
        Marriage
        Subdivisions
    End Enum

    ''' <summary>
    ''' Member names, through ToString, become the Type text written to the log, so renaming a
    ''' member changes what is stored.
    ''' </summary>
    Public Enum EventType
        Exception
        Invalid_Entry
        File_Not_Found
        Truncated
        Not_Found
        Cleaned
    End Enum

    Public Enum EventID
        Success = 1
    End Enum

    Public mWarning As Boolean

#Region "Status and reader fields"

    ''' <summary>
    ''' DoEvents lets the form repaint the label while the conversion keeps this thread busy.
    ''' </summary>
    Public Sub UpdateStatus(ByVal text As String, Optional ByVal writeLog As Boolean = False)
        frmMain.lblStatus.Text = text
        If writeLog Then frmMain.WriteLogEntry(text)
        Application.DoEvents()
    End Sub

    ' Totals are not always counted from the source (ConvertCustomers uses a fixed one), so the
    ' bar stops at its end instead of running past it.
    Public Sub UpdateStatus(ByVal text As String, ByVal current As Integer, ByVal total As Integer, Optional ByVal writeLog As Boolean = False)
        ' Maximum is set first because a ProgressBar rejects a Value above its current Maximum;
        ' current is capped at total, e.g. 120 of 100 shows a full bar.
        If total > 0 Then
            frmMain.prgStatus.Maximum = total
            frmMain.prgStatus.Value = Math.Min(current, total)
        End If
        UpdateStatus(text, writeLog)
    End Sub

    ''' <summary>The field's value trimmed; "" for an empty field name or a null.</summary>
    Public Function GetDataField(ByVal dr As IDataRecord, ByVal field As String) As String
        ' An empty field name returns "" without reading the record; otherwise the value is
        ' trimmed, e.g. "  12 " gives "12".
        If String.IsNullOrEmpty(field) OrElse IsDBNull(dr(field)) Then Return String.Empty
        Return Trim(CStr(dr(field)))
    End Function

    ''' <summary>
    ''' CDec parses with the current culture, e.g. "12.50" gives 12.5, and it throws on non-numeric
    ''' text such as "n/a".
    ''' </summary>
    Public Function getDataFieldAsDecimal(ByVal dr As IDataRecord, ByVal field As String) As Decimal
        Dim s As String = GetDataField(dr, field)
        Return If(s = "", 0D, CDec(s))
    End Function

    ''' <summary>
    ''' CInt rounds halves to the even number, e.g. "2.5" gives 2 and "3.5" gives 4.
    ''' </summary>
    Public Function getDataFieldAsInteger(ByVal dr As IDataRecord, ByVal field As String) As Integer
        Dim s As String = GetDataField(dr, field)
        Return If(s = "", 0, CInt(s))
    End Function

    ''' <summary>
    ''' An empty or NULL field gives Date.MinValue, the default for Date, not a null, so callers
    ''' must tell it apart from a real date.
    ''' </summary>
    Public Function getDataFieldAsDateTime(ByVal dr As IDataRecord, ByVal field As String) As Date
        Dim s As String = GetDataField(dr, field)
        Return If(s = "", Nothing, CDate(s))
    End Function

    ''' <summary>
    ''' Each call is its own INSERT on a new connection through ConversionLogProvider, so a logged
    ''' entry stays even if later work fails.
    ''' </summary>
    Public Sub WriteConversionLog(ByVal docID As Integer, ByVal docNumber As String, ByVal originalValue As String, ByVal newValue As String,
                                  ByVal exceptionText As String, ByVal innerException As String, ByVal comment As String, ByVal section As String, ByVal type As String)
        ConversionStorage.DataController.ConversionLogProvider.StoreConversionLogs(New List(Of ConversionLog) From {New ConversionLog With {
            .DocID = docID, .DocNumber = docNumber, .OriginalValue = originalValue, .NewValue = newValue, .Exception = exceptionText,
            .InnerException = innerException, .Comment = comment, .ConversionSection = section, .Type = type}})
    End Sub

#End Region

#Region "Destination look-ups and updates"

    ' Runs one statement with its values bound as @p0, @p1, ... and gives the first column of the
    ' first row (Nothing when there is none).
    Private Function Scalar(ByVal con As SqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        ' Each Nothing value is bound as DBNull.Value, which is SQL NULL. ExecuteScalar also runs
        ' the INSERT, UPDATE and DELETE helpers below, which ignore its result; when several rows
        ' match, the first one returned is used.
        Using cmd As New SqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' A look-up that finds nothing (or a null) gives 0.
    Private Function ScalarInt(ByVal con As SqlConnection, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        ' Appending "" turns Nothing and DBNull into "", and Val reads only a leading number, so
        ' no row, a NULL, or text that does not start with a number all give 0; e.g. a COUNT of 3
        ' gives 3.
        Return CInt(Val(Scalar(con, sql, values) & ""))
    End Function

    ''' <summary>The identity last given in the table; the stores write on their own connection.</summary>
    Public Function GetNewRecordID(ByVal con As SqlConnection, ByVal table As String) As Integer
        ' IDENT_CURRENT reports the last identity value made for the table by any session. It
        ' therefore sees a store's insert made on another connection, but also any other insert
        ' into that table in between; an unknown table gives 0.
        Return ScalarInt(con, "SELECT IDENT_CURRENT(@p0)", table)
    End Function

    Public Function GetDepartmentID(ByVal con As SqlConnection, ByVal name As String) As Integer
        Return ScalarInt(con, "SELECT ID FROM Departments WHERE Name = @p0", name)
    End Function

    Public Function GetDeptName(ByVal con As SqlConnection, ByVal deptID As Integer) As String
        Return Scalar(con, "SELECT Name FROM Departments WHERE ID = @p0", deptID) & ""
    End Function

    Public Function GetInstID(ByVal con As SqlConnection, ByVal name As String) As Integer
        Return ScalarInt(con, "SELECT ID FROM Instruments WHERE Name = @p0", name)
    End Function

    Public Function GetSubID(ByVal con As SqlConnection, ByVal name As String) As Integer
        Return ScalarInt(con, "SELECT ID FROM Subdivisions WHERE Name = @p0", name)
    End Function

    Public Function GetCityID(ByVal con As SqlConnection, ByVal name As String) As Integer
        Return ScalarInt(con, "SELECT ID FROM Cities WHERE Name = @p0", name)
    End Function

    ''' <summary>
    ''' An unknown subID and a subdivision with a NULL CityID both give 0.
    ''' </summary>
    Public Function GetCityIDFromSubID(ByVal con As SqlConnection, ByVal subID As Integer) As Integer
        Return ScalarInt(con, "SELECT CityID FROM Subdivisions WHERE ID = @p0", subID)
    End Function

    ''' <summary>
    ''' There is no department filter: when the same DocNumber exists in two departments, either
    ''' DocID may come back.
    ''' </summary>
    Public Function GetDocID(ByVal con As SqlConnection, ByVal docNumber As String) As Integer
        Return ScalarInt(con, "SELECT DocID FROM Documents WHERE DocNumber = @p0", docNumber)
    End Function

    Public Function GetDocID(ByVal con As SqlConnection, ByVal docNumber As String, ByVal deptID As Integer) As Integer
        Return ScalarInt(con, "SELECT DocID FROM Documents WHERE DocNumber = @p0 AND DepartmentID = @p1", docNumber, deptID)
    End Function

    Public Function GetPlatDocId(ByVal con As SqlConnection, ByVal docNumber As String) As Integer
        Return GetDocID(con, docNumber)
    End Function

    ''' <summary>The DocID that a conversion key ties to the source number.</summary>
    Public Function GetKeyId(ByVal con As SqlConnection, ByVal docNumber As String) As Integer
        ' Matches the text DocumentID of a ConversionKey, not a DocID; gives 0 when no key was
        ' stored for that number.
        Return ScalarInt(con, "SELECT DocID FROM ConversionKeys WHERE DocumentID = @p0", docNumber)
    End Function

    Public Function GetDocInstrumentID(ByVal con As SqlConnection, ByVal docID As Integer) As Integer
        Return ScalarInt(con, "SELECT ID FROM DocInstruments WHERE DocID = @p0", docID)
    End Function

    Public Function GetRecordDate(ByVal con As SqlConnection, ByVal docID As Integer) As Date
        Dim v As Object = Scalar(con, "SELECT RecordDateTime FROM Documents WHERE DocID = @p0", docID)
        ' Tests both Nothing, for no row, and DBNull, for a NULL column, and gives Date.MinValue
        ' for either.
        Return If(v Is Nothing OrElse IsDBNull(v), Nothing, CDate(v))
    End Function

    ''' <summary>How many Images rows the document has.</summary>
    Public Function GetDocPages(ByVal con As SqlConnection, ByVal docID As Integer) As Integer
        ' Counts rows, not the highest PageNumber, so pages 1, 2 and 4 give 3.
        Return ScalarInt(con, "SELECT COUNT(*) FROM Images WHERE DocID = @p0", docID)
    End Function

    Public Sub UpdateDocPages(ByVal con As SqlConnection, ByVal docID As Integer, ByVal pages As Integer)
        Scalar(con, "UPDATE Documents SET Pages = @p0 WHERE DocID = @p1", pages, docID)
    End Sub

    Public Function ImageExists(ByVal con As SqlConnection, ByVal docID As Integer, ByVal pageNumber As Integer) As Boolean
        Return ScalarInt(con, "SELECT COUNT(*) FROM Images WHERE DocID = @p0 AND PageNumber = @p1", docID, pageNumber) > 0
    End Function

    Public Sub DeletePlatImages(ByVal con As SqlConnection, ByVal docID As Integer)
        ' Removes only the Images rows; the files on disk and Documents.Pages are left as they
        ' were.
        Scalar(con, "DELETE FROM Images WHERE DocID = @p0", docID)
    End Sub

    ''' <summary>The highest sort order of the document's parties of this type (0 when none).</summary>
    Public Function GetPartySort(ByVal con As SqlConnection, ByVal docID As Integer, ByVal partyType As Integer) As Integer
        ' MAX over no rows is NULL, which ScalarInt turns into 0, e.g. SortOrders 1 and 3 give 3,
        ' and no rows give 0.
        Return ScalarInt(con, "SELECT MAX(SortOrder) FROM Parties WHERE DocumentID = @p0 AND PartyType = @p1", docID, partyType)
    End Function

    Public Function GetLegalSort(ByVal con As SqlConnection, ByVal docID As Integer) As Integer
        Return ScalarInt(con, "SELECT MAX(LegalSort) FROM Legals WHERE DocID = @p0", docID)
    End Function

    Public Function GetReceiptCount(ByVal con As SqlConnection) As Integer
        Return ScalarInt(con, "SELECT COUNT(*) FROM Receipts")
    End Function

    ''' <summary>A folder at the top (no parent) or under the given parent; 0 when not found.</summary>
    Public Function GetBookVaultFolderID(ByVal con As SqlConnection, ByVal name As String, Optional ByVal parentID As Integer = 0) As Integer
        ' COALESCE maps a NULL ParentID to 0, so the default parentID of 0 matches top-level rows;
        ' a row whose ParentID is actually 0 matches too.
        Return ScalarInt(con, "SELECT ID FROM BookVault WHERE Name = @p0 AND COALESCE(ParentID, 0) = @p1", name, parentID)
    End Function

    Public Function GetHistoricalFolderID(ByVal con As SqlConnection, ByVal name As String, Optional ByVal parentID As Integer = 0) As Integer
        Return ScalarInt(con, "SELECT ID FROM HistoricalIndexListings WHERE Name = @p0 AND COALESCE(ParentID, 0) = @p1", name, parentID)
    End Function

    Public Sub InsertEventLogs(ByVal con As SqlConnection, ByVal docID As Integer, ByVal docNumber As String, ByVal eventID As Integer, ByVal userID As Integer)
        ' EventDate is the local time on this machine at the call, not the server's clock.
        Scalar(con, "INSERT INTO EventLogs (DocID, DocNumber, EventID, UserID, EventDate) VALUES (@p0, @p1, @p2, @p3, @p4)", docID, docNumber, eventID, userID, Now)
    End Sub

    Public Sub InsertFees(ByVal con As SqlConnection, ByVal receiptID As Integer, ByVal docID As Integer, ByVal instrumentID As Integer, ByVal amount As Decimal)
        ' The two INSERTs share the same receipt, document and amount, and both are flagged
        ' Converted = 1. They run separately, so a failure in the second leaves the first stored.
        Scalar(con, "INSERT INTO ReceiptItems (ReceiptID, DocID, InstrumentID, Amount, Converted) VALUES (@p0, @p1, @p2, @p3, 1)", receiptID, docID, instrumentID, amount)
        Scalar(con, "INSERT INTO Transactions (ReceiptID, DocID, Amount, Converted) VALUES (@p0, @p1, @p2, 1)", receiptID, docID, amount)
    End Sub

    Public Sub UpdateConvertedReceiptItems(ByVal con As SqlConnection, ByVal docID As Integer, ByVal receiptID As Integer?, ByVal instrumentID As Integer, ByVal amount As Decimal)
        ' Only rows flagged Converted = 1 change. A receiptID of Nothing is bound as NULL, and
        ' ReceiptID = NULL is never true, so in that case no row is updated.
        Scalar(con, "UPDATE ReceiptItems SET InstrumentID = @p0, Amount = @p1 WHERE DocID = @p2 AND ReceiptID = @p3 AND Converted = 1", instrumentID, amount, docID, receiptID)
    End Sub

    Public Sub UpdateConvertedTransactions(ByVal con As SqlConnection, ByVal docID As Integer, ByVal receiptID As Integer?, ByVal amount As Decimal)
        Scalar(con, "UPDATE Transactions SET Amount = @p0 WHERE DocID = @p1 AND ReceiptID = @p2 AND Converted = 1", amount, docID, receiptID)
    End Sub

#End Region

#Region "Existing records, files and helpers"

    ''' <summary>The stored document with the newly read values laid over it (its ID and receipt kept).</summary>
    Public Function UpdateExistingDocFields(ByVal existing As Document, ByVal doc As Document) As Document
        ' Reflection covers every public Document property, and only Nothing values are skipped.
        ' For example, a doc Notes of "" overwrites a stored "A", while Nothing keeps it. Exempt,
        ' Charged and Paid are never Nothing, so they always overwrite. existing is changed in
        ' place.
        For Each p In GetType(Document).GetProperties()
            Dim v As Object = p.GetValue(doc, Nothing)
            If v IsNot Nothing AndAlso p.Name <> "DocID" AndAlso p.Name <> "ReceiptID" Then p.SetValue(existing, v, Nothing)
        Next
        Return existing
    End Function

    Public Function UpdateExistingDocInstrumentFields(ByVal existing As DocumentInstrument, ByVal inst As DocumentInstrument) As DocumentInstrument
        ' Only these four fields are copied, so existing keeps its DocID and its ID, which
        ' UpdateDocumentInstrument matches on.
        existing.InstrumentID = inst.InstrumentID
        existing.Book = inst.Book
        existing.Page = inst.Page
        existing.Volume = inst.Volume
        Return existing
    End Function

    Public Sub StoreBookVaultImage(ByVal src As String, ByVal dest As String, ByVal operation As CopyOrMoveImage)
        CopyOrMoveFile(src, dest, operation)
    End Sub

    Public Sub StoreHistoricalIndexImage(ByVal src As String, ByVal dest As String, ByVal operation As CopyOrMoveImage)
        CopyOrMoveFile(src, dest, operation)
    End Sub

    ' As SetAndMoveImages: an overwriting copy replaces the file; a move or a skipping copy onto a
    ' file that is already there leaves it and says so in the log.
    Private Sub CopyOrMoveFile(ByVal src As String, ByVal dest As String, ByVal operation As CopyOrMoveImage)
        ' CopyOverwrite runs outside the Try, so its errors, such as a missing source file, reach
        ' the caller.
        If operation = CopyOrMoveImage.CopyOverwrite Then
            System.IO.File.Copy(src, dest, True)
            Return
        End If
        Try
            ' Any exception from the move or the non-overwriting copy is caught and logged with
            ' this one message, and execution carries on.
            If operation = CopyOrMoveImage.Move Then System.IO.File.Move(src, dest) Else System.IO.File.Copy(src, dest, False)
        Catch ex As Exception
            frmMain.WriteLogEntry(dest & " image file already exists")
        End Try
    End Sub

    Public Function SqlSafe(ByVal s As String) As String
        ' Doubles each single quote, e.g. it's becomes it''s; a Nothing s throws.
        Return s.Replace("'", "''")
    End Function

    ''' <summary>Turns an Int32 read little-endian from big-endian bytes into its value.</summary>
    Public Function GetBigEndianInt(ByVal value As Integer) As Integer
        ' Reversing the bytes swaps their order, e.g. 0x01000000 becomes 1 on a little-endian
        ' machine.
        Dim b() As Byte = BitConverter.GetBytes(value)
        Array.Reverse(b)
        Return BitConverter.ToInt32(b, 0)
    End Function

#End Region

End Module
