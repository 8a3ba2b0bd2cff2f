Imports System.Configuration
Imports System.Data.Odbc

''' <summary>
''' One test a job that runs on this machine, through the main window's boxes, conversion list and
''' Convert button, against the SQL Server and ODBC stand-ins.
''' </summary>
Public Class JobTests

    ''' <summary>
    ''' Adds a department to a new destination and reads the list that leaving the destination box
    ''' fills. The expected list holds the added name and Recorder, which a new destination already
    ''' has. The added name comes first although Recorder has the lower ID (StorageTests finds it as
    ''' 1).
    ''' </summary>
    <Fact>
    Public Sub LeavingTheDestinationBoxListsItsDepartments()
        Dim db As String = NewDestination()
        Execute(db, "INSERT INTO Departments (DepartmentName) VALUES ('Marriage')")
        Dim items As New List(Of String)

        ' The controls are touched inside OnFormThread, and the items are copied to a local list
        ' there so the assertion can run after the delegate returns.
        OnFormThread(Sub()
                         Form.txtDestDatabase.Text = db
                         LeaveBox(Form.txtDestDatabase)
                         For Each item In Form.cboDepartments.Items
                             items.Add(item)
                         Next
                     End Sub)

        Assert.Equal({"Marriage", "Recorder"}, items)
    End Sub

    ''' <summary>
    ''' The expected rows map BookName, BookNo, LastPage and MaxPages to TypeName, CurrentBookName,
    ''' NextAvailPage and MaxPagesPerBook, in file order. The second row shows an empty LastPage
    ''' stored as 0 and an apostrophe kept in the name.
    ''' </summary>
    <Fact>
    Public Sub BookTypesFillsBookTypesFromDmbookCsv()
        Dim db As String = NewDestination()
        Dim folder As String = NewFolder()
        File.WriteAllText(Path.Combine(folder, "dmbook.csv"), "BookName,BookNo,LastPage,MaxPages" & vbLf & "Deeds,D12,57,500" & vbLf & "Plat's,P1,,100" & vbLf)

        Assert.Equal("Book Types conversion finished.", RunConversion("Book Types", folder, db))

        Assert.Equal({"Deeds|D12|57|500", "Plat's|P1|0|100"},
                     Rows(db, "SELECT TypeName, CurrentBookName, NextAvailPage, MaxPagesPerBook FROM BookTypes ORDER BY BookTypeID"))
    End Sub

    <Fact>
    Public Sub PartyAddressesGoToTheGranteeOfTheDocument()
        Dim db As String = NewDestination()
        Dim folder As String = NewFolder()
        ' Document 1 gets a grantor (PartyType 1, PartyID 1) and a grantee (PartyType 2, PartyID
        ' 2), and the address must land on PartyID 2.
        Execute(db, "INSERT INTO Documents (DocNumber) VALUES ('457')")
        Execute(db, "INSERT INTO Parties (DocumentID, PartyName, PartyType, SortOrder) VALUES (1, 'GRANTOR', 1, 1)")
        Execute(db, "INSERT INTO Parties (DocumentID, PartyName, PartyType, SortOrder) VALUES (1, 'GRANTEE', 2, 1)")
        ' "000457" finds the document numbered "457", and the nine-digit zip 584810123 is written
        ' as 58481-0123: five digits, a dash, then four. The "999" row matches no document and is
        ' logged instead.
        File.WriteAllText(Path.Combine(folder, "rcgrna.txt"), "DocNumber,GFlag,GRec,Addr1,Addr2,City,State,Zip" & vbLf &
                          "000457,1,1,12 Main St,Apt 2,Spiritwood,ND,584810123" & vbLf & "999,1,1,1 Elm St,,Minot,ND,58701" & vbLf)

        Assert.Equal("Party Addresses conversion finished.", RunConversion("Party Addresses", folder, db))

        Assert.Equal({"2|12 Main St|Apt 2|Spiritwood|ND|58481-0123"},
                     Rows(db, "SELECT PartyID, Address1, Address2, City, State, Zip FROM PartyAddresses"))
        Assert.Contains("Document 999 had no grantee in Document Pro.", LogText())
    End Sub

    <Fact>
    Public Sub ImagesCyririoWYFilesEachPageOfADepartmentFolderUnderDepartmentAndDay()
        Dim db As String = NewDestination()
        Dim folder As String = NewFolder()
        Dim dept As String = Path.Combine(folder, "Dept 1")
        Execute(db, "INSERT INTO Documents (DocNumber) VALUES ('D100')")
        Directory.CreateDirectory(dept)
        ' Each line has 18 comma-separated fields. The test fills the third with the document
        ' number, the seventeenth with a yyyyMMdd date and the last with the page file. The third
        ' line's date is left empty.
        File.WriteAllText(Path.Combine(dept, "ImgInfo.000"),
                          "1,2,D100,4,B1,6,P1,8,9,10,11,12,13,14,15,16,20030415,A1.TIF" & vbCrLf &
                          "1,2,D100,4,B1,6,P2,8,9,10,11,12,13,14,15,16,20030415,A2.TIF" & vbCrLf &
                          "1,2,D100,4,B1,6,P3,8,9,10,11,12,13,14,15,16,,A3.TIF" & vbCrLf)
        File.WriteAllText(Path.Combine(dept, "A1.TIF"), "page 1")
        File.WriteAllText(Path.Combine(dept, "A2.TIF"), "page 2")
        File.WriteAllText(Path.Combine(dept, "A3.TIF"), "page 3")

        ' The last argument names the folder holding the department folders, and the expected
        ' paths put the pages of "Dept 1" under Recorder, the department with ID 1.
        Assert.Equal("Images Cyririo WY conversion finished.", RunConversion("Images Cyririo WY", folder, db, folder))

        ' Pages go under the root in the single Options row, then Images, department, year,
        ' three-letter month and two-digit day. So 20030415 becomes 2003\Apr\15, and page 3's
        ' empty date falls back to 1900\Jan\01. File names are the document number, a dash and the
        ' page padded to four digits.
        Dim day As String = Path.Combine(Rows(db, "SELECT OptionValue FROM Options")(0), "Images", "Recorder", "2003", "Apr", "15")
        Assert.Equal("page 2", File.ReadAllText(Path.Combine(day, "D100-0002.tif")))
        ' Unlike the plain Images run below, where the source file stays, this conversion leaves
        ' no source page behind.
        Assert.False(File.Exists(Path.Combine(dept, "A1.TIF")))
        Assert.Equal({"1|Recorder\2003\Apr\15|D100-0001.tif|1", "1|Recorder\2003\Apr\15|D100-0002.tif|2", "1|Recorder\1900\Jan\01|D100-0003.tif|3"},
                     Rows(db, "SELECT DocID, RelativePath, FileName, PageNumber FROM Images ORDER BY PageNumber"))
    End Sub

    ''' <summary>
    ''' 12345678003.TIF splits into document 12345678 and page 3. With no such document, the run
    ''' creates it in department 1 and keys it in ConversionKey as added for images. It links it as
    ''' primary to an instrument coded CONV, logs a Created event, and files the page under the
    ''' 1900\Jan\01 fallback. A.TIF holds no number and is only logged.
    ''' </summary>
    <Fact>
    Public Sub ImagesCreatesTheMissingDocumentAndFilesThePage()
        Dim db As String = NewDestination()
        Dim folder As String = NewFolder()
        ' A new destination has no ConversionKey table (StorageTests sees HasKeyTable as False),
        ' so the test creates it.
        Execute(db, "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [AttachmentID] varchar(50))")
        File.WriteAllText(Path.Combine(folder, "12345678003.TIF"), "page 3")
        File.WriteAllText(Path.Combine(folder, "A.TIF"), "no number")

        Assert.Equal("Images conversion finished.", RunConversion("Images", "", db, folder))

        Dim day As String = Path.Combine(Rows(db, "SELECT OptionValue FROM Options")(0), "Images", "Recorder", "1900", "Jan", "01")
        Assert.Equal("page 3", File.ReadAllText(Path.Combine(day, "12345678-0003.tif")))
        ' The source file stays, as it does under the copy option that the copy-skip test
        ' restores.
        Assert.True(File.Exists(Path.Combine(folder, "12345678003.TIF")))
        Assert.Equal({"1|12345678|1"}, Rows(db, "SELECT DocID, DocNumber, DepartmentID FROM Documents"))
        Assert.Equal({"1|12345678|Added for images"}, Rows(db, "SELECT * FROM ConversionKey"))
        ' A new destination has no CONV instrument (StorageTests gets 0 for it), so the one joined
        ' here is created by the run.
        Assert.Equal({"1|1|1"}, Rows(db, "SELECT d.DocID, d.IsPrimary, i.InstrumentID FROM DocInstruments d JOIN Instruments i ON i.InstrumentID = d.InstrumentID AND i.Code = 'CONV'"))
        Assert.Equal({"Created|1"}, Rows(db, "SELECT Title, ItemID FROM EventLog"))
        Assert.Equal({"1|Recorder\1900\Jan\01|12345678-0003.tif|3"}, Rows(db, "SELECT DocID, RelativePath, FileName, PageNumber FROM Images"))
        Assert.Contains("Document 12345678 added", LogText())
        Assert.Contains("A.TIF file name holds no document number and page", LogText())
    End Sub

    ''' <summary>
    ''' Builds a source database holding three documents: the first has data in DOCUMENTDATA, and
    ''' the second has no data row. The third has NULL there and its data in DOCUMENTDATA2. The test
    ''' asserts only that the run reaches its finished message.
    ''' </summary>
    <Fact>
    Public Sub OracleDocumentsWalksTheDocumentsToTheEnd()
        Dim db As String = NewDestination()
        Dim source As String = "src" & Guid.NewGuid().ToString("N").Substring(0, 12)
        ' The {0} placeholder is emptied so the connection opens with no database selected. A
        ' random suffix keeps each run's database name unique, and every table below is qualified
        ' with it.
        Using con As New OdbcConnection(Replace(ConfigurationManager.AppSettings("OdbcConnectionString"), "{0}", "")), cmd = con.CreateCommand()
            con.Open()
            For Each statement In {"CREATE DATABASE " & source,
                             "CREATE TABLE " & source & ".DOCUMENT (DOCUMENTID varchar(20), DOCUMENTTITLE varchar(50), DOCUMENTFORMAT varchar(50), CREATEDBY varchar(20), MODIFIEDBY varchar(20), CREATEDATE datetime, MODIFICATIONDATE datetime)",
                             "CREATE TABLE " & source & ".DOCUMENTDATA (DOCUMENTID varchar(20), DOCUMENTDATA blob)",
                             "CREATE TABLE " & source & ".DOCUMENTDATA2 (DOCUMENTID varchar(20), DOCUMENTDATA blob)",
                             "INSERT INTO " & source & ".DOCUMENT VALUES ('1', 'Deed', 'application/idoc', 'docupro', 'nobody', '2008-05-29 10:15:00', '2008-05-30 11:00:00'), ('2', 'TN 1', 'application/idoc', 'docupro', 'docupro', '2008-05-29 10:15:00', '2008-05-29 10:15:00'), ('3', 'Plat', 'application/idoc', 'docupro', 'docupro', '2008-06-01 09:00:00', '2008-06-01 09:00:00')",
                             "INSERT INTO " & source & ".DOCUMENTDATA VALUES ('1', 'idoc 1'), ('3', NULL)",
                             "INSERT INTO " & source & ".DOCUMENTDATA2 VALUES ('3', 'idoc 3')"}
                cmd.CommandText = statement
                cmd.ExecuteNonQuery()
            Next
        End Using

        Assert.Equal("Oracle Documents conversion finished.", RunConversion("Oracle Documents", source, db))
    End Sub

    <Fact>
    Public Sub ImagesKeepsAnExistingPageOnCopySkipAndTakesTheFileOnMove()
        Dim db As String = NewDestination()
        Dim skipFolder As String = NewFolder(), moveFolder As String = NewFolder()
        ' Neither page file carries a date, so both land under the 1900\Jan\01 fallback, where the
        ' pre-placed page is written first.
        Dim day As String = Path.Combine(Rows(db, "SELECT OptionValue FROM Options")(0), "Images", "Recorder", "1900", "Jan", "01")
        Execute(db, "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [AttachmentID] varchar(50))")
        Directory.CreateDirectory(day)
        File.WriteAllText(Path.Combine(day, "11111111-0001.tif"), "kept")
        File.WriteAllText(Path.Combine(skipFolder, "11111111001.TIF"), "new")
        File.WriteAllText(Path.Combine(moveFolder, "22222222001.TIF"), "moved")

        ' The radio choice stays on the form after the test, so Finally sets copy back whatever
        ' the runs do.
        Try
            OnFormThread(Sub() Form.radCopySkip.Checked = True)
            RunConversion("Images", "", db, skipFolder)
            OnFormThread(Sub() Form.radMove.Checked = True)
            RunConversion("Images", "", db, moveFolder)
        Finally
            OnFormThread(Sub() Form.radCopy.Checked = True)
        End Try

        ' Copy-skip left the existing page untouched, while move wrote the new page and removed
        ' its source.
        Assert.Equal("kept", File.ReadAllText(Path.Combine(day, "11111111-0001.tif")))
        Assert.Equal("moved", File.ReadAllText(Path.Combine(day, "22222222-0001.tif")))
        Assert.False(File.Exists(Path.Combine(moveFolder, "22222222001.TIF")))
        ' Both runs add an Images row, so the skipped page is recorded even though its file was
        ' not replaced.
        Assert.Equal({"11111111-0001.tif", "22222222-0001.tif"}, Rows(db, "SELECT FileName FROM Images ORDER BY ImageID"))
    End Sub

End Class
