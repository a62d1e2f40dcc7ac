' Converts rows from an OLE DB source into instrument, subdivision, customer and book vault
' records in the destination. The instrument, subdivision and customer queries read the source's
' Object table, filtered by a Typ code. Each Convert routine builds a command on the source
' connection, runs it as a data reader and hands every row to a matching Process routine. The
' Process routine reads columns through GetDataField, sets them on a validator (customer values
' are first passed through Cleaner.cleanText), calls Validate and stores the result through an
' Insert routine. The Insert routines catch storage exceptions and record them with
' WriteConversionLog, so a failing row is logged and the reader loop moves on. A column-name
' constant used with GetDataField must match the alias its query gives, as InstCode does, and
' messages gathered in a List of ConversionLog are saved through
' ConversionLogProvider.StoreConversionLogs whenever the list is not empty.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports ConversionStorage.DataController

Partial Module modMain
    ''' <summary>
    ''' Public switches for choosing the source kind, visible outside this module; as set here, the
    ''' text-file source is on and the database source is off.
    ''' </summary>
    Public Const USE_SOURCE_TEXT_FILE As Boolean = True
    Public Const USE_SOURCE_DATABASE = False


    Private Const instrumentsTable = ""
    Private Const subdivisionsTable = "" ' : create all necessary subdivisions first, this will also mean two passes of legals
    Private Const customersTable = ""
    Private Const documentsTable = "inst"
    Private Const partiesTable = ""
    Private Const grantorsTable = ""
    Private Const granteesTable = ""
    Private Const legalsTable = ""
    Private Const parcelsTable = ""
    Private Const relatedDocsTable = ""
    Private Const marriageLicensesTable = ""
    Private Const marriageBrideTable = ""
    Private Const marriageGroomTable = ""
    Private Const birthTable = ""
    Private Const deathTable = ""
    Private Const imagesTable = ""
    Private Const militaryDischargeTable = ""
    Private Const titlesTable = ""
    Private Const bookVaultTable = ""

    'Instrument Types
    '#####################
    Private Const instrumentNameField = ""
    'Subdivision
    '#######################
    Private Const subdivNameField = ""
    Private Const subdivCodeField = ""
    Private Const subdivDescField = ""

    'document dates
    Private Const defaultRecordDate As String = "1/1/1800"

    'Aliases and general a
    '####################

    'document codes
    Private Const DocTypeCodeField = ""
    Private Const DocTypeNameField = ""
    Private Const docCustomerIdField = ""

    'document dates
    Private Const documentDateField = ""
    Private Const createDateTimeField = ""
    Private Const modifiedDateTimeField = ""
    'no field for this in old system

    Private Const recordTimeAorP = ""
    'no AorP field since time is in 24-hour format

    'document type
    Private Const receiveFromField = ""
    Private Const returnToField = ""
    Private Const returnAdd1Field = ""
    Private Const returnAdd2Field = ""
    Private Const returnAdd3Field = ""
    Private Const returnCityField = ""
    Private Const returnStateField = ""
    Private Const returnZipField = ""
    Private Const returnDateField = ""
    Private Const uccDescField = ""
    Private Const fileNumberField = ""
    Private Const docTitleNumberField = ""
    Private Const releasedByField = ""
    Private Const expirationDateField = ""
    Private Const mortgageAmountField = ""
    Private Const validatedDateField = ""
    Private Const createByField = ""
    Private Const considerationField = ""
    Private Const docNotesField = "" 'this field is already trimmed
    Private Const docNote1Field = ""
    Private Const docNote2Field = ""
    Private Const docNote3Field = ""
    Private Const pagesField = "ImageCount"
    Private Const voidField = ""
    Private Const feeField = ""
    Private Const eRecordedField = ""

    'document instruments
    Private Const docInstCodeField = "InstCode"
    Private Const docBookField = ""
    Private Const docPageField = ""
    Private Const docVolField = ""

    'document grantors
    Private Const sGrantorNameField = ""
    Private Const sGrantorAddress1Field = ""
    Private Const sGrantorAddress2Field = ""
    Private Const sGrantorAddress3Field = ""
    Private Const sGrantorCityField = ""
    Private Const sGrantorStateField = ""
    Private Const sGrantorZipField = ""
    'document grantees
    Private Const sGranteeNameField = ""
    Private Const sGranteeAddress1Field = ""
    Private Const sGranteeAddress2Field = ""
    Private Const sGranteeAddress3Field = ""
    Private Const sGranteeCityField = ""
    Private Const sGranteeStateField = ""
    Private Const sGranteeZipField = ""

    'Legals
    '##################
    Private Const legalDocNumField = ""
    Private Const legalCityField = ""
    Private Const legalSubdivisionField = ""
    Private Const legalBlockField = ""
    Private Const legalLotField = ""
    Private Const legalTwpField = ""
    Private Const legalRgeField = ""
    Private Const legalSecField = ""
    Private Const legalNotesField = "" 'this field is already trimmed
    Private Const legal1Field = ""
    Private Const legal2Field = ""
    Private Const legal3Field = ""
    Private Const legalPageField = ""
    Private Const legalAbstractNumberField = ""
    Private Const legalSurveyNameField = ""
    Private Const legalSortOrderField = ""

    'Related Documents
    '#######################
    Private Const relatedDocField = ""
    Private Const relatedBook1Field = ""
    Private Const relatedBook2Field = ""
    Private Const relatedBook3Field = ""
    Private Const relatedPage1Field = ""
    Private Const relatedPage2Field = ""
    Private Const relatedPage3Field = ""
    Private Const relatedVolField = ""

    'Images
    '###################
    Private Const sImageDocumentNumField = ""
    Private Const sImageBookField = ""
    Private Const sImagePageField = ""
    Private Const sImagelocation1Field = ""
    Private Const sImageFileField = ""
    Private Const sImagePageNumberField = ""

    'Marriage Licenses
    '#########################
    Private Const marriageDocBookField = ""
    Private Const marriageDocPageField = ""
    Private Const marriageDocVolField = ""
    Private Const marriageLicenseNumberField = ""
    Private Const marriageAppDateField = ""
    Private Const marriageDateField = ""
    Private Const marriageCeremonyTypeField = ""
    Private Const marriageStatusField = ""
    Private Const marriageCeremonyCityField = ""
    Private Const marriageCeremonyCountyField = ""
    Private Const marriageCeremonyStateField = ""
    Private Const marriageReturnedDateField = ""
    Private Const marriageReturnedByField = ""
    Private Const marriageReturnedByTitleField = ""
    Private Const marriageResidenceStreetField = ""
    Private Const marriageResidenceCityField = ""
    Private Const marriageResidenceStateField = ""
    Private Const marriageResidenceZipField = ""
    Private Const marriageIssuedDateField = ""
    Private Const marriageIssuedByField = ""
    Private Const marriageIssuedByCountyField = ""
    Private Const marriageIssuedByTitleField = ""
    Private Const marriageLocationField = ""
    Private Const marriageRecordedDateField = ""
    Private Const marriageRecordedByField = ""
    Private Const marriageRecordedByTitleField = ""
    Private Const marriageMailtoStreetField = ""
    Private Const marriageMailToCityField = ""
    Private Const marriageMailToStateField = ""
    Private Const marriageMailToZipField = ""
    Private Const marriagePerformedByField = ""
    Private Const marriageTypeField = ""
    Private Const marriageFiveDayWaiverField = ""
    Private Const marriageHadCounselingField = ""

    'Marriage Party 1
    '##########################
    Private Const marriageAreApplicantsRelatedField = ""
    Private Const marriageHowRelatedField = ""
    'Party 1 Person
    Private Const marriagePartyFirstNameField = ""
    Private Const marriagePartyMiddleNameField = ""
    Private Const marriagePartyLastNameField = ""
    Private Const marriagePartySuffixNameField = ""
    Private Const marriagePartyAltFirstNameField = ""
    Private Const marriagePartyAltMiddleNameField = ""
    Private Const marriagePartyAltLastNameField = ""
    Private Const marriagePartySSNField = ""
    Private Const marriagePartyProofTypeIDField = ""
    Private Const marriagePartyProofDescriptionField = ""
    Private Const marriagePartyRaceIDField = ""
    Private Const marriagePartyDOBField = ""
    Private Const marriagePartyBirthNameField = ""
    Private Const marriagePartyMaidenNameField = ""
    Private Const marriagePartyPOBField = ""
    Private Const marriagePartyBirthplaceField = ""
    Private Const marriagePartyMarriageCountField = ""
    Private Const marriagePartyPrevMarriageLocationField = ""
    Private Const marriagePartyDateEndedField = ""
    Private Const marriagePartyApproximateEndDateField = ""
    Private Const marriagePartyEndReasonIDField = ""
    Private Const marriagePartyStreetField = ""
    Private Const marriagePartyCityField = ""
    Private Const marriagePartyStateField = ""
    Private Const marriagePartyZipField = ""
    Private Const marriagePartyResidenceCountyField = ""
    Private Const marriagePartyCollegeField = ""
    Private Const marriagePartyEducationField = ""
    Private Const marriagePartyHasFelonyConvictionField = ""
    Private Const marriagePartyFelonyLocationField = ""
    Private Const marriagePartyCourtTypeField = ""
    Private Const marriagePartyPreviousPartnerField = ""
    Private Const marriagePartyClassificationField = ""
    Private Const marriagePartyGenderField = ""
    Private Const marriagePartyProofAgeField = ""
    Private Const marriagePartyRelatedToApplicantField = ""
    Private Const marriagePartyDelinquentSupportField = ""
    Private Const marriagePartyDivorcedLast30Field = ""
    Private Const marriagePartyEmailAddressField = ""
    Private Const marriagePartyTelephoneField = ""
    Private Const marriagePartyBirthCountyField = ""
    Private Const marriagePartyBirthCityField = ""
    Private Const marriagePartyEitherMarriedField = ""
    Private Const marriagePartyVoluntaryContributionField = ""
    Private Const marriagePartyOtherMarriedField = ""
    Private Const marriagePartyIsFirstMarriageField = ""
    'Marriage Party 1: Mother
    Private Const marriagePartyMotherFullNameField = ""
    Private Const marriagePartyMotherFirstNameField = ""
    Private Const marriagePartyMotherMiddleNameField = ""
    Private Const marriagePartyMotherLastNameField = ""
    Private Const marriagePartyMotherMaidenNameField = ""
    Private Const marriagePartyMotherPOBField = ""
    Private Const marriagePartyMotherLocationField = ""
    Private Const marriagePartyMotherAddressField = ""
    Private Const marriagePartyMotherCityField = ""
    Private Const marriagePartyMotherStateField = ""
    Private Const marriagePartyMotherZipField = ""
    'Marriage Party 1: Father
    Private Const marriagePartyFatherFullNameField = ""
    Private Const marriagePartyFatherFirstNameField = ""
    Private Const marriagePartyFatherMiddleNameField = ""
    Private Const marriagePartyFatherLastNameField = ""
    Private Const marriagePartyFatherMaidenNameField = ""
    Private Const marriagePartyFatherPOBField = ""
    Private Const marriagePartyFatherLocationField = ""
    Private Const marriagePartyFatherAddressField = ""
    Private Const marriagePartyFatherCityField = ""
    Private Const marriagePartyFatherStateField = ""
    Private Const marriagePartyFatherZipField = ""

    'Marriage Party 2
    '##################
    'Marriage Party 2: Person
    Private Const marriageParty2SuffixNameField = ""
    Private Const marriageParty2AltFirstNameField = ""
    Private Const marriageParty2AltMiddleNameField = ""
    Private Const marriageParty2AltLastNameField = ""
    Private Const marriageParty2ProofTypeIDField = ""
    Private Const marriageParty2ProofDescriptionField = ""
    ''' <summary>
    ''' Unlike most column constants here, the second marriage party's race, birthplace and marriage
    ''' count name actual source columns.
    ''' </summary>
    Private Const marriageParty2RaceIDField = "GROOMRACE"
    Private Const marriageParty2BirthNameField = ""
    Private Const marriageParty2MaidenNameField = ""
    ''' <summary>
    ''' Place of birth and birthplace both name the same source column, so both values are read from
    ''' one column.
    ''' </summary>
    Private Const marriageParty2POBField = "GROOMBP"
    Private Const marriageParty2BirthplaceField = "GROOMBP"
    Private Const marriageParty2MarriageCountField = "GROOMMNUMBER"
    Private Const marriageParty2PrevMarriageLocationField = ""
    Private Const marriageParty2ApproximateEndDateField = ""
    Private Const marriageParty2EndReasonIDField = ""
    Private Const marriageParty2ZipField = ""
    Private Const marriageParty2CollegeField = ""
    Private Const marriageParty2EducationField = ""
    Private Const MarriageParty2HasFelonyConvictionField = ""
    Private Const MarriageParty2FelonyLocationField = ""
    Private Const MarriageParty2CourtTypeField = ""
    Private Const marriageParty2MotherFullNameField = ""
    Private Const marriageParty2MotherFirstNameField = ""
    Private Const marriageParty2MotherMiddleNameField = ""
    Private Const marriageParty2MotherLastNameField = ""
    Private Const marriageParty2MotherMaidenNameField = ""
    Private Const marriageParty2MotherPOBField = ""
    Private Const marriageParty2MotherLocationField = ""
    Private Const marriageParty2MotherAddressField = ""
    Private Const marriageParty2MotherCityField = ""
    Private Const marriageParty2MotherStateField = ""
    Private Const marriageParty2MotherZipField = ""
    Private Const marriageParty2FatherFullNameField = ""
    Private Const marriageParty2FatherFirstNameField = ""
    Private Const marriageParty2FatherMiddleNameField = ""
    Private Const marriageParty2FatherLastNameField = ""
    Private Const marriageParty2FatherMaidenNameField = ""
    Private Const marriageParty2FatherPOBField = ""
    Private Const marriageParty2FatherLocationField = ""
    Private Const marriageParty2FatherAddressField = ""
    Private Const marriageParty2FatherCityField = ""
    Private Const marriageParty2FatherStateField = ""
    Private Const marriageParty2FatherZipField = ""

    'marriage witness 1 and 2
    '#######################
    Private Const marriageWitness1NameField = ""
    Private Const marriageWitness1FirstNameField = ""
    Private Const marriageWitness1LastNameField = ""
    Private Const marriageWitness1AddressField = ""
    Private Const marriageWitness1CityField = ""
    Private Const marriageWitness1CountyField = ""
    Private Const marriageWitness1StateField = ""
    Private Const marriageWitness1ZipField = ""
    Private Const marriageWitness1PhoneField = ""
    Private Const marriageWitness2NameField = ""
    Private Const marriageWitness2FirstNameField = ""
    Private Const marriageWitness2LastNameField = ""
    Private Const marriageWitness2AddressField = ""
    Private Const marriageWitness2CityField = ""
    Private Const marriageWitness2CountyField = ""
    Private Const marriageWitness2StateField = ""
    Private Const marriageWitness2ZipField = ""
    Private Const marriageWitness2PhoneField = ""

    'marriage officiant
    '################
    Private Const marriageOfficiantNameField = ""
    Private Const marriageOfficiantFirstNameField = ""
    Private Const marriageOfficiantLastNameField = ""
    Private Const marriageOfficiantTitleField = ""
    Private Const marriageOfficiantAddressField = ""
    Private Const marriageOfficiantCityField = ""
    Private Const marriageOfficiantCountyField = ""
    Private Const marriageOfficiantStateField = ""
    Private Const marriageOfficiantZipField = ""
    Private Const marriageOfficiantCredentialsField = ""
    Private Const marriageOfficiantPhoneField = ""
    'SHI(State Historical Images)
    Private Const sHIListingNameFromField = ""
    Private Const sHIListingNameToField = ""
    Private Const sHIImagePathField = ""
    Private Const sHIFileNameField = ""
    Private Const sHIPageNumberField = ""
    Private Const sHIParentField = ""
    'Book Vault
    Private Const bookVaultListingNameFromField = ""
    Private Const bookVaultListingNameToField = ""
    Private Const bookVaultImagePathField = ""
    Private Const bookVaultFileNameField = ""
    Private Const bookVaultPageNumberField = ""
    Private Const bookVaultParentField = ""
    'Birth Records
    Private Const birthKeyField = ""
    Private Const birthLastNameField = ""
    Private Const birthFirstNameField = ""
    Private Const birthMiddleNameField = ""
    Private Const birthDOBField = ""
    Private Const birthFatherNameField = ""
    Private Const birthMotherNameField = ""
    Private Const birthSexField = ""
    Private Const birthRaceField = ""
    Private Const birthBookField = ""
    Private Const birthPageField = ""
    Private Const birthVolCertField = ""
    Private Const birthAmendmentField = ""
    Private Const birthDateEnteredField = ""
    Private Const birthImageKeyField = ""
    Private Const birthDODField = ""
    Private Const birthCommentsField = ""
    Private Const birthPrintCountField = ""
    Private Const birthStolenField = ""
    Private Const birthDocTypeField = ""
    Private Const birthImageFlagField = ""
    Private Const birthRecNumField = ""
    Private Const birthCertNumField = ""
    Private Const birthCountyField = ""
    Private Const birthCityField = ""
    Private Const birthAlertField = ""
    Private Const birthAlertMsgField = ""

    'Death Record
    '##################
    Private Const deathKeyField = ""
    Private Const deathLastNameField = ""
    Private Const deathFirstNameField = ""
    Private Const deathMiddleNameField = ""
    Private Const deathDateEnteredField = ""
    Private Const deathSexField = ""
    Private Const deathRaceField = ""
    Private Const deathFatherNameField = ""
    Private Const deathMotherNameField = ""
    Private Const deathBookField = ""
    Private Const deathPageField = ""
    Private Const deathVolCertField = ""
    Private Const deathImageKeyField = ""
    Private Const deathAmendmentField = ""
    Private Const deathDODField = ""
    Private Const deathSSNField = ""
    Private Const deathDOBField = ""
    Private Const deathCertNumField = ""
    Private Const deathCommentsField = ""
    Private Const deathFullNameField = ""
    Private Const deathDocTypeField = ""
    Private Const deathImageFlgField = ""
    Private Const deathDisinterDateField = ""
    Private Const deathImageFlg2Field = ""
    Private Const deathImageKey2Field = ""
    Private Const deathYearsField = ""
    Private Const deathMonthsField = ""
    Private Const deathHrsField = ""
    Private Const deathMinsField = ""
    Private Const deathCityField = ""
    Private Const deathPlaceField = ""
    Private Const deathCountyField = ""
    Private Const deathCemeteryField = ""
    Private Const deathPlotField = ""
    Private Const deathOccupationField = ""
    Private Const deathAddressField = ""
    Private Const deathInformantField = ""
    Private Const deathMaidenNameField = ""

    'global variables
    '#################################
    Public bSplitFailed As Boolean = False

    ''' <summary>
    ''' The 26 uppercase letters in alphabet order, so a letter's zero-based position is its IndexOf
    ''' here, for example LETTERS.IndexOf("C") gives 2.
    ''' </summary>
    Public Const LETTERS As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"

    ''' <summary>
    ''' Friend fields visible across the assembly. Nothing in this module opens or closes them, so
    ''' code that writes through mDataWriter relies on both having been set up first.
    ''' </summary>
    Friend mDataFile As FileStream
    Friend mDataWriter As StreamWriter

    ''' <summary>
    ''' DateValue parses the literal in the current culture's date order, so this month-first string
    ''' needs a month-first culture when the module is initialised.
    ''' </summary>
    Private dtSystemStartDate As Date = DateValue("12/28/1800")
    ''' <summary>
    ''' Selects instrument rows (Typ = 4 with a non-empty Key1) ordered by code. The same command
    ''' runs twice: first through the adapter to count rows into iTotalRows, then as a reader whose
    ''' rows go one at a time to ProcessInstruments.
    ''' </summary>
    Public Sub ConvertInstruments(ByVal conSrc As OleDbConnection, ByVal conDest As SqlClient.SqlConnection)
        Dim cmdSrc As OleDbCommand = New OleDbCommand
        Dim cmdDest As SqlCommand = New SqlCommand

        Dim da As New OleDbDataAdapter

        Dim rs As OleDbDataReader
        Dim dt As New DataTable
        Dim iTotalRows As Integer

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Get a count on all rows for the table;  populate scroll bar with this value

        Dim strTotCount As String = "SELECT ID, Link1, Key1 AS InstCode, Key2 AS InstType FROM dbo.Object WHERE Typ = 4 AND Key1 <> '' ORDER BY Key1"

        cmdSrc.CommandText = strTotCount
        da.SelectCommand = cmdSrc
        ' Fill opens a closed connection and closes it again afterwards, so the count works either
        ' way; the reader started below does not, and needs conSrc already open.
        da.Fill(dt)
        iTotalRows = dt.Rows.Count
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        rs = cmdSrc.ExecuteReader

        ' Each Read advances to the next instrument row. An exception thrown inside
        ' ProcessInstruments, outside the Try in InsertInstrument, leaves this loop and the reader
        ' unclosed.
        While rs.Read
            ProcessInstruments(rs, conDest)
        End While
        ' The reader is closed before the commands are disposed, which frees the source connection
        ' for the next conversion step.
        rs.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()
    End Sub
    ''' <summary>
    ''' Handles one instrument row. A fresh logs list per row means each instrument's messages are
    ''' stored once, right after its own insert attempt.
    ''' </summary>
    Private Sub ProcessInstruments(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection)
        Dim i As Domain.Instrument                      'Instrument
        Dim logs As New List(Of Domain.ConversionLog)   'Logs to write
        Dim sInstCode As String
        Dim sInstType As String
        Dim iv As New InstrumentsValidator

        ' Reads Key1 through its InstCode alias.
        sInstCode = GetDataField(dr, docInstCodeField)
        ' The type (the instrument's name) is Key2, aliased InstType in the same query.
        sInstType = GetDataField(dr, "InstType")
        ' The validator receives the logs list, so whatever it records about this row ends up in
        ' the list stored at the end of this routine.
        iv.setCode(sInstCode, sInstType, logs)
        iv.setInstrumentName(sInstType, logs)
        i = iv.Validate                                 'Validate & Sanitize
        InsertInstrument(i)                             'Write to the db
        'Store logs, if any
        If logs.Any Then ConversionLogProvider.StoreConversionLogs(logs)
    End Sub
    'Insert instrument records
    Public Sub InsertInstrument(ByVal i As Domain.Instrument)
        ' Storage failures are logged instead of thrown, so the reader loop continues. The first
        ' four log arguments are 0 and empty strings, and the inner exception text is added only
        ' when there is an inner exception.
        Try
            Instruments.StoreInstrument(i)
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), _
                               "Exception occurred writing instrument", _
                               ConversionSections.Instruments.ToString(), EventType.Exception.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Selects each distinct Key2 of the Typ = 13 rows in sorted order, so a subdivision name that
    ''' repeats in the source reaches ProcessSubdivisions once. Whether names that differ only in
    ''' case count as the same depends on the source's collation.
    ''' </summary>
    Public Sub ConvertSubdivisions(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As OleDbCommand = New OleDbCommand
        Dim cmdDest As SqlCommand = New SqlCommand
        Dim da As New OleDbDataAdapter
        Dim rs As OleDbDataReader
        Dim dt As New DataTable

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' DISTINCT runs on the source, before any trimming or cleaning, so names that differ only
        ' by spacing still arrive as separate rows.
        Dim sql As String = "SELECT distinct Key2 FROM dbo.Object where typ = 13 order by key2"
        cmdSrc.CommandText = sql
        da.SelectCommand = cmdSrc
        da.Fill(dt)
        rs = cmdSrc.ExecuteReader
        While rs.Read
            ProcessSubdivisions(rs, conDest)
        End While
        rs.Close()
        cmdDest.Dispose()
        cmdSrc.Dispose()
    End Sub

    ''' <summary>
    ''' Stores one subdivision name per row, with an empty code. Names that are null, empty or start
    ''' with a digit are not stored: "12 OAKS" starts with "1" and is skipped, while "OAK HILL" is
    ''' validated and inserted.
    ''' </summary>
    Public Sub ProcessSubdivisions(ByVal dr As OleDbDataReader, ByVal conDest As SqlConnection)
        Dim logs As New List(Of Domain.ConversionLog)
        Dim sSubdivName As String

        Dim sv As New SubdivisionsValidator

        sSubdivName = GetDataField(dr, "Key2")

        Dim blnIsNumber As Boolean

        ' OrElse short-circuits, so Substring(0, 1) is never called on a null or empty name, where
        ' it would throw.
        If String.IsNullOrEmpty(sSubdivName) OrElse Not IsNumeric(sSubdivName.Substring(0, 1)) Then
            blnIsNumber = False
        Else
            blnIsNumber = True
        End If

        ' A name that starts with a digit is blanked here, which makes the non-empty check below
        ' skip it.
        If blnIsNumber = True Then
            sSubdivName = String.Empty
        End If

        ' The setters run even for a blank name, but Validate and the insert only happen when a
        ' name remains.
        sv.setSubdivisionName(sSubdivName)
        sv.setSubdivisionCode(String.Empty)
        If Not String.IsNullOrEmpty(sSubdivName) Then
            Dim s As Domain.Subdivision = sv.Validate
            InsertSubdivision(s)
        End If
        If logs.Any Then ConversionLogProvider.StoreConversionLogs(logs)
    End Sub

    'Insert subdivision records
    Public Sub InsertSubdivision(ByVal s As Domain.Subdivision)
        ' Same pattern as InsertInstrument: a storage exception becomes a log entry under the
        ' Subdivisions section, and the caller continues.
        Try
            Subdivisions.StoreSubdivision(s)
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), _
                                  "Exception occurred writing subdivision", _
                                  ConversionSections.Subdivisions.ToString(), EventType.Exception.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Selects customer rows (Typ = 8 with a non-empty Key1) and aliases their columns to the names
    ''' ProcessCustomers reads. One logs list is shared by all rows, and ProcessCustomers clears it
    ''' after each row.
    ''' </summary>
    Public Sub ConvertCustomers(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As OleDbCommand = New OleDbCommand
        Dim cmdDest As SqlCommand = New SqlCommand

        Dim da As New OleDbDataAdapter
        Dim rs As OleDbDataReader
        Dim dt As New DataTable
        Dim logs As New List(Of Domain.ConversionLog)

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        Dim sTxt As String
        ' The progress total is this fixed figure, not a row count, because the query is never
        ' counted here.
        Dim iTotalRows As Integer = 67000

        Dim sql As String = "SELECT Key1 AS Name, Key2 AS Address1, Key3 AS Address2, A1 AS City, A2 AS State, A3 AS Zip FROM Object where typ = 8 and key1 <> ''"

        cmdSrc.CommandText = sql
        Dim i As Integer = 0
        rs = cmdSrc.ExecuteReader
        While rs.Read
            ' Incremented before the call, so the first row is reported as 1 of 67000.
            i += 1
            ProcessCustomers(rs, conDest, i, iTotalRows, logs)
        End While
        rs.Close()

        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

    ''' <summary>
    ''' Converts one customer row. Each column is read, cleaned and set on the validator;
    ''' Validate(con, logs) builds the Customer; the status line is updated and the record stored.
    ''' Any exception is caught below and logged with the raw name.
    ''' </summary>
    Public Sub ProcessCustomers(ByVal dr As OleDbDataReader, ByVal con As SqlConnection, ByVal curr As Integer, ByVal ttl As Integer, ByVal logs As List(Of Domain.ConversionLog))
        Dim vc As New CustomersValidator
        Dim sName As String = String.Empty
        Try
            Dim c As Domain.Customer
            Dim sTxt As String
            Dim sFullName As String
            Dim sAdd1 As String
            Dim sAdd2 As String
            Dim sCity As String
            Dim sStateZip As String
            Dim sState As String
            Dim sZip As String
            Dim sMi As String
            Dim sLast As String


            ' The raw name is kept in sName before cleaning, so the exception message below names
            ' the record as it was in the source.
            sFullName = GetDataField(dr, "Name")
            sName = sFullName
            sFullName = Cleaner.cleanText(sFullName, logs, New ConversionLog() With {.ConversionSection = ConversionSections.Customers.ToString})

            ' Reorders "Last, First Middle" around the first comma only. For example, "SMITH, JOHN
            ' A" has its comma at index 5, so sLast is "SMITH," and sMi is " JOHN A", giving "JOHN
            ' A SMITH". "SMITH, JOHN, JR" becomes "JOHN, JR SMITH".
            If sFullName.Contains(",") Then
                sLast = String.Empty
                sMi = String.Empty
                sLast = sFullName.Substring(0, sFullName.IndexOf(",") + 1)
                sMi = sFullName.Substring(sLast.Length, sFullName.Length - sLast.Length)
                ' sLast always ends with the comma, since its substring stops just after it, so
                ' this branch runs whenever a comma is found.
                If sLast.EndsWith(",") Then
                    sLast = sLast.Substring(0, sLast.Length - 1)
                    sFullName = Trim(sMi) & " " & sLast
                End If

            End If

            vc.setName(sFullName)

            sAdd1 = GetDataField(dr, "Address1")
            sAdd1 = Cleaner.cleanText(sAdd1, logs, New ConversionLog() With {.ConversionSection = ConversionSections.Customers.ToString})
            vc.setAddress1(sAdd1)

            sAdd2 = GetDataField(dr, "Address2")
            sAdd2 = Cleaner.cleanText(sAdd2, logs, New ConversionLog() With {.ConversionSection = ConversionSections.Customers.ToString})
            vc.setAddress2(sAdd2)

            sCity = GetDataField(dr, "City")
            sCity = Cleaner.cleanText(sCity, logs, New ConversionLog() With {.ConversionSection = ConversionSections.Customers.ToString})
            vc.setCity(sCity)

            sState = GetDataField(dr, "State")
            sZip = GetDataField(dr, "Zip")

            ' The length test uses the raw values before cleaning. A two-letter state and a zip of
            ' up to 10 characters (for example "12345-6789") go to their own fields. Otherwise
            ' both are joined into the notes uncleaned, for example "TEXAS 75001".
            If sState.Length = 2 AndAlso sZip.Length <= 10 Then
                sState = Cleaner.cleanText(sState, logs, New ConversionLog() With {.ConversionSection = ConversionSections.Customers.ToString()})
                vc.setState(sState)
                sZip = Cleaner.cleanText(sZip, logs, New ConversionLog() With {.ConversionSection = ConversionSections.Customers.ToString()})
                vc.setZip(sZip)
            Else
                vc.setNotes(sState & " " & sZip)
            End If

            ' Validate receives the destination connection as well as the logs, unlike the
            ' subdivision validator.
            c = vc.Validate(con, logs)
            sTxt = "Converting customer " & c.CustName
            ' PadRight makes the text at least 75 characters wide, so shorter names are padded to
            ' the same width; longer text is not cut.
            GlobalMethods.UpdateStatus(sTxt.PadRight(75, " "c), curr, ttl, False)
            ' The new record id returned by InsertCustomer is not kept here.
            InsertCustomer(con, c)
            ' Storing and clearing after each row keeps the shared list from carrying this row's
            ' messages into the next one.
            If logs.Any Then
                ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If
        Catch ex As Exception
            ' The row's own messages are stored and cleared here too, so the next row does not
            ' store them again as its own.
            If logs.Any Then
                ConversionLogProvider.StoreConversionLogs(logs)
                logs.Clear()
            End If
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), _
                               String.Concat("Exception occurred processing customer record for ", sName), _
                               ConversionSections.Customers.ToString(), EventType.Exception.ToString())
        End Try
    End Sub

    ''' <summary>
    ''' Stores the customer, then asks GetNewRecordID for the id just created in Customers. On
    ''' failure it logs and returns Nothing, which for Integer is 0, so a caller sees 0 when nothing
    ''' was stored.
    ''' </summary>
    Public Function InsertCustomer(ByVal con As SqlConnection, ByVal c As Domain.Customer) As Integer
        Try
            Customers.StoreCustomer(c)
            Return GetNewRecordID(con, "Customers")

        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), _
                               "Exception occurred writing customer record", _
                               ConversionSections.Customers.ToString(), EventType.Exception.ToString())
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same flow as InsertCustomer, for PartyLookups, with failures logged under the Lookups
    ''' section. After a logged exception the function leaves the Catch with no Return, so it yields
    ''' Integer's default, 0.
    ''' </summary>
    Public Function InsertPartyLookup(ByVal con As SqlConnection, ByVal p As Domain.PartyLookup) As Integer
        Try
            PartyLookups.StorePartyLookup(p)
            Return GetNewRecordID(con, "PartyLookups")
        Catch ex As Exception
            WriteConversionLog(0, String.Empty, String.Empty, String.Empty, ex.Message, If(ex.InnerException IsNot Nothing, ex.InnerException.ToString(), String.Empty), _
                               "Exception occurred writing party lookup record", _
                               ConversionSections.Lookups.ToString(), EventType.Exception.ToString())
        End Try
    End Function

    ''' <summary>
    ''' Runs the book vault rows through ProcessBookVault, passing i as the running row number and j
    ''' as the counter that names each image.
    ''' </summary>
    Public Sub ConvertBookVault(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As OleDbCommand = New OleDbCommand
        Dim cmdDest As SqlCommand = New SqlCommand
        Dim da As New OleDbDataAdapter
        Dim rs As OleDbDataReader
        Dim dt As New DataTable
        Dim iTotalRows As Integer
        Dim i As Integer
        Dim j As Integer
        Dim logs As New List(Of Domain.ConversionLog)
        ' Both counters start at zero and rise together once per row, so the first row is passed
        ' as i = 1 and j = 1.
        i = 0
        j = 0
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest


        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Get a count on all rows for the table;  populate scroll bar with this value

        Dim strTotCount As String = "SELECT * FROM "

        ' As in ConvertInstruments, the adapter fill only counts rows for iTotalRows, which is
        ' passed on as the progress total. The reader then runs the same command text again.
        cmdSrc.CommandText = strTotCount
        da.SelectCommand = cmdSrc
        da.Fill(dt)
        iTotalRows = dt.Rows.Count
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        rs = cmdSrc.ExecuteReader

        While rs.Read
            i += 1

            ' j names the image, so it never starts over: at i = 1000, j is 1000.
            j += 1

            ' Unlike the other Convert routines, this passes the destination command and the
            ' shared logs list down, so ProcessBookVault works on the same SqlCommand for every
            ' row.
            ProcessBookVault(rs, conDest, cmdDest, i, iTotalRows, j, logs)
        End While
        ' The reader is closed before the commands are disposed, as in the other Convert routines.
        rs.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

End Module
