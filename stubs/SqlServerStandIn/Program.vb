' Stand-in for Microsoft SQL Server: the listener (a thread per client) and the sqlcmd -i stand-in.
'   mono SqlServerStandIn.exe [port] [dataFolder]
'   mono SqlServerStandIn.exe script <dataFolder> <database> <file.sql>
Imports System.Net
Imports System.Net.Sockets
Imports System.Text.RegularExpressions
Imports System.Threading

Module Program

    Function Main(args As String()) As Integer
        If args.Length = 4 AndAlso args(0).ToLowerInvariant() = "script" Then Return RunScript(args(1), args(2), args(3))

        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 1433)
        Dim folder As String = If(args.Length > 1, args(1), "data")
        Directory.CreateDirectory(folder)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1:" & port & ", data in " & Path.GetFullPath(folder))
        Do
            Dim session As New TdsSession(listener.AcceptTcpClient(), folder)
            Dim t As New Thread(AddressOf session.Run)
            t.IsBackground = True
            t.Start()
        Loop
    End Function

    ' Runs every statement of a T-SQL file (lines holding only GO count as separators).
    Function RunScript(folder As String, database As String, file As String) As Integer
        Dim text As String = Regex.Replace(IO.File.ReadAllText(file), "^\s*GO\s*$", ";",
                                          RegexOptions.Multiline Or RegexOptions.IgnoreCase)
        Using con As SqliteConnection = Bridge.Open(folder, database)
            For Each stmt As String In Bridge.SplitStatements(text)
                Try
                    Bridge.Execute(con, stmt, Nothing)
                Catch ex As Exception
                    Console.Error.WriteLine(ex.Message & vbLf & "in: " & stmt)
                    Return 1
                End Try
            Next
        End Using
        Return 0
    End Function

End Module
