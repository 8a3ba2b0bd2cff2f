''' <summary>
''' The rules that the OleDb conversions rest on: the cleaners, FormatRCLegals and ConvertDataType.
''' The cleaners log through the program's window, so they run on the form thread.
''' </summary>
Public Class CleanerTests

    ''' <summary>
    ''' Pairs the arguments as name, value, name, value into entries that have only FieldName and
    ''' SingleValue set; an odd count throws IndexOutOfRangeException, because the last name's value
    ''' is read at i + 1.
    ''' </summary>
    Private Shared Function Fields(ParamArray nameValues() As String) As List(Of DirtyFieldData)
        Dim list As New List(Of DirtyFieldData)
        For i As Integer = 0 To nameValues.Length - 1 Step 2
            list.Add(New DirtyFieldData With {.FieldName = nameValues(i), .SingleValue = nameValues(i + 1)})
        Next
        Return list
    End Function

    <Fact>
    Public Sub DocumentTextCleanerLogsAndClearsAnInvalidDocumentDate()
        Dim doc As CleanedUpDocument = Nothing
        OnFormThread(Sub() doc = DocumentTextCleaner.Clean(Fields("DocNumber", "D7", "DocumentDate", "13/45/2003", "RecordDate", "04/15/2003 9:30:00 AM")))

        ' 13/45/2003 is no valid date, so the test expects DocDate to be Nothing while RecordDate
        ' still gives a full date and time, and it expects the log to name D7 with the rejected
        ' text.
        Assert.Null(doc.DocDate)
        Assert.Equal(#4/15/2003 9:30:00 AM#, doc.RecordDateTime)
        Assert.Contains("D7> Invalid document date 13/45/2003", LogText())
    End Sub

    <Fact>
    Public Sub DocumentTextCleanerDefaultsAnEarlyRecordDateFormatsTheZipAndCutsTheReturnName()
        Dim doc As CleanedUpDocument = Nothing
        OnFormThread(Sub() doc = DocumentTextCleaner.Clean(Fields("DocNumber", "D8", "RecordDate", "06/01/1700 ", "ReturnZip", "584810123", "ReturnTo", New String("R"c, 60))))

        ' The 1700 date, trailing space included, is expected to become 1 January 1900, the
        ' nine-digit zip to be written 5-4 with a hyphen, and the 60-character name to be cut to
        ' 50 and logged in full.
        Assert.Equal(#1/1/1900#, doc.RecordDateTime)
        Assert.Equal("58481-0123", doc.ReturnZip)
        Assert.Equal(New String("R"c, 50), doc.ReturnTo)
        Assert.Contains("D8> truncating return name " & New String("R"c, 60), LogText())
    End Sub

    <Fact>
    Public Sub LegalTextCleanerNormalisesTownshipRangeSectionAndWritesTheLegalInAliquotNotation()
        Dim legal As CleanedUpLegal = Nothing
        OnFormThread(Sub() legal = LegalTextCleaner.Clean(Fields("DocNumber", "D9", "Twp", "007", "Rge", "000", "Sec", "5", "Block", "ABCD", "Legal", "NENW  N LOT")))

        ' Twp is expected to lose its leading zeros, a Rge of 000 to become empty, Sec to be
        ' padded to two digits and Block cut to three. In Legal each quarter gets a 4 and the half
        ' a 2, the parts are joined by comma and space with no empty part from the double space,
        ' and LOT is kept but logged.
        Assert.Equal("7", legal.Twp)
        Assert.Equal("", legal.Rge)
        Assert.Equal("05", legal.Sec)
        Assert.Equal("ABC", legal.Block)
        Assert.Equal("NE4NW4, N2, LOT", legal.Legal)
        Assert.Contains("D9> legal part not in quarter notation, kept as is LOT", LogText())

        ' Without a DocNumber, a three-digit Sec is cut to two, and QtrQtr then Qtr come ahead of
        ' the Legal text: SW, NE and N give SW4NE4, N2.
        OnFormThread(Sub() legal = LegalTextCleaner.Clean(Fields("Sec", "123", "QtrQtr", "SW", "Qtr", "NE", "Legal", "N", "SurveyName", "Smith Survey")))
        Assert.Equal("12", legal.Sec)
        Assert.Equal("SW4NE4, N2", legal.Legal)
        Assert.Equal("Smith Survey", legal.SurveyName)
    End Sub

    <Fact>
    Public Sub InstrumentAndCustomerCleanersCutToTheirColumnWidths()
        Dim instrument As CleanedUpInstrument = Nothing
        Dim customer As CleanedUpCustomer = Nothing
        OnFormThread(Sub()
                         instrument = InstrumentTextCleaner.Clean(Fields("InstrumentName", New String("N"c, 55), "InstrumentCode", "ABCDEFGHIJKLMNOPQ"))
                         customer = CustomerTextCleaner.Clean(Fields("CustomerName", "First Bank", "State", "NDX", "ExternalID", New String("9"c, 25)))
                     End Sub)

        ' Expected widths are 50 for the instrument name, 15 for its code, 2 for the state and 20
        ' for the external id; the customer's log line is keyed by its name.
        Assert.Equal(New String("N"c, 50), instrument.InstName)
        Assert.Equal("ABCDEFGHIJKLMNO", instrument.InstCode)
        Assert.Equal("ND", customer.State)
        Assert.Equal(New String("9"c, 20), customer.ExternalID)
        Assert.Contains("First Bank> truncating state NDX", LogText())
    End Sub

    <Fact>
    Public Sub PartyTextCleanerMapsThePartyAndCutsItsName()
        Dim party As CleanedUpParty = Nothing
        Dim longName As String = New String("P"c, 101)
        OnFormThread(Sub() party = PartyTextCleaner.Clean(Fields("DocNumber", "D11", "PartyName", longName, "SortOrder", "3", "PartyType", "2")))

        ' The 101 characters are cut to 100, and SortOrder and PartyType are read as integers from
        ' their text.
        Assert.Equal(New String("P"c, 100), party.PartyName)
        Assert.Equal(3, party.SortOrder)
        Assert.Equal(2, party.PartyType)
        Assert.Contains("D11> truncating party name " & longName, LogText())
    End Sub

    <Fact>
    Public Sub MarriageCleanersCheckDatesAndReadTheFlags()
        Dim license As CleanedUpMarriageLicense = Nothing
        Dim party As CleanedUpMarriageParty = Nothing
        OnFormThread(Sub()
                         license = MarriageLicenseTextCleaner.Clean(Fields("DocNumber", "M1", "ApplicationDate", "02/30/2004", "MarriageDate", "03/06/2004",
                                                                           "HowRelated", "Cousins", "CeremonyCounty", "Ward"))
                         party = MarriagePartyTextCleaner.Clean(Fields("MarriageCount", "2", "DateEnded", "05/01/1999", "EndReason", "Death",
                                                                       "HasFelonyConviction", "Y", "FelonyLocation", "Cass", "Type", "1"))
                     End Sub)

        ' February 30 does not exist, so ApplicationDate is expected to be Nothing and logged.
        ' DocNumber becomes LicenseNumber, Cousins sets AreApplicantsRelated, and CeremonyCounty
        ' fills IssuedByCounty.
        Assert.Equal("M1", license.LicenseNumber)
        Assert.Null(license.ApplicationDate)
        Assert.Equal(#3/6/2004#, license.MarriageDate.Value)
        Assert.True(license.AreApplicantsRelated)
        Assert.Equal("Ward", license.IssuedByCounty)
        Assert.Contains("M1> Invalid application date 02/30/2004", LogText())
        ' Y sets HasFelonyConviction, EndReason fills PreviousEndReason and Type fills PartyType.
        Assert.Equal(2, party.MarriageCount)
        Assert.Equal(#5/1/1999#, party.DateEnded.Value)
        Assert.Equal("Death", party.PreviousEndReason)
        Assert.True(party.HasFelonyConviction)
        Assert.Equal("Cass", party.FelonyLocation)
        Assert.Equal(1, party.PartyType)
    End Sub

    <Fact>
    Public Sub ConvertDataTypeMapsTheExportCodes()
        Dim dfd As New DirtyFieldData
        ' Runs on the test thread, because ConvertDataType is called on a bare DirtyFieldData; the
        ' test maps the codes n, x and q to Numeric, Null and String.
        Assert.Equal(ConvertedDataType.Numeric, dfd.ConvertDataType("n"))
        Assert.Equal(ConvertedDataType.Null, dfd.ConvertDataType("x"))
        Assert.Equal(ConvertedDataType.String, dfd.ConvertDataType("q"))
    End Sub

End Class
