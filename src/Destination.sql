-- TalneVio destination schema: the tables and columns that modMain's SQL, GlobalMethods and the
-- ConversionStorage stores use. Column names are the ConversionStorage.Domain property names.
CREATE TABLE Options (OptionKey varchar(50) NOT NULL PRIMARY KEY, OptionValue varchar(255) NULL)
GO
CREATE TABLE Departments (ID int IDENTITY(1,1) PRIMARY KEY, Name varchar(50) NOT NULL)
GO
CREATE TABLE Instruments (ID int IDENTITY(1,1) PRIMARY KEY, Code varchar(10) NULL, Name varchar(50) NOT NULL)
GO
CREATE TABLE Users (ID int IDENTITY(1,1) PRIMARY KEY, Name varchar(100) NOT NULL)
GO
CREATE TABLE States (Code varchar(2) NOT NULL PRIMARY KEY, Name varchar(50) NOT NULL)
GO
CREATE TABLE Cities (ID int IDENTITY(1,1) PRIMARY KEY, Name varchar(50) NOT NULL)
GO
CREATE TABLE Subdivisions (ID int IDENTITY(1,1) PRIMARY KEY, Name varchar(100) NOT NULL, Code varchar(20) NULL, CityID int NULL)
GO
CREATE TABLE Customers (ID int IDENTITY(1,1) PRIMARY KEY, CustName varchar(100) NOT NULL, Address1 varchar(100) NULL, Address2 varchar(100) NULL, City varchar(50) NULL, State varchar(2) NULL, Zip varchar(10) NULL, Notes varchar(8000) NULL)
GO
CREATE TABLE PartyLookups (ID int IDENTITY(1,1) PRIMARY KEY, Name varchar(70) NULL)
GO
CREATE TABLE Documents (DocID int IDENTITY(1,1) PRIMARY KEY, DepartmentID int NOT NULL, DocNumber varchar(20) NOT NULL, RecordDateTime datetime NULL, DocumentDate datetime NULL, ValidationDate datetime NULL, DateReturned datetime NULL, CreateDateTime datetime NULL, LastModDateTime datetime NULL, FileNumber varchar(50) NULL, Exempt bit NULL, Charged bit NULL, Notes varchar(8000) NULL, ReceivedFrom varchar(100) NULL, ReturnTo varchar(100) NULL, ReturnAdd1 varchar(100) NULL, ReturnAdd2 varchar(100) NULL, ReturnCity varchar(50) NULL, ReturnState varchar(2) NULL, ReturnZip varchar(10) NULL, Pages int NULL, Consideration decimal(18,2) NULL, MortgageAmount decimal(18,2) NULL, FilingFee decimal(18,2) NULL, Paid decimal(18,2) NOT NULL DEFAULT 0, CustomerID int NULL, UCCDesc varchar(255) NULL, TitleNumber varchar(50) NULL, ReleasedBy varchar(100) NULL, ReceiptID int NULL, UNIQUE (DepartmentID, DocNumber))
GO
CREATE TABLE DocInstruments (ID int IDENTITY(1,1) PRIMARY KEY, DocID int NOT NULL, InstrumentID int NOT NULL, Book varchar(20) NULL, Page varchar(20) NULL, Volume varchar(20) NULL)
GO
CREATE TABLE ConversionKeys (ID int IDENTITY(1,1) PRIMARY KEY, DocID int NOT NULL, DocumentID varchar(50) NULL, Department varchar(50) NULL, AttachmentID varchar(50) NULL)
GO
CREATE TABLE ConversionLog (ID int IDENTITY(1,1) PRIMARY KEY, DocID int NULL, DocNumber varchar(50) NULL, OriginalValue varchar(8000) NULL, NewValue varchar(8000) NULL, [Exception] varchar(8000) NULL, InnerException varchar(8000) NULL, Comment varchar(8000) NULL, ConversionSection varchar(50) NULL, [Type] varchar(50) NULL)
GO
CREATE TABLE EventLogs (ID int IDENTITY(1,1) PRIMARY KEY, DocID int NOT NULL, DocNumber varchar(50) NULL, EventID int NOT NULL, UserID int NULL, EventDate datetime NULL)
GO
CREATE TABLE Images (ID int IDENTITY(1,1) PRIMARY KEY, DocID int NOT NULL, RelativePath varchar(255) NULL, FileName varchar(100) NULL, PageNumber int NOT NULL)
GO
CREATE TABLE BralaliaRedactionData (ID int IDENTITY(1,1) PRIMARY KEY, RelativePath varchar(255) NOT NULL, Page int NULL, X int NULL, Y int NULL, Width int NULL, Height int NULL)
GO
CREATE TABLE Parties (ID int IDENTITY(1,1) PRIMARY KEY, DocumentID int NOT NULL, PartyName varchar(70) NULL, PartyType int NOT NULL, SortOrder int NOT NULL)
GO
CREATE TABLE PartyAddresses (ID int IDENTITY(1,1) PRIMARY KEY, PartyID int NOT NULL, Address1 varchar(100) NULL, Address2 varchar(100) NULL, City varchar(50) NULL, State varchar(2) NULL, Zip varchar(10) NULL)
GO
CREATE TABLE Legals (ID int IDENTITY(1,1) PRIMARY KEY, DocID int NOT NULL, CityID int NULL, SubdivisionID int NULL, Block varchar(20) NULL, Lot varchar(20) NULL, Twp varchar(7) NULL, Rge varchar(7) NULL, Sec varchar(10) NULL, Notes varchar(8000) NULL, LegalSort int NOT NULL)
GO
CREATE TABLE Receipts (ID int IDENTITY(1,1) PRIMARY KEY, ReceiptNumber varchar(20) NOT NULL, ReceiptDateTime datetime NULL, Amount decimal(18,2) NOT NULL)
GO
CREATE TABLE ReceiptItems (ID int IDENTITY(1,1) PRIMARY KEY, ReceiptID int NOT NULL, DocID int NOT NULL, InstrumentID int NULL, Amount decimal(18,2) NOT NULL, Converted bit NOT NULL DEFAULT 0)
GO
CREATE TABLE Transactions (ID int IDENTITY(1,1) PRIMARY KEY, ReceiptID int NOT NULL, DocID int NOT NULL, Amount decimal(18,2) NOT NULL, Converted bit NOT NULL DEFAULT 0)
GO
CREATE TABLE BookVault (ID int IDENTITY(1,1) PRIMARY KEY, Name varchar(255) NOT NULL, ParentID int NULL)
GO
CREATE TABLE BookVaultImages (ID int IDENTITY(1,1) PRIMARY KEY, BookVaultListingID int NOT NULL, FileName varchar(100) NULL, RelativePath varchar(255) NULL, PageNumber int NULL)
GO
CREATE TABLE HistoricalIndexListings (ID int IDENTITY(1,1) PRIMARY KEY, Name varchar(255) NOT NULL, ParentID int NULL)
GO
CREATE TABLE HistoricalIndexImages (ID int IDENTITY(1,1) PRIMARY KEY, IndexListingID int NOT NULL, FileName varchar(100) NULL, RelativePath varchar(255) NULL, PageNumber int NULL)
GO
CREATE TABLE BirthAndDeath (ID int IDENTITY(1,1) PRIMARY KEY, DocID int NOT NULL, RecordType varchar(10) NULL, LastName varchar(50) NULL, FirstName varchar(50) NULL, MiddleName varchar(50) NULL, FatherName varchar(100) NULL, MotherName varchar(100) NULL, Gender varchar(10) NULL, SSN varchar(11) NULL, BirthDate datetime NULL, DeathDate datetime NULL, City varchar(50) NULL, County varchar(50) NULL, PlaceOfDeath varchar(100) NULL, Cemetery varchar(100) NULL, Plot varchar(50) NULL, Informant varchar(100) NULL)
GO
CREATE TABLE MarriageLicenses (ID int IDENTITY(1,1) PRIMARY KEY, DocID int NULL, RecordedDocID int NULL, LicenseNumber varchar(20) NULL, RecordedDate datetime NULL, RecordedByID int NULL, RecordedByTitle varchar(50) NULL, ApplicationDate datetime NULL, MarriageDate datetime NULL, CeremonyPerformedBy varchar(100) NULL, CeremonyType varchar(50) NULL, CeremonyCounty varchar(50) NULL, CeremonyCity varchar(50) NULL, CeremonyState varchar(2) NULL, MarriageType varchar(50) NULL, MarriageLocation varchar(100) NULL, IssueDate datetime NULL, IssuedByID int NULL, IssuedByCounty varchar(50) NULL, IssuedByTitle varchar(50) NULL, ResidenceStreet varchar(100) NULL, ResidenceCity varchar(50) NULL, ResidenceState varchar(2) NULL, ResidenceZip varchar(10) NULL, MailToStreet varchar(100) NULL, MailToCity varchar(50) NULL, MailToState varchar(2) NULL, MailToZip varchar(10) NULL, ReturnedDate datetime NULL, ReturnedByID int NULL, ReturnedByTitle varchar(50) NULL, MaritalStatus varchar(50) NULL, FiveDayWaiver bit NULL, HadCounseling bit NULL, AreApplicantsRelated bit NULL, HowRelated varchar(100) NULL)
GO
CREATE TABLE MarriageParties (ID int IDENTITY(1,1) PRIMARY KEY, LicenseID int NULL, [Type] int NOT NULL, FirstName varchar(50) NULL, MiddleName varchar(50) NULL, LastName varchar(50) NULL, Suffix varchar(10) NULL, AltFirstName varchar(50) NULL, AltMiddleName varchar(50) NULL, AltLastName varchar(50) NULL, SSN varchar(11) NULL, BirthName varchar(100) NULL, MaidenName varchar(50) NULL, POB varchar(100) NULL, Birthplace varchar(100) NULL, Street varchar(100) NULL, City varchar(50) NULL, State varchar(2) NULL, Zip varchar(10) NULL, ResidenceCounty varchar(50) NULL, PrevMarriageLocation varchar(100) NULL, ApproximateEndDate varchar(50) NULL, FelonyLocation varchar(100) NULL, CourtType varchar(50) NULL, ProofDescription varchar(100) NULL, BirthCounty varchar(50) NULL, BirthCity varchar(50) NULL, TelephoneNumber varchar(20) NULL, EmailAddress varchar(100) NULL, PreviousPartner varchar(100) NULL, ProofTypeID int NULL, RaceID int NULL, EndReasonID int NULL, MarriageCount int NULL, College int NULL, Education int NULL, Gender varchar(10) NULL, ProofAge varchar(50) NULL, Classification varchar(50) NULL, DOB datetime NULL, DateEnded datetime NULL, HasFelonyConviction bit NULL, IsFirstMarriage bit NULL, OtherNotMarried bit NULL, VoluntaryContribution bit NULL, EitherMarried bit NULL, RelatedToApplicant bit NULL, DelinquentSupport bit NULL, DivorcedLast30 bit NULL)
GO
CREATE TABLE MarriagePartyParents (ID int IDENTITY(1,1) PRIMARY KEY, PartyID int NOT NULL, [Type] int NOT NULL, FullName varchar(100) NULL, FirstName varchar(50) NULL, MiddleName varchar(50) NULL, LastName varchar(50) NULL, MaidenName varchar(50) NULL, POB varchar(2) NULL, Location varchar(100) NULL, Address varchar(100) NULL, City varchar(50) NULL, State varchar(2) NULL, Zip varchar(10) NULL)
GO
CREATE TABLE MarriageWitnesses (ID int IDENTITY(1,1) PRIMARY KEY, LicenseID int NULL, WitnessType int NOT NULL, FullName varchar(100) NULL, Street varchar(100) NULL, City varchar(50) NULL, State varchar(2) NULL, Zip varchar(10) NULL, Title varchar(50) NULL)
GO
INSERT INTO Departments (Name) VALUES ('Recorder')
GO
INSERT INTO Departments (Name) VALUES ('Birth')
GO
INSERT INTO Departments (Name) VALUES ('Death')
GO
INSERT INTO Departments (Name) VALUES ('Marriage')
GO
INSERT INTO Instruments (Name) VALUES ('BIRTH CERTIFICATE')
GO
INSERT INTO Instruments (Name) VALUES ('DEATH CERTIFICATE')
GO
INSERT INTO Instruments (Name) VALUES ('Marriage License')
GO
INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', 'C:\TalneVio\Resources')
GO
