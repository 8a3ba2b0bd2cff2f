' Stand-in for the Access OLE DB provider (Microsoft.ACE.OLEDB.12.0), which Mono does not have:
' System.Data.OleDb's OleDbConnection, OleDbCommand, OleDbDataReader and OleDbDataAdapter with only
' the members that the conversions call, handing each command to SQLite (Mono.Data.Sqlite). The
' connection string's Data Source names an SQLite file that holds the Access tables under their own
' names; it is attached as schema dbo as well. Compiled into src off Windows (src/MelteRex.vbproj).
Imports System.Data.Common
Imports System.IO
Imports Mono.Data.Sqlite

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Inherits DbConnection

        Friend ReadOnly Sqlite As New SqliteConnection
        Private mConnectionString As String
        Private mDataSource As String

        Public Sub New(ByVal connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public Overrides Property ConnectionString As String
            Get
                Return mConnectionString
            End Get
            Set(ByVal value As String)
                Dim builder As New DbConnectionStringBuilder With {.ConnectionString = value}
                mConnectionString = value
                mDataSource = If(builder.ContainsKey("Data Source"), CStr(builder("Data Source")), "")
            End Set
        End Property

        ''' <summary>
        ''' Opens the file that Data Source names, and attaches it as dbo too; a missing file is refused.
        ''' </summary>
        Public Overrides Sub Open()
            If Not File.Exists(mDataSource) Then Throw New FileNotFoundException("Could not find file '" & mDataSource & "'.", mDataSource)

            Sqlite.ConnectionString = "Data Source=" & mDataSource
            Sqlite.Open()
            Using cmd As New SqliteCommand("ATTACH DATABASE @file AS dbo", Sqlite)
                cmd.Parameters.AddWithValue("@file", mDataSource)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Overrides Sub Close()
            Sqlite.Close()
        End Sub

        Public Overrides ReadOnly Property Database As String
            Get
                Return ""
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return mDataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                Return Sqlite.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Sqlite.State
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(ByVal databaseName As String)
            Throw New NotSupportedException()
        End Sub

        Protected Overrides Function BeginDbTransaction(ByVal isolationLevel As IsolationLevel) As DbTransaction
            Throw New NotSupportedException()
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Throw New NotSupportedException()
        End Function

    End Class

    Public Class OleDbCommand

        Public Property Connection As OleDbConnection
        Public Property CommandText As String

        Public Function ExecuteReader() As OleDbDataReader
            Return New OleDbDataReader(New SqliteCommand(CommandText, Connection.Sqlite).ExecuteReader())
        End Function

        ' Each ExecuteReader runs its own SQLite command, so the command holds nothing to release.
        Public Sub Dispose()
        End Sub

    End Class

    Public Class OleDbDataReader

        Private ReadOnly mReader As SqliteDataReader

        Friend Sub New(ByVal reader As SqliteDataReader)
            mReader = reader
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Return mReader(name)
            End Get
        End Property

        Public Function Read() As Boolean
            Return mReader.Read()
        End Function

        Public Sub Close()
            mReader.Close()
        End Sub

    End Class

    Public Class OleDbDataAdapter

        Public Property SelectCommand As OleDbCommand

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using adapter As New SqliteDataAdapter(SelectCommand.CommandText, SelectCommand.Connection.Sqlite)
                Return adapter.Fill(dataTable)
            End Using
        End Function

    End Class

End Namespace
