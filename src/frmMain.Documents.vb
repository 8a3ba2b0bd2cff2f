' Copies each row of the RC47FILES_RCHDR source table, read over an OLE DB connection, into the
' destination SQL Server database as a document with its instrument link and audit events; a
' positive due amount also produces a receipt, one receipt item and a balancing pair of
' transactions. For each row, raw column values are gathered into a list of DirtyFieldData, passed
' to DocumentTextCleaner.Clean, and the Document is built from the cleaned result plus a few
' values kept locally. Records are stored through DataController, and each new identity is read
' back with IDENT_CURRENT on the destination command so later records can point at it. A
' ConversionKey table, created on the first run, ties each new document ID to the source document
' number it came from. Both connections belong to the caller, must already be open, and are left
' open on return.
Imports ConversionStorage
Imports ConversionStorage.Domain
Imports System.Data.OleDb
Imports System.Data.SqlClient

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Cleared at the start of each ConvertDocs run; nothing else in the code shown here reads or
    ''' sets it.
    ''' </summary>
    Dim mWarning As Boolean
    ''' <summary>
    ''' Its Text is copied into strDeptName when ConvertDocs starts; the department written to each
    ''' document is the fixed intDeptID instead.
    ''' </summary>
    Friend WithEvents cboDepartments As System.Windows.Forms.ComboBox

    ''' <summary>
    ''' Works through all source rows in one pass, one row per loop iteration, in a fixed order:
    ''' field mapping, cleaning, optional receipt, document, conversion key, event logs, instrument
    ''' link, then receipt item and transactions. Exceptions are not caught here, so a failing row
    ''' ends the run with the rows before it already stored.
    ''' </summary>
    Public Sub ConvertDocs(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim cmdSrc As OleDbCommand = New OleDbCommand
        Dim cmdDest As SqlCommand = New SqlCommand
        Dim da As New OleDbDataAdapter
        Dim drSrc As OleDbDataReader
        Dim dt As New DataTable
        Dim strSQL As String

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        mWarning = False

        'see if table ConversionKey exist,
        'if it doesnt then we are importing from scratch
        'for associations
        If HasKeyTable(conDest) = False Then
            'we are importing from scratch for the associations
            strSQL = "CREATE TABLE ConversionKey ([DocID] int, [DocumentID] varchar(50), [AttachmentID] varchar(50))"
            ' Only a run that finds no ConversionKey table creates it and its index on DocID and
            ' DocumentID; later runs append to the existing table.
            cmdDest.CommandText = strSQL
            cmdDest.ExecuteNonQuery()

            strSQL = "CREATE INDEX idxID ON ConversionKey (DocID, DocumentID)"
            cmdDest.CommandText = strSQL
            cmdDest.ExecuteNonQuery()
        End If

        Dim strDeptName As String = cboDepartments.Text

        ' Every converted document is stored under department 1, whatever cboDepartments shows.
        Dim intDeptID As Integer = 1

        strSQL = "SELECT * FROM RC47FILES_RCHDR"

        cmdSrc.CommandText = strSQL

        da.SelectCommand = cmdSrc

        ' Filling dt runs the SELECT once to obtain intRec, the row count; the reader opened just
        ' below executes the same command again and is what drives the loop.
        da.Fill(dt)

        Dim intRec As Integer = dt.Rows.Count

        drSrc = cmdSrc.ExecuteReader

        While drSrc.Read

            ' Each entry pairs a target FieldName and ConvertedDataType with a raw value from this
            ' row; the finished list goes to DocumentTextCleaner.Clean once all fields are added.
            Dim listDFD As New List(Of DirtyFieldData)
            Dim hdFieldName As String
            Dim intInstID As Integer

            'Document Number
            Dim strDocNumber As String
            ' DBNull leaves the number empty; the same string also keys the log lines, the status
            ' text, the event details and the ConversionKey row.
            hdFieldName = "DOCUMENT #"
            strDocNumber = String.Empty
            If IsDBNull(drSrc.Item(hdFieldName)) = False Then
                strDocNumber = Trim(drSrc.Item(hdFieldName))
            End If

            Dim dfdDocNumber As DirtyFieldData
            dfdDocNumber = New DirtyFieldData
            dfdDocNumber.DataType = ConvertedDataType.String
            dfdDocNumber.FieldName = "DocNumber"
            dfdDocNumber.SingleValue = strDocNumber

            listDFD.Add(dfdDocNumber)

            'Document Date and Recoring date
            hdFieldName = "RECEIVE DATE"
            Dim strDocDate As String = String.Empty
            If IsDBNull(drSrc.Item(hdFieldName)) = False Then
                strDocDate = Trim(drSrc.Item(hdFieldName))
                ' RECEIVE DATE is held as eight sort-style characters YYYYMMDD; characters 5-6,
                ' 7-8 and 1-4 are rearranged into MM/DD/YYYY. Any other length, including a blank
                ' value, gives an empty DocumentDate.
                If strDocDate.Length = 8 Then
                    strDocDate = strDocDate.Substring(4, 2) & "/" & strDocDate.Substring(6, 2) & "/" & strDocDate.Substring(0, 4)
                Else
                    strDocDate = String.Empty
                End If
            End If


            Dim dfdDocDate As DirtyFieldData
            dfdDocDate = New DirtyFieldData
            dfdDocDate.DataType = ConvertedDataType.Date
            dfdDocDate.FieldName = "DocumentDate"
            dfdDocDate.SingleValue = strDocDate

            listDFD.Add(dfdDocDate)


            Dim strRecField As String = "RECORDING DATE"
            Dim strTimeField As String = "TIME"

            ' Fallback pair used when RECORDING DATE is missing or not eight characters long; in
            ' that case TIME is ignored and the record time becomes midnight.
            Dim strDefaultDate As String = "1/1/1900"
            Dim strDefaultTime As String = "12:00:00 AM"

            Dim strRecDate As String = String.Empty
            Dim strRecTime As String = String.Empty
            Dim dfdRecDate As DirtyFieldData
            Dim strAmPM As String = String.Empty
            ' Read before TIME because it is appended to the reformatted time; on DBNull it stays
            ' empty, so the time string ends in a bare space.
            If IsDBNull(drSrc.Item("AM/PM")) = False Then
                strAmPM = Trim(drSrc.Item("AM/PM"))
            End If

            ' TIME holds hours and minutes as digits with no separator. A value above 1259 falls
            ' back to midnight with a log entry; three digits such as 930 become 9:30:00 plus
            ' AM/PM, four digits such as 1145 become 11:45:00, one or two digits such as 7 become
            ' 7:00:00, and a lone 0 becomes midnight. DBNull leaves strRecTime empty.
            If IsDBNull(drSrc.Item(strTimeField)) = False Then
                strRecTime = drSrc.Item(strTimeField).ToString
                If Val(strRecTime & "") > 1259 Then
                    WriteLogEntry(strDocNumber & "> unable to determine record time value. Defaulting to 12:00 AM.")
                    strRecTime = strDefaultTime
                ElseIf strRecTime.Length = 3 Then
                    strRecTime = Microsoft.VisualBasic.Left(strRecTime, 1) & ":" & Microsoft.VisualBasic.Right(strRecTime, 2) & ":00 " & strAmPM
                ElseIf strRecTime.Length = 4 Then
                    strRecTime = Microsoft.VisualBasic.Left(strRecTime, 2) & ":" & Microsoft.VisualBasic.Right(strRecTime, 2) & ":00 " & strAmPM
                ElseIf strRecTime.Length < 3 Then
                    If strRecTime <> "0" Then
                        strRecTime = strRecTime & ":00:00 " & strAmPM
                    Else
                        strRecTime = strDefaultTime
                    End If

                End If
            End If
            ' A valid eight-character date is rearranged like RECEIVE DATE and joined to
            ' strRecTime with a space, so TIME 930 with PM gives MM/DD/YYYY 9:30:00 PM. A missing
            ' or malformed date gets the default date and time instead.
            If IsDBNull(drSrc.Item(strRecField)) = False Then
                strRecDate = Trim(drSrc.Item(strRecField))
                If strRecDate.Length = 8 Then
                    strRecDate = strRecDate.Substring(4, 2) & "/" & strRecDate.Substring(6, 2) & "/" & strRecDate.Substring(0, 4) 'convert the sort style date
                    strRecDate = strRecDate & " " & strRecTime
                Else
                    strRecDate = strDefaultDate & " " & strDefaultTime
                End If
            Else
                strRecDate = strDefaultDate & " " & strDefaultTime
            End If

            'rec date
            dfdRecDate = New DirtyFieldData
            dfdRecDate.DataType = ConvertedDataType.Date
            dfdRecDate.FieldName = "RecordDate"
            dfdRecDate.SingleValue = strRecDate

            listDFD.Add(dfdRecDate)

            'return information here...
            'this document had a return to field called COMPANY but it also
            'had a field called attn... i dont have any idea how this field was used
            'so I'm just going to ignore it.
            Dim strRetTo As String = "COMPANY"
            ' Source column names are kept in variables and each block is guarded by
            ' String.IsNullOrEmpty, so an empty name leaves that target field out of the list or
            ' at its default value.
            Dim dfdRetTo As DirtyFieldData
            Dim strRetToData As String = String.Empty
            If String.IsNullOrEmpty(strRetTo) = False Then
                If Not IsDBNull(drSrc.Item(strRetTo)) Then
                    strRetToData = Trim(drSrc.Item(strRetTo))
                End If
                dfdRetTo = New DirtyFieldData
                With dfdRetTo
                    .DataType = ConvertedDataType.String
                    .FieldName = "ReturnTo"
                    .SingleValue = strRetToData
                End With
                listDFD.Add(dfdRetTo)
            End If



            ' Address, city, state and zip follow the same pattern: trimmed text when present, an
            ' empty string on DBNull, and the entry is added because each column name is
            ' non-empty.
            Dim strAdr1 As String = "ADDRESS 1"
            Dim strAdr1Data As String = String.Empty
            Dim dfdAdr As DirtyFieldData
            If String.IsNullOrEmpty(strAdr1) = False Then
                If Not IsDBNull(drSrc.Item(strAdr1)) Then
                    strAdr1Data = Trim(drSrc.Item(strAdr1))
                End If

                dfdAdr = New DirtyFieldData
                With dfdAdr
                    .DataType = ConvertedDataType.String
                    .FieldName = "ReturnAdd1"
                    .SingleValue = strAdr1Data
                End With
                listDFD.Add(dfdAdr)
            End If



            ' Appended to the ADDRESS 2 value; being empty, it leaves that value unchanged.
            Dim strSepBy = String.Empty

            Dim strAdr2 As String = "ADDRESS 2"
            Dim strAdr2Data As String = String.Empty
            If String.IsNullOrEmpty(strAdr2) = False Then
                If Not IsDBNull(drSrc.Item(strAdr2)) Then
                    strAdr2Data = Trim(drSrc.Item(strAdr2))
                End If
                strAdr2Data = strAdr2Data & strSepBy
                dfdAdr = New DirtyFieldData
                With dfdAdr
                    .DataType = ConvertedDataType.String
                    .FieldName = "ReturnAdd2"
                    .SingleValue = strAdr2Data
                End With
                listDFD.Add(dfdAdr)
            End If


            Dim strCity As String = "CITY"
            Dim strCityData As String = String.Empty
            If String.IsNullOrEmpty(strCity) = False Then
                If Not IsDBNull(drSrc.Item(strCity)) Then
                    strCityData = Trim(drSrc.Item(strCity))
                End If
                dfdAdr = New DirtyFieldData
                With dfdAdr
                    .DataType = ConvertedDataType.String
                    .FieldName = "ReturnCity"
                    .SingleValue = strCityData
                End With
                listDFD.Add(dfdAdr)
            End If


            Dim strState As String = "STATE"
            Dim strStateData As String = String.Empty
            If String.IsNullOrEmpty(strState) = False Then
                If Not IsDBNull(drSrc.Item(strState)) Then
                    strStateData = Trim(drSrc.Item(strState))
                End If
                dfdAdr = New DirtyFieldData
                With dfdAdr
                    .DataType = ConvertedDataType.String
                    .FieldName = "ReturnState"
                    .SingleValue = strStateData
                End With
                listDFD.Add(dfdAdr)
            End If


            Dim strZip As String = "ZIP"
            Dim strZipData As String = String.Empty
            If String.IsNullOrEmpty(strZip) = False Then
                If Not IsDBNull(drSrc.Item(strZip)) Then
                    strZipData = Trim(drSrc.Item(strZip))
                End If

                dfdAdr = New DirtyFieldData
                With dfdAdr
                    .DataType = ConvertedDataType.String
                    .FieldName = "ReturnZip"
                    .SingleValue = strZipData
                End With
                listDFD.Add(dfdAdr)
            End If


            'Employee (uid)
            Dim strEmpField As String = ""
            ' No employee column is named, so the else branch runs and every document gets creator
            ' ID 1; with a named column, its value, or the fixed fallback name on DBNull, would be
            ' passed to GetUserID with conDest.
            Dim strUID As String = ""
            Dim intUserID As Integer
            If String.IsNullOrEmpty(strEmpField) = False Then
                If Not IsDBNull(drSrc.Item(strEmpField)) Then
                    strUID = drSrc.Item(strEmpField) & String.Empty
                Else
                    strUID = "docupro"
                End If
                intUserID = GetUserID(conDest, strUID)
            Else
                strUID = "docupro"
                intUserID = 1
            End If


            Dim dfdUserID As DirtyFieldData
            dfdUserID = New DirtyFieldData
            dfdUserID.DataType = ConvertedDataType.Numeric
            dfdUserID.FieldName = "UserID"
            dfdUserID.SingleValue = intUserID

            listDFD.Add(dfdUserID)

            'Instrument Code and Name
            Dim hdCODEFieldName As String = "INSTRUMENT TYPE"
            ' The trimmed code stays in strInstCode because it is used again after the document is
            ' stored, to find or create the matching Instrument.
            Dim strInstCode As String = String.Empty
            Dim dfdInst As DirtyFieldData
            If String.IsNullOrEmpty(hdCODEFieldName) = False Then
                If Not IsDBNull(drSrc.Item(hdCODEFieldName)) Then
                    strInstCode = Trim(drSrc.Item(hdCODEFieldName))
                End If

                dfdInst = New DirtyFieldData
                With dfdInst
                    .DataType = ConvertedDataType.Numeric
                    .FieldName = "InstrumentCode"
                    .SingleValue = strInstCode
                End With
                listDFD.Add(dfdInst)
            End If



            ' The column name is empty, so no InstrumentName entry is added.
            Dim strNameFieldName As String = ""
            Dim strInstName2 As String = String.Empty
            If String.IsNullOrEmpty(strNameFieldName) = False Then
                If Not IsDBNull(drSrc.Item(strNameFieldName)) Then
                    strInstName2 = Trim(drSrc.Item(strNameFieldName))
                End If

                dfdInst = New DirtyFieldData
                With dfdInst
                    .DataType = ConvertedDataType.String
                    .FieldName = "InstrumentName"
                    .SingleValue = strInstName2
                End With
                listDFD.Add(dfdInst)
            End If


            ' Val reads leading numeric characters and stops at the first other one: 1500.00 gives
            ' 1500, 1,500 gives 1, plain text gives 0. The Consideration entry is always added,
            ' and the same decConsideration is assigned directly to the Document later.
            Dim hdCon As String = "HDTXLN"
            Dim strCon As String = String.Empty
            Dim decConsideration As Decimal = 0
            If String.IsNullOrEmpty(hdCon) = False Then
                If Not IsDBNull(drSrc.Item(hdCon)) Then
                    strCon = Trim(drSrc.Item(hdCon))
                    decConsideration = Val(strCon & String.Empty)
                End If
            End If

            dfdInst = New DirtyFieldData
            With dfdInst
                .DataType = ConvertedDataType.Numeric
                .FieldName = "Consideration"
                .SingleValue = decConsideration
            End With
            listDFD.Add(dfdInst)


            ' No legal column is named, so strLegal starts empty and the notes consist only of the
            ' labelled maturity date and interest rate below.
            Dim hdLegal As String = ""
            Dim strLegal As String = String.Empty
            If String.IsNullOrEmpty(hdLegal) = False Then
                If Not IsDBNull(drSrc.Item(hdLegal)) Then
                    strLegal = Trim(drSrc.Item(hdLegal))
                End If
            End If


            'Master fields
            Dim strMaturity As String = String.Empty

            ' Each present value is labelled and joined with a newline only when text already
            ' exists, so the result never starts with a blank line; with both present it reads
            ' Maturity Date: x, newline, Interest Rate: y.
            If Not IsDBNull(drSrc.Item("HDMATD")) Then
                strMaturity = String.Concat("Maturity Date: ", Trim(drSrc.Item("HDMATD")))
                If String.IsNullOrEmpty(strLegal) Then
                    strLegal = String.Concat(strLegal, strMaturity)
                Else
                    strLegal = String.Concat(strLegal, Environment.NewLine, strMaturity)
                End If
            End If
            Dim strInterest As String = String.Empty
            If Not IsDBNull(drSrc.Item("HDINTR")) Then
                strInterest = String.Concat("Interest Rate: ", Trim(drSrc.Item("HDINTR")))
                If String.IsNullOrEmpty(strLegal) Then
                    strLegal = String.Concat(strLegal, strInterest)
                Else
                    strLegal = String.Concat(strLegal, Environment.NewLine, strInterest)
                End If
            End If

            Dim dfdLegal As DirtyFieldData
            dfdLegal = New DirtyFieldData
            dfdLegal.DataType = ConvertedDataType.String
            dfdLegal.FieldName = "Notes"
            dfdLegal.SingleValue = strLegal

            listDFD.Add(dfdLegal)

            'Pages
            Dim hdPages As String = ""
            ' Pages stays 1 because no page column is named; a named column would be parsed with
            ' Val and converted with CInt.
            Dim intPage As Integer = 1
            If String.IsNullOrEmpty(hdPages) = False Then
                If Not IsDBNull(drSrc.Item(hdPages)) Then
                    intPage = CInt(Val(drSrc.Item(hdPages) & String.Empty))
                End If
            End If


            'Executor
            Dim hdExec As String = ""
            ' The column name is empty, so strExec and dtExec keep their initial values.
            Dim strExec As String = String.Empty
            Dim dtExec As Nullable(Of Date) = Nothing
            If String.IsNullOrEmpty(hdExec) = False Then
                If Not IsDBNull(drSrc.Item(hdExec)) Then
                    If IsDate(drSrc.Item(hdExec)) Then
                        strExec = DateValue(drSrc.Item(hdExec))
                    End If
                End If
            End If


            ' clsDoc supplies the document number, dates, creator and return address used below;
            ' decConsideration and intPage are used directly from the locals instead.
            Dim clsDoc As CleanedUpDocument = DocumentTextCleaner.Clean(listDFD)

            UpdateStatus("Converting doc " & strDocNumber, False)

            Dim decReceiptAmount As Decimal = 0

            ' Only a value above zero after Val parsing leads to a receipt, receipt item and
            ' transactions; zero, negative, blank or non-numeric input creates none of them and
            ' leaves ReceiptID at 0.
            If Not IsDBNull(drSrc.Item("HDDUE")) Then

                decReceiptAmount = Val(drSrc.Item("HDDUE") & "")

            End If

            Dim intReceiptID As Integer = 0
            Dim strReceiptNumber As String = String.Empty
            If decReceiptAmount > 0 Then
                'here we just check if the $$ filed has anything in it and we post only if something
                'if not we skip posting altogether
                Dim intNextRec As Integer = GetReceiptCount(conDest) + 1

                ' The new number is one more than GetReceiptCount's result, zero-padded to six
                ' digits after the prefix: a count of 41 gives CO000042.
                strReceiptNumber = "CO" & intNextRec.ToString.PadLeft(6, "0"c)

                Dim rcpt As Receipt
                rcpt = New Receipt
                With rcpt
                    .ReceiptNumber = strReceiptNumber
                    ' The receipt is dated with the cleaned recording date-time, not the time of
                    ' conversion.
                    .ReceiptDateTime = clsDoc.RecordDateTime
                    .Memo = String.Empty
                    .CustomerID = 0
                    .CustomerName = String.Empty
                    .Amount = decReceiptAmount
                End With
                DataController.Receipts.StoreReceipt(rcpt)

                ' IDENT_CURRENT returns the last identity generated for Receipts in any session,
                ' which is taken here as the receipt just stored; its ID is needed by the
                ' document, the receipt item and both transactions.
                strSQL = "SELECT IDENT_CURRENT('Receipts')"
                cmdDest.CommandText = strSQL
                intReceiptID = CInt(Val(cmdDest.ExecuteScalar() & ""))

            End If

            ' Both values are the current local time; they become the document's created and
            ' modified dates and the time of the Created event.
            Dim dtNow As DateTime = Now().Date + Now().TimeOfDay
            Dim dtModified As DateTime = Now().Date + Now().TimeOfDay

            'time to create a document
            Dim intDocID As Integer

            Dim intPages As Integer = 0

            Dim listDocs As New List(Of Document)

            Dim doc As Document
            doc = New Document

            With doc
                ' Values come from the cleaned fields where a column was mapped and from fixed
                ' zeros or empty strings elsewhere; ReceiptID is 0 when no receipt was made.
                .DocNum = clsDoc.DocNumber
                .DocDate = clsDoc.DocDate
                .RecDateTime = clsDoc.RecordDateTime
                .DeptID = intDeptID
                .Consideration = decConsideration
                .Notes = String.Empty
                .CreatorID = clsDoc.UserID
                .DateCreated = dtNow
                .DateModified = dtModified
                .DateReturned = Nothing
                .DateValidated = Nothing
                .Pages = intPage
                .CustID = 0
                .UCCDesc = String.Empty
                .ReturnTo = clsDoc.ReturnTo
                .ReturnAddress1 = clsDoc.ReturnAdd1
                .ReturnAddress2 = clsDoc.ReturnAdd2
                .ReturnCity = clsDoc.ReturnCity
                .ReturnState = clsDoc.ReturnState
                .ReturnZip = clsDoc.ReturnZip
                .FileNumber = String.Empty
                .OldDocNumber = String.Empty
                .Paid = 0
                .eVendorID = 0
                .ReceivedFrom = String.Empty
                .TitleNumber = String.Empty
                .ReleasedBy = String.Empty
                .ReceiptID = intReceiptID
            End With

            listDocs.Add(doc)

            ' The document is stored before its ID is read back because the ConversionKey row,
            ' event logs, instrument link and receipt item all need intDocID.
            DataController.Documents.StoreDocument(doc)

            ' The identity returned for Documents is taken as the row stored just above and
            ' converted with CInt.
            strSQL = "SELECT IDENT_CURRENT('Documents')"
            cmdDest.CommandText = strSQL
            intDocID = CInt(cmdDest.ExecuteScalar())


            'now we create a relationship in the conversionkey table
            'so that we can go in from any sibling item
            strSQL = "INSERT INTO ConversionKey ([DocID], [DocumentID], [AttachmentID]) " & _
                                             "VALUES (" & intDocID & ", " & _
                                             "'" & SqlSafe(strDocNumber) & "', " & _
                                             "'')"


            ' One key row per converted document links the new DocID to the source document
            ' number, with AttachmentID written as an empty string; SqlSafe is applied to the
            ' number before it is placed inside the quoted literal.
            cmdDest.CommandText = strSQL

            cmdDest.ExecuteNonQuery()

            Dim eventlog As ConversionStorage.Domain.EventLog
            Dim listEvents As New List(Of ConversionStorage.Domain.EventLog)
            ' The Converted event time is the current time and date rendered as strings and parsed
            ' back with CDate, which drops fractions of a second.
            eventlog = New ConversionStorage.Domain.EventLog
            With eventlog
                .Title = "Converted"
                .Details = "Document " & strDocNumber & " was converted into Document Pro."
                .ItemType = ItemTypeEnum.Document
                .EventDateTime = CDate(Now.ToLongTimeString & " " & Now.ToShortDateString)
                .UserID = 1
                .ItemID = intDocID
                .WorkStation = GetMachineName()
            End With

            listEvents.Add(eventlog)
            eventlog = New ConversionStorage.Domain.EventLog
            With eventlog
                .Title = "Created"
                .Details = "Document " & strDocNumber & " created."
                .ItemType = ItemTypeEnum.Document
                .EventDateTime = dtNow
                .ItemID = intDocID
                .UserID = 1
                .WorkStation = GetMachineName()
            End With

            listEvents.Add(eventlog)

            ' intPages stays 0 through this loop, so only the Converted and Created events are
            ' stored for each document.
            If intPages > 0 Then
                eventlog = New ConversionStorage.Domain.EventLog
                With eventlog
                    .Title = "Modified"
                    .Details = "Document " & strDocNumber & " was modified."
                    .ItemType = ItemTypeEnum.Document
                    .EventDateTime = dtNow
                    .ItemID = intDocID
                    .UserID = 1
                    .WorkStation = String.Empty
                End With

                listEvents.Add(eventlog)
            End If

            ' All events for the document are stored together in a single call.
            DataController.EventLogProvider.StoreEventLogs(listEvents)

            'first store the instrument
            Dim DI As DocumentInstrument
            Dim Inst As Instrument

            ' A result of 0 means no instrument has this code; one is created with the code as
            ' both its name and code, logged, then looked up again so intInstID holds the new ID.
            ' An empty code goes through the same lookup.
            intInstID = GetInstIDByCode(conDest, strInstCode)

            If intInstID = 0 Then
                'this instrument code does not exist so we create it
                Inst = New Instrument
                With Inst
                    .Name = strInstCode
                    .Code = strInstCode
                    .BookTypeID = 0
                    .Party1 = String.Empty
                    .Party2 = String.Empty
                End With
                DataController.Instruments.StoreInstrument(Inst)
                WriteLogEntry(strDocNumber & "> Instrument not found. Added new instrument using code " & strInstCode & " for the name and code fields.")
                intInstID = GetInstIDByCode(conDest, strInstCode)
            End If


            Dim strBook As String = String.Empty
            Dim strPage As String = String.Empty

            ' Book and page are left empty on every link.
            DI = New DocumentInstrument
            With DI
                .DocumentId = intDocID
                .InstrumentId = intInstID
                .Book = strBook
                .Page = strPage
            End With

            DataController.DocumentInstruments.StoreDocumentInstrument(DI)

            'post to receipt instead (only if there is a value in the DF field)
            If decReceiptAmount > 0 Then
                'here we dont post unless we have something in the $$ msater field

                Dim receiptItem As ReceiptItem
                Dim listRcptItem As List(Of ReceiptItem)

                ' A single item per receipt links the receipt, document and instrument and carries
                ' the full amount; its ID is again read back with IDENT_CURRENT for use by the
                ' transactions.
                receiptItem = New ReceiptItem
                With receiptItem
                    .ReceiptID = intReceiptID
                    .DocID = intDocID
                    .InstrumentID = intInstID
                    .ChargeTotal = decReceiptAmount
                End With

                listRcptItem = New List(Of ReceiptItem)
                listRcptItem.Add(receiptItem)

                DataController.ReceiptItems.StoreReceiptItems(listRcptItem)

                strSQL = "SELECT IDENT_CURRENT('ReceiptItems')"
                cmdDest.CommandText = strSQL
                Dim intReceiptItemID As Integer = CInt(cmdDest.ExecuteScalar())

                ' The two transactions cancel out: a Charge on account 1 of minus the amount and a
                ' Cash payment on account 0 of plus the amount, so 25.50 gives -25.50 and 25.50.
                Dim ltransaction As New List(Of Transaction)
                Dim t1 As New Transaction
                With t1
                    .ReceiptID = intReceiptID
                    .ReceiptItemID = intReceiptItemID
                    .DocID = intDocID
                    .AccountID = 1
                    .Amount = decReceiptAmount * -1
                    .PaymentType = "Charge"
                End With
                ltransaction.Add(t1)

                Dim t2 As New Transaction
                With t2
                    .ReceiptID = intReceiptID
                    .ReceiptItemID = intReceiptItemID
                    .DocID = intDocID
                    .AccountID = 0
                    .Amount = decReceiptAmount
                    .PaymentType = "Cash"
                End With
                ltransaction.Add(t2)

                DataController.Transactions.StoreTransactions(ltransaction)

            End If

            ' Lets the form handle pending window messages, such as repainting the status text set
            ' by UpdateStatus, between rows.
            Application.DoEvents()

        End While 'main loop

        ' Only the reader and the two commands are released here; conSrc and conDest stay open for
        ' the caller.
        drSrc.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()
    End Sub

End Class
