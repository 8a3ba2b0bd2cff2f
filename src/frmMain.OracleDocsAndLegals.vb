' Copies document and legal-description data from source databases into the destination database,
' as members of the main form. ConvertOracleDocs walks an ODBC DOCUMENT table, resolves creator
' and modifier user IDs and timestamps, and reads each document's stored bytes from one of two
' data tables. ConvertLegals builds one Legal record per distinct source detail row through a
' cleaning step. ConvertSpiritwoodLegals rewrites city and subdivision IDs on existing Legals rows
' matched by document and sort number. UpdateLegalNotes and the second pass of ConvertLegals join
' each document's description lines into one newline-separated note in Legals.Notes, which assumes
' the Legals rows already exist, and progress and problems go through UpdateStatus, WriteLogEntry
' and mLogWriter.
Imports System.Data
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports System.ComponentModel

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

#Region "Class Variables"

    ''' <summary>
    ''' Log writer shared across the form. ConvertLegals calls Flush on it after every attempt to
    ''' store a legal, so it must be assigned before that method runs, or its Finally block throws a
    ''' NullReferenceException.
    ''' </summary>
    Private mLogWriter As StreamWriter

#End Region


    ''' <summary>
    ''' Reads document rows in DOCUMENTID order from the ODBC source. For each row it resolves
    ''' modifier and creator names to destination user IDs, rebuilds the create and modify
    ''' timestamps and fetches the document bytes. The destination is used for lookups: the
    ''' resource_path option and the user IDs. The reader drDoc stays open on conSrc while cmdSrc
    ''' runs further queries on the same connection for every row.
    ''' </summary>
    Sub ConvertOracleDocs(ByVal conSrc As DbConnection, ByVal conDest As SqlConnection)
        Dim strSQL As String
        Dim cmdSrc As OdbcCommand
        Dim cmdDoc As OdbcCommand
        Dim cmdDest As SqlCommand
        Dim cmdDocData As SqlCommand
        Dim conNew As New SqlConnection

        cmdDoc = New OdbcCommand
        cmdDocData = New SqlCommand
        cmdSrc = New OdbcCommand
        cmdDest = New SqlCommand

        Dim datCreateDate As Date
        Dim intCreatedBy As Integer
        Dim strCreatedBy As String
        Dim strDataCoverage As String = String.Empty
        Dim strMessage As String = String.Empty
        Dim datModDate As Date
        Dim intModBy As Integer
        Dim strModBy As String
        Dim strNotes As String = String.Empty
        Dim strResourcePath As String = String.Empty

        Dim drDoc As OdbcDataReader

        Dim strDocID As String

        '5/29/08 - This is needed to support running the image conversion multiple times and skipping already-converted docs.
        Dim LastSuccessfulImageDocumentID As String = String.Empty
        Dim strDocumentIDClause As String = String.Empty
        Dim intPageNumber As Integer = 1
        Dim intCount As Integer = 0
        Dim strPageNumber As String = String.Empty
        Dim strPages As String = String.Empty
        Dim strInstrument As String = String.Empty
        Dim strBook As String = String.Empty
        Dim strDocType As String = String.Empty
        Dim decDocID As Decimal = 0
        Dim strHowMany As String = String.Empty
        Dim strTopValue As String = String.Empty
        Dim strImageField As String = String.Empty
        Dim intNextPageNumber As Integer = 0

        cmdDoc.Connection = conSrc
        ' A second connection is opened from conDest's connection string so cmdDocData has a
        ' session of its own apart from conDest; it is closed at the end of the method while
        ' conSrc and conDest are left open for the caller.
        conNew.ConnectionString = conDest.ConnectionString
        conNew.Open()
        cmdDocData.Connection = conNew
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        strSQL = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' The image folder is the resource_path option with \Images\ appended. If Options has no
        ' such row, ExecuteScalar returns Nothing, which the & operator treats as an empty string,
        ' so the result is just \Images\.
        strResourcePath = cmdDest.ExecuteScalar & "\Images\"

        'DocumentID clause for query
        If Not String.IsNullOrEmpty(LastSuccessfulImageDocumentID) Then
            ' When a last converted ID is known, the query resumes from it inclusively with >=, so
            ' that document is read again. The comparison uses the same DOCUMENTID ordering as the
            ' ORDER BY, so the resume point and the read order agree.
            strDocumentIDClause = "AND DOCUMENTID >= '" & SqlSafe(LastSuccessfulImageDocumentID) & "' "
        Else
            strDocumentIDClause = String.Empty
        End If


        ' Any of ALL, all or * means no row limit. The comparison is case-sensitive, so a value
        ' such as All is not cleared and goes into the TOP clause as it stands.
        If strHowMany = "ALL" _
                Or strHowMany = "all" _
                Or strHowMany = "*" Then
            strHowMany = String.Empty
        End If

        If Not String.IsNullOrEmpty(strHowMany) Then
            ' A non-empty count becomes a TOP clause placed right after SELECT; for example 50
            ' gives SELECT Top 50 * FROM DOCUMENT WHERE ...
            strTopValue = " Top " & strHowMany
        End If


        ' Keeps rows whose DOCUMENTFORMAT starts with application/idoc and does not end in MA, and
        ' whose title does not start with TN. Each fragment ends in a space, so the optional ID
        ' clause and the ORDER BY join without running words together.
        strSQL = "SELECT" & strTopValue _
        & " * FROM DOCUMENT " _
        & "WHERE DOCUMENTFORMAT LIKE 'application/idoc%' " _
        & "AND DOCUMENTTITLE NOT LIKE 'TN%' " _
        & "AND DOCUMENTFORMAT NOT LIKE '%MA' " _
        & strDocumentIDClause _
        & "ORDER BY DOCUMENTID"


        cmdDoc.CommandText = strSQL
        drDoc = cmdDoc.ExecuteReader()
        While drDoc.Read
            ' Appending String.Empty turns a null column into an empty string instead of failing
            ' the string assignment; the same idiom is used for the user name columns below.
            strDocID = drDoc("DOCUMENTID") & String.Empty

            '1. GET DOCUMENT DATA
            strModBy = drDoc("MODIFIEDBY") & String.Empty
            ' Both names are looked up against the destination on every row, so a user shared by
            ' many documents is resolved once per document.
            intModBy = GetUserID(conDest, strModBy)
            strCreatedBy = drDoc("CREATEDBY") & String.Empty
            intCreatedBy = GetUserID(conDest, strCreatedBy)
            ' The date part and time part are extracted separately, joined as text with a space
            ' and parsed back with CDate. The round trip therefore relies on the current culture
            ' formatting and reading the date the same way.
            datCreateDate = CDate(DateValue(drDoc("CREATEDATE")) & " " & TimeValue(drDoc("CREATEDATE")))
            datModDate = CDate(DateValue(drDoc("MODIFICATIONDATE")) & " " & TimeValue(drDoc("MODIFICATIONDATE")))


            Dim strDataTable As String = String.Empty
            Dim claImageData As Byte()

            'Testing this to see if idoc images are put into DOCUMENTDATA or DOCUMENTDATA2
            strSQL = "SELECT DOCUMENTDATA FROM DOCUMENTDATA WHERE DOCUMENTID = '" & SqlSafe(strDocID) & "'"
            cmdSrc.CommandText = strSQL
            ' TryCast gives Nothing when DOCUMENTDATA has no row for this document or a null data
            ' column. In that case the document's data is read from DOCUMENTDATA2 instead.
            claImageData = TryCast(cmdSrc.ExecuteScalar, Byte())

            ' Only a non-null byte array counts as present. An empty array is still not Nothing,
            ' so it keeps DOCUMENTDATA as the chosen table.
            If claImageData IsNot Nothing Then
                strDataTable = "DOCUMENTDATA"
            Else
                strDataTable = "DOCUMENTDATA2"
            End If
            ' The chosen table is queried again for the bytes. When DOCUMENTDATA held them, the
            ' same row is fetched a second time. When neither table has a byte value for the
            ' document, claIdoc ends up Nothing.
            strSQL = "SELECT DOCUMENTDATA FROM " & strDataTable & " WHERE DOCUMENTID = '" & SqlSafe(strDocID) & "'"
            cmdSrc.CommandText = strSQL

            Dim claIdoc As Byte()

            claIdoc = TryCast(cmdSrc.ExecuteScalar, Byte())


            ' Both period strings start as the current date in the short date format of the
            ' running culture.
            Dim datStartPeriod As String = Now.ToShortDateString
            Dim datEndPeriod As String = Now.ToShortDateString
            Dim strDescription As String = String.Empty

        End While
        'Close Datareaders
        drDoc.Close()

        'Dispose Commands
        cmdSrc.Dispose()
        cmdDoc.Dispose()
        cmdDocData.Dispose()
        cmdDest.Dispose()
        ' The reader is closed before the commands are disposed, and conNew is closed last because
        ' cmdDocData was bound to it.
        conNew.Close()


    End Sub

    ''' <summary>
    ''' Applies missing legal description notes
    ''' </summary>
    ''' <param name="conSrc">DB_OWNER connection for the source data</param>
    ''' <param name="conDest">DB_OWNER connection for the destination data</param>
    Sub UpdateLegalNotes(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)

        Dim cmdSrc As New OleDbCommand
        Dim cmdChildSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        ' One adapter is reused for every document, with its SelectCommand pointed at cmdChildSrc
        ' each time.
        Dim daMaster As New OleDbDataAdapter
        Dim drMaster As OleDbDataReader
        Dim docMaster As New DataTable

        cmdSrc.Connection = conSrc
        cmdChildSrc.Connection = conSrc
        cmdDest.Connection = conDest

        Dim strSQL As String
        Dim intDocID As Integer
        Dim strDocNo As String

        'gets the list of documents in the source database
        strSQL = "SELECT DISTINCT [DOCUMENT] " & _
                "FROM RC47FILES_RCDSC " & _
                "ORDER BY [DOCUMENT]"

        cmdSrc.CommandText = strSQL
        ' The master reader stays open on conSrc while the adapter fills detail tables through
        ' cmdChildSrc on the same connection.
        drMaster = cmdSrc.ExecuteReader()

        'For each document, get the legals and apply missing text.
        While drMaster.Read

            Dim drLegalDetail As DataRow

            'Get the document number from the master record
            strDocNo = drMaster("DOCUMENT")
            'Get the corresponding document file number from dest database
            intDocID = GetKeyId(conDest, strDocNo)

            'Get the Legals for the matching document in source database and 
            'place in a datatable
            Dim docChild As New DataTable
            ' DISTINCT on record number and text collapses exact duplicate lines, and ORDER BY
            ' [RECORD #] sets the order of the lines inside the note.
            strSQL = "SELECT DISTINCT [RECORD #], [LEGAL DESCRIPTION] " & _
                    "FROM RC47FILES_RCDSC " & _
                    "WHERE [DOCUMENT] = '" & SqlSafe(strDocNo) & "' " & _
                    "ORDER BY [RECORD #]"

            cmdChildSrc.CommandText = strSQL
            daMaster.SelectCommand = cmdChildSrc
            daMaster.Fill(docChild)

            'If there are items in the datatable...
            If docChild.Rows.Count > 0 Then

                Dim strLegalNote As String

                ' Status is shown only for documents that have at least one description row;
                ' documents without rows are passed over with no update.
                UpdateStatus("Updating legal notes for doc " & strDocNo, False)

                strLegalNote = String.Empty

                '...iterate through each row and append the legals into the Legal Note field

                For Each drLegalDetail In docChild.Rows

                    ' The first line goes in with no leading break and later lines are preceded by
                    ' Environment.NewLine. For example, rows LOT 1 and BLK 2 give LOT 1, a line
                    ' break, then BLK 2.
                    If String.IsNullOrEmpty(strLegalNote) Then
                        strLegalNote = strLegalNote & Trim(drLegalDetail("LEGAL DESCRIPTION"))
                    Else
                        strLegalNote = strLegalNote & Environment.NewLine & Trim(drLegalDetail("LEGAL DESCRIPTION"))
                    End If
                Next

                'Write the legals back to the destination database.
                strSQL = "UPDATE Legals " & _
                        "SET Notes = '" & SqlSafe(strLegalNote) & "' " & _
                        "WHERE DocID = " & intDocID
                ' The WHERE clause matches on DocID only, so every Legals row for the document
                ' receives the same note, replacing whatever Notes held before.
                cmdDest.CommandText = strSQL
                cmdDest.ExecuteNonQuery()
            End If

        End While
        drMaster.Close()

    End Sub

#Region "Cook"

    ''' <summary>
    ''' Revisits legal rows already in the destination and sets their CityID and SubdivisionID from
    ''' the source's old city and subdivision codes. Each source row is matched to a Legals row by
    ''' document ID and sort number. A fixed list of document numbers is excluded by the query. Each
    ''' update runs in its own Try, so one failing row is logged and the rest continue.
    ''' </summary>
    Sub ConvertSpiritwoodLegals(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim strSQL As String
        Dim cmdSrc As New OleDbCommand
        Dim cmdDetail As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim daLegals As New OleDbDataAdapter
        Dim dtLegals As New DataTable
        Dim drLegals As OleDbDataReader


        Dim strDeptName As String
        Dim intDeptID As Integer
        cmdSrc.Connection = conSrc
        cmdDetail.Connection = conSrc
        cmdDest.Connection = conDest


        mWarning = False

        strDeptName = Me.cboDepartments.Text
        intDeptID = 1

        ' Rows are read in document-number order, which groups the log and status output by
        ' document.
        strSQL = "SELECT * " & _
            "FROM RC47FILES_RCDTL_Spiritwood " & _
            "WHERE [DOCUMENT #] NOT IN ('0X140350','0X154579','0X162326','0X174690','0X192703','0X195723','0X153401', '0X196925') " &
            "ORDER BY [DOCUMENT #]"


        Dim intTotal As Integer
        cmdSrc.CommandText = strSQL
        daLegals.SelectCommand = cmdSrc
        daLegals.Fill(dtLegals)
        ' The table is filled only to count rows into intTotal. The loop reads from a second
        ' execution of the same command as a reader.
        intTotal = dtLegals.Rows.Count

        Dim intSort As Integer
        Dim intDoc As Integer

        drLegals = cmdSrc.ExecuteReader()

        While drLegals.Read
            Dim strDocNo As String
            Dim strCity As String
            Dim intCityID As Integer
            Dim strSub As String
            Dim intSubID As Integer


            strDocNo = ""

            If Not IsDBNull(drLegals("DOCUMENT #")) Then
                strDocNo = Trim(drLegals("DOCUMENT #"))
            End If
            ' GetDocID maps the trimmed source number to the destination document. When the column
            ' is null, an empty number is passed.
            intDoc = GetDocID(conDest, strDocNo)

            intSort = 0
            If Not IsDBNull(drLegals("RECORD #")) Then
                ' Val reads leading digits, so a record number of 3 gives sort 3, 12A gives 12 and
                ' a non-numeric value gives 0. A value of 0 then targets a Legals row whose Sort
                ' is 0.
                intSort = Val(drLegals("RECORD #") & "")
            End If

            strCity = String.Empty
            If Not IsDBNull(drLegals("CTY/TWP (OLD)")) Then
                strCity = Trim(drLegals("CTY/TWP (OLD)"))
            End If
            intCityID = GetCityIDByCode(conDest, strCity)

            strSub = String.Empty
            If Not IsDBNull(drLegals("SUBDIVISION (OLD)")) Then
                strSub = Trim(drLegals("SUBDIVISION (OLD)"))
            End If

            ' The subdivision lookup is scoped by the city ID, so the city must be resolved first.
            ' The same subdivision code can map to different IDs under different cities.
            intSubID = GetSubIDByCode(conDest, strSub, intCityID)


            UpdateStatus("Updating legals for doc " & strDocNo, False)


            ' The IDs and sort are written into the statement as numbers. Only a row with this
            ' DocID and Sort changes, and nothing changes if no row matches.
            strSQL = "UPDATE Legals" & _
                " SET CityID = " & intCityID & _
                ", SubdivisionID = " & intSubID & _
                " WHERE DocID = " & intDoc & _
                " AND Sort = " & intSort
            cmdDest.CommandText = strSQL
            Try
                cmdDest.ExecuteNonQuery()
                Me.WriteLogEntry(strDocNo & "> Updated legals for " & strCity & " " & strSub & " Sort " & intSort)
            Catch ex As Exception
                ' The exception is logged, and the loop goes on with the next row.
                WriteLogEntry(strDocNo & " exception occurred updating legal record: " & ex.Message)

            End Try
        End While
        drLegals.Close()

        cmdSrc.Dispose()
        cmdDetail.Dispose()
        ' The reader is closed before the commands are disposed. The adapter and both connections
        ' are left as they are.
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Runs two passes over the source. The first turns each distinct detail row into a Legal
    ''' record. Raw fields are wrapped as DirtyFieldData and cleaned by LegalTextCleaner, then given
    ''' a comparison key, city and subdivision IDs and a per-document sort number before being
    ''' stored. The second pass gathers RC47FILES_RCDSC descriptions per document into Legals.Notes,
    ''' so it depends on the first pass having created the rows it updates.
    ''' </summary>
    Sub ConvertLegals(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        'Declare section.
        Dim strSQL As String
        Dim cmdSrc As New OleDbCommand
        Dim cmdDetail As New OleDbCommand
        Dim cmdDest As New SqlCommand
        Dim daLegals As New OleDbDataAdapter
        Dim dtLegals As New DataTable
        Dim drLegals As OleDbDataReader
        Dim intCount As Integer
        Dim strDeptName As String
        Dim intDeptID As Integer
        Dim strDocNo As String
        Dim strPrevDoc As String
        Dim intDocID As Integer
        cmdSrc.Connection = conSrc
        cmdDetail.Connection = conSrc
        cmdDest.Connection = conDest


        mWarning = False

        strDeptName = Me.cboDepartments.Text
        intDeptID = 1
        ' DISTINCT removes rows repeated in all nine columns. The query has no ORDER BY, so the
        ' sort numbering below depends on the rows of a document arriving next to each other.
        strSQL = "SELECT DISTINCT [DOCUMENT #], [SECTION], [TOWNSHIP], " & _
                "[RANGE], [LEGAL],[CTY/TWP], [CTY/TWP ADDITIONAL], " & _
                "[BLOCK], [LOT] " & _
                "FROM RC47FILES_RCDTL"
        cmdSrc.CommandText = strSQL
        daLegals.SelectCommand = cmdSrc
        daLegals.Fill(dtLegals)
        intCount = dtLegals.Rows.Count
        ' dtLegals is filled to count rows into intCount, and the loop reads from a second run of
        ' the same command.
        drLegals = cmdSrc.ExecuteReader()

        While drLegals.Read
            Dim strCity As String = String.Empty
            Dim strBlock As String
            Dim strLot As String
            Dim strSection As String
            Dim strTownship As String
            Dim strRange As String
            Dim strCustom1 As String
            Dim strCustom2 As String
            Dim strCustom3 As String
            Dim strQtrQtrQtr As String
            Dim strQtrQtr As String
            Dim strQtr As String
            Dim strLegal As String
            Dim strField As String
            Dim strNotes As String
            Dim strSubdivision As String

            ' A fresh list is built for each row. Every field adds one entry under the name the
            ' cleaner expects, such as DocNumber, City, Block or Sec, and Legal is added last.
            Dim listValues As New List(Of DirtyFieldData)


            Dim resultValues As CleanedUpLegal
            Dim legalValue As DirtyFieldData


            'Process the short descriptions and legals for this document
            ' intSort is declared inside the loop with no initializer, so Visual Basic keeps its
            ' value from the previous pass. That is what lets the counter climb across rows of the
            ' same document instead of restarting every row.
            Dim intSort As Integer
            Dim intCityID As Integer
            Dim intSubID As Integer

            'Create legal entity
            Dim toInsert As Legal
            Dim utility As DocuPro.LegalUtil.Util
            Dim provider As DocuPro.LegalUtil.PatternProvider
            Dim legalCompare As Int64

            strNotes = String.Empty

            'General field clean up. This is done to check for DB Nulls

            'DOCUMENT
            strField = "DOCUMENT #"
            strDocNo = String.Empty
            ' The name checks let a field be switched off by setting strField to an empty string.
            ' Here strField holds a column name, so the DocNumber entry is always added.
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strDocNo = Trim(drLegals(strField)) & String.Empty
                End If

                legalValue = New DirtyFieldData
                legalValue.DataType = ConvertedDataType.String
                legalValue.FieldName = "DocNumber"
                legalValue.SingleValue = strDocNo

                listValues.Add(legalValue)
            End If
            intDocID = GetKeyId(conDest, strDocNo)

            ' The sort restarts only when the document number differs from the previous row's.
            ' Rows for documents A, A, B get sorts 1, 2 and 1.
            If strDocNo <> strPrevDoc Then
                intSort = 0
            End If
            intSort += 1

            strField = "CTY/TWP"
            strCity = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strCity = Trim(drLegals(strField))
                End If

                legalValue = New DirtyFieldData
                legalValue.DataType = ConvertedDataType.String
                legalValue.FieldName = "City"
                legalValue.SingleValue = strCity

                listValues.Add(legalValue)
            End If

            strField = "CTY/TWP ADDITIONAL"
            strSubdivision = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strSubdivision = Trim(drLegals(strField))
                End If

                legalValue = New DirtyFieldData
                legalValue.DataType = ConvertedDataType.String
                legalValue.FieldName = "Subdivision"
                legalValue.SingleValue = strSubdivision

                listValues.Add(legalValue)
            End If

            strField = "BLOCK"
            strBlock = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strBlock = Trim(drLegals(strField))
                End If
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "Block"
            legalValue.SingleValue = strBlock

            listValues.Add(legalValue)

            strField = "LOT"
            strLot = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strLot = Trim(drLegals(strField))
                End If
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "Lot"
            legalValue.SingleValue = strLot

            listValues.Add(legalValue)

            strField = "SECTION"
            strSection = String.Empty
            If Not IsDBNull(drLegals(strField)) Then
                If Not IsDBNull(drLegals(strField)) Then

                    strSection = Trim(drLegals(strField))
                End If
            End If

            'testing to see if value in sec field is "0"
            If strSection = "0" Then
                ' A section of 0 reaches the cleaner as an empty value.
                strSection = String.Empty
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "Sec"
            legalValue.SingleValue = strSection

            listValues.Add(legalValue)

            strField = "TOWNSHIP"
            strTownship = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strTownship = Trim(drLegals(strField))
                End If
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "Twp"
            legalValue.SingleValue = strTownship

            listValues.Add(legalValue)

            strField = "RANGE"
            strRange = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strRange = Trim(drLegals(strField))
                End If
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "Rge"
            legalValue.SingleValue = strRange

            listValues.Add(legalValue)

            ' With strField empty the column read is skipped, so Custom1 always goes in empty. The
            ' same holds for Custom2, Custom3, QtrQtrQtr, QtrQtr and Qtr below.
            strField = ""
            strCustom1 = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strCustom1 = Trim(drLegals(strField))
                End If
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "Custom1"
            legalValue.SingleValue = strCustom1

            listValues.Add(legalValue)

            strField = ""
            strCustom2 = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strCustom2 = Trim(drLegals(strField))
                End If
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "Custom2"
            legalValue.SingleValue = strCustom2

            listValues.Add(legalValue)

            strCustom3 = String.Empty
            strField = ""
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strCustom2 = Trim(drLegals(strField))
                End If
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "Custom3"
            legalValue.SingleValue = strCustom3

            listValues.Add(legalValue)

            strQtrQtrQtr = String.Empty
            strField = ""
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strQtrQtrQtr = Trim(drLegals(strField))
                End If
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "QtrQtrQtr"
            legalValue.SingleValue = strQtrQtrQtr

            listValues.Add(legalValue)

            strQtrQtr = String.Empty
            strField = ""
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strQtrQtr = Trim(drLegals(strField))
                End If
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "QtrQtr"
            legalValue.SingleValue = strQtrQtr

            listValues.Add(legalValue)

            strQtr = String.Empty
            strField = ""
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strQtr = Trim(drLegals(strField))
                End If
            End If

            legalValue = New DirtyFieldData
            legalValue.DataType = ConvertedDataType.String
            legalValue.FieldName = "Qtr"
            legalValue.SingleValue = strQtr

            listValues.Add(legalValue)


            'Legal
            strField = "LEGAL"
            strLegal = String.Empty
            If Not String.IsNullOrEmpty(strField) Then
                If Not IsDBNull(drLegals(strField)) Then
                    strLegal = Trim(drLegals(strField))
                End If

                legalValue = New DirtyFieldData
                legalValue.DataType = ConvertedDataType.String
                legalValue.FieldName = "Legal"
                legalValue.SingleValue = strLegal

                listValues.Add(legalValue)
            End If

            'Make clean up call
            resultValues = LegalTextCleaner.Clean(listValues)

            utility = New DocuPro.LegalUtil.Util()
            provider = New DocuPro.LegalUtil.PatternProvider()

            ' The comparison key is derived from the pattern of the cleaned legal text. It is
            ' converted to a 64-bit number and stored as LegalCompare.
            legalCompare = provider.GetPattern(resultValues.Legal).ToInt64()

            'Turn city and subdivision into ID fields using code
            intCityID = GetCityIDByCode(conDest, strCity)
            ' City and subdivision IDs come from the raw trimmed codes, not from the cleaner's
            ' output, and the subdivision lookup is scoped by the city ID.
            intSubID = GetSubIDByCode(conDest, strSubdivision, intCityID)

            UpdateStatus("Converting legals for doc " & strDocNo, False)
            toInsert = New Legal
            toInsert.DocID = intDocID
            toInsert.CityID = intCityID
            toInsert.SubdivisionID = intSubID
            ' Lot, block, township, range, section and legal text come from the cleaner's result.
            ' Notes and the custom fields start empty, because notes are filled by the second
            ' pass.
            toInsert.Lot = resultValues.Lot
            toInsert.Block = resultValues.Block
            toInsert.Twp = resultValues.Twp
            toInsert.Rge = resultValues.Rge
            toInsert.Sec = resultValues.Sec
            toInsert.Legal = resultValues.Legal
            toInsert.Notes = String.Empty
            toInsert.Custom1 = String.Empty
            toInsert.Custom2 = String.Empty
            toInsert.Custom3 = String.Empty
            toInsert.LegalSort = intSort
            toInsert.SurveyName = String.Empty
            toInsert.AbstractNumber = 0
            toInsert.Page = 0
            toInsert.LegalCompare = legalCompare

            ' A document ID of zero or less counts as not found: the row is logged and nothing is
            ' stored.
            If intDocID > 0 Then
                Try
                    Legals.StoreLegal(toInsert)
                Catch ex As Exception
                    WriteLogEntry(strDocNo & "> exception occurred writing legal record: " & ex.Message)
                Finally
                    'Write what has been done to file.
                    mLogWriter.Flush()
                End Try
            Else
                WriteLogEntry("Document " & strDocNo & " not found for legal entry")
            End If
            ' Remembering the number after each row lets the next row decide whether to restart
            ' the sort.
            strPrevDoc = strDocNo


        End While
        drLegals.Close()

        'Repeat the process for legal descriptions

        Dim strLegalNote As String

        ' Ordering by DOCUMENT keeps each document's lines together, which the change detection
        ' below needs. Without it a document's note would be written once per run of lines, each
        ' write overwriting the last.
        strSQL = "SELECT * FROM RC47FILES_RCDSC " & _
        "ORDER BY [DOCUMENT]"
        dtLegals = New DataTable

        cmdDetail.CommandText = strSQL
        daLegals.SelectCommand = cmdDetail
        daLegals.Fill(dtLegals)
        ' The command runs through the adapter into a fresh dtLegals and then again as the reader
        ' that drives the loop.
        drLegals = cmdDetail.ExecuteReader()

        Dim intDoc As Integer
        strPrevDoc = String.Empty
        While drLegals.Read
            Dim intLegalCounter As Integer

            strDocNo = drLegals("DOCUMENT")
            ' intDocID is looked up on every row, while the update for a finished document looks
            ' up strPrevDoc again.
            intDocID = GetKeyId(conDest, strDocNo)
            UpdateStatus("Converting legal notes for doc " & strDocNo, False)

            ' Notes for a document are written when the first row of the next document is read,
            ' and for the last document after the loop. The update uses strPrevDoc and the text
            ' gathered so far, then the buffer and counter are cleared for the new document.
            If strDocNo <> strPrevDoc Then
                If Not String.IsNullOrEmpty(strPrevDoc) Then
                    intDoc = GetKeyId(conDest, strPrevDoc)
                    ' The gathered note goes through SqlSafe and is set on every Legals row with
                    ' that DocID.
                    strSQL = "UPDATE Legals Set Notes = '" & _
                            SqlSafe(strLegalNote) & _
                            "' WHERE DocID = " & _
                            intDoc
                    cmdDest.CommandText = strSQL
                    cmdDest.ExecuteNonQuery()
                End If
                strLegalNote = String.Empty
                intLegalCounter = 0
            End If

            ' A null description adds no text but still counts toward intLegalCounter. A document
            ' whose lines are all null gets an empty note.
            If Not IsDBNull(drLegals("LEGAL DESCRIPTION")) Then
                If String.IsNullOrEmpty(strLegalNote) Then
                    strLegalNote = strLegalNote & Trim(drLegals("LEGAL DESCRIPTION"))
                Else
                    strLegalNote = strLegalNote & Environment.NewLine & Trim(drLegals("LEGAL DESCRIPTION"))
                End If
            End If
            intLegalCounter += 1
            strPrevDoc = strDocNo
        End While
        drLegals.Close()

        ' This writes the note for the last document, since the loop never sees a later document
        ' to trigger that write. With documents A (lines X, Y) and B (line Z), reading B's first
        ' row writes X and Y to A, and this block writes Z to B. If the source had no rows,
        ' strPrevDoc stays empty and nothing is written.
        If Not String.IsNullOrEmpty(strPrevDoc) Then
            cmdDest.CommandText = "UPDATE Legals Set Notes = @notes WHERE DocID = @docID"
            cmdDest.Parameters.AddWithValue("@notes", strLegalNote)
            cmdDest.Parameters.AddWithValue("@docID", GetKeyId(conDest, strPrevDoc))
            cmdDest.ExecuteNonQuery()
        End If

        ' Only the commands are disposed. The adapter, dtLegals and both connections are left to
        ' the caller or the garbage collector.
        cmdSrc.Dispose()
        cmdDetail.Dispose()
        cmdDest.Dispose()
    End Sub
#End Region

End Class
