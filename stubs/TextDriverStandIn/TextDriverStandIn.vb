' Stands in for the Microsoft Text ODBC driver (Windows). It listens on 127.0.0.1 between the
' MariaDB ODBC driver and MariaDB and passes the MySQL protocol through. When a connection's
' database is a folder, the folder is remembered and left out of the login; before each query that
' names <base>.<ext> after FROM/JOIN for a file in that folder, the file is (re)declared as the
' CONNECT CSV table `<base>`.`<ext>` (FILE_NAME: a link to the file in <temp>/TextDriverStandIn),
' with the columns of the folder's schema.ini section for the file, or else those of its first line.
' Usage: mono TextDriverStandIn.exe [listenPort=3307] [mariadbPort=3306]
Module TextDriverStandIn
    Private mariaDbPort As Integer
    Private Declare Function symlink Lib "libc" (target As String, linkPath As String) As Integer

    Sub Main(args As String())
        Dim listenPort As Integer = If(args.Length > 0, CInt(args(0)), 3307)
        mariaDbPort = If(args.Length > 1, CInt(args(1)), 3306)
        Dim listener As New TcpListener(IPAddress.Loopback, listenPort)
        listener.Start()
        Console.WriteLine("TextDriverStandIn: 127.0.0.1:" & listenPort & " -> 127.0.0.1:" & mariaDbPort)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(client))
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ' One client connection: MariaDB's replies are copied as they come; the client's packets are
    ' read one at a time so that a query's tables are declared before the query is forwarded.
    Private Sub Serve(client As TcpClient)
        Dim server As TcpClient = Nothing
        Try
            server = New TcpClient("127.0.0.1", mariaDbPort)
            Dim replies As New Thread(Sub()
                                          Try
                                              server.GetStream().CopyTo(client.GetStream())
                                          Catch
                                          End Try
                                          client.Close()
                                          server.Close()
                                      End Sub)
            replies.IsBackground = True
            replies.Start()
            Dim fromClient As NetworkStream = client.GetStream(), toServer As NetworkStream = server.GetStream()
            Dim folder As String = Nothing, first As Boolean = True
            Do
                Dim packet As Byte() = ReadPacket(fromClient)
                If packet Is Nothing Then Exit Do
                If first Then
                    packet = TakeFolder(packet, folder)
                    first = False
                ElseIf folder IsNot Nothing AndAlso packet(3) = 0 AndAlso packet.Length > 5 AndAlso (packet(4) = &H3 OrElse packet(4) = &H16) Then
                    ' COM_QUERY or COM_STMT_PREPARE, as the first packet of a command
                    DeclareFiles(folder, Encoding.UTF8.GetString(packet, 5, packet.Length - 5))
                End If
                toServer.Write(packet, 0, packet.Length)
            Loop
        Catch
        End Try
        client.Close()
        If server IsNot Nothing Then server.Close()
    End Sub

    ' A whole MySQL packet (4-byte header included), or Nothing at the end of the stream.
    Private Function ReadPacket(s As Stream) As Byte()
        Dim header(3) As Byte
        If Not ReadFully(s, header, 0, 4) Then Return Nothing
        Dim length As Integer = header(0) Or (CInt(header(1)) << 8) Or (CInt(header(2)) << 16)
        Dim packet(3 + length) As Byte
        Array.Copy(header, packet, 4)
        If Not ReadFully(s, packet, 4, length) Then Return Nothing
        Return packet
    End Function

    Private Function ReadFully(s As Stream, buffer As Byte(), offset As Integer, count As Integer) As Boolean
        Do While count > 0
            Dim n As Integer = s.Read(buffer, offset, count)
            If n <= 0 Then Return False
            offset += n
            count -= n
        Loop
        Return True
    End Function

    ' The client's handshake response: when its database is an existing folder, the folder is kept
    ' for the connection and the database is taken out of the packet (and its capability flag).
    Private Function TakeFolder(packet As Byte(), ByRef folder As String) As Byte()
        Dim caps As Integer = BitConverter.ToInt32(packet, 4)
        If (caps And &H8) = 0 Then Return packet                      ' no CLIENT_CONNECT_WITH_DB
        Dim p As Integer = Array.IndexOf(packet, CByte(0), 36) + 1     ' past the user name
        If (caps And &H208000) <> 0 Then
            p += 1 + packet(p)                                       ' auth data with a length byte
        Else
            p = Array.IndexOf(packet, CByte(0), p) + 1                ' auth data ending in a zero
        End If
        Dim dbEnd As Integer = Array.IndexOf(packet, CByte(0), p)
        Dim db As String = Encoding.UTF8.GetString(packet, p, dbEnd - p)
        If db = "" OrElse Not Directory.Exists(db) Then Return packet
        folder = db
        Dim result As New List(Of Byte)(packet.Take(p))
        result.AddRange(packet.Skip(dbEnd + 1))
        Dim length As Integer = result.Count - 4
        result(0) = CByte(length And &HFF)
        result(1) = CByte((length >> 8) And &HFF)
        result(2) = CByte(length >> 16)
        Dim newCaps As Byte() = BitConverter.GetBytes(caps And Not &H8)
        For i As Integer = 0 To 3
            result(4 + i) = newCaps(i)
        Next
        Return result.ToArray()
    End Function

    Private Sub DeclareFiles(folder As String, sql As String)
        For Each m As Match In Regex.Matches(sql, "\b(?:FROM|JOIN)\s+([\w$#-]+)\.(\w+)", RegexOptions.IgnoreCase)
            Dim base As String = m.Groups(1).Value, ext As String = m.Groups(2).Value
            Dim file As String = FindFile(folder, base & "." & ext)
            If file Is Nothing Then Continue For
            Try
                DeclareFile(file, base, ext)
            Catch ex As Exception
                Console.WriteLine("TextDriverStandIn: " & file & ": " & ex.Message)
            End Try
        Next
    End Sub

    Private Function FindFile(folder As String, name As String) As String
        Return Directory.GetFiles(folder).FirstOrDefault(Function(f) String.Equals(Path.GetFileName(f), name, StringComparison.OrdinalIgnoreCase))
    End Function

    ' Drops and creates `base`.`ext` over the file, through an admin connection to MariaDB.
    Private Sub DeclareFile(file As String, base As String, ext As String)
        Dim settings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Dim ini As String = FindFile(Path.GetDirectoryName(file), "schema.ini")
        If ini IsNot Nothing Then
            Dim inSection As Boolean = False
            For Each line As String In IO.File.ReadAllLines(ini)
                line = line.Trim()
                If line.StartsWith("[") Then
                    inSection = String.Equals(line.Trim("["c, "]"c), Path.GetFileName(file), StringComparison.OrdinalIgnoreCase)
                ElseIf inSection AndAlso line.Contains("=") Then
                    settings(line.Substring(0, line.IndexOf("=")).Trim()) = line.Substring(line.IndexOf("=") + 1).Trim()
                End If
            Next
        End If

        Dim format As String = If(settings.ContainsKey("Format"), settings("Format"), "")
        Dim sep As String = ","
        If format.StartsWith("TabDelimited", StringComparison.OrdinalIgnoreCase) Then sep = vbTab
        If format.StartsWith("Delimited(", StringComparison.OrdinalIgnoreCase) AndAlso format.Length > 10 Then sep = format.Substring(10, 1)
        Dim quote As String = If(settings.ContainsKey("TextDelimiter"), settings("TextDelimiter"), """")
        Dim header As Boolean = Not settings.ContainsKey("ColNameHeader") OrElse settings("ColNameHeader").ToLower() <> "false"

        ' Column names: the section's ColN=Name Type lines, else the file's first line (F1, F2, ...
        ' when that line holds no names).
        Dim names As New List(Of String)
        Do While settings.ContainsKey("Col" & (names.Count + 1))
            names.Add(Regex.Match(settings("Col" & (names.Count + 1)), "^(""[^""]*""|\S+)").Value.Trim(""""c))
        Loop
        If names.Count = 0 Then
            Dim firstLine As String = If(IO.File.ReadLines(file).FirstOrDefault(), "")
            names = firstLine.Split(sep(0)).Select(Function(f, i) If(header, f.Trim().Trim(""""c), "F" & (i + 1))).ToList()
        End If

        ' Text columns as wide as MariaDB's 65535-byte row allows (latin1: one byte a character).
        Dim width As Integer = Math.Min(4000, 60000 \ names.Count)
        ' FILE_NAME is a link to the file, re-pointed before the DROP: CONNECT refuses to drop a table
        ' whose file is gone (it reports --secure-file-priv), e.g. one declared from a deleted folder.
        Dim link As String = Path.Combine(Path.GetTempPath(), "TextDriverStandIn", base & "." & ext)
        Directory.CreateDirectory(Path.GetDirectoryName(link))
        IO.File.Delete(link)
        If symlink(file, link) <> 0 Then Throw New IOException("cannot link " & link & " to the file")
        Dim table As String = QuoteName(base) & "." & QuoteName(ext)
        Dim create As String = "CREATE TABLE " & table & " (" & String.Join(", ", names.Select(Function(c) QuoteName(c) & " varchar(" & width & ")")) & ")" &
            " ENGINE=CONNECT TABLE_TYPE=CSV FILE_NAME=" & QuoteText(link) & " HEADER=" & If(header, "1", "0") & " SEP_CHAR=" & QuoteText(sep) &
            If(quote.ToLower() = "none", " QUOTED=0", " QUOTED=1 QCHAR=" & QuoteText(quote)) & " DEFAULT CHARSET=latin1"
        Using con As New OdbcConnection("Driver={MariaDB Unicode};Server=127.0.0.1;Port=" & mariaDbPort & ";User=melterex;Password=melterex")
            con.Open()
            For Each statement As String In {"CREATE DATABASE IF NOT EXISTS " & QuoteName(base), "DROP TABLE IF EXISTS " & table, create}
                Using cmd As New OdbcCommand(statement, con)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    Private Function QuoteName(name As String) As String
        Return "`" & name.Replace("`", "``") & "`"
    End Function

    Private Function QuoteText(text As String) As String
        Return "'" & text.Replace("\", "\\").Replace("'", "''") & "'"
    End Function
End Module
