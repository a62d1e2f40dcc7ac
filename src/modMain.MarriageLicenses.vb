Imports System.Data.SqlClient
Imports Atalasoft.Imaging.Codec.Pdf
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController

Partial Module modMain
#Region "Constants"

#Region "Marriage constants"

    ''' <summary>
    ''' Source column names for the groom, who is stored as party two; only processGroomPartyTwoData
    ''' reads these, and the bride's columns are named inline at each call.
    ''' </summary>
    Private Const marriageParty2FirstNameField As String = "GROOMFIRST"
    Private Const marriageParty2MiddleNameField As String = "GROOMMIDDLE"
    Private Const marriageParty2LastNameField As String = "GROOMLAST"
    Private Const marriageParty2SSNField As String = "GROOMSSN"
    Private Const marriageParty2DOBField As String = "GROOMDOB"
    Private Const marriageParty2DateEndedField As String = "GROOMPMEDATE"
    Private Const marriageParty2StreetField As String = "GROOMADDRESS"
    Private Const marriageParty2CityField As String = "GROOMCITY"
    Private Const marriageParty2StateField As String = "GROOMSTATE"
    Private Const marriageParty2ResidenceCountyField As String = "GROOMCOUNTY"

#End Region

#End Region

#Region "Marriage license"

    ''' <summary>
    ''' Streams every source row through ProcessMarriageLicense, passing a 1-based position and the
    ''' row total to drive the progress display.
    ''' </summary>
    Public Sub ConvertMarriageLicenses(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New Odbc.OdbcCommand
        Dim cmdDest As New SqlClient.SqlCommand
        Dim count As Integer
        Dim da As New Odbc.OdbcDataAdapter
        Dim drSrc As Odbc.OdbcDataReader
        Dim dt As New DataTable
        ' This one list is shared by every record; each record's processing stores and clears it,
        ' so it starts empty for the next row.
        Dim logs As New List(Of ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        cmdSrc.CommandText = "SELECT * FROM "
        da.SelectCommand = cmdSrc
        ' The table is filled only so its row count can serve as the progress total; the rows
        ' themselves are read again below through a forward-only reader.
        da.Fill(dt)
        Dim iTotal = dt.Rows.Count
        count = 0

        ' The same command runs a second time as a reader, so the source is queried twice: once to
        ' count the rows and once to convert them.
        drSrc = cmdSrc.ExecuteReader
        Do While drSrc.Read
            ' Incremented before the call, so the first record reports 1 of iTotal rather than 0.
            count += 1
            ' The returned license id is held in a local and then dropped; the loop carries on
            ' whether or not the record converted.
            Dim licenseID As Nullable(Of Integer) = CInt(ProcessMarriageLicense(drSrc, conDest, count, iTotal, logs))
        Loop
        drSrc.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub


    ''' <summary>
    ''' Converts one source row into a stored document, a license, two parties with their parents
    ''' and the witnesses, and returns the new license id. Any exception is caught and logged so the
    ''' caller's loop keeps going. The id is Nothing when the failure comes before the license is
    ''' stored.
    ''' </summary>
    Public Function ProcessMarriageLicense(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlConnection, ByVal count As Integer, ByVal total As Integer, ByVal logs As List(Of ConversionLog)) As String
        Dim licenseValidator As New MarriageLicensesValidator
        Dim iDocID As Integer = 0
        Dim docNumToLog As String = String.Empty
        Dim iLicenseID As Nullable(Of Integer)
        ' Template whose section and, once known, document number are handed to every setter, so
        ' each field problem can be tied to this record.
        Dim defaultLogParams As New ConversionLog With {.ConversionSection = ConversionSections.Marriage.ToString}
        Dim currentLog As ConversionLog

        Try
            Dim docValidator As New DocumentsValidator
            Dim doc As Domain.Document
            Dim deptId As Integer
            Dim docDeptName As String

            Dim licNewNum As String

            ' The license number is read as an integer, and the Integer result is then implicitly
            ' turned into a string; a value of 42 becomes "42" before cleaning.
            licNewNum = getDataFieldAsInteger(dr, "")
            licNewNum = Cleaner.cleanText(licNewNum, logs, defaultLogParams)
            licenseValidator.setLicenseNumber(licNewNum)

            ' Set before any date or field setter runs, so every log those setters create through
            ' the template already carries the document number.
            defaultLogParams.DocNumber = licNewNum
            docValidator.setDocNumber(licNewNum)
            docNumToLog = licNewNum

            ' The recorded date goes to the license validator, while the next call gives the
            ' document validator its own recording date-time from the row.
            licenseValidator.setRecordedDate(GetDataField(dr, ""), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, defaultLogParams)

            'Document Validator
            docValidator.setRecordingDateTime(GetDataField(dr, ""), DATE_FORMAT_TIME, DEFAULT_DATE, True, logs, defaultLogParams)

            docDeptName = "Marriage"
            ' The department id is looked up by name in the destination database, and then the
            ' instrument name is checked against it with the same connection.
            deptId = GetDepartmentID(conDest, docDeptName)
            docValidator.setDepartmentID(deptId)
            docValidator.setInstrumentName(conDest, "Marriage License", True, logs, defaultLogParams)
            docValidator.setBook(GetDataField(dr, ""), logs, defaultLogParams)
            docValidator.setPage(GetDataField(dr, ""), logs, defaultLogParams)
            docValidator.setVolume(GetDataField(dr, ""), logs, defaultLogParams)

            ' Builds the Document from everything set above; the validation problems found are
            ' added to logs and flushed below once the document has an id.
            doc = docValidator.Validate(logs)

            UpdateStatus("Converting Marriage License" & doc.DocNumber, count, total, False)

            ' Each document is inserted before anything else for the record, because the license,
            ' the logs and the exception entries all refer to its id.
            iDocID = InsertDocRecord(conDest, doc)

            'store logs from document validation.
            If logs.Any Then
                ' The logs gathered so far have no DocID, so it is stamped on each one now that
                ' the document exists, and then they are stored and the list is cleared.
                For Each log As ConversionLog In logs
                    log.DocID = iDocID
                Next
                ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If

            ' Replaces the validator created at the top of this method with a new one that
            ' ProcessMainMarriageValidator fills from the row; the later Validate call uses this
            ' returned instance.
            licenseValidator = ProcessMainMarriageValidator(dr, iDocID, conDest, defaultLogParams, logs)

            Dim license As New Domain.MarriageLicense
            license = licenseValidator.Validate

            ' The store call takes a list, so the single license is wrapped in a one-element list.
            DataController.MarriageLicense.StoreLicenses(New List(Of Domain.MarriageLicense) From {license})

            ' Read right after the store, and taken to be the id of the license just written; the
            ' parties and witnesses below are linked to this id.
            iLicenseID = GetNewRecordID(conDest, "MarriageLicenses")

            ' Runs the bride, groom and witness steps, each with its own error handling, so a
            ' failure in one of them never reaches the catch below.
            ProcessMarriagePartiesFromMainData(dr, conDest, iDocID, docNumToLog, defaultLogParams, logs, iLicenseID)

        Catch ex As Exception
            ' Covers failures from the document or license steps; DocID is still 0 when the
            ' failure comes before the document insert, and the number is empty when it comes
            ' before the license number is read.
            currentLog = New ConversionLog
            currentLog.DocID = iDocID
            currentLog.DocNumber = docNumToLog
            currentLog.OriginalValue = String.Empty
            currentLog.NewValue = String.Empty
            currentLog.Exception = ex.Message
            currentLog.InnerException = String.Empty
            currentLog.Comment = "Exception occurred writing marriage license record"
            currentLog.ConversionSection = ConversionSections.Marriage.ToString
            currentLog.Type = EventType.Exception.ToString

            logs.Add(currentLog)
        End Try

        ' Final flush for this record, which stores the party and witness logs and any exception
        ' entry, none of which are saved along the way.
        If logs.Any Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

        ' The license id goes back as text, or Nothing when no license was stored; the caller
        ' converts it back with CInt.
        Return If(iLicenseID.HasValue, CStr(iLicenseID.Value), Nothing)
    End Function

    ''' <summary>
    ''' Creates a new license validator, fills it from the row, and stores the logs its setters
    ''' produce with this DocID before returning it. Setters that take conDest check their value
    ''' against the destination database, while the rest work only on the text and the flag they
    ''' receive.
    ''' </summary>
    Public Function ProcessMainMarriageValidator(ByVal dr As Odbc.OdbcDataReader, ByVal iDocID As Integer, ByVal conDest As SqlConnection, ByVal logTemplate As ConversionLog, ByVal logs As List(Of ConversionLog)) As MarriageLicensesValidator

        Dim marLicValidator As New MarriageLicensesValidator

        marLicValidator.setDocID(iDocID)
        ' The document and the recorded document both point to the document inserted just before
        ' this call.
        marLicValidator.setRecordedDocID(iDocID)
        marLicValidator.setRecordedBy(GetDataField(dr, ""), conDest, logs, logTemplate)
        marLicValidator.setRecordedByTitle(GetDataField(dr, ""), logs, logTemplate)
        ' These dates receive Nothing as their default, unlike the returned date below, which
        ' receives DEFAULT_DATE.
        marLicValidator.setApplicationDate(GetDataField(dr, ""), DATE_FORMAT, Nothing, True, logs, logTemplate)
        marLicValidator.setMarriageDate(GetDataField(dr, ""), DATE_FORMAT, Nothing, True, logs, logTemplate)
        marLicValidator.setCeremonyPerformedBy(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setCeremonyType(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setCeremonyCounty(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setCeremonyCity(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setCeremonyState(GetDataField(dr, ""), conDest, logs, logTemplate)
        marLicValidator.setMarriageType(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setMarriageLocation(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setIssueDate(GetDataField(dr, ""), DATE_FORMAT, Nothing, True, logs, logTemplate)
        marLicValidator.setIssuedBy(GetDataField(dr, ""), conDest, logs, logTemplate)
        marLicValidator.setIssuedByCounty(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setIssuedByTitle(GetDataField(dr, ""), True, logs, logTemplate)

        marLicValidator.setResidenceStreet(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setResidenceCity(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setResidenceState(GetDataField(dr, ""), conDest, logs, logTemplate)
        marLicValidator.setResidenceZip(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setMailToStreet(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setMailToCity(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setMailToState(GetDataField(dr, ""), conDest, logs, logTemplate)
        marLicValidator.setMailToZip(GetDataField(dr, ""), True, logs, logTemplate)

        marLicValidator.setReturnedDate(GetDataField(dr, ""), DATE_FORMAT, DEFAULT_DATE, True, logs, logTemplate)
        marLicValidator.setReturnedBy(GetDataField(dr, ""), conDest, logs, logTemplate)
        marLicValidator.setReturnedByTitle(GetDataField(dr, ""), True, logs, logTemplate)

        marLicValidator.setMaritalStatus(GetDataField(dr, ""), True, logs, logTemplate)
        marLicValidator.setFiveDayWaiver(GetDataField(dr, ""), logs, logTemplate)
        ' This setter receives no log list or template, so it cannot log problems with the
        ' counseling field.
        marLicValidator.setHadCounseling(GetDataField(dr, ""))
        marLicValidator.setAreApplicantsRelated(GetDataField(dr, ""), logs, logTemplate)
        marLicValidator.setHowRelated(GetDataField(dr, ""), True, logs, logTemplate)

        ' Flushed here rather than left for the caller, so the license field logs are stored with
        ' DocID before the license itself is validated and stored.
        If logs.Any Then
            For Each log As ConversionLog In logs
                log.DocID = iDocID
            Next

            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If
        Return marLicValidator
    End Function

    ''' <summary>
    ''' The order is fixed as bride, groom, then witnesses; each step logs its own exception and
    ''' returns, so a failed bride still lets the groom and the witnesses convert. Their logs stay
    ''' in the shared list until ProcessMarriageLicense flushes it.
    ''' </summary>
    Public Sub ProcessMarriagePartiesFromMainData(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlConnection, ByVal iDocID As Integer, ByVal docNumToLog As String,
                                                  ByVal logTemplate As ConversionLog, ByVal logs As List(Of ConversionLog), ByVal licenseId As Nullable(Of Integer))
        processBridePartyOneData(dr, conDest, iDocID, docNumToLog, logTemplate, logs, licenseId)
        processGroomPartyTwoData(dr, conDest, iDocID, docNumToLog, logTemplate, logs, licenseId)
        processWitnessData(dr, conDest, iDocID, docNumToLog, logTemplate, logs, licenseId)
    End Sub

    ''' <summary>
    ''' Stores the bride as party one linked to the license, then reads the new party id and stores
    ''' her father and mother against it. Any exception skips the rest of this party, including her
    ''' parents, and adds one exception log.
    ''' </summary>
    Public Sub processBridePartyOneData(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlConnection, ByVal iDocID As Integer, ByVal docNumToLog As String,
                                        ByVal logTemplate As ConversionLog, ByVal logs As List(Of ConversionLog), ByVal licenseId As Nullable(Of Integer))
        Dim marriageParties As New List(Of Domain.MarriageParty)
        Dim brideParents As New List(Of Domain.MarriagePartyParent)
        Try
            Dim marrPartyValidator As New MarriagePartiesValidator
            marrPartyValidator.setLicenseID(licenseId)
            marrPartyValidator.setType(MarriagePartiesValidator.[Type].Bride)
            marrPartyValidator.setFirstName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setMiddleName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setLastName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setSuffix(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setAltFirstName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setAltMiddleName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setAltLastName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setSSN(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setBirthName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setMaidenName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setPOB(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setBirthplace(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setStreet(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setCity(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setState(GetDataField(dr, ""), conDest, True, logs, logTemplate)
            marrPartyValidator.setZip(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setResidenceCounty(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setPrevMarriageLocation(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setApproximateEndDate(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setFelonyLocation(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setCourtType(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator.setProofDescription(GetDataField(dr, ""), True, logs, logTemplate)
            ' The birth date goes in as text; an empty one leaves the date unset.
            marrPartyValidator.setDOB(GetDataField(dr, ""))
            ' The date ended is set only when the source column holds a value; otherwise the
            ' setter is never called.
            If Not IsDBNull(dr.Item("")) Then
                marrPartyValidator.setDateEnded(getDataFieldAsDateTime(dr, ""))
            End If

            Dim party As New Domain.MarriageParty
            party = marrPartyValidator.Validate
            marriageParties.Add(party)
            ' The party must be stored before the next line, which reads the id the parents are
            ' linked to.
            DataController.MarriageParty.StoreMarriageParties(marriageParties)

            Dim marriagePartyID As Integer = GetNewRecordID(conDest, "MarriageParties")

            'mothers and father
            Dim marrPartyParentValidatorF As New MarriagePartyParentsValidator
            ' The father and mother each get their own validator, both keyed to the same party id,
            ' with the father built first.
            marrPartyParentValidatorF.setPartyID(marriagePartyID)
            marrPartyParentValidatorF.setType(MarriagePartyParentsValidator.[Type].Father)
            marrPartyParentValidatorF.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            ' Place of birth is checked through the destination connection, whereas the full name
            ' is checked on its text alone.
            marrPartyParentValidatorF.setPOB(GetDataField(dr, ""), conDest, logs, logTemplate)

            Dim marriagePartyParentsF As New Domain.MarriagePartyParent
            marriagePartyParentsF = marrPartyParentValidatorF.Validate
            brideParents.Add(marriagePartyParentsF)

            Dim marrPartyParentValidatorM As New MarriagePartyParentsValidator
            marrPartyParentValidatorM.setPartyID(marriagePartyID)
            marrPartyParentValidatorM.setType(MarriagePartyParentsValidator.[Type].Mother)
            marrPartyParentValidatorM.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyParentValidatorM.setPOB(GetDataField(dr, ""), conDest, logs, logTemplate)

            Dim marriagePartyParentsM As New Domain.MarriagePartyParent
            marriagePartyParentsM = marrPartyParentValidatorM.Validate
            brideParents.Add(marriagePartyParentsM)

            ' Both parents are always added above, so this check only matters if that changes;
            ' both rows go to the store in a single call.
            If brideParents.Any Then
                DataController.MarriagePartyParent.StoreMarriagePartyParents(brideParents)
            End If
        Catch ex As Exception
            ' DocID and DocNumber come from the parameters, because the template is not copied
            ' into exception entries.
            Dim currentLog = New ConversionLog
            currentLog.DocID = iDocID
            currentLog.DocNumber = docNumToLog
            currentLog.OriginalValue = String.Empty
            currentLog.NewValue = String.Empty
            currentLog.Exception = ex.Message
            currentLog.InnerException = String.Empty
            currentLog.Comment = "Exception occurred writing marriage bride/party one record"
            currentLog.ConversionSection = ConversionSections.Parties.ToString
            currentLog.Type = EventType.Exception.ToString

            logs.Add(currentLog)
        End Try
    End Sub

    ''' <summary>
    ''' Does the same as the bride step for the groom as party two, reading the named groom columns
    ''' through the constants above. Its list, party id and parent rows are kept apart from the
    ''' bride's, and its own catch logs failures.
    ''' </summary>
    Public Sub processGroomPartyTwoData(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlConnection, ByVal iDocID As Integer, ByVal docNumToLog As String,
                                        ByVal logTemplate As ConversionLog, ByVal logs As List(Of ConversionLog), ByVal licenseId As Nullable(Of Integer))

        Dim marriageParties2 As New List(Of Domain.MarriageParty)
        Dim groomParents As New List(Of Domain.MarriagePartyParent)
        Try
            Dim marrPartyValidator2 As New MarriagePartiesValidator
            marrPartyValidator2.setLicenseID(licenseId)
            marrPartyValidator2.setType(MarriagePartiesValidator.[Type].Groom)
            marrPartyValidator2.setFirstName(GetDataField(dr, marriageParty2FirstNameField), True, logs, logTemplate)
            marrPartyValidator2.setMiddleName(GetDataField(dr, marriageParty2MiddleNameField), True, logs, logTemplate)
            marrPartyValidator2.setLastName(GetDataField(dr, marriageParty2LastNameField), True, logs, logTemplate)
            marrPartyValidator2.setSuffix(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator2.setAltFirstName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator2.setAltMiddleName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator2.setAltLastName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator2.setSSN(GetDataField(dr, marriageParty2SSNField), True, logs, logTemplate)
            marrPartyValidator2.setBirthName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator2.setMaidenName(GetDataField(dr, ""), True, logs, logTemplate)
            ' The same source column feeds both the place of birth and the birthplace.
            marrPartyValidator2.setPOB(GetDataField(dr, "GROOMBP"), True, logs, logTemplate)
            marrPartyValidator2.setBirthplace(GetDataField(dr, "GROOMBP"), True, logs, logTemplate)
            marrPartyValidator2.setStreet(GetDataField(dr, marriageParty2StreetField), True, logs, logTemplate)
            marrPartyValidator2.setCity(GetDataField(dr, marriageParty2CityField), True, logs, logTemplate)
            marrPartyValidator2.setState(GetDataField(dr, marriageParty2StateField), conDest, True, logs, logTemplate)
            marrPartyValidator2.setZip(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator2.setResidenceCounty(GetDataField(dr, marriageParty2ResidenceCountyField), True, logs, logTemplate)
            marrPartyValidator2.setPrevMarriageLocation(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator2.setApproximateEndDate(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator2.setFelonyLocation(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator2.setCourtType(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyValidator2.setProofDescription(GetDataField(dr, ""), True, logs, logTemplate)
            ' As with the bride, the date of birth goes in as text.
            marrPartyValidator2.setDOB(GetDataField(dr, marriageParty2DOBField))
            If Not IsDBNull(dr.Item(marriageParty2DateEndedField)) Then
                ' The date ended goes in as text too, whereas the bride's is read through
                ' getDataFieldAsDateTime.
                marrPartyValidator2.setDateEnded(GetDataField(dr, marriageParty2DateEndedField))
            End If

            Dim party As New Domain.MarriageParty
            party = marrPartyValidator2.Validate
            marriageParties2.Add(party)
            DataController.MarriageParty.StoreMarriageParties(marriageParties2)

            ' Read after the groom is stored, so the parents below are linked to the groom and not
            ' to the bride stored earlier.
            Dim marriagePartyID2 As Integer = GetNewRecordID(conDest, "MarriageParties")

            'mothers and father
            Dim marrPartyParentValidatorF As New MarriagePartyParentsValidator
            marrPartyParentValidatorF.setPartyID(marriagePartyID2)
            marrPartyParentValidatorF.setType(MarriagePartyParentsValidator.[Type].Father)
            marrPartyParentValidatorF.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            ' The same lookup through the destination connection as the bride's parents, run here
            ' for the groom's father.
            marrPartyParentValidatorF.setPOB(GetDataField(dr, ""), conDest, logs, logTemplate)

            Dim marriagePartyParentF As New Domain.MarriagePartyParent
            marriagePartyParentF = marrPartyParentValidatorF.Validate
            groomParents.Add(marriagePartyParentF)

            Dim marrPartyParentValidatorM As New MarriagePartyParentsValidator
            marrPartyParentValidatorM.setPartyID(marriagePartyID2)
            marrPartyParentValidatorM.setType(MarriagePartyParentsValidator.[Type].Mother)
            marrPartyParentValidatorM.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            marrPartyParentValidatorM.setPOB(GetDataField(dr, ""), conDest, logs, logTemplate)


            Dim marriagePartyParentM As New Domain.MarriagePartyParent
            marriagePartyParentM = marrPartyParentValidatorM.Validate
            groomParents.Add(marriagePartyParentM)

            ' Like the bride step, both parents always reach this call and are stored together.
            If groomParents.Any Then
                DataController.MarriagePartyParent.StoreMarriagePartyParents(groomParents)
            End If
        Catch ex As Exception
            Dim currentLog = New ConversionLog
            currentLog.DocID = iDocID
            currentLog.DocNumber = docNumToLog
            currentLog.OriginalValue = String.Empty
            currentLog.NewValue = String.Empty
            currentLog.Exception = ex.Message
            currentLog.InnerException = String.Empty
            ' The comment text is the only part of this entry that tells a groom failure apart
            ' from a bride or witness failure, since all three use the Parties section.
            currentLog.Comment = "Exception occurred writing marriage groom/party two record"
            currentLog.ConversionSection = ConversionSections.Parties.ToString
            currentLog.Type = EventType.Exception.ToString

            logs.Add(currentLog)
        End Try

    End Sub

    ''' <summary>
    ''' Builds up to three witnesses for the license: two of type None and one of type Officiant,
    ''' the only one given a title. Each validator's result is kept only when it is not Nothing, and
    ''' the survivors are stored in one call. An exception anywhere discards all three and logs a
    ''' single entry.
    ''' </summary>
    Public Sub processWitnessData(ByVal dr As Odbc.OdbcDataReader, ByVal conDest As SqlConnection, ByVal iDocID As Integer, ByVal docNumToLog As String,
                                        ByVal logTemplate As ConversionLog, ByVal logs As List(Of ConversionLog), ByVal licenseId As Nullable(Of Integer))

        Try
            Dim marriageWitnesses As New List(Of Domain.MarriageWitness)
            Dim witnesses As New MarriageWitnessesValidator

            ' Witnesses are linked only to the license id, and not to either party.
            witnesses.setLicenseID(licenseId)
            witnesses.setWitnessType(MarriageWitnessesValidator.[Type].None)
            witnesses.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            witnesses.setStreet(GetDataField(dr, ""), True, logs, logTemplate)
            witnesses.setCity(GetDataField(dr, ""), True, logs, logTemplate)
            witnesses.setState(GetDataField(dr, ""), conDest, True, logs, logTemplate)
            witnesses.setZip(GetDataField(dr, ""), True, logs, logTemplate)

            Dim witnessBride As New Domain.MarriageWitness
            witnessBride = witnesses.Validate
            ' Validate can return Nothing, so a witness is added only when it returns an object.
            If Not IsNothing(witnessBride) Then marriageWitnesses.Add(witnessBride)

            ' A separate validator is used for each witness, so no field value carries over from
            ' the one before.
            Dim witnesses2 As New MarriageWitnessesValidator
            witnesses2.setLicenseID(licenseId)
            witnesses2.setWitnessType(MarriageWitnessesValidator.[Type].None)
            witnesses2.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            witnesses2.setStreet(GetDataField(dr, ""), True, logs, logTemplate)
            witnesses2.setCity(GetDataField(dr, ""), True, logs, logTemplate)
            witnesses2.setState(GetDataField(dr, ""), conDest, True, logs, logTemplate)
            witnesses2.setZip(GetDataField(dr, ""), True, logs, logTemplate)

            Dim witnessGroom As New Domain.MarriageWitness
            witnessGroom = witnesses2.Validate
            If Not IsNothing(witnessGroom) Then marriageWitnesses.Add(witnessGroom)


            Dim witnesses3 As New MarriageWitnessesValidator
            witnesses3.setLicenseID(licenseId)
            ' Only the officiant has a distinct type, and only this validator gets a title.
            witnesses3.setWitnessType(MarriageWitnessesValidator.[Type].Officiant)
            witnesses3.setFullName(GetDataField(dr, ""), True, logs, logTemplate)
            witnesses3.setStreet(GetDataField(dr, ""), True, logs, logTemplate)
            witnesses3.setCity(GetDataField(dr, ""), True, logs, logTemplate)
            witnesses3.setState(GetDataField(dr, ""), conDest, True, logs, logTemplate)
            witnesses3.setZip(GetDataField(dr, ""), True, logs, logTemplate)
            witnesses3.setTitle(GetDataField(dr, ""), True, logs, logTemplate)

            Dim witnessOfficiant As New Domain.MarriageWitness
            witnessOfficiant = witnesses3.Validate
            If Not IsNothing(witnessOfficiant) Then marriageWitnesses.Add(witnessOfficiant)

            ' The store call is skipped when none of the three validators returned a witness.
            If marriageWitnesses.Any Then
                DataController.MarriageWitness.StoreMarriageWitnesses(marriageWitnesses)
            End If
        Catch ex As Exception
            ' The witness list is declared inside the Try block, so any witnesses built before the
            ' failure are dropped with it.
            Dim currentLog = New ConversionLog
            currentLog.DocID = iDocID
            currentLog.DocNumber = docNumToLog
            currentLog.OriginalValue = String.Empty
            currentLog.NewValue = String.Empty
            currentLog.Exception = ex.Message
            currentLog.InnerException = String.Empty
            ' Entries for every section share the same shape; only this comment text says that the
            ' failure came from the witness step.
            currentLog.Comment = "Exception occurred writing marriage witness data"
            currentLog.ConversionSection = ConversionSections.Parties.ToString
            currentLog.Type = EventType.Exception.ToString

            logs.Add(currentLog)
        End Try
    End Sub

#End Region

End Module
