' Imports and a form partial that move scanned TIFF pages from a legacy store into a destination
' document store. Both conversion routines read the resource root from the destination Options
' table. Each copies or moves its files into a department and record-date folder tree named by
' document number and page, then hands an Image object to DataController.Images.StoreImage. One
' routine walks a source database's document-to-image join to find each file; the other scans a
' folder whose file names hold the document number and page, and adds missing documents first.
' Both read the department combo, the image root text box and the copy/skip/move radio buttons,
' and reset mWarning.
Imports ConversionStorage
Imports DocuPro.LegalUtil
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports System.Security.AccessControl
Imports System.IO
Imports System.Data.OleDb

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


    Friend WithEvents dlgFolder As System.Windows.Forms.FolderBrowserDialog
    ''' <summary>
    ''' When checked, ConvertImages searches subfolders of the image root as well as the root
    ''' itself.
    ''' </summary>
    Friend WithEvents chkSearch As System.Windows.Forms.CheckBox
    ''' <summary>
    ''' Selects copying without overwriting; radCopy selects copying with overwrite, and neither
    ''' being checked means files are moved.
    ''' </summary>
    Friend WithEvents radCopySkip As System.Windows.Forms.RadioButton
    Friend WithEvents radCopy As System.Windows.Forms.RadioButton
    Friend WithEvents txtSrcDatabase As System.Windows.Forms.TextBox
    Friend WithEvents dlgFile As System.Windows.Forms.OpenFileDialog

    ''' <summary>
    ''' Reads every active-revision image row from the source database and finds each file under the
    ''' image root by location, document GUID and revision. For example, StorageRevLocationSubID 12,
    ''' DocGUID "abc" and StorageRev 3 give "&lt;root&gt;\00000012\abc.FDD\00000003.REV\Files\". The
    ''' file is renamed to "&lt;number&gt;-&lt;page&gt;.tif" in the department/date folder.
    ''' </summary>
    Sub ConvertImagesRalvonix(ByVal conSrc As System.Data.OleDb.OleDbConnection, ByVal conDest As SqlConnection)

        Dim cmdSrc As OleDbCommand = New OleDbCommand
        Dim cmdDest As SqlCommand = New SqlCommand
        Dim adapt As OleDbDataAdapter = New OleDbDataAdapter
        Dim dtrSrc As OleDbDataReader
        Dim dt As DataTable = New DataTable

        Dim deptID As Integer
        Dim docID As Integer
        Dim deptName As String
        Dim docNumber As String
        Dim sql As String
        Dim basePath As String
        Dim srcFolder As IO.DirectoryInfo
        Dim path As String
        Dim newFile As String
        Dim deptRelDir As String
        Dim fi2 As System.IO.FileInfo
        Dim strSearchPath As String

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' Cleared at the start; in this routine it is set only when no department is chosen.
        mWarning = False

        sql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"

        cmdDest.CommandText = sql
        ' The stored option is the storage root, and images go under its Images folder, so
        ' "D:\Res" yields "D:\Res\Images\".
        basePath = cmdDest.ExecuteScalar & "\Images\"

        ' Get department info
        deptName = cboDepartments.Text & ""

        ' Without a department nothing is read or converted; the user is prompted and the warning
        ' flag is raised.
        If String.IsNullOrEmpty(deptName) Then

            MessageBox.Show("Please select a department from the list.")
            mWarning = True

        Else

            ' Looked up once; every row's document number is resolved within this department.
            deptID = GetDepartmentID(conDest, deptName)

            ' The join keeps only image rows whose RevNo equals the document's active revision,
            ' and the ordering keeps each document's pages together in page order.
            sql = "SELECT FD_BEE5029A, DocGUID, ActRevision, StorageRevLocationSubID,StorageRev, SourceFileName, PageNo, dbo.FD_Images.CreatedOn FROM dbo.FD_Documents INNER JOIN dbo.FD_Images ON dbo.FD_Documents.GUID = dbo.FD_Images.DocGUID AND dbo.FD_Documents.ActRevision = dbo.FD_Images.RevNo ORDER BY FD_BEE5029A, SourceFileName, PageNo"

            cmdSrc.CommandText = sql
            dtrSrc = cmdSrc.ExecuteReader

            While dtrSrc.Read

                ' Reset on every row because the row-specific folder chain is appended to it
                ' further down.
                strSearchPath = txtSrcImages.Text

                If Not strSearchPath.EndsWith("\") Then
                    strSearchPath = strSearchPath + "\"
                End If

                Dim locationFolder As String = String.Empty
                Dim docFolder As String = String.Empty
                Dim revFolder As String = String.Empty
                Dim sourceFileName As String = String.Empty
                Dim pageNum As String = String.Empty
                Dim pageNumber As Integer = 0

                ' A page of 7 gives pageNumber 7 and pageNum "0007"; a null page leaves pageNum
                ' empty and pageNumber 0, producing a name such as "A100-.tif".
                If Not IsDBNull(dtrSrc("PageNo")) Then
                    pageNum = dtrSrc("PageNo").ToString

                    pageNumber = Val(pageNum & "")

                    pageNum = pageNum.PadLeft(4, "0")
                End If

                docNumber = String.Empty

                If Not IsDBNull(dtrSrc("FD_BEE5029A")) Then

                    docNumber = Trim(dtrSrc("FD_BEE5029A"))

                End If

                If Not IsDBNull(dtrSrc("SourceFileName")) Then

                    sourceFileName = Trim(dtrSrc("SourceFileName"))

                End If

                ' A null value turns into an empty string via ToString, so the padding produces
                ' "00000000".
                locationFolder = dtrSrc("StorageRevLocationSubID").ToString
                locationFolder = locationFolder.PadLeft(8, "0")

                docFolder = Trim(dtrSrc("DocGUID")) & ".FDD"

                revFolder = dtrSrc("StorageRev").ToString
                revFolder = revFolder.PadLeft(8, "0") & ".REV"

                ' Rows without a document number get docID 0, so they skip conversion and are
                ' logged a second time by the final Else branch.
                If Not String.IsNullOrEmpty(docNumber) Then

                    docID = GetDocID(conDest, docNumber, deptID)

                Else

                    docID = 0

                    deptRelDir = deptName & "\Exceptions"

                    WriteLogEntry("No Document number accompanying SourceFileName " & dtrSrc("SourceFileName") & " PageNo " & dtrSrc("PageNo"))

                End If

                strSearchPath = strSearchPath & locationFolder & "\" & docFolder & "\" & revFolder & "\Files\"

                If docID > 0 Then

                    ' The document's record date picks the folder; the doubled backslashes in the
                    ' format escape literal separators, so year, abbreviated month and day become
                    ' three nested folders.
                    Dim recordDate = CDate(GetRecordDate(conDest, docID))

                    deptRelDir = deptName & "\" & Format(recordDate, "yyyy\\MMM\\dd")

                    path = basePath + deptRelDir

                    srcFolder = New IO.DirectoryInfo(strSearchPath)

                    UpdateStatus("Converting images for doc " & docNumber, False)

                    ' If the computed Files folder does not exist, the row is skipped without a
                    ' log entry.
                    If srcFolder.Exists Then

                        ' Only top-level TIF files are listed, and the one whose name equals
                        ' SourceFileName is handled.
                        For Each fi2 In srcFolder.GetFiles("*.TIF", SearchOption.TopDirectoryOnly)

                            ' Make sure that the destination directory exists
                            If Not Directory.Exists(path) Then
                                Directory.CreateDirectory(path)
                            End If

                            ' Document "A100" with pageNum "0007" becomes "A100-0007.tif".
                            newFile = docNumber & "-" & pageNum & ".tif"

                            If fi2.Name = sourceFileName Then

                                If System.IO.File.Exists(fi2.FullName) Then

                                    ' At the moment we copy the files over
                                    If radCopy.Checked Then

                                        ' File.Copy with overwrite replaces an existing target; a
                                        ' failure here is logged under the target name and the
                                        ' loop carries on.
                                        If System.IO.File.Exists(path & "\" & newFile) Then
                                            Try
                                                System.IO.File.Copy(fi2.FullName, path & "\" & newFile, True)

                                            Catch ex As Exception
                                                WriteLogEntry("Overwriting file " & newFile)
                                            End Try

                                        Else
                                            System.IO.File.Copy(fi2.FullName, path & "\" & newFile, True)
                                        End If
                                    ElseIf radCopySkip.Checked Then

                                        ' Copy without the overwrite flag throws when the target
                                        ' already exists, so existing images are left in place and
                                        ' the event is logged.
                                        Try
                                            System.IO.File.Copy(fi2.FullName, path & "\" & newFile)
                                        Catch ex As Exception
                                            WriteLogEntry(newFile & " image file already exists")
                                        End Try

                                    Else ' We move the files into the path structure
                                        Try
                                            ' Move also throws when the target exists; in that
                                            ' case the source stays put and the event is logged.
                                            System.IO.File.Move(fi2.FullName, path & "\" & newFile)
                                        Catch ex As Exception
                                            WriteLogEntry(newFile & " image file already exists")
                                        End Try

                                    End If

                                Else
                                    WriteLogEntry(docNumber & "> File not found: " & fi2.FullName)
                                End If

                                ' The image is stored after whichever branch ran, including when
                                ' the copy or move failed or the source vanished; storage errors
                                ' are logged, not raised.
                                Try

                                    Dim i As New ConversionStorage.Domain.Image
                                    i.DocID = docID
                                    i.RelativePath = deptRelDir
                                    i.FileName = newFile
                                    i.PageNumber = pageNumber

                                    DataController.Images.StoreImage(i)

                                Catch ex As Exception

                                    WriteLogEntry(newFile & " exception occurred working with image: " & ex.Message)

                                End Try


                                ' Only the first file whose name matches is processed for this
                                ' row.
                                Exit For

                            End If

                        Next

                    End If

                Else

                    WriteLogEntry(docNumber & " no document found for image file " & dtrSrc("SourceFileName") & " PageNo " & dtrSrc("PageNo"))

                End If

            End While
            ' The reader stays open for the whole loop while the destination command runs on its
            ' own connection; it is closed before the commands are disposed.
            dtrSrc.Close()

            cmdSrc.Dispose()
            cmdDest.Dispose()

        End If

    End Sub

    ''' <summary>
    ''' Scans the image root for TIF files, takes the document number and page from each file name,
    ''' and looks the number up with GetKeyId. A result of 0 makes it create the document, its key,
    ''' a CONV instrument link and an event log entry first. It then copies or moves the file into
    ''' the department/date tree and stores an Image unless one already exists for that document and
    ''' page.
    ''' </summary>
    Sub ConvertImages(ByVal conSrc As Odbc.OdbcConnection, ByVal conDest As SqlConnection)

        Dim cmdSrc As Odbc.OdbcCommand = New OdbcCommand
        Dim cmdDest As SqlCommand = New SqlCommand
        Dim adapt As Odbc.OdbcDataAdapter = New OdbcDataAdapter
        Dim dt As DataTable = New DataTable

        Dim srcFolder As System.IO.DirectoryInfo

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        mWarning = False

        Dim strSearchPath As String = txtSrcImages.Text

        If Not strSearchPath.EndsWith("\") Then
            strSearchPath = strSearchPath + "\"
        End If

        Dim sql As String
        Dim basePath As String

        sql = "SELECT OptionValue FROM Options WHERE OptionKey = 'resource_path'"

        cmdDest.CommandText = sql
        ' Same root as the other routine: the Options value with "\Images\" appended.
        basePath = cmdDest.ExecuteScalar & "\Images\"

        srcFolder = New IO.DirectoryInfo(strSearchPath)

        Dim subfolders As SearchOption

        If chkSearch.Checked Then
            subfolders = SearchOption.AllDirectories
        Else
            subfolders = SearchOption.TopDirectoryOnly
        End If

        ' The checkbox decides whether subfolders are searched.
        For Each fi2 As System.IO.FileInfo In srcFolder.GetFiles("*.TIF", subfolders)

            Dim sourceFileName As String = fi2.Name

            ' The file name holds the document number in its first 8 characters and the page in
            ' the next 3. For example, "12345678003.TIF" gives document "12345678", page 3 and new
            ' file "12345678-0003.tif". A name shorter than 11 characters is logged and skipped.
            If sourceFileName.Length < 11 Then
                WriteLogEntry(sourceFileName & " file name holds no document number and page")
                Continue For
            End If
            Dim docNumber As String = sourceFileName.Substring(0, 8)

            ' Zero is treated as "no document for this number" and triggers creation below.
            Dim docID As Integer = GetKeyId(conDest, docNumber)
            Dim pageText As String = sourceFileName.Substring(8, 3)
            ' Val reads leading digits, so "003" gives 3 and a non-numeric slice gives 0.
            Dim pageNumber As Integer = Val(pageText & "")

            Dim deptName As String = String.Empty

            deptName = cboDepartments.Text


            If docID = 0 Then

                Dim deptID As Integer
                Dim newRecordDate As Date
                Dim legend As String = "CONVERTED"
                Dim legendCode As String = "CONV"
                Dim instID As Integer = 0

                    ' New documents get this fixed placeholder record date, so their images land
                    ' in that date's folder.
                    newRecordDate = DateValue("1/1/1900")
                    deptID = GetDepartmentID(conDest, deptName)

                    ' DocNumber goes through SqlSafe; the department ID and dates are concatenated
                    ' directly in their local string forms.
                    sql = "INSERT INTO Documents ( DocNumber, DepartmentID, RecordDateTime, CreateDateTime) " & _
                        "VALUES ('" & SqlSafe(docNumber) & "', " & deptID & ", '" & newRecordDate & "', '" & Now.ToShortDateString & " " & Now.ToLongTimeString & "')"
                    cmdDest.CommandText = sql
                    Try

                        cmdDest.ExecuteNonQuery()
                    Catch ex As Exception
                        ' Without the new document its pages can't be keyed, so the file is left.
                        WriteLogEntry(docNumber & " exception occurred adding document: " & ex.Message)
                        Continue For
                    End Try


                    ' IDENT_CURRENT returns the latest identity value generated for Documents in
                    ' any session, and that value becomes the new docID.
                    sql = "SELECT IDENT_CURRENT('Documents')"

                    cmdDest.CommandText = sql
                    docID = cmdDest.ExecuteScalar

                    ' Records the mapping from the file-derived number to the new DocID in
                    ' ConversionKey.
                    sql = "INSERT INTO ConversionKey ([DocID], [DocumentID], [AttachmentID]) " & _
                                "VALUES (" & docID & ", '" & SqlSafe(docNumber) & "', 'Added for images')"

                    cmdDest.CommandText = sql
                    cmdDest.ExecuteNonQuery()

                    ' The CONV instrument is created once, when missing, then read back so every
                    ' new document links to the same ID.
                    instID = GetInstIDByCode(conDest, legendCode)

                    If instID = 0 Then

                        sql = "INSERT INTO Instruments ([Name], [Code], [IsDocumentType], [Active], [CanRelease]) " & _
                            "VALUES ('" & SqlSafe(legend) & "', '" & SqlSafe(legendCode) & "', " & 1 & ", " & 1 & ", " & 0 & ")"

                        cmdDest.CommandText = sql
                        cmdDest.ExecuteNonQuery()

                        instID = GetInstIDByCode(conDest, legendCode)

                    End If

                    ' Logs creation as user 1 with this machine's name and the document item type.
                    sql = "INSERT INTO EventLog ([Title], [UserID], [EventDateTime], [Details], [ItemType], [ItemID], [Workstation]) " & _
                        "VALUES ('Created', " & 1 & ", '" & Now.ToLongTimeString & " " & Now.ToShortDateString & "', 'Document was converted into Document Pro.', " & Domain.ItemTypeEnum.Document & ", " & docID & ", '" & GetMachineName() & "')"

                    cmdDest.CommandText = sql
                    cmdDest.ExecuteNonQuery()

                    ' Makes CONV the primary instrument, with empty book and page.
                    sql = "INSERT INTO DocInstruments ([DocID], [InstrumentID], [Book], [Page], [IsPrimary]) " & _
                        "VALUES (" & docID & ", " & instID & ", '" & String.Empty & "', '" & String.Empty & "', " & 1 & ")"
                    cmdDest.CommandText = sql
                    cmdDest.ExecuteNonQuery()

                    WriteLogEntry("Document " & docNumber & " added")

            End If

            ' For a document created above, this is the placeholder date.
            Dim recordDate As Date = CDate(GetRecordDate(conDest, docID))
            Dim destPath As String = deptName & "\" & Format(recordDate, "yyyy\\MMM\\dd")
            Dim path As String = basePath + destPath
            Dim newFile As String

            newFile = docNumber & "-" & pageNumber.ToString.PadLeft(4, "0") & ".tif"

            ' Make sure that the destination directory exists
            If Not Directory.Exists(path) Then
                Directory.CreateDirectory(path)
            End If

            UpdateStatus("Converting images for doc " & docNumber, False)

            If System.IO.File.Exists(fi2.FullName) Then

                ' At the moment we copy the files over
                If radCopy.Checked Then

                    If System.IO.File.Exists(path & "\" & newFile) Then
                        Try
                            System.IO.File.Copy(fi2.FullName, path & "\" & newFile, True)

                        Catch ex As Exception
                            WriteLogEntry("Overwriting file " & newFile)
                        End Try

                    Else
                        System.IO.File.Copy(fi2.FullName, path & "\" & newFile, True)
                    End If
                ElseIf radCopySkip.Checked Then

                    ' In copy-skip mode an existing target makes Copy throw, and that is swallowed
                    ' without logging here.
                    Try
                        System.IO.File.Copy(fi2.FullName, path & "\" & newFile)
                    Catch ex As Exception
                    End Try

                Else ' We move the files into the path structure
                    Try
                        System.IO.File.Move(fi2.FullName, path & "\" & newFile)
                    Catch ex As Exception
                        WriteLogEntry(newFile & " image file already exists")
                    End Try

                End If

            Else
                WriteLogEntry(docNumber & "> File not found: " & fi2.FullName)
            End If

            ' Looks for an existing image row for this document and page so reruns don't add
            ' duplicates; an empty scalar concatenates to "" and Val turns it into 0.
            If docID > 0 Then

                Dim imageID As Integer = 0

                sql = "SELECT ImageID FROM Images where DocID = " & docID & " AND PageNumber = " & pageNumber

                cmdDest.CommandText = sql
                imageID = Val(cmdDest.ExecuteScalar & "")

                If imageID = 0 Then
                    Try

                        Dim i As New ConversionStorage.Domain.Image
                        i.DocID = docID
                        i.RelativePath = destPath
                        i.FileName = newFile
                        i.PageNumber = pageNumber

                        DataController.Images.StoreImage(i)

                    Catch ex As Exception

                        WriteLogEntry(docNumber & " exception occurred working with image: " & ex.Message)

                    End Try
                End If
            End If

        Next

        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

    ''' <summary>
    ''' Reloads the department list when the destination database box loses focus; any failure is
    ''' ignored so the focus change goes through.
    ''' </summary>
    Private Sub txtDestDatabase_Leave(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Try
            Call LoadDepartments()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Fills the image root from the folder dialog only when the user confirms.
    ''' </summary>
    Private Sub btnImageBrowse_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim result As DialogResult

        result = dlgFolder.ShowDialog

        If result = Windows.Forms.DialogResult.OK Then
            txtSrcImages.Text = dlgFolder.SelectedPath
        End If

    End Sub

    Private Sub radMove_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' SafeFileName holds only the file name, so the text box receives no directory part.
    ''' </summary>
    Private Sub btnSrcFile_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        Dim result As DialogResult

        result = dlgFile.ShowDialog

        If result = Windows.Forms.DialogResult.OK Then
            txtSrcDatabase.Text = dlgFile.SafeFileName
        End If

    End Sub

End Class
