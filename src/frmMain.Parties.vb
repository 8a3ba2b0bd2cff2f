' Converts grantor and grantee names from the source table RC47FILES_RCGRN into party records
' linked to documents already in the destination. It makes two passes over the rows, first
' grantors and then grantees. Each pass streams rows sorted by document number and numbers the
' parties within each document. For each row it gathers the raw values as DirtyFieldData, looks up
' the destination document key with GetKeyId and cleans the values with PartyTextCleaner.Clean. It
' stores the resulting Domain.Party through DataController.Parties only when a key was found. The
' grantor reader is closed before the same command is reused for the grantee query.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.SqlDbType
Imports System.IO
Imports System.Text
Imports MelteRex.modConversion
Imports ConversionStorage
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports DocuPro.LegalUtil.Categories

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Both connections must already be open, because ExecuteReader on conSrc throws on a closed
    ''' connection and conDest is handed straight to GetKeyId.
    ''' </summary>
    Public Sub ConvertParties(conSrc As OleDbConnection, conDest As SqlConnection)
        Dim cmd = New OleDbCommand()
        Dim cmdDest = New SqlCommand()
        Dim adoSrc As New OleDbDataAdapter()
        Dim drData As OleDbDataReader
        Dim dt As New DataTable
        Dim sSQL As String
        Dim i As Integer, k As Integer
        Dim prevDocument As String
        Dim recCount As Integer
        Dim parties As New List(Of ConversionStorage.Domain.Party)
        Dim p As ConversionStorage.Domain.Party
        Dim cleanedParty As CleanedUpParty
        Dim grantors As New List(Of ConversionStorage.Domain.Party)

        cmd.Connection = conSrc
        cmdDest.Connection = conDest
        mWarning = False

        'Grantors
        sSQL = "SELECT [DOCUMENT #] AS DocNumber, [GRANTOR/GRANTEE NAME] AS PartyName FROM RC47FILES_RCGRN WHERE [0=GRANTOR / 1=GRANTEE] = '0' ORDER BY [DOCUMENT #]"

        cmd.CommandText = sSQL
        adoSrc.SelectCommand = cmd
        adoSrc.Fill(dt)
        ' Fill runs the grantor query once so that recCount holds its row count, and the reader
        ' below runs the same query again to stream the rows.
        recCount = dt.Rows.Count
        drData = cmd.ExecuteReader

        While drData.Read
            Dim dirtyFields As New List(Of DirtyFieldData)
            Dim docFieldName As String = "DocNumber"
            Dim vDocument As String = String.Empty

            If Not String.IsNullOrEmpty(docFieldName) Then
                ' A null document number leaves vDocument empty, and that empty value is then used
                ' for the key lookup.
                If Not IsDBNull(drData(docFieldName)) Then vDocument = Trim(drData(docFieldName))
            End If

            dirtyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "DocNumber", .SingleValue = vDocument})
            Dim docId As Integer = GetKeyId(conDest, vDocument)

            Dim partyFieldName As String = "PartyName"
            Dim vGrantor As String = String.Empty

            If Not String.IsNullOrEmpty(partyFieldName) Then
                If Not IsDBNull(drData(partyFieldName)) Then vGrantor = Trim(drData(partyFieldName))
            End If

            dirtyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "PartyName", .SingleValue = vGrantor})

            ' The query's ORDER BY [DOCUMENT #] keeps each document's rows together, so numbering
            ' restarts when the document changes. For rows A, A, B the sort orders are 1, 2, 1. On
            ' the first row prevDocument is Nothing, which VB compares as an empty string.
            If vDocument <> prevDocument Then
                i = 0
            End If

            i += 1

            dirtyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Numeric, .FieldName = "SortOrder", .SingleValue = i})
            ' A PartyType of 1 marks a grantor, while the grantee pass sends 2.
            dirtyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Numeric, .FieldName = "PartyType", .SingleValue = 1})

            ' The Party is built from the cleaner's returned name, type and sort order rather than
            ' from the raw values.
            cleanedParty = PartyTextCleaner.Clean(dirtyFields)
            p = New Domain.Party() With {.DocumentID = docId, .PartyName = cleanedParty.PartyName, .PartyType = cleanedParty.PartyType, .SortOrder = cleanedParty.SortOrder}
            parties.Add(p)
            UpdateStatus("Converting grantor " & vGrantor & " for doc " & vDocument, False)

            If docId > 0 Then
                ' A store that throws is logged and the loop goes on to the next row, and Finally
                ' flushes the log after every attempt whether or not it threw.
                Try
                    DataController.Parties.StoreParty(p)
                Catch ex As Exception
                    WriteLogEntry(vDocument & "> exception occurred writing grantor record: " & p.PartyName)
                Finally
                    mLogWriter.Flush()
                End Try
            Else
                ' Unmatched rows are logged and skipped but still advance i, so a later stored
                ' party of the same document keeps its position number.
                WriteLogEntry("Document " & vDocument & " not found for grantor " & p.PartyName)
            End If

            prevDocument = vDocument
        End While

        drData.Close()
        dt.Clear()

        'grantees
        sSQL = "SELECT [DOCUMENT #] AS DocNumber, [GRANTOR/GRANTEE NAME] AS PartyName FROM RC47FILES_RCGRN WHERE [0=GRANTOR / 1=GRANTEE] = '1' ORDER BY [DOCUMENT #]"
        cmd.CommandText = sSQL
        drData = cmd.ExecuteReader
        ' Resetting to an empty string makes the first grantee row restart k, just as Nothing did
        ' for the grantor pass.
        prevDocument = String.Empty

        While drData.Read
            Dim dirtyFields As New List(Of DirtyFieldData)
            Dim vDocument As String
            Dim vGrantee As String
            Dim docId As Integer

            If Not drData("DocNumber") Is System.Convert.DBNull Then
                vDocument = Trim(drData("DocNumber"))
            Else
                ' A null document number becomes "0" here instead of an empty string, and "0" is
                ' then looked up and grouped like any other number.
                vDocument = "0"
            End If

            dirtyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "DocNumber", .SingleValue = vDocument})
            docId = GetKeyId(conDest, vDocument)

            If Not drData("PartyName") Is System.Convert.DBNull Then
                vGrantee = Trim(drData("PartyName")) & ""
            Else
                vGrantee = String.Empty
            End If

            dirtyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.String, .FieldName = "PartyName", .SingleValue = vGrantee})

            If vDocument <> prevDocument Then
                ' Here k numbers grantees per document the way i numbers grantors, so rows X, Y, Y
                ' get 1, 1, 2.
                k = 0
            End If

            k += 1

            dirtyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Numeric, .FieldName = "SortOrder", .SingleValue = k})
            dirtyFields.Add(New DirtyFieldData() With {.DataType = ConvertedDataType.Numeric, .FieldName = "PartyType", .SingleValue = 2})

            cleanedParty = PartyTextCleaner.Clean(dirtyFields)
            p = New Domain.Party() With {.DocumentID = docId, .PartyName = cleanedParty.PartyName, .PartyType = cleanedParty.PartyType, .SortOrder = cleanedParty.SortOrder}
            parties.Add(p)
            UpdateStatus("Converting grantee " & vGrantee & " for doc " & vDocument, False)

            If docId > 0 Then
                Try
                    DataController.Parties.StoreParty(p)
                Catch ex As Exception
                    WriteLogEntry(vDocument & "> exception occurred writing party record: " & p.PartyName)
                Finally
                    mLogWriter.Flush()
                End Try
            Else
                WriteLogEntry("Document " & vDocument & " not found for grantee " & p.PartyName)
            End If

            prevDocument = vDocument
        End While

        drData.Close()

        'clean up
        cmd.Dispose()
        ' The commands are disposed here, while both connections are left open for the caller.
        cmdDest.Dispose()
    End Sub
End Class
