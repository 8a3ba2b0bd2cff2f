' Copies lookup tables from a legacy source database into the destination SQL Server database.
' Book types come over ODBC, while instruments, cities and subdivisions come over OLE DB. Each
' routine reads source rows with a data reader and then either inserts SQL rows directly or hands
' cleaned values to the ConversionStorage library. Cities and subdivisions are first staged in
' memory, and all cities are inserted before any subdivision so that each subdivision can resolve
' its parent's ID by code. Callers must pass open connections; these routines dispose their
' commands but leave the connections for the caller to close.
Imports ConversionStorage
Imports System.Data.Odbc
Imports System.Data.SqlClient
Imports DocuPro.LegalUtil

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form


#Region "Countries/States"


#End Region


#Region "Book Types"

    ''' <summary>
    ''' Each source row becomes one BookTypes row: BookName maps to TypeName, BookNo to
    ''' CurrentBookName, LastPage to NextAvailPage and MaxPages to MaxPagesPerBook.
    ''' </summary>
    Public Sub ConvertBookTypes(conSrc As OdbcConnection, conDest As SqlConnection)

        Dim cmdSrc As New OdbcCommand, cmdDest As New SqlCommand
        Dim adapSrc As New OdbcDataAdapter
        Dim drSrc As OdbcDataReader
        Dim dt As New DataTable
        Dim SQL As String
        Dim rows As Integer
        Dim typeName As String, bookName As String
        Dim lastPage As Integer, maxPages As Integer

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        SQL = "SELECT * FROM dmbook.csv"
        cmdSrc.CommandText = SQL

        adapSrc.SelectCommand = cmdSrc
        adapSrc.Fill(dt)
        rows = dt.Rows.Count


        drSrc = cmdSrc.ExecuteReader
        Do While drSrc.Read

            ' Appending "" turns DBNull into an empty string, and Val turns empty or non-numeric
            ' text into 0, so a blank LastPage is inserted as 0; Val("12abc") gives 12.
            typeName = drSrc("BookName") & ""
            bookName = drSrc("BookNo") & ""
            lastPage = Val(drSrc("LastPage") & "")
            maxPages = Val(drSrc("MaxPages") & "")

            SQL = "INSERT INTO BookTypes (TypeName, CurrentBookName, NextAvailPage, MaxPagesPerBook) " & _
                        "VALUES ('" & SqlSafe(typeName) & "', '" & SqlSafe(bookName) & "', " & _
                        lastPage & ", " & maxPages & ")"

            cmdDest.CommandText = SQL
            cmdDest.ExecuteNonQuery()

        Loop

        ' Only the reader and commands are released here; both connections remain open for the
        ' caller.
        drSrc.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub

#End Region


