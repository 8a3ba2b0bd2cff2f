' Stand-in for Microsoft SQL Server: runs each T-SQL statement on SQLite (Mono.Data.Sqlite), one
' database file per database name, after rewriting the few T-SQL forms the program sends:
' IDENT_CURRENT('T'), INFORMATION_SCHEMA.TABLES/COLUMNS, IF [NOT] EXISTS (query) statement, int IDENTITY.
Imports System.Reflection
Imports System.Text.RegularExpressions

' What one statement gave back: columns and rows for a query, else the number of rows changed.
Public Class StatementResult
    Public Columns As New List(Of String)
    Public Rows As New List(Of Object())
    Public IsQuery As Boolean
    Public Changes As Integer = -1
End Class

Public Module Bridge

    Function Open(folder As String, database As String) As SqliteConnection
        Directory.CreateDirectory(folder)
        ' Mono.Data.Sqlite sets the journal mode on every Open (DELETE unless told), so WAL goes in here.
        Dim con As New SqliteConnection("Data Source=" & Path.Combine(folder, database & ".db") & ";Journal Mode=WAL;Default Timeout=30")
        con.Open()
        Using cmd As New SqliteCommand("PRAGMA busy_timeout = 30000", con)
            cmd.ExecuteNonQuery()
        End Using
        Return con
    End Function

    ' Splits a batch at semicolons outside quotes and brackets; drops -- comments.
    Function SplitStatements(sql As String) As List(Of String)
        Dim list As New List(Of String), sb As New StringBuilder, closer As Char = ChrW(0)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            If closer <> ChrW(0) Then
                sb.Append(c)
                If c = closer Then closer = ChrW(0)
            ElseIf c = "'"c OrElse c = """"c OrElse c = "["c Then
                sb.Append(c)
                closer = If(c = "["c, "]"c, c)
            ElseIf c = "-"c AndAlso i + 1 < sql.Length AndAlso sql(i + 1) = "-"c Then
                While i + 1 < sql.Length AndAlso sql(i + 1) <> vbLf
                    i += 1
                End While
            ElseIf c = ";"c Then
                list.Add(sb.ToString())
                sb.Clear()
            Else
                sb.Append(c)
            End If
            i += 1
        End While
        list.Add(sb.ToString())
        Return list.FindAll(Function(s) s.Trim() <> "")
    End Function

    Function Execute(con As SqliteConnection, stmt As String, params As Dictionary(Of String, Object)) As StatementResult
        Dim m As Match = Regex.Match(stmt, "^\s*IF\s+(NOT\s+)?EXISTS\s*\(", RegexOptions.IgnoreCase)
        ' Only a leading IF [NOT] EXISTS is handled. Its subquery runs as SELECT EXISTS, and
        ' everything after the closing parenthesis runs as one statement when the test passes.
        ' Unlike SQL Server, there is no ELSE branch.
        If m.Success Then
            Dim close As Integer = ClosingParen(stmt, m.Length - 1)
            Dim test As StatementResult = Execute(con, "SELECT EXISTS (" & stmt.Substring(m.Length, close - m.Length) & ")", params)
            If (CLng(test.Rows(0)(0)) = 1) Xor m.Groups(1).Success Then Return Execute(con, stmt.Substring(close + 1), params)
            Return New StatementResult
        End If

        Dim result As New StatementResult
        Using cmd As New SqliteCommand(Rewrite(con, stmt), con)
            If params IsNot Nothing Then
                For Each p As KeyValuePair(Of String, Object) In params
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
            End If
            Using rd As SqliteDataReader = cmd.ExecuteReader()
                result.IsQuery = rd.FieldCount > 0
                For i As Integer = 0 To rd.FieldCount - 1
                    result.Columns.Add(rd.GetName(i))
                Next
                While rd.Read()
                    Dim row(rd.FieldCount - 1) As Object
                    For i As Integer = 0 To row.Length - 1
                        row(i) = RawValue(rd, i)
                    Next
                    result.Rows.Add(row)
                End While
                rd.Close()
                ' Only statements that begin with INSERT, UPDATE or DELETE report a change count.
                ' Any other statement keeps -1.
                If Regex.IsMatch(stmt, "^\s*(INSERT|UPDATE|DELETE)\b", RegexOptions.IgnoreCase) Then result.Changes = rd.RecordsAffected
            End Using
        End Using
        Return result
    End Function

    Function Rewrite(con As SqliteConnection, sql As String) As String
        ' When the table has no sqlite_sequence row yet, for example an identity table that has
        ' never held rows, this gives NULL, whereas SQL Server's IDENT_CURRENT returns the seed.
        sql = Regex.Replace(sql, "IDENT_CURRENT\s*\(\s*'(?:dbo\.)?\[?([^'\]]*)\]?'\s*\)",
            Function(m) If(HasTable(con, "sqlite_sequence"),
                           "(SELECT seq FROM sqlite_sequence WHERE name = '" & m.Groups(1).Value & "' COLLATE NOCASE)", "NULL"),
            RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "INFORMATION_SCHEMA\.TABLES\b",
            "(SELECT name COLLATE NOCASE AS TABLE_NAME FROM sqlite_master WHERE type = 'table' AND name NOT LIKE 'sqlite%')",
            RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "INFORMATION_SCHEMA\.COLUMNS\b",
            "(SELECT m.name COLLATE NOCASE AS TABLE_NAME, p.name COLLATE NOCASE AS COLUMN_NAME " &
            "FROM sqlite_master m, pragma_table_info(m.name) p WHERE m.type = 'table')", RegexOptions.IgnoreCase)
        ' The seed and increment are ignored, so numbering starts at 1 and steps by 1, whereas SQL
        ' Server honors IDENTITY(seed, increment).
        Return Regex.Replace(sql, "\b(big)?int\s+IDENTITY\s*(\(\s*\d+\s*,\s*\d+\s*\))?(\s+NOT\s+NULL)?(\s+PRIMARY\s+KEY(\s+(NON)?CLUSTERED)?)?",
            "INTEGER PRIMARY KEY AUTOINCREMENT", RegexOptions.IgnoreCase)
    End Function

    Private Function HasTable(con As SqliteConnection, name As String) As Boolean
        Using cmd As New SqliteCommand("SELECT COUNT(*) FROM sqlite_master WHERE name = @n", con)
            cmd.Parameters.AddWithValue("@n", name)
            Return CLng(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ' Index of the parenthesis that closes the one at open, skipping quoted text.
    Private Function ClosingParen(s As String, open As Integer) As Integer
        Dim depth As Integer = 0, quoted As Boolean = False
        For i As Integer = open To s.Length - 1
            If s(i) = "'"c Then quoted = Not quoted
            If quoted Then Continue For
            If s(i) = "("c Then depth += 1
            If s(i) = ")"c Then depth -= 1
            If depth = 0 Then Return i
        Next
        Throw New ArgumentException("Unbalanced parentheses in IF EXISTS")
    End Function

    ' The value as SQLite stored it (Long, Double, String, Byte() or DBNull): Mono.Data.Sqlite's GetValue
    ' would convert by the declared column type instead, so the storage class is asked for directly.
    Private ReadOnly Hidden As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance
    Private ReadOnly StatementField As FieldInfo = GetType(SqliteDataReader).GetField("_activeStatement", Hidden)
    Private ReadOnly SqlField As FieldInfo = StatementField.FieldType.GetField("_sql", Hidden)
    Private ReadOnly AffinityMethod As MethodInfo = SqlField.FieldType.GetMethod("ColumnAffinity", Hidden)

    Private Function RawValue(rd As SqliteDataReader, i As Integer) As Object
        Dim stmt As Object = StatementField.GetValue(rd)
        Select Case CInt(AffinityMethod.Invoke(SqlField.GetValue(stmt), New Object() {stmt, i}))
            Case 1 : Return rd.GetInt64(i)
            Case 2 : Return rd.GetDouble(i)
            Case 3 : Return rd.GetString(i)
            Case 4
                Dim bytes(CInt(rd.GetBytes(i, 0, Nothing, 0, 0)) - 1) As Byte
                rd.GetBytes(i, 0, bytes, 0, bytes.Length)
                Return bytes
            Case Else : Return DBNull.Value
        End Select
    End Function

End Module
