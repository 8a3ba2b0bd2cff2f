' Copies records from a legacy source into SQL Server tables: customers, party addresses,
' cross-referenced documents, assessor parcel numbers, and scanned page images. Each Convert
' routine opens a reader on the source connection, normalises each row's fields, and writes each
' row with its own concatenated INSERT on the destination connection. Links to documents and
' parties already in the destination are found through GetDocID, GetKeyId and GetPartyID. Progress
' goes to UpdateStatus and skipped or failed rows go to WriteLogEntry. The party-address,
' related-document, assessor and image routines look up documents that must already be in the
' destination, so they depend on documents having been loaded first.
Imports System.IO
Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Data.Sql
Imports System.Data.SqlClient
Imports System.Data.Common
Imports ConversionStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Supplies the root folder that ConvertImagesCyririoWY searches, including subfolders, for
    ''' metadata files.
    ''' </summary>
    Friend WithEvents txtSrcImages As System.Windows.Forms.TextBox

    ''' <summary>
    ''' Copies every row of RC47FILES_RCABR into Customers, one INSERT per row. Credit and Debit are
    ''' written as 0, and Active and PrintReturnLabels as 1. The source code column goes to
    ''' ExternalID.
    ''' </summary>
    Sub ConvertCustomers(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand, cmdDest As New SqlCommand
        Dim sqlSrc As String, sqlDest As String
        Dim drSrc As OleDbDataReader 'in Drasarex
        Dim name As String, address1 As String, address2 As String
        Dim city As String, state As String, zip As String
        Dim external As String

        'get data source

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        'get list of customers
        sqlSrc = "SELECT * FROM RC47FILES_RCABR"
        cmdSrc.CommandText = sqlSrc
        ' The reader stays open on conSrc for the whole loop while inserts run on the separate
        ' conDest, so both connections must be open.
        drSrc = cmdSrc.ExecuteReader

        Do While drSrc.Read

            'Initialization
            name = String.Empty
            address1 = String.Empty
            address2 = String.Empty
            city = String.Empty
            state = String.Empty
            zip = String.Empty
            external = String.Empty

            'get values!
            If Not IsDBNull(drSrc("FINANCIAL INSTITUTION NAME")) Then name = Trim(drSrc("FINANCIAL INSTITUTION NAME"))
            If Not IsDBNull(drSrc("ADDRESS 1")) Then address1 = Trim(drSrc("ADDRESS 1"))
            If Not IsDBNull(drSrc("ADDRESS 2")) Then address2 = Trim(drSrc("ADDRESS 2"))
            If Not IsDBNull(drSrc("CITY")) Then city = Trim(drSrc("CITY"))
            If Not IsDBNull(drSrc("STATE")) Then state = Trim(drSrc("STATE"))
            If Not IsDBNull(drSrc("ZIP")) Then zip = Trim(drSrc("ZIP")) + ""

            ' A 9-character zip such as "123456789" becomes "12345-6789". Lengths 6–8 or above 9
            ' are logged and kept as they are. Zips of 5 characters or fewer pass through
            ' unchanged.
            If zip.Length > 5 Then
                If zip.Length = 9 Then
                    zip = zip.Substring(0, 5) + "-" + Microsoft.VisualBasic.Right(zip, 4)
                Else
                    WriteLogEntry("Invalid zip code " & zip & " for " & name)
                End If
            End If

            ' The institution code is kept as ExternalID, which links the new customer row back to
            ' its source record.
            If Not IsDBNull(drSrc("FINANCIAL INSTITUTION CODE")) Then external = Trim(drSrc("FINANCIAL INSTITUTION CODE"))


            UpdateStatus("Converting customer " & name, False)

            'Insert into SQL Server
            sqlDest = "INSERT INTO Customers ([Name], [Address1], [Address2], [City], [State], [Zip], [Credit], [Debit], [Active], [PrintReturnLabels], [ExternalID] ) " & _
                "VALUES ('" & SqlSafe(name) & "', '" & SqlSafe(address1) & "', '" & SqlSafe(address2) & _
                "', '" & SqlSafe(city) & "', '" & SqlSafe(state) & "', '" & SqlSafe(zip) & "', " & 0 & _
                ", " & 0 & ", " & 1 & ", " & 1 & _
                ", '" & SqlSafe(external) & "')"

            cmdDest.CommandText = sqlDest
            ' No error handling here, so a failing insert ends the whole customer run.
            cmdDest.ExecuteNonQuery()

        Loop

        drSrc.Close()
        cmdSrc.Dispose() : cmdDest.Dispose()

    End Sub


    ''' <summary>
    ''' Reads grantee addresses through ODBC from a text table and attaches each one to an existing
    ''' party in the destination. The document number is mapped to a DocID, and the DocID plus GRec
    ''' are mapped to a PartyID. Rows without a party, or without usable address data, are skipped.
    ''' </summary>
    Sub ConvertPartyAddresses(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand, cmdDest As New SqlCommand
        Dim sqlSrc As String, sqlDest As String
        Dim drSrc As OdbcDataReader 'in Drasarex
        Dim docNumber As String, gFlag As Integer, grec As Integer, docID As Integer
        Dim partyID As Integer
        Dim address1 As String, address2 As String
        Dim city As String, state As String, zip As String

        Dim da As New OdbcDataAdapter, dt As New DataTable

        'get data source

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        sqlSrc = "SELECT * FROM rcgrna.txt"
        cmdSrc.CommandText = sqlSrc

        drSrc = cmdSrc.ExecuteReader

        Do While drSrc.Read

            'Initialization
            docNumber = drSrc("DocNumber") & ""
            ' Numeric document numbers are normalised through a Double, so "000123" becomes "123".
            ' This matches how the number is looked up by GetDocID. Non-numeric values are used as
            ' read.
            If IsNumeric(docNumber) Then
                Dim docNumberVal As Double = Val(docNumber + "")
                docNumber = docNumberVal.ToString
            End If

            docID = GetDocID(conDest, docNumber)
            ' GFlag is read but plays no part in choosing the party. Only GRec, together with the
            ' DocID, selects it.
            gFlag = Val(drSrc("GFlag") & "")
            grec = Val(drSrc("GRec") & "")
            partyID = GetPartyID(conDest, docID, grec)


            address1 = String.Empty
            address2 = String.Empty
            city = String.Empty
            state = String.Empty
            zip = String.Empty

            'get values!
            If drSrc("Addr1") IsNot Convert.DBNull Then address1 = Trim(drSrc("Addr1")) + ""
            If drSrc("Addr2") IsNot Convert.DBNull Then address2 = Trim(drSrc("Addr2")) + ""
            If drSrc("City") IsNot Convert.DBNull Then city = Trim(drSrc("City")) + ""
            If drSrc("State") IsNot Convert.DBNull Then state = Trim(drSrc("State")) + ""
            If drSrc("Zip") IsNot Convert.DBNull Then zip = Trim(drSrc("Zip")) + ""

            ' This applies the same 9-digit to ZIP+4 reshaping as for customers, but other odd
            ' lengths are kept silently, without a log entry.
            If zip.Length > 5 Then
                If zip.Length = 9 Then
                    zip = zip.Substring(0, 5) + "-" + Microsoft.VisualBasic.Right(zip, 4)
                Else
                End If
            End If

            UpdateStatus("Converting party addresses for doc " & docNumber, False)

            ' A PartyID of 0 from GetPartyID is treated as no matching grantee, and that case is
            ' logged.
            If partyID <> 0 Then
                ' An address is stored only if some street, city or state text exists and the zip
                ' is neither empty nor all zeros. An all-zero 9-digit zip such as "000000000"
                ' becomes "00000-0000" above and is rejected here.
                If address1 + address2 + city + state <> "" And (zip <> "" And zip <> "00000-0000") Then
                    sqlDest = "INSERT INTO PartyAddresses ([PartyID], [Address1], [Address2], [City], [State], [Zip]) VALUES (" & _
                    partyID & ", '" & SqlSafe(address1) & "', '" & SqlSafe(address2) & "', '" & SqlSafe(city) & "', '" & SqlSafe(state) & "', '" & SqlSafe(zip) & "')"
                    cmdDest.CommandText = sqlDest
                    ' A failed insert is logged with its document number and the loop goes on, so
                    ' one bad address does not stop the run.
                    Try
                        cmdDest.ExecuteNonQuery()
                    Catch ex As Exception
                        WriteLogEntry(docNumber & "> exception occurred writing party address: " & ex.Message)
                    End Try
                End If
            Else
                WriteLogEntry("Document " & docNumber & " had no grantee in Document Pro.")
            End If

        Loop
        drSrc.Close()
        cmdSrc.Dispose() : cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Builds RelatedDocs rows from distinct cross-reference pairs in RC47FILES_RCX11. Both the
    ''' referring number and the referenced number are resolved to destination DocIDs.
    ''' </summary>
    Sub ConvertRelatedDocs(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand, cmdDest As New SqlCommand
        Dim sqlSrc As String, sqlDest As String
        Dim drSrc As OleDbDataReader 'in Drasarex
        Dim relatedDocID As Integer, docID As Integer
        Dim newDocID As String, newRelatedDocID As String
        Dim oldDocID As String, oldRelatedDocID As String

        Dim da As New OleDbDataAdapter, dt As New DataTable
        newDocID = String.Empty
        newRelatedDocID = String.Empty
        'get data source

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        sqlSrc = "SELECT DISTINCT [CROSS REFERENCE], [CROSS REFERENCE #] FROM RC47FILES_RCX11"
        cmdSrc.CommandText = sqlSrc
        da.SelectCommand = cmdSrc
        ' The adapter fills dt and rowCount from the same query, then the command runs a second
        ' time as a reader for the loop below.
        da.Fill(dt)
        Dim rowCount As Integer = dt.Rows.Count

        drSrc = cmdSrc.ExecuteReader

        Do While drSrc.Read

            'Initialization
            oldDocID = String.Empty
            oldRelatedDocID = String.Empty

            If Not IsDBNull(drSrc("CROSS REFERENCE")) Then oldDocID = Trim(drSrc("CROSS REFERENCE"))
            If Not IsDBNull(drSrc("CROSS REFERENCE #")) Then oldRelatedDocID = Trim(drSrc("CROSS REFERENCE #"))

            docID = GetDocID(conDest, oldDocID)

            ' When the referenced document exists, only its ID is kept and the text number is
            ' cleared. Otherwise the insert keeps the old number in RelatedDocNumber, with
            ' whatever ID GetDocID returned.
            relatedDocID = GetDocID(conDest, oldRelatedDocID)
            If relatedDocID > 0 Then
                oldRelatedDocID = ""
            End If

            UpdateStatus("Converting related docs " & oldDocID, False)

            ' A row is written only when the referring document resolves to a positive DocID.
            ' Unresolved referring numbers are skipped without a log entry.
            If docID > 0 Then
                ' Each new cross-reference starts as not released, either partially or fully, so
                ' PartialRelease, FullRelease and Released are all 0.
                sqlDest = "INSERT INTO RelatedDocs ([RelatedDocID], [DocID], [RelatedDocNumber], [PartialRelease], [FullRelease], [Released])" & _
                    "VALUES (" & _
                         relatedDocID & ", " & _
                         docID & ", '" & _
                         SqlSafe(oldRelatedDocID) & "', " & _
                         0 & ", " & _
                         0 & ", " & _
                         0 & ")"

                cmdDest.CommandText = sqlDest
                cmdDest.ExecuteNonQuery()
            End If

        Loop

        drSrc.Close()
        cmdDest.Dispose() : cmdSrc.Dispose()

    End Sub

    ''' <summary>
    ''' Attaches parcel numbers from distinct document/parcel pairs in RC47FILES_RCPCX to documents
    ''' already in the destination.
    ''' </summary>
    Sub ConvertAssessorNumbers(ByVal conSrc As OleDbConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand, cmdDest As New SqlCommand
        Dim sqlSrc As String, sqlDest As String
        Dim drSrc As OleDbDataReader 'in Drasarex
        Dim docNumber As String, parcel As String, docID As Integer

        Dim da As New OleDbDataAdapter, dt As New DataTable

        'get data source

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        sqlSrc = "SELECT DISTINCT [DOCUMENT #], [PARCEL #] FROM RC47FILES_RCPCX"
        cmdSrc.CommandText = sqlSrc
        drSrc = cmdSrc.ExecuteReader

        Do While drSrc.Read

            'Initialization
            docNumber = String.Empty
            parcel = String.Empty

            If Not IsDBNull(drSrc("DOCUMENT #")) Then docNumber = Trim(drSrc("DOCUMENT #"))
            If Not IsDBNull(drSrc("PARCEL #")) Then parcel = Trim(drSrc("PARCEL #"))

            ' The document number is resolved with GetKeyId rather than GetDocID. A result above
            ' zero is treated as a found document.
            docID = GetKeyId(conDest, docNumber)

            UpdateStatus("Converting assessor numbers for doc " & docNumber, False)

            ' Parcels whose numeric value is 0 are skipped without logging. That covers empty
            ' strings and values with no leading digits. For example, "12-345" gives Val = 12 and
            ' is kept.
            If Val(parcel + "") <> 0 Then
                If docID > 0 Then
                    ' FromReceipt is written as 0 for every converted parcel.
                    sqlDest = "INSERT INTO AssessorNumbers (DocID, AssessorNumber, FromReceipt) VALUES (" & docID & ", '" & _
                        SqlSafe(parcel) + "', " & 0 & ")"
                    cmdDest.CommandText = sqlDest
                    cmdDest.ExecuteNonQuery()
                Else
                    WriteLogEntry("DocNumber " & docNumber & " no document found for parcel " & parcel & ".")
                End If
            End If

        Loop
        drSrc.Close()
        cmdDest.Dispose() : cmdSrc.Dispose()

    End Sub

    ''' <summary>
    ''' Moves scanned TIF pages into the destination image store and records each page through
    ''' DataController.Images. For each *.000 metadata file under the source folder, it writes a
    ''' schema.ini and a .txt copy so the ODBC text driver can read the file as a table. Each
    ''' metadata row gives a document number, a created date and a source file name. The matching
    ''' TIF is renamed to docNumber-NNNN.tif and moved under Department\year\month\day.
    ''' </summary>
    Sub ConvertImagesCyririoWY(ByVal conSrc As OdbcConnection, ByVal conDest As SqlConnection)
        Dim cmdSrc As New OdbcCommand, cmdDest As New SqlCommand
        Dim sqlSrc As String
        Dim dirInfo As DirectoryInfo
        Dim da As New OdbcDataAdapter, dt As New DataTable
        Dim selectedDept As String, deptID As Integer
        Dim srcDir As String, destDir As String
        Dim images As Integer  'count of images per doc
        Dim docNumber As String, sequenceNumber As String
        Dim docID As Integer, lastDocNumber As String
        Dim newFileName As String
        Dim fileName, createdTemp, deptRelDir As String
        Dim imageFile As FileInfo
        Dim relDir As String
        Dim created As Date
        Dim image As ConversionStorage.Domain.Image


        'get data source
        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' mWarning is cleared here and set only when the run stops because no department is
        ' selected.
        mWarning = False

        'make sure the source and destination directory have terminating backslash
        srcDir = txtSrcImages.Text
        If Not srcDir.EndsWith("\") Then srcDir &= "\"

        sqlSrc = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = sqlSrc

        ' The destination root is the resource_path option plus "\Images\". All moved pages go
        ' beneath it.
        destDir = cmdDest.ExecuteScalar & "\Images\"
        selectedDept = cboDepartments.Text & String.Empty

        If String.IsNullOrEmpty(selectedDept) Then
            MessageBox.Show("Please select a department from the list.")
            mWarning = True
            Exit Sub
        End If

        ' A department name is required before this point. Its ID is looked up here, but only the
        ' name is used in the folder paths below.
        deptID = GetDepartmentID(conDest, selectedDept)

        'Loop through the folders (e.g. Dept 1)
        dirInfo = New DirectoryInfo(srcDir)

        'Loop through the *.000 files (i.e. metadata)
        For Each fileInfo As FileInfo In dirInfo.GetFiles("*.000", SearchOption.AllDirectories)
            Dim infoDir As String = fileInfo.DirectoryName
            Dim infoFileName As String = fileInfo.Name

            'Convert the file name from ImgInfo.000 to ImgInfo.txt
            infoFileName = Microsoft.VisualBasic.Left(infoFileName, infoFileName.IndexOf(".") + 1) & "txt"

            ' This describes the .txt as comma-delimited, quoted text with no header row and 18
            ' text columns. Only column 3 (DocNumber), column 17 (Created) and column 18
            ' (FileName) are read below.
            Dim schemaIniContents As String = "[" & infoFileName & "]" & vbCrLf
            schemaIniContents &= "Format=Delimited(,)" & vbCrLf
            schemaIniContents &= "TextDelimiter=""" & vbCrLf
            schemaIniContents &= "ColNameHeader=False" & vbCrLf
            schemaIniContents &= "Col1=Field1 Text" & vbCrLf
            schemaIniContents &= "Col2=Field2 Text" & vbCrLf
            schemaIniContents &= "Col3=DocNumber Text" & vbCrLf
            schemaIniContents &= "Col4=Field4 Text" & vbCrLf
            schemaIniContents &= "Col5=Book Text" & vbCrLf
            schemaIniContents &= "Col6=Field6 Text" & vbCrLf
            schemaIniContents &= "Col7=Page Text" & vbCrLf
            schemaIniContents &= "Col8=Field8 Text" & vbCrLf
            schemaIniContents &= "Col9=Field9 Text" & vbCrLf
            schemaIniContents &= "Col10=Field10 Text" & vbCrLf
            schemaIniContents &= "Col11=Field11 Text" & vbCrLf
            schemaIniContents &= "Col12=Field12 Text" & vbCrLf
            schemaIniContents &= "Col13=Field13 Text" & vbCrLf
            schemaIniContents &= "Col14=Field14 Text" & vbCrLf
            schemaIniContents &= "Col15=Field15 Text" & vbCrLf
            schemaIniContents &= "Col16=Field16 Text" & vbCrLf
            schemaIniContents &= "Col17=Created Text" & vbCrLf
            schemaIniContents &= "Col18=FileName Text" & vbCrLf & vbCrLf

            ' schema.ini is rewritten for each metadata file and names only the current .txt. It
            ' sits in the folder the ODBC connection reads from, so it must precede the SELECT.
            File.WriteAllText(srcDir & "schema.ini", schemaIniContents)

            'Copy the metadata file as a text file
            If Not File.Exists(srcDir & "\" & infoFileName) Then
                fileInfo.CopyTo(srcDir & "\" & infoFileName)
            End If

            sqlSrc = "SELECT * FROM " & infoFileName & ""
            cmdSrc.CommandText = sqlSrc
            da.SelectCommand = cmdSrc
            da.Fill(dt)

            ' Page numbers come from row order. The counter restarts at 1 each time DocNumber
            ' differs from the previous row, so a document's pages must be on consecutive rows to
            ' be numbered 1, 2, 3.
            For Each dr As Object In dt.Rows
                fileName = dr("FileName")
                docNumber = dr("DocNumber")

                'Reset image count for new doc
                If docNumber <> lastDocNumber Then images = 0

                docID = GetDocID(conDest, docNumber)
                images += 1
                ' The page number is zero-padded to four digits, so page 7 of document "1234"
                ' becomes "1234-0007.tif".
                sequenceNumber = images.ToString.PadLeft(4, "0")

                newFileName = docNumber & "-" & sequenceNumber & ".tif"

                Dim dirInf As New DirectoryInfo(infoDir)
                createdTemp = dr("Created") & String.Empty

                If Not String.IsNullOrEmpty(createdTemp) Then
                    ' Created is expected as yyyyMMdd, so "20030715" becomes "2003-07-15".
                    createdTemp = Microsoft.VisualBasic.Left(createdTemp, 4) & "-" & createdTemp.Substring(4, 2) & "-" & Microsoft.VisualBasic.Right(createdTemp, 2)
                Else
                    ' A page with no Created date is filed under 1 January 1900.
                    WriteLogEntry(docNumber & "> no Created date for " & fileName & ". Defaulting to 1/1/1900.")
                    createdTemp = "1900-01-01"
                End If
                created = DateValue(createdTemp)
                ' The folder is built with .NET date formatting, where "\\" gives a literal
                ' backslash. The example date becomes a path like Dept\2003\Jul\15, and the month
                ' abbreviation follows the current culture.
                deptRelDir = selectedDept & "\" & Format(created, "yyyy\\MMM\\dd")
                relDir = destDir + deptRelDir

                If Not Directory.Exists(relDir) Then
                    Directory.CreateDirectory(relDir)
                End If

                'Loop through the TIFs and move the matching page
                For Each imageFile In dirInf.GetFiles("*.TIF", SearchOption.TopDirectoryOnly)
                    UpdateStatus("Converting images for document " & docNumber, False)
                    If imageFile.Name = fileName Then

                        ' The move and the image record share one Try block. If the move fails, no
                        ' record is stored. If storing fails after a successful move, the file
                        ' stays in the new folder without a record. Either way the failure is
                        ' logged.
                        Try
                            File.Move(imageFile.FullName, relDir + "\" & newFileName)

                            'Create image
                            image = New ConversionStorage.Domain.Image
                            image.DocID = docID
                            image.RelativePath = deptRelDir
                            image.FileName = newFileName
                            image.PageNumber = images
                            DataController.Images.StoreImage(image)

                        Catch ex As Exception
                            WriteLogEntry(newFileName & " exception occurred working with image: " & ex.Message)
                        End Try
                        Exit For
                    End If
                Next

                ' This value is remembered so the next row can tell whether it starts a new
                ' document and must restart page numbering.
                lastDocNumber = docNumber
            Next
        Next


    End Sub
End Class