#Region "Instruments"


    'Converts the source document types to Instruments
    Public Sub ConvertInstruments(conSrc As OleDb.OleDbConnection, conDest As SqlConnection)

        Dim cmdSrc As New OleDb.OleDbCommand, cmdDest As New SqlCommand
        Dim drSrc As OleDb.OleDbDataReader
        Dim sSQL As String = String.Empty
        Dim instName As String = String.Empty
        Dim instCode As String = String.Empty
        Dim dfd As DirtyFieldData
        Dim dirtyFieldList As List(Of DirtyFieldData)
        Dim clnInst As CleanedUpInstrument
        Dim instID As Integer
        Dim instrument As New ConversionStorage.Domain.Instrument

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' DISTINCT applies to the code and description as a pair, so one code with two different
        ' descriptions yields two rows.
        sSQL = "SELECT DISTINCT [DOCUMENT TYPE CODE], [DOCUMENT TYPE DESCRIPTION] " & _
                        "FROM RC47FILES_RCINT"

        cmdSrc.CommandText = sSQL

        drSrc = cmdSrc.ExecuteReader

        Do While drSrc.Read()

            instName = String.Empty
            instCode = String.Empty
            dirtyFieldList = New List(Of DirtyFieldData)

            ' An empty code is left out of the field list, so the cleaner then receives only the
            ' name.
            instCode = Trim(drSrc("DOCUMENT TYPE CODE") & String.Empty)

            dfd = New DirtyFieldData
            dfd.DataType = ConvertedDataType.String
            dfd.FieldName = "InstrumentCode"
            dfd.SingleValue = instCode

            If (Not String.IsNullOrEmpty(instCode)) Then dirtyFieldList.Add(dfd)

            ' Rows with a null description are skipped entirely, even when they have a code, and
            ' no instrument is stored for them.
            If drSrc("DOCUMENT TYPE DESCRIPTION") IsNot DBNull.Value Then
                instName = Trim(drSrc("DOCUMENT TYPE DESCRIPTION")) & String.Empty

                sSQL = "SELECT InstrumentID FROM Instruments WHERE [Name] = '" & SqlSafe(instName) & "'"

                cmdDest.CommandText = sSQL

                ' ExecuteScalar returns Nothing when no row matches, which becomes 0 here. When
                ' the name is already taken, the code is appended, so "Deed" with code "WD" is
                ' stored as "Deed (WD)".
                instID = Val(cmdDest.ExecuteScalar & "")

                If (instID > 0) Then instName = instName & " (" & instCode & ")"

                dfd = New DirtyFieldData
                dfd.DataType = ConvertedDataType.String
                dfd.FieldName = "InstrumentName"
                dfd.SingleValue = instName

                dirtyFieldList.Add(dfd)

                ' The values the cleaner returns, not the raw source text, become the stored name
                ' and code. Book type and parties are left at 0 and empty.
                clnInst = InstrumentTextCleaner.Clean(dirtyFieldList)

                instrument = New ConversionStorage.Domain.Instrument
                instrument.Name = clnInst.InstName
                instrument.Code = clnInst.InstCode
                instrument.BookTypeID = 0
                instrument.Party1 = String.Empty
                instrument.Party2 = String.Empty

                ' The storage library writes through DataController.ConnectionString rather than
                ' conDest; the form points that at the same destination database before calling
                ' this routine.
                ConversionStorage.DataController.Instruments.StoreInstrument(instrument)

            End If

        Loop

        drSrc.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()

    End Sub


#End Region


