-- Destination ("Document Pro") schema: the tables and columns that the conversions in frmMain,
-- their lookup helpers and ConversionStorage use. ConversionKey and Cities.CityCode are left out
-- on purpose: ConvertDocs and ConvertCitiesAndSubs add them when they are missing.

CREATE TABLE BookTypes (
    BookTypeID int IDENTITY(1,1) PRIMARY KEY,
    TypeName varchar(50),
    CurrentBookName varchar(50),
    NextAvailPage int,
    MaxPagesPerBook int
);

CREATE TABLE Instruments (
    InstrumentID int IDENTITY(1,1) PRIMARY KEY,
    Name varchar(50),
    Code varchar(15),
    BookTypeID int,
    Party1 varchar(50),
    Party2 varchar(50),
    IsDocumentType bit DEFAULT 1,
    Active bit DEFAULT 1,
    CanRelease bit DEFAULT 0
);

CREATE TABLE Cities (
    CityID int IDENTITY(1,1) PRIMARY KEY,
    CityName varchar(50)
);

-- ConvertCitiesAndSubs relies on a duplicate subdivision name within a city failing on insert.
CREATE TABLE Subdivisions (
    SubdivisionID int IDENTITY(1,1) PRIMARY KEY,
    CityID int,
    SubCode varchar(10),
    SubdivisionName varchar(100),
    UNIQUE (CityID, SubdivisionName)
);

CREATE TABLE Documents (
    DocID int IDENTITY(1,1) PRIMARY KEY,
    DocNumber varchar(50),
    DocDate datetime,
    RecordDateTime datetime,
    DepartmentID int,
    Consideration decimal(18,2),
    Notes varchar(4000),
    CreatorID int,
    CreateDateTime datetime,
    DateModified datetime,
    DateReturned datetime,
    DateValidated datetime,
    Pages int,
    CustID int,
    UCCDesc varchar(4000),
    ReturnTo varchar(50),
    ReturnAddress1 varchar(50),
    ReturnAddress2 varchar(50),
    ReturnCity varchar(50),
    ReturnState varchar(2),
    ReturnZip varchar(10),
    FileNumber varchar(50),
    OldDocNumber varchar(50),
    Paid bit,
    eVendorID int,
    ReceivedFrom varchar(50),
    TitleNumber varchar(50),
    ReleasedBy varchar(50),
    ReceiptID int
);

CREATE TABLE EventLog (
    EventLogID int IDENTITY(1,1) PRIMARY KEY,
    Title varchar(50),
    UserID int,
    EventDateTime datetime,
    Details varchar(4000),
    ItemType int,
    ItemID int,
    Workstation varchar(50)
);

CREATE TABLE DocInstruments (
    DocInstrumentID int IDENTITY(1,1) PRIMARY KEY,
    DocID int,
    InstrumentID int,
    Book varchar(50),
    Page varchar(50),
    IsPrimary bit DEFAULT 0
);

CREATE TABLE Receipts (
    ReceiptID int IDENTITY(1,1) PRIMARY KEY,
    ReceiptNumber varchar(50),
    ReceiptDateTime datetime,
    Memo varchar(4000),
    CustomerID int,
    CustomerName varchar(50),
    Amount decimal(18,2)
);

CREATE TABLE ReceiptItems (
    ReceiptItemID int IDENTITY(1,1) PRIMARY KEY,
    ReceiptID int,
    DocID int,
    InstrumentID int,
    ChargeTotal decimal(18,2)
);

CREATE TABLE Transactions (
    TransactionID int IDENTITY(1,1) PRIMARY KEY,
    ReceiptID int,
    ReceiptItemID int,
    DocID int,
    AccountID int,
    Amount decimal(18,2),
    PaymentType varchar(50)
);

CREATE TABLE Legals (
    LegalID int IDENTITY(1,1) PRIMARY KEY,
    DocID int,
    CityID int,
    SubdivisionID int,
    Lot varchar(10),
    Block varchar(3),
    Twp varchar(7),
    Rge varchar(7),
    Sec varchar(2),
    Legal varchar(4000),
    Notes varchar(4000),
    Custom1 varchar(50),
    Custom2 varchar(50),
    Custom3 varchar(50),
    Sort int,
    SurveyName varchar(256),
    AbstractNumber int,
    Page int,
    LegalCompare bigint
);

CREATE TABLE Parties (
    PartyID int IDENTITY(1,1) PRIMARY KEY,
    DocumentID int,
    PartyName varchar(100),
    PartyType int,
    SortOrder int
);

CREATE TABLE PartyAddresses (
    PartyAddressID int IDENTITY(1,1) PRIMARY KEY,
    PartyID int,
    Address1 varchar(50),
    Address2 varchar(50),
    City varchar(50),
    State varchar(50),
    Zip varchar(50)
);

