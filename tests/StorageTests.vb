Imports System.Data.SqlClient
Imports ConversionStorage
Imports ConversionStorage.Domain

''' <summary>
''' The helpers of modConversion, the storage library's stores and the destination schema,
''' against the SQL Server stand-in.
''' </summary>
Public Class StorageTests

    ''' <summary>
    ''' Two documents share the number O'Brien 1, in departments 1 and 2. GetDocID answers 1 without
    ''' a department, 2 with department 2 and 0 with 3. For document 2, GetPartyID answers the
    ''' grantee's PartyID 2 when given 1 and 0 when given 2. A new destination answers 1 for
    ''' Recorder and docupro, and 0 for ND and receipts.
    ''' </summary>
    <Fact>
    Public Sub LookupsAnswerTheMatchingIDOrZero()
        Dim db As String = NewDestination()
        ' The doubled apostrophe stores a single one, the form SqlSafe produces, while the lookups
        ' take the plain name.
        Execute(db, "INSERT INTO Documents (DocNumber, DepartmentID, RecordDateTime) VALUES ('O''Brien 1', 1, '2003-04-15 10:30:00')")
        Execute(db, "INSERT INTO Documents (DocNumber, DepartmentID) VALUES ('O''Brien 1', 2)")
        Execute(db, "INSERT INTO Parties (DocumentID, PartyName, PartyType, SortOrder) VALUES (2, 'GRANTOR', 1, 1)")
        Execute(db, "INSERT INTO Parties (DocumentID, PartyName, PartyType, SortOrder) VALUES (2, 'GRANTEE', 2, 1)")
        Execute(db, "INSERT INTO Instruments (Name, Code) VALUES ('Deed', 'WD')")

        Using con As New SqlConnection(ConnectionString(db))
            con.Open()
            Assert.Equal("O''Brien", SqlSafe("O'Brien"))
            Assert.Equal(1, GetDocID(con, "O'Brien 1"))
            Assert.Equal(2, GetDocID(con, "O'Brien 1", 2))
            Assert.Equal(0, GetDocID(con, "O'Brien 1", 3))
            Assert.Equal(#4/15/2003 10:30:00 AM#, CDate(GetRecordDate(con, 1)))
            Assert.Equal(2, GetPartyID(con, 2, 1))
            Assert.Equal(0, GetPartyID(con, 2, 2))
            Assert.Equal(1, GetInstIDByCode(con, "WD"))
            Assert.Equal(0, GetInstIDByCode(con, "CONV"))
            Assert.Equal(1, GetDepartmentID(con, "Recorder"))
            Assert.Equal(1, GetUserID(con, "docupro"))
            Assert.Equal(0, GetStateID(con, "ND"))
            Assert.Equal(0, GetReceiptCount(con))

            ' HasKeyTable turns True on the same open connection once the table exists. GetKeyId
            ' answers the DocID stored for a DocumentID, 2 for 0X1, and 0 for an unknown one.
            Assert.False(HasKeyTable(con))
            Execute(db, "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [AttachmentID] varchar(50))")
            Execute(db, "INSERT INTO ConversionKey VALUES (2, '0X1', '')")
            Assert.True(HasKeyTable(con))
            Assert.Equal(2, GetKeyId(con, "0X1"))
            Assert.Equal(0, GetKeyId(con, "0X2"))
        End Using
    End Sub

    ''' <summary>
    ''' Two StoreDocument calls leave IDENT_CURRENT at 2, and DocDate, never set, reads back empty.
    ''' LegalSort is stored as Sort, and &amp;HF0F0F0F0 reads back as 4042322160.
    ''' ItemTypeEnum.Document is stored as 2, and an unset WorkStation as empty.
    ''' </summary>
    <Fact>
    Public Sub StoresWriteRowsThatIdentCurrentThenNames()
        Dim db As String = NewDestination()
        ' The stores take their connection from DataController.ConnectionString, set here before
        ' the first call.
        DataController.ConnectionString = ConnectionString(db)

        DataController.Documents.StoreDocument(New Document With {.DocNum = "D1", .DeptID = 1, .RecDateTime = #4/15/2003#, .DateCreated = #5/1/2020#, .DateModified = #5/1/2020#, .Consideration = 12.5D, .ReturnTo = "Bank"})
        DataController.Documents.StoreDocument(New Document With {.DocNum = "D2", .DeptID = 1, .RecDateTime = #4/15/2003#, .DateCreated = #5/1/2020#, .DateModified = #5/1/2020#})
        DataController.Legals.StoreLegal(New Legal With {.DocID = 2, .LegalSort = 3, .Legal = "NE4", .LegalCompare = &HF0F0F0F0L})
        DataController.EventLogProvider.StoreEventLogs(New List(Of EventLog) From {
            New EventLog With {.Title = "Converted", .ItemType = ItemTypeEnum.Document, .ItemID = 2, .EventDateTime = #5/1/2020#, .WorkStation = "PC1"},
            New EventLog With {.Title = "Created", .ItemType = ItemTypeEnum.Document, .ItemID = 2, .EventDateTime = #5/1/2020#}})

        Using con As New SqlConnection(ConnectionString(db)), cmd As New SqlCommand("SELECT IDENT_CURRENT('Documents')", con)
            con.Open()
            Assert.Equal(2, CInt(cmd.ExecuteScalar()))
        End Using
        Assert.Equal({"D1|1|12.5|Bank|"}, Rows(db, "SELECT DocNumber, DepartmentID, Consideration, ReturnTo, DocDate FROM Documents WHERE DocID = 1"))
        Assert.Equal(#4/15/2003#, CDate(Rows(db, "SELECT RecordDateTime FROM Documents WHERE DocID = 1")(0)))
        Assert.Equal(#5/1/2020#, CDate(Rows(db, "SELECT CreateDateTime FROM Documents WHERE DocID = 1")(0)))
        Assert.Equal({"2|3|NE4|4042322160"}, Rows(db, "SELECT DocID, Sort, Legal, LegalCompare FROM Legals"))
        Assert.Equal({"Converted|2|2|PC1", "Created|2|2|"}, Rows(db, "SELECT Title, ItemType, ItemID, Workstation FROM EventLog"))
    End Sub

End Class