#Region "Cities and Subdivisions"

    Public Sub ConvertCitiesAndSubs(conSrc As OleDb.OleDbConnection, conDest As SqlConnection)

        Dim cmdSrc As New OleDb.OleDbCommand, cmdDest As New SqlCommand
        Dim adapSrc As New OleDb.OleDbDataAdapter
        Dim drSrc As OleDb.OleDbDataReader
        Dim dt As New DataTable
        Dim SQL As String
        Dim rows As Integer
        Dim cityCode As String, cityName As String, subCode As String, subName As String
        Dim dtCities As New DataTable, dtSubs As New DataTable
        Dim rowCity As DataRow, rowSub As DataRow
        Dim col As New Collection
        Dim cityID As Integer, subID As Integer

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' These in-memory tables hold every source row, so the reader can be closed before any
        ' destination writes begin.
        dtCities.Columns.Add("CityCode")
        dtCities.Columns.Add("CityName")

        dtSubs.Columns.Add("CityCode")
        dtSubs.Columns.Add("SubCode")
        dtSubs.Columns.Add("SubName")

        'add the CityCode column to the Cities table if it is missing
        SQL = "IF NOT EXISTS (SELECT * FROM INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = 'Cities' AND COLUMN_NAME = 'CityCode') ALTER TABLE Cities ADD CityCode varchar(10)"
        ' This must run before the lookups below, because they query and insert the CityCode
        ' column.
        cmdDest.CommandText = SQL
        cmdDest.ExecuteNonQuery()

        ' UNION merges the three source tables and drops duplicate code/additional/description
        ' triples. ORDER BY 1,2 sorts by code and then by additional code.
        SQL = "SELECT [CODE], [ADDITIONAL CODE], [DESCRIPTION] " & _
              "FROM RC47FILES_ODTAD " & _
              "UNION SELECT [CTY/TWP CODE], [CTY/TWP CODE ADDITIONAL], [CTY/TWP PLAT DESCRIPTION] " & _
              "FROM RC47FILES_RCTAD " & _
              "UNION SELECT [CTY/TWP CODE], [CTY/TWP CODE ADDITIONAL], [CTY/TWP PLAT DESCRIPTION] " & _
              "FROM RC47FILES_TRSTAD " & _
              "ORDER BY 1,2"

        cmdSrc.CommandText = SQL

        adapSrc.SelectCommand = cmdSrc
        adapSrc.Fill(dt)
        rows = dt.Rows.Count


        drSrc = cmdSrc.ExecuteReader

        Do While drSrc.Read

            Dim subCodeAdditional As String = String.Empty
            Dim parentCode As String = String.Empty

            If Not IsDBNull(drSrc("ADDITIONAL CODE")) Then subCodeAdditional = Trim(drSrc("ADDITIONAL CODE"))
            If Not IsDBNull(drSrc("CODE")) Then parentCode = Trim(drSrc("CODE"))

            ' An empty additional code marks a city; any other value marks a subdivision of the
            ' city given by CODE. For example, CODE "05" with no additional code is city 05, while
            ' CODE "05" with "12" is subdivision 12 of city 05.
            If String.IsNullOrEmpty(subCodeAdditional) Then
                rowCity = dtCities.NewRow()


                rowCity("CityCode") = parentCode
                rowCity("CityName") = Trim(drSrc("DESCRIPTION") & "")

                dtCities.Rows.Add(rowCity)
            Else
                rowSub = dtSubs.NewRow()

                rowSub("CityCode") = parentCode
                rowSub("SubCode") = subCodeAdditional
                rowSub("SubName") = Trim(drSrc("DESCRIPTION") & "")

                dtSubs.Rows.Add(rowSub)

            End If

        Loop

        ' From here on, all source data is in dtCities and dtSubs.
        drSrc.Close()

        For Each rowCity In dtCities.Rows
            cityName = rowCity("CityName") & ""
            cityCode = rowCity("CityCode") & ""

            ' A match on either the name or the code counts as existing, so a city with the same
            ' name but a different code is not inserted, and its code is not updated.
            SQL = "SELECT CityID FROM Cities WHERE CityName = '" & SqlSafe(cityName) & "' OR CityCode = '" & SqlSafe(cityCode) & "'"

            cmdDest.CommandText = SQL

            cityID = Val(cmdDest.ExecuteScalar & "")

            If cityID = 0 Then
                SQL = "INSERT INTO Cities ([CityName], [CityCode]) " & _
                   "VALUES ('" & SqlSafe(cityName) & "', '" & SqlSafe(cityCode) & "')"

                cmdDest.CommandText = SQL
                cmdDest.ExecuteNonQuery()
            End If

        Next

        ' This loop runs only after every city has been inserted, so the lookup by code can find
        ' cities added in this same run.
        For Each rowSub In dtSubs.Rows
            cityCode = rowSub("CityCode") & ""
            subCode = rowSub("SubCode") & ""
            subName = rowSub("SubName") & ""

            cityID = GetCityIDByCode(conDest, cityCode)

            SQL = "SELECT SubdivisionID FROM Subdivisions " & _
                  "WHERE CityID = " & cityID & " AND SubCode = '" & SqlSafe(subCode) & "'"

            cmdDest.CommandText = SQL

            ' Because existence is checked by city ID and SubCode, rerunning the conversion does
            ' not insert the same subdivision twice.
            subID = Val(cmdDest.ExecuteScalar & "")

            If subID = 0 Then
                'duplicate subdivision names may fail to insert; those are skipped
                SQL = "INSERT INTO Subdivisions ([CityID], [SubCode], [SubdivisionName]) " & _
                   "VALUES (" & cityID & ", '" & SqlSafe(subCode) & "', '" & SqlSafe(subName) & "')"

                cmdDest.CommandText = SQL

                Try
                    cmdDest.ExecuteNonQuery()

                Catch ex As Exception
                End Try

            End If

        Next


        ' As in the other routines, the connections are left open for the caller to close.
        cmdDest.Dispose()
        cmdSrc.Dispose()


    End Sub


#End Region

End Class