CREATE TABLE Customers (
    CustomerID int IDENTITY(1,1) PRIMARY KEY,
    Name varchar(50),
    Address1 varchar(50),
    Address2 varchar(50),
    City varchar(50),
    State varchar(2),
    Zip varchar(10),
    Credit decimal(18,2),
    Debit decimal(18,2),
    Active bit,
    PrintReturnLabels bit,
    ExternalID varchar(20)
);

CREATE TABLE RelatedDocs (
    RelationID int IDENTITY(1,1) PRIMARY KEY,
    RelatedDocID int,
    DocID int,
    RelatedDocNumber varchar(50),
    PartialRelease bit,
    FullRelease bit,
    Released bit
);

CREATE TABLE AssessorNumbers (
    AssessorNumberID int IDENTITY(1,1) PRIMARY KEY,
    DocID int,
    AssessorNumber varchar(50),
    FromReceipt bit
);

CREATE TABLE Images (
    ImageID int IDENTITY(1,1) PRIMARY KEY,
    DocID int,
    RelativePath varchar(255),
    FileName varchar(255),
    PageNumber int
);

CREATE TABLE Options (
    OptionID int IDENTITY(1,1) PRIMARY KEY,
    OptionKey varchar(50),
    OptionValue varchar(255)
);

CREATE TABLE Departments (
    DepartmentID int IDENTITY(1,1) PRIMARY KEY,
    DepartmentName varchar(50)
);

CREATE TABLE Users (
    UserID int IDENTITY(1,1) PRIMARY KEY,
    LoginName varchar(50)
);

CREATE TABLE States (
    StateID int IDENTITY(1,1) PRIMARY KEY,
    Abbreviation varchar(2),
    StateName varchar(50)
);

CREATE TABLE MarriageLicenses (
    LicenseID int IDENTITY(1,1) PRIMARY KEY,
    DocID int,
    ReceiptID int,
    LicenseNumber varchar(50),
    IssuedBy int,
    ApplicationDate datetime,
    IssuedByCounty varchar(50),
    CeremonyCounty varchar(50),
    CeremonyType varchar(50),
    RecordedDocID int,
    AreApplicantsRelated bit,
    HowRelated varchar(50),
    IssuedByTitle varchar(50),
    MarriageLocation varchar(50),
    CeremonyCity varchar(50),
    CeremonyState varchar(50),
    RecordeByTitle varchar(50),
    MarriageDate datetime,
    ResidenceStreet varchar(50),
    ResidenceCity varchar(50),
    ResidenceState int,
    ResidenceZip varchar(50),
    RecordedDate datetime
);

CREATE TABLE MarriageParties (
    PartyID int IDENTITY(1,1) PRIMARY KEY,
    LicenseID int,
    Type int,
    LastName varchar(50),
    FirstName varchar(50),
    MiddleName varchar(50),
    MarrigeCount int,
    CourtType varchar(50),
    ResidenceCounty varchar(50),
    BirthPlace varchar(50),
    RaceID int,
    DateEnded datetime,
    EndReasonID int,
    MaidenName varchar(50),
    MaritalStatus varchar(50),
    ProofDescription varchar(50),
    MaritalStatusID int,
    SSN varchar(50),
    PreviousMarriageLocation varchar(50),
    FatherBirthLocation varchar(50),
    FatherName varchar(50),
    FatherPOB int,
    MotherBirthLocation varchar(50),
    MotherName varchar(50),
    MotherPOB int,
    Street varchar(50),
    City varchar(50),
    State int,
    Zip varchar(50),
    AltCity varchar(50),
    AltCounty varchar(50),
    BirthName varchar(50),
    AltFirstName varchar(50),
    AltMiddleName varchar(50),
    AltLastName varchar(50),
    FelonyLocation varchar(50),
    HasFelonyConviction bit
);

CREATE TABLE MarriagePartyParents (
    ParentID int IDENTITY(1,1) PRIMARY KEY,
    PartyID int,
    FirstName varchar(50),
    MiddleName varchar(50),
    LastName varchar(50),
    Type int
);

CREATE TABLE MarriageWitnesses (
    WitnessID int IDENTITY(1,1) PRIMARY KEY,
    LicenseID int,
    Name varchar(50),
    Title varchar(50),
    Street varchar(50),
    Type int,
    CredentialsRecorded varchar(50)
);

CREATE TABLE MarriageEndReasons (
    EndReasonID int IDENTITY(1,1) PRIMARY KEY,
    Reason varchar(50),
    Active bit
);

CREATE TABLE MarriageRaces (
    RaceID int IDENTITY(1,1) PRIMARY KEY,
    Race varchar(50),
    Active bit
);
