Imports System.Drawing.Imaging
Imports System.Linq
Imports System.Xml.Serialization
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController
Imports Atalasoft.Imaging
Partial Module modMain
    '*****************************************************************
#Region "Marriage"
    ' Converted the old school marriage data
    Public Sub ProcessMarriagePartiesFromDBTable(dr As Odbc.OdbcDataReader, conDest As SqlClient.SqlConnection, iDocID As Integer, docNumToLog As String, logs As List(Of ConversionLog), licenseId As Integer?)
        ' Reads the license's bride rows and then its groom rows from the legacy source. For each
        ' row it stores the party first and then that party's parents, linking them through the id
        ' the party store returns. One Catch covers the whole method and logs any failure under
        ' the Parties section. Queued logs are flushed at the end on both paths.
        ' The license row's reader keeps the source connection busy, so the party tables are read
        ' through a connection of their own, closed on both paths.
        Dim conParties As New Odbc.OdbcConnection(System.Configuration.ConfigurationManager.ConnectionStrings("Text").ConnectionString)
        Try
            Dim odtcmd As New Odbc.OdbcCommand
            Dim dt As New DataTable
            Dim odta As New Odbc.OdbcDataAdapter
            Dim strDocID As String
            Dim iRecCount As Integer
            Dim iPartyCount As Integer
            Dim odtDataReader As Data.Odbc.OdbcDataReader
            Dim strQuery As String
            Dim marriageIDField As String = ""
            Dim brideTable As String = ""
            Dim groomTable As String = ""
            ' Passed to cleanText so that any cleanup problem on the license key is logged under
            ' the Marriage section. The Catch block declares its own entry with the same name in a
            ' separate scope.
            Dim keyLogTemplate As New ConversionLog With {
                    .ConversionSection = ConversionSections.Marriage.ToString
            }
            ' The key is read from the outer license row and cleaned once, so both party queries
            ' match on the same value.
            strDocID = cleanText(GetDataField(dr, marriageIDField), logs, keyLogTemplate)

            ' query the table
            strQuery = "SELECT * FROM " & brideTable & " WHERE " & marriageIDField & " = ?"

            ' The table and key column are concatenated into the SQL text, but the key value is
            ' bound through the positional ? placeholder. ODBC matches parameters by order, not by
            ' name.
            conParties.Open()
            odtcmd.Connection = conParties
            odtcmd.CommandText = strQuery
            odtcmd.Parameters.AddWithValue("?", strDocID)
            odta.SelectCommand = odtcmd
            ' The adapter fill only supplies the row count passed on as the total. The rows
            ' themselves are read again, one at a time, through ExecuteReader.
            odta.Fill(dt)
            iRecCount = dt.Rows.Count
            ' Party numbering restarts for each side, so the first bride and the first groom both
            ' get count 1.
            iPartyCount = 0
            odtDataReader = odtcmd.ExecuteReader

            ' loop the readers
            While (odtDataReader.Read())
                iPartyCount += 1
                ' ProcessMarriageParties returns the new party's destination id, or 0 when storing
                ' the party threw; the parents are stored only for a stored party.
                Dim i As Integer = ProcessMarriageParties(odtDataReader, conDest, iPartyCount, iRecCount, logs, licenseId, MarriagePartiesValidator.Type.Bride)
                If i > 0 Then ProcessMarriagePartiesParents(odtDataReader, conDest, iPartyCount, iRecCount, logs, i)
            End While
            odtDataReader.Close()

            ' query the table
            strQuery = "SELECT * FROM " & groomTable & " WHERE " & marriageIDField & " = ?"
            ' Only the command text is replaced. The key parameter added for the bride query stays
            ' in the command's Parameters collection, so the groom query binds the same key value.
            odtcmd.CommandText = strQuery
            odta.SelectCommand = odtcmd
            dt.Clear()
            odta.Fill(dt)
            iRecCount = dt.Rows.Count
            iPartyCount = 0
            odtDataReader = odtcmd.ExecuteReader

            ' loop the readers
            While (odtDataReader.Read())
                iPartyCount += 1

                Dim i As Integer = ProcessMarriageParties(odtDataReader, conDest, iPartyCount, iRecCount, logs, licenseId, MarriagePartiesValidator.Type.Groom)
                If i > 0 Then ProcessMarriagePartiesParents(odtDataReader, conDest, iPartyCount, iRecCount, logs, i)
            End While

            odtDataReader.Close()
            odtcmd.Dispose()
            odtcmd = Nothing
        Catch ex As Exception

            ' The entry carries the caller's document id and number so the failure can be traced
            ' to its license. Original and new values are empty because no single field is
            ' involved.
            Dim currentLog As New ConversionLog With {
                    .DocID = iDocID,
                    .DocNumber = docNumToLog,
                    .OriginalValue = String.Empty,
                    .NewValue = String.Empty,
                    .[Exception] = ex.Message,
                    .InnerException = String.Empty,
                    .Comment = "Exception occurred writing marraige party record",
                    .ConversionSection = ConversionSections.Parties.ToString(),
                    .Type = EventType.Exception.ToString()
                }
            logs.Add(currentLog)
        Finally
            conParties.Close()
        End Try
        ' The log list is stored and then cleared on both the success and exception paths, so each
        ' entry is written once even though the same list is shared with the party methods.
        If logs.Any() Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

    ' Parties
    Public Function ProcessMarriageParties(dr As Odbc.OdbcDataReader, conDest As SqlClient.SqlConnection, count As Integer, total As Integer, logs As List(Of ConversionLog), licenseId As Integer?, type As MarriagePartiesValidator.Type) As Integer
        ' Maps one legacy party row onto a MarriagePartiesValidator, lets it build the
        ' MarriageParty, and stores it. It then returns the new row's destination id, or 0 when
        ' any step throws.
        Dim validator As New MarriagePartiesValidator()
        Dim iDocID As Integer = 0
        Dim strDocNum As String = String.Empty

        ' Conversion Primary Log for reporting errors/exceptions
        ' Every setter that takes a log list reports into this one template, so all problems from
        ' one party row share the Marriage section.
        Dim conversionLogPrimary As New ConversionLog With {
             .ConversionSection = ConversionSections.Marriage.ToString()
        }
        Try
            Dim bHasFelonyConviction As Boolean

            ' The license id may be Nothing and is passed through as is. The type marks whether
            ' this row is stored as the bride or the groom.
            validator.setLicenseID(licenseId)
            validator.setType(type)

            ' Each text setter receives the raw field value along with the shared log list and
            ' template, so problems with a field are logged against this party.
            validator.setFirstName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setMiddleName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setLastName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setSuffix(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            validator.setAltFirstName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setAltMiddleName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setAltLastName(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            validator.setSSN(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setBirthName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setMaidenName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setPOB(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setBirthplace(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            validator.setStreet(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setCity(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            ' State is the one party setter that also gets the destination connection, so the
            ' destination database is available to it while the value is set.
            validator.setState(GetDataField(dr, ""), conDest, True, logs, conversionLogPrimary)
            validator.setZip(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setResidenceCounty(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            validator.setPrevMarriageLocation(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setApproximateEndDate(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            validator.setFelonyLocation(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            validator.setCourtType(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setProofDescription(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setBirthCounty(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setBirthCity(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            validator.setTelephoneNumber(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setEmailAddress(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setPreviousPartner(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            ' These setters get only the raw value and no log list. Problems with these ids,
            ' counts and dates are therefore not logged by this method unless a setter throws, in
            ' which case the Catch below records it.
            validator.setProofTypeID(GetDataField(dr, ""))
            validator.setRaceID(GetDataField(dr, ""))
            validator.setEndReasonID(GetDataField(dr, ""))
            validator.setMarriageCount(GetDataField(dr, ""))
            validator.setCollege(GetDataField(dr, ""))
            validator.setEducation(GetDataField(dr, ""))

            validator.setGender(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setProofAge(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setClassification(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            validator.setDOB(GetDataField(dr, ""))
            validator.setDateEnded(GetDataField(dr, ""))

            Dim strHasFelonyConviction As String = cleanText(GetDataField(dr, ""), logs, conversionLogPrimary)
            ' Yes/no flags arrive as text, and only the exact values Y, Yes, T or True count as
            ' true. Under default binary string comparison, "y", "yes", "N" or an empty field all
            ' become False. For example, "Yes" gives True and "Yes " with a trailing space gives
            ' False unless cleanText removes the space.
            bHasFelonyConviction = (strHasFelonyConviction = "Y" Or strHasFelonyConviction = "Yes" Or strHasFelonyConviction = "T" Or strHasFelonyConviction = "True")
            validator.setHasFelonyConviction(bHasFelonyConviction)

            Dim strIsFirstMarriage As String = cleanText(GetDataField(dr, ""), logs, conversionLogPrimary)
            Dim bIsFirstMarriage As Boolean = (strIsFirstMarriage = "Y" Or strIsFirstMarriage = "Yes" Or strIsFirstMarriage = "T" Or strIsFirstMarriage = "True")
            ' Uses the same Y/Yes/T/True rule as the felony flag, but unlike
            ' setHasFelonyConviction this setter also receives the log list and template.
            validator.setIsFirstMarriage(bIsFirstMarriage, True, logs, conversionLogPrimary)

            Dim strOtherNotMarried As String = cleanText(GetDataField(dr, ""), logs, conversionLogPrimary)
            Dim bOtherNotMarried As Boolean = (strOtherNotMarried = "Y" Or strOtherNotMarried = "Yes" Or strOtherNotMarried = "T" Or strOtherNotMarried = "True")
            validator.setOtherNotMarried(bOtherNotMarried, True, logs, conversionLogPrimary)

            Dim strVC As String = cleanText(GetDataField(dr, ""), logs, conversionLogPrimary)
            Dim bVC As Boolean = (strVC = "Y" Or strVC = "Yes" Or strVC = "T" Or strVC = "True")
            validator.setVoluntaryContribution(bVC, True, logs, conversionLogPrimary)

            Dim strEitherMarried As String = cleanText(GetDataField(dr, ""), logs, conversionLogPrimary)
            Dim bEitherMarried As Boolean = (strEitherMarried = "Y" Or strEitherMarried = "Yes" Or strEitherMarried = "T" Or strEitherMarried = "True")
            validator.setEitherMarried(bEitherMarried, True, logs, conversionLogPrimary)

            Dim strRelatedToApplicant As String = cleanText(GetDataField(dr, ""), logs, conversionLogPrimary)
            Dim bRelatedToApplicant As Boolean = (strRelatedToApplicant = "Y" Or strRelatedToApplicant = "Yes" Or strRelatedToApplicant = "T" Or strRelatedToApplicant = "True")
            validator.setRelatedToApplicant(bRelatedToApplicant, True, logs, conversionLogPrimary)

            Dim strDelinquentSupport As String = cleanText(GetDataField(dr, ""), logs, conversionLogPrimary)
            Dim bDelinquentSupport As Boolean = (strDelinquentSupport = "Y" Or strDelinquentSupport = "Yes" Or strDelinquentSupport = "T" Or strDelinquentSupport = "True")
            validator.setDelinquentSupport(bDelinquentSupport, True, logs, conversionLogPrimary)

            Dim strDivorcedLast30 As String = cleanText(GetDataField(dr, ""), logs, conversionLogPrimary)
            Dim bDivorcedLast30 As Boolean = (strDivorcedLast30 = "Y" Or strDivorcedLast30 = "Yes" Or strDivorcedLast30 = "T" Or strDivorcedLast30 = "True")
            validator.setDivorcedLast30(bDivorcedLast30, True, logs, conversionLogPrimary)

            Dim p As New ConversionStorage.Domain.MarriageParty

            ' Validate builds the MarriageParty from everything set above and replaces the empty
            ' object created on the previous line.
            p = validator.Validate()
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(p)

            ' The id read back here is what the caller passes to ProcessMarriagePartiesParents as
            ' the parents' partyID.
            Return GetNewRecordID(conDest, "MarriageParties")
        Catch ex As Exception
            ' iDocID and strDocNum still hold their initial 0 and empty string here, because
            ' nothing in this method assigns them.
            Dim currentLog As New ConversionLog With {
                    .DocID = iDocID,
                    .DocNumber = strDocNum,
                    .OriginalValue = String.Empty,
                    .NewValue = String.Empty,
                    .[Exception] = ex.Message,
                    .InnerException = String.Empty,
                    .Comment = "Exception occurred writing party record",
                    .ConversionSection = ConversionSections.Parties.ToString(),
                    .Type = EventType.Exception.ToString()
                }
            logs.Add(currentLog)
        End Try
        ' Reached only after an exception, because the Return inside Try skips this on success.
        ' Logs queued by the setters for a stored party therefore stay in the list until
        ' ProcessMarriagePartiesParents or the outer method flushes it.
        If logs.Any() Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
        ' Zero tells the caller that the party was not stored.
        Return 0
    End Function

    ''' <summary>
    ''' Builds a mother record and a father record from the same legacy party row and stores both in
    ''' one call. If either validator or setter throws, neither parent is stored.
    ''' </summary>
    Public Sub ProcessMarriagePartiesParents(dr As Odbc.OdbcDataReader, conDest As SqlClient.SqlConnection, count As Integer, total As Integer, logs As List(Of ConversionLog), partyID As Integer)
        Dim iDocID As Integer = 0
        Dim strDocNum As String = String.Empty
        ' Conversion Primary Log for reporting errors/exceptions
        Dim conversionLogPrimary As New ConversionLog With {
            .ConversionSection = ConversionSections.Marriage.ToString()
        }
        Dim parents As New List(Of ConversionStorage.Domain.MarriagePartyParent)
        Try
            ' Setting up 
            Dim validator As New MarriagePartyParentsValidator()
            ' Both parents carry the partyID returned by ProcessMarriageParties, which is 0 when
            ' that party's store failed.
            validator.setPartyID(partyID)
            validator.setType(MarriagePartyParentsValidator.Type.Mother)

            validator.setFullName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setFirstName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setMiddleName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setLastName(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            validator.setMaidenName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            ' The parent setPOB takes the destination connection instead of the True argument that
            ' the party validator's setPOB receives.
            validator.setPOB(GetDataField(dr, ""), conDest, logs, conversionLogPrimary)
            validator.setLocation(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setAddress(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setCity(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator.setState(GetDataField(dr, ""), conDest, True, logs, conversionLogPrimary)
            validator.setZip(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            Dim p As New ConversionStorage.Domain.MarriagePartyParent
            p = validator.Validate

            parents.Add(p)

            ' A separate validator is used for the father so no value set on the mother can carry
            ' over, although both read from the same source row.
            Dim validator2 As New MarriagePartyParentsValidator()
            validator2.setPartyID(partyID)
            validator2.setType(MarriagePartyParentsValidator.Type.Father)

            validator2.setFullName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator2.setFirstName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator2.setMiddleName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator2.setLastName(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            validator2.setMaidenName(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator2.setPOB(GetDataField(dr, ""), conDest, logs, conversionLogPrimary)
            validator2.setLocation(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator2.setAddress(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator2.setCity(GetDataField(dr, ""), True, logs, conversionLogPrimary)
            validator2.setState(GetDataField(dr, ""), conDest, True, logs, conversionLogPrimary)
            validator2.setZip(GetDataField(dr, ""), True, logs, conversionLogPrimary)

            Dim p2 As New ConversionStorage.Domain.MarriagePartyParent
            p2 = validator2.Validate()

            parents.Add(p2)
            ' The two records are stored together only after both have validated, so a failure
            ' while building the father also leaves the mother unstored.
            ConversionStorage.DataController.MarriagePartyParent.StoreMarriagePartyParents(parents)
        Catch ex As Exception
            Dim currentLog As New ConversionLog With {
                    .DocID = iDocID,
                    .DocNumber = strDocNum,
                    .OriginalValue = String.Empty,
                    .NewValue = String.Empty,
                    .[Exception] = ex.Message,
                    .InnerException = String.Empty,
                    .Comment = "Exception occurred writing party parent record",
                    .ConversionSection = ConversionSections.Parties.ToString(),
                    .Type = EventType.Exception.ToString()
                }
            logs.Add(currentLog)
        End Try
        ' This flush also writes any field logs left in the list by ProcessMarriageParties for the
        ' same row, since that method skips its own flush on success.
        If logs.Any() Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
    End Sub

#End Region

    'Images
    Sub ConvertImagesForAlphaPages(oldSrcConnection As OleDb.OleDbConnection, sqlDestConnection As SqlClient.SqlConnection)

        ' Reads each legacy document with its book and page from the OleDb source, in
        ' document-number order. Each row goes to ProcessImagesForAlphaPages together with the
        ' source image folder, the destination images folder and the user's copy or move choice.
        Dim oldSrcCommand As New OleDb.OleDbCommand
        Dim sqlDestCommand As New SqlClient.SqlCommand
        Dim strQuery As String
        Dim objReader As OleDb.OleDbDataReader
        Dim odta As New OleDb.OleDbDataAdapter
        Dim dt As New DataTable
        Dim iRecCount As Integer
        Dim strImagesSourcePath As String
        Dim chosenAction As CopyOrMoveImage
        Dim logs As List(Of ConversionLog) = New List(Of ConversionLog)
        Dim strImagesDestPath As String
        oldSrcCommand.Connection = oldSrcConnection
        sqlDestCommand.Connection = sqlDestConnection
        ' Clears the module-level warning flag so a warning from an earlier run does not carry
        ' into this one.
        mWarning = False

        ' A backslash is appended only when the path is non-empty and lacks one, so file names can
        ' be joined directly. For example, C:\Img becomes C:\Img\, while an empty box stays empty.
        strImagesSourcePath = frmMain.txtSrcImages.Text & String.Empty
        If String.IsNullOrEmpty(strImagesSourcePath) OrElse strImagesSourcePath.EndsWith("\") Then
        Else
            strImagesSourcePath += "\"
        End If

        ' Move takes priority if checked, then CopySkip. Any other state, including no radio
        ' button checked, falls through to CopyOverwrite.
        If frmMain.radMove.Checked Then
            chosenAction = CopyOrMoveImage.Move
        ElseIf frmMain.radCopySkip.Checked Then
            chosenAction = CopyOrMoveImage.CopySkip
        Else
            chosenAction = CopyOrMoveImage.CopyOverwrite
        End If

        strQuery = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        sqlDestCommand.CommandText = strQuery
        ' The destination's resource_path option plus \Images\ gives the target folder; for
        ' example, C:\Res becomes C:\Res\Images\. If no option row exists, ExecuteScalar returns
        ' Nothing and the & operator yields just \Images\.
        strImagesDestPath = sqlDestCommand.ExecuteScalar & "\Images\"
        ' Joins documents to their instrument rows, so a document with several instrument rows is
        ' processed once per row. Only documents recorded before a fixed cutoff are included.
        strQuery = "SELECT Documents.DocId, Documents.DocNumber, Documents.Pages, DocInstruments.Book, DocInstruments.Page, Documents.RecordDateTime from Documents, DocInstruments where DocInstruments.DocId = Documents.DocId and Documents.RecordDateTime < '2016-05-18'    order by Documents.DocNumber"
        oldSrcCommand.CommandText = strQuery
        odta.SelectCommand = oldSrcCommand
        ' As in the marriage code, the fill only provides the total row count, and the rows are
        ' then streamed again through ExecuteReader.
        odta.Fill(dt)
        iRecCount = dt.Rows.Count
        Dim iCounter As Integer = 0
        objReader = oldSrcCommand.ExecuteReader
        Dim iPageCount As Integer
        Dim count As Integer
        While objReader.Read()
            ' iCounter is the 1-based position of the current row, passed with the total so the
            ' processor can report progress.
            iCounter = iCounter + 1
            ProcessImagesForAlphaPages(objReader, sqlDestConnection, sqlDestCommand, strImagesSourcePath, strImagesDestPath, chosenAction, iCounter, iRecCount, logs, count)
            count += iPageCount
        End While
        objReader.Close()
        ' Only the commands are disposed. Both connections were passed in and remain open for the
        ' caller to close.
        oldSrcCommand.Dispose()
        sqlDestCommand.Dispose()
    End Sub

End Module
