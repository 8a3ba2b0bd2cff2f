''' <summary>
''' One test a job for the OleDb conversions, through the main window's boxes, conversion list and
''' Convert button: the source box names an SQLite file holding the Access tables, which the OleDb
''' stand-in reads.
''' </summary>
Public Class OleDbJobTests

    ''' <summary>A new destination holding the documents, each keyed in ConversionKey under its number.</summary>
    Private Shared Function DestinationWith(ByVal ParamArray docNumbers() As String) As String
        ' Inserts the documents in argument order, each in department 1 and recorded 2003-04-15
        ' 10:30. In a new destination the i-th number therefore gets DocID i + 1, the ID written
        ' beside it in ConversionKey with an empty AttachmentID.
        Dim db As String = NewDestination()
        Execute(db, "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [AttachmentID] varchar(50))")
        For i As Integer = 0 To docNumbers.Length - 1
            ' The values after the SQL bind to @p0 and @p1 in order.
            Execute(db, "INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime) VALUES (@p0, 1, '2003-04-15 10:30:00')", docNumbers(i))
            Execute(db, "INSERT INTO ConversionKey VALUES (@p0, @p1, '')", i + 1, docNumbers(i))
        Next
        Return db
    End Function

    ''' <summary>
    ''' The destination already holds Deed coded DD. Source rows with a description are added in
    ''' order, and XX, lacking one, is skipped. D repeats the name Deed and is stored as "Deed (D)",
    ''' and Mortgage, with no code, gets an empty code.
    ''' </summary>
    <Fact>
    Public Sub InstrumentsStoresEachDescribedTypeAndTellsARepeatedNameByItsCode()
        Dim db As String = NewDestination()
        Execute(db, "INSERT INTO Instruments (Name, Code) VALUES ('Deed', 'DD')")
        Dim source As String = NewSource("CREATE TABLE RC47FILES_RCINT ([DOCUMENT TYPE CODE] text, [DOCUMENT TYPE DESCRIPTION] text)",
                                         "INSERT INTO RC47FILES_RCINT VALUES ('WD', 'Warranty Deed'), ('QC', 'Quit Claim Deed'), ('XX', NULL), ('D', 'Deed'), (NULL, 'Mortgage')")

        Assert.Equal("Instruments conversion finished.", RunConversion("Instruments", source, db))

        Assert.Equal({"Deed|DD", "Warranty Deed|WD", "Quit Claim Deed|QC", "Deed (D)|D", "Mortgage|"}, Rows(db, "SELECT Name, Code FROM Instruments ORDER BY InstrumentID"))
    End Sub

    ''' <summary>
    ''' City IDs follow code order MN, SW, ZZ rather than table order, and ZZ, with no description,
    ''' still becomes a city with an empty name. SW A joins Spiritwood (ID 2) through its CTY/TWP
    ''' code. Both later rows are skipped because Lakeview is already taken, even the one with the
    ''' new code B.
    ''' </summary>
    <Fact>
    Public Sub CitiesAndSubdivisionsAddsCodesCitiesThenSubdivisionsAndSkipsARepeatedName()
        Dim db As String = NewDestination()
        Dim source As String = NewSource("CREATE TABLE RC47FILES_ODTAD ([CODE] text, [ADDITIONAL CODE] text, [DESCRIPTION] text)",
                                         "CREATE TABLE RC47FILES_RCTAD ([CTY/TWP CODE] text, [CTY/TWP CODE ADDITIONAL] text, [CTY/TWP PLAT DESCRIPTION] text)",
                                         "CREATE TABLE RC47FILES_TRSTAD ([CTY/TWP CODE] text, [CTY/TWP CODE ADDITIONAL] text, [CTY/TWP PLAT DESCRIPTION] text)",
                                         "INSERT INTO RC47FILES_ODTAD VALUES ('SW', NULL, 'Spiritwood'), ('MN', NULL, 'Minot'), ('ZZ', NULL, NULL)",
                                         "INSERT INTO RC47FILES_RCTAD VALUES ('SW', 'A', 'Lakeview')",
                                         "INSERT INTO RC47FILES_TRSTAD VALUES ('SW', 'A', 'Lakeview'), ('SW', 'B', 'Lakeview')")

        Assert.Equal("Cities and Subdivisions conversion finished.", RunConversion("Cities and Subdivisions", source, db))

        Assert.Equal({"1|Minot|MN", "2|Spiritwood|SW", "3||ZZ"}, Rows(db, "SELECT CityID, CityName, CityCode FROM Cities ORDER BY CityID"))
        Assert.Equal({"2|A|Lakeview"}, Rows(db, "SELECT CityID, SubCode, SubdivisionName FROM Subdivisions"))
    End Sub

    ''' <summary>
    ''' D1 takes its date from RECORDING DATE and its time from TIME and AM/PM, so 20030415 with 230
    ''' PM gives 4/15/2003 2:30 PM. ReturnTo comes from COMPANY, and 587010123 becomes 58701-0123.
    ''' D2, all empty, gets 1/1/1900, consideration 0 and ReceiptID 0.
    ''' </summary>
    <Fact>
    Public Sub DocumentsKeysEachDocumentAndPostsAReceiptOnlyForAFee()
        Dim db As String = NewDestination()
        Dim source As String = NewSource("CREATE TABLE RC47FILES_RCHDR ([DOCUMENT #] text, [RECEIVE DATE] text, [AM/PM] text, [TIME] text, [RECORDING DATE] text, COMPANY text, " &
                                         "[ADDRESS 1] text, [ADDRESS 2] text, CITY text, STATE text, ZIP text, [INSTRUMENT TYPE] text, HDTXLN text, HDMATD text, HDINTR text, HDDUE text)",
                                         "INSERT INTO RC47FILES_RCHDR VALUES ('D1', '20030414', 'PM', '230', '20030415', 'First Bank', '1 Main St', NULL, 'Minot', 'ND', '587010123', 'WD', '1500.50', '20100101', '6.5', '25'), " &
                                         "('D2', NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, NULL, 'WD', NULL, NULL, NULL, NULL)")

        Assert.Equal("Documents conversion finished.", RunConversion("Documents", source, db))

        Assert.Equal({"1|D1|1500.5|First Bank|58701-0123|1", "2|D2|0|||0"}, Rows(db, "SELECT DocID, DocNumber, Consideration, ReturnTo, ReturnZip, ReceiptID FROM Documents ORDER BY DocID"))
        Assert.Equal(#4/15/2003 2:30:00 PM#, CDate(Rows(db, "SELECT RecordDateTime FROM Documents WHERE DocID = 1")(0)))
        Assert.Equal(#1/1/1900#, CDate(Rows(db, "SELECT RecordDateTime FROM Documents WHERE DocID = 2")(0)))
        Assert.Equal({"1|D1|", "2|D2|"}, Rows(db, "SELECT * FROM ConversionKey ORDER BY DocID"))
        ' No instrument coded WD exists, so the first document adds one (ID 1, logged) and both
        ' documents link to it.
        Assert.Equal({"1|1|WD", "2|1|WD"}, Rows(db, "SELECT d.DocID, d.InstrumentID, i.Code FROM DocInstruments d JOIN Instruments i ON i.InstrumentID = d.InstrumentID ORDER BY d.DocID"))
        ' A receipt is posted for D1 alone, whose HDDUE is 25. The first receipt is numbered
        ' CO000001 and carries two transactions: a charge of -25 on account 1 and a cash payment
        ' of 25 on account 0.
        Assert.Equal({"1|CO000001|25"}, Rows(db, "SELECT ReceiptID, ReceiptNumber, Amount FROM Receipts"))
        Assert.Equal({"1|1|1|1|-25|Charge", "1|1|1|0|25|Cash"}, Rows(db, "SELECT ReceiptID, ReceiptItemID, DocID, AccountID, Amount, PaymentType FROM Transactions ORDER BY TransactionID"))
        Assert.Contains("D1> Instrument not found. Added new instrument using code WD", LogText())
    End Sub

    ''' <summary>
    ''' A100 already has a Legals row at Sort 1, and no second row is added. Its Notes become the
    ''' description lines ordered by RECORD #, each trimmed, with the repeated record 1 line kept
    ''' once. They are joined by Environment.NewLine: "LOT 1" then "BLK 2".
    ''' </summary>
    <Fact>
    Public Sub LegalNotesJoinsTheDescriptionLinesOfEachDocumentInRecordOrder()
        Dim db As String = DestinationWith("A100")
        Execute(db, "INSERT INTO Legals (DocID, Sort, Legal) VALUES (1, 1, 'NE4')")
        Dim source As String = NewSource("CREATE TABLE RC47FILES_RCDSC ([DOCUMENT] text, [RECORD #] int, [LEGAL DESCRIPTION] text)",
                                         "INSERT INTO RC47FILES_RCDSC VALUES ('A100', 2, 'BLK 2'), ('A100', 1, 'LOT 1 '), ('A100', 1, 'LOT 1 ')")

        Assert.Equal("Legal Notes conversion finished.", RunConversion("Legal Notes", source, db))

        Assert.Equal({"LOT 1" & Environment.NewLine & "BLK 2"}, Rows(db, "SELECT Notes FROM Legals"))
    End Sub

    ''' <summary>
    ''' The test adds CityCode itself so it can seed the SW city with subdivision A. A100's legal
    ''' gets that city and subdivision, both ID 1, and is logged. The legal of 0X140350 keeps null
    ''' IDs although its source row names the same codes.
    ''' </summary>
    <Fact>
    Public Sub SpiritwoodLegalsSetsCityAndSubdivisionButLeavesTheExcludedDocuments()
        Dim db As String = NewDestination()
        Execute(db, "ALTER TABLE Cities ADD CityCode varchar(10)")
        Execute(db, "INSERT INTO Cities (CityName, CityCode) VALUES ('Spiritwood', 'SW')")
        Execute(db, "INSERT INTO Subdivisions (CityID, SubCode, SubdivisionName) VALUES (1, 'A', 'Lakeview')")
        Execute(db, "INSERT INTO Documents (DocNumber) VALUES ('A100')")
        Execute(db, "INSERT INTO Documents (DocNumber) VALUES ('0X140350')")
        Execute(db, "INSERT INTO Legals (DocID, Sort) VALUES (1, 1)")
        Execute(db, "INSERT INTO Legals (DocID, Sort) VALUES (2, 1)")
        Dim source As String = NewSource("CREATE TABLE RC47FILES_RCDTL_Spiritwood ([DOCUMENT #] text, [RECORD #] text, [CTY/TWP (OLD)] text, [SUBDIVISION (OLD)] text)",
                                         "INSERT INTO RC47FILES_RCDTL_Spiritwood VALUES ('A100', '1', 'SW', 'A'), ('0X140350', '1', 'SW', 'A')")

        Assert.Equal("Spiritwood Legals conversion finished.", RunConversion("Spiritwood Legals", source, db))

        Assert.Equal({"1|1|1", "2||"}, Rows(db, "SELECT DocID, CityID, SubdivisionID FROM Legals ORDER BY DocID"))
        Assert.Contains("A100> Updated legals for SW A Sort 1", LogText())
    End Sub

    ''' <summary>
    ''' DocIDs are 1 for 0X176043 and 2 for 0X1, and each detail row becomes a legal numbered per
    ''' document in source order. Section 5 is stored as "05" and section 0 as empty, and NE and SW
    ''' gain a trailing 4. SW with subdivision A gives city 1 and subdivision 1, no ADDITIONAL code
    ''' gives subdivision 0, and no CTY/TWP gives city 0.
    ''' </summary>
    <Fact>
    Public Sub LegalsStoresTheCleanedLegalsOfEachDocumentInSortOrderWithTheirPatternAndNotes()
        Dim db As String = DestinationWith("0X176043", "0X1")
        Execute(db, "ALTER TABLE Cities ADD CityCode varchar(10)")
        Execute(db, "INSERT INTO Cities (CityName, CityCode) VALUES ('Spiritwood', 'SW')")
        Execute(db, "INSERT INTO Subdivisions (CityID, SubCode, SubdivisionName) VALUES (1, 'A', 'Lakeview')")
        Dim source As String = NewSource("CREATE TABLE RC47FILES_RCDTL ([DOCUMENT #] text, [SECTION] text, [TOWNSHIP] text, [RANGE] text, [LEGAL] text, [CTY/TWP] text, [CTY/TWP ADDITIONAL] text, [BLOCK] text, [LOT] text)",
                                         "CREATE TABLE RC47FILES_RCDSC ([DOCUMENT] text, [RECORD #] int, [LEGAL DESCRIPTION] text)",
                                         "INSERT INTO RC47FILES_RCDTL VALUES ('0X176043', '5', '152', '70', 'NE', 'SW', 'A', '2', '1'), ('0X176043', '0', '152', '70', 'SW', 'SW', NULL, NULL, NULL), ('0X1', '6', '1', '1', 'NE', NULL, NULL, NULL, NULL), ('0X2', '6', '1', '1', 'NE', NULL, NULL, NULL, NULL)",
                                         "INSERT INTO RC47FILES_RCDSC VALUES ('0X1', 1, 'LOT 1'), ('0X176043', 1, 'LOT 2'), ('0X176043', 2, 'BLK 3')")

        Assert.Equal("Legals conversion finished.", RunConversion("Legals", source, db))

        ' Every legal of a document carries that document's description lines joined in record
        ' order, so both legals of 0X176043 hold "LOT 2" and "BLK 3". LegalCompare differs with
        ' the quarter: NE4 gives 4042322160, the decimal form of &HF0F0F0F0. 0X2 has no document
        ' and only produces the log line.
        Assert.Equal({"2|1|0|0||06|1|1|NE4|4042322160|LOT 1", "1|1|1|1|2|05|152|70|NE4|4042322160|LOT 2" & Environment.NewLine & "BLK 3",
                      "1|2|1|0|||152|70|SW4|" & &HF0F0F0F00000000L & "|LOT 2" & Environment.NewLine & "BLK 3"},
                     Rows(db, "SELECT DocID, Sort, CityID, SubdivisionID, Block, Sec, Twp, Rge, Legal, LegalCompare, Notes FROM Legals ORDER BY Sort, DocID DESC"))
        Assert.Contains("Document 0X2 not found for legal entry", LogText())
    End Sub

    ''' <summary>
    ''' Grantors (flag 0) are stored before grantees (flag 1), though the grantee row comes second
    ''' in the source. PartyType is 1 or 2, and SortOrder counts within each type per document, so
    ''' the two grantors get 1 and 2. The second grantor's trailing space is trimmed, and B9, having
    ''' no document, is logged.
    ''' </summary>
    <Fact>
    Public Sub PartiesStoresGrantorsThenGranteesNumberedPerDocumentAndLogsAMissingDocument()
        Dim db As String = DestinationWith("A100")
        Dim source As String = NewSource("CREATE TABLE RC47FILES_RCGRN ([DOCUMENT #] text, [GRANTOR/GRANTEE NAME] text, [0=GRANTOR / 1=GRANTEE] text)",
                                         "INSERT INTO RC47FILES_RCGRN VALUES ('A100', 'SMITH JOHN', '0'), ('A100', 'FIRST BANK', '1'), ('A100', 'SMITH MARY ', '0'), ('B9', 'NOBODY', '1')")

        Assert.Equal("Parties conversion finished.", RunConversion("Parties", source, db))

        Assert.Equal({"1|SMITH JOHN|1|1", "1|SMITH MARY|1|2", "1|FIRST BANK|2|1"}, Rows(db, "SELECT DocumentID, PartyName, PartyType, SortOrder FROM Parties ORDER BY PartyID"))
        Assert.Contains("Document B9 not found for grantee NOBODY", LogText())
    End Sub

    ''' <summary>
    ''' doc_no 7 links the source tables, and DOC maps it to M1, which names the destination
    ''' document and the license number. The marriage date comes from EffectDate 03/06/2004, and
    ''' Ceremony: County fills IssuedByCounty.
    ''' </summary>
    <Fact>
    Public Sub MarriageLicensesStoresTheLicenseItsApplicantsParentsWitnessesAndOfficiant()
        Dim db As String = NewDestination()
        Execute(db, "INSERT INTO Documents (DocNumber) VALUES ('M1')")
        ' Builds the custom table's columns: the shared ceremony, post-marriage, witness and
        ' official columns, then twelve prefixed columns and three post-marriage name columns for
        ' each of Bride and Groom.
        Dim columns As New List(Of String) From {"Ceremony: Type (Religious or Civil)", "Relationship", "Ceremony: County", "Ceremony: City, Village, or Town",
            "Post Marriage: Street Address", "Post Marriage: City", "Post Marriage: State", "Post Marriage: Zipcode", "Witness 1", "Witness 2",
            "Official 1: Name", "Official 1: Title", "Official 1: Address", "Official 1: Credentials Stored At"}
        For Each applicant In {"Bride", "Groom"}
            For Each column In {"Residence County", "Birth City", "Race", "Number of Previous Marriages (1,2,3,...)", "Last Marriage: End Date (MM/DD/YYYY)",
                                "Last Marriage: Death, Dissolution or Invalidity", "Last Marriage: County", "Previous Last Name", "Previous First Name",
                                "Previous Middle Name", "Felon Indicator (Y/N)", "Felony Jurisdiction"}
                columns.Add(applicant & ": " & column)
            Next
            For Each column In {"Last Name", "First Name", "Middle Name"}
                columns.Add("Post Marriage: " & applicant & ": " & column)
            Next
        Next
        Dim source As String = NewSource("CREATE TABLE VS_Marriage_Custom (doc_no int, [" & String.Join("] text, [", columns) & "] text)",
                                         "INSERT INTO VS_Marriage_Custom (doc_no, [Relationship], [Ceremony: County], [Bride: Race], [Bride: Number of Previous Marriages (1,2,3,...)], " &
                                         "[Bride: Last Marriage: Death, Dissolution or Invalidity], [Bride: Previous Last Name], [Post Marriage: Bride: Last Name], [Post Marriage: Bride: First Name], " &
                                         "[Groom: Race], [Post Marriage: Groom: Last Name], [Post Marriage: Groom: First Name], [Witness 1], [Official 1: Name], [Official 1: Credentials Stored At]) " &
                                         "VALUES (7, 'NONE', 'Ward', 'White', '1', 'Death', 'Olson', 'Berg', 'Anna', 'White', 'Berg', 'Nils', 'Eva Lund', 'Rev. Dahl', 'Minot')",
                                         "CREATE TABLE VS_Marriage (doc_no int, ApplDate text, IssueDate text, ExpireDate text, EffectDate text)",
                                         "INSERT INTO VS_Marriage VALUES (7, '02/14/2004', '02/15/2004', '05/15/2004', '03/06/2004')",
                                         "CREATE TABLE DOC (doc_no int, user_doc_no text, recorded_date text)",
                                         "INSERT INTO DOC VALUES (7, 'M1', '03/10/2004')",
                                         "CREATE TABLE VS_PARTY_PARENTS (doc_no int, section int, rec_type text, FirstName text, MiddleName text, LastName text)",
                                         "INSERT INTO VS_PARTY_PARENTS VALUES (7, 2, 'F', 'Per', NULL, 'Olson'), (7, 2, 'M', 'Kari', NULL, NULL), (7, 1, 'M', 'Liv', 'A', 'Berg'), (8, 1, 'F', 'Ole', NULL, 'Moe')")

        Assert.Equal("Marriage Licenses conversion finished.", RunConversion("Marriage Licenses", source, db))

        ' Relationship NONE gives AreApplicantsRelated 0 with an empty HowRelated.
        Assert.Equal({"1|1|M1|Ward|0|"}, Rows(db, "SELECT LicenseID, DocID, LicenseNumber, IssuedByCounty, AreApplicantsRelated, HowRelated FROM MarriageLicenses"))
        Assert.Equal(#3/6/2004#, CDate(Rows(db, "SELECT MarriageDate FROM MarriageLicenses")(0)))
        ' The bride is party 1 with Type 2 and the groom party 2 with Type 1. The bride's LastName
        ' is her previous last name, while the groom, having none, keeps his post-marriage one.
        ' MarrigeCount is previous marriages plus one (1 gives 2, empty gives 1). Both races are
        ' White and share race 1, and the groom's empty end reason still gets row 2.
        Assert.Equal({"1|1|2|Olson|Anna|2|1|1", "2|1|1|Berg|Nils|1|1|2"}, Rows(db, "SELECT PartyID, LicenseID, Type, LastName, FirstName, MarrigeCount, RaceID, EndReasonID FROM MarriageParties ORDER BY PartyID"))
        Assert.Equal({"1|White|1"}, Rows(db, "SELECT RaceID, Race, Active FROM MarriageRaces"))
        Assert.Equal({"Death", ""}, Rows(db, "SELECT Reason FROM MarriageEndReasons ORDER BY EndReasonID"))
        ' Parent section 2 belongs to the bride (party 1) and section 1 to the groom (party 2).
        ' rec_type F is stored as Type 1 and M as Type 2. The section 2 mother, who has no last
        ' name, and the doc_no 8 row are not stored.
        Assert.Equal({"1|Per|Olson|1", "2|Liv|Berg|2"}, Rows(db, "SELECT PartyID, FirstName, LastName, Type FROM MarriagePartyParents ORDER BY ParentID"))
        ' Witness 1 is stored as Type 1 and the official as Type 4 with the credentials location,
        ' and the empty Witness 2 adds no row.
        Assert.Equal({"1|Eva Lund|1|", "1|Rev. Dahl|4|Minot"}, Rows(db, "SELECT LicenseID, Name, Type, CredentialsRecorded FROM MarriageWitnesses ORDER BY WitnessID"))
    End Sub

    ''' <summary>
    ''' A nine-digit zip is written as five digits, a dash and four, while the seven-digit 5870112
    ''' is stored as given and logged. Both rows get Active 1, and ExternalID comes from the
    ''' institution code, empty when null.
    ''' </summary>
    <Fact>
    Public Sub CustomersWritesZipPlusFourAndLogsAZipOfAnotherLength()
        Dim db As String = NewDestination()
        Dim source As String = NewSource("CREATE TABLE RC47FILES_RCABR ([FINANCIAL INSTITUTION NAME] text, [ADDRESS 1] text, [ADDRESS 2] text, CITY text, STATE text, ZIP text, [FINANCIAL INSTITUTION CODE] text)",
                                         "INSERT INTO RC47FILES_RCABR VALUES ('First Bank', '1 Main St', NULL, 'Minot', 'ND', '587010123', 'FB1'), ('Farm Credit', NULL, NULL, NULL, NULL, '5870112', NULL)")

        Assert.Equal("Customers conversion finished.", RunConversion("Customers", source, db))

        Assert.Equal({"First Bank|1 Main St||Minot|ND|58701-0123|1|FB1", "Farm Credit|||||5870112|1|"},
                     Rows(db, "SELECT Name, Address1, Address2, City, State, Zip, Active, ExternalID FROM Customers ORDER BY CustomerID"))
        Assert.Contains("Invalid zip code 5870112 for Farm Credit", LogText())
    End Sub

    ''' <summary>
    ''' A100 to A200 links DocID 1 to 2 with no number, and OLD9, not found, keeps RelatedDocID 0
    ''' and its number. A300 with a null reference stores an empty number rather than the previous
    ''' row's OLD9. B9, with no document, adds no row.
    ''' </summary>
    <Fact>
    Public Sub RelatedDocsLinksAFoundDocumentKeepsTheNumberOfAMissingOneAndResetsItForEachRow()
        Dim db As String = DestinationWith("A100", "A200", "A300")
        Dim source As String = NewSource("CREATE TABLE RC47FILES_RCX11 ([CROSS REFERENCE] text, [CROSS REFERENCE #] text)",
                                         "INSERT INTO RC47FILES_RCX11 VALUES ('A100', 'A200'), ('A100', 'OLD9'), ('A300', NULL), ('B9', 'A100')")

        Assert.Equal("Related Docs conversion finished.", RunConversion("Related Docs", source, db))

        Assert.Equal({"1|2|", "1|0|OLD9", "3|0|"}, Rows(db, "SELECT DocID, RelatedDocID, RelatedDocNumber FROM RelatedDocs ORDER BY RelationID"))
    End Sub

    ''' <summary>
    ''' "000" counts as a zero parcel and is skipped, 12-345 is stored with FromReceipt 0, and B9 is
    ''' logged for lacking a document.
    ''' </summary>
    <Fact>
    Public Sub AssessorNumbersSkipsAZeroParcelAndLogsAMissingDocument()
        Dim db As String = DestinationWith("A100")
        Dim source As String = NewSource("CREATE TABLE RC47FILES_RCPCX ([DOCUMENT #] text, [PARCEL #] text)",
                                         "INSERT INTO RC47FILES_RCPCX VALUES ('A100', '12-345'), ('A100', '000'), ('B9', '77')")

        Assert.Equal("Assessor Numbers conversion finished.", RunConversion("Assessor Numbers", source, db))

        Assert.Equal({"1|12-345|0"}, Rows(db, "SELECT DocID, AssessorNumber, FromReceipt FROM AssessorNumbers"))
        Assert.Contains("DocNumber B9 no document found for parcel 77.", LogText())
    End Sub

    ''' <summary>
    ''' Page files sit under the image folder at the eight-digit StorageRevLocationSubID, then GUID
    ''' plus .FDD, then the eight-digit StorageRev plus .REV, then Files. Here 42 and 3 give
    ''' 00000042\G1.FDD\00000003.REV\Files.
    ''' </summary>
    <Fact>
    Public Sub ImagesRalvonixFilesThePagesOfTheActiveRevisionUnderDepartmentAndDay()
        Dim db As String = DestinationWith("D100")
        Dim images As String = NewFolder()
        Dim files As String = Path.Combine(images, "00000042", "G1.FDD", "00000003.REV", "Files")
        Directory.CreateDirectory(files)
        File.WriteAllText(Path.Combine(files, "a.TIF"), "page 1")
        File.WriteAllText(Path.Combine(files, "b.TIF"), "page 2")
        ' G1's active revision 2 supplies the pages and its revision 1 row is ignored. Pages are
        ' stored in PageNo order although page 2 is listed first, and with CreatedOn null they are
        ' filed under the document's 2003-04-15 record date. D999 has no destination document and
        ' is logged.
        Dim source As String = NewSource("CREATE TABLE FD_Documents (FD_BEE5029A text, GUID text, ActRevision int, StorageRevLocationSubID int, StorageRev int)",
                                         "CREATE TABLE FD_Images (DocGUID text, RevNo int, SourceFileName text, PageNo int, CreatedOn text)",
                                         "INSERT INTO FD_Documents VALUES ('D100', 'G1', 2, 42, 3), ('D999', 'G9', 1, 42, 3)",
                                         "INSERT INTO FD_Images VALUES ('G1', 2, 'b.TIF', 2, NULL), ('G1', 2, 'a.TIF', 1, NULL), ('G1', 1, 'a.TIF', 9, NULL), ('G9', 1, 'c.TIF', 1, NULL)")

        Assert.Equal("Images Ralvonix conversion finished.", RunConversion("Images Ralvonix", source, db, images))

        Dim day As String = Path.Combine(Rows(db, "SELECT OptionValue FROM Options")(0), "Images", "Recorder", "2003", "Apr", "15")
        Assert.Equal("page 2", File.ReadAllText(Path.Combine(day, "D100-0002.tif")))
        Assert.Equal({"1|Recorder\2003\Apr\15|D100-0001.tif|1", "1|Recorder\2003\Apr\15|D100-0002.tif|2"},
                     Rows(db, "SELECT DocID, RelativePath, FileName, PageNumber FROM Images ORDER BY ImageID"))
        Assert.Contains("D999 no document found for image file c.TIF PageNo 1", LogText())
    End Sub

End Class
