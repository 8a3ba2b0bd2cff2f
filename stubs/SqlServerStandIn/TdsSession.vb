' Stand-in for Microsoft SQL Server: one client connection speaking the TDS 7.4 that Mono's SqlClient uses
' (PRELOGIN without TLS, LOGIN7, SQL batches, RPC to sp_executesql, attention).
Imports System.Globalization
Imports System.Net.Sockets

''' <summary>
''' Serves one client connection: it reads whole TDS messages, picks a handler by the message type,
''' and sends each answer back as type-4 packets. The SQLite connection opened at login is kept for
''' later batches and RPCs, and it is disposed, with the socket, when the loop ends.
''' </summary>
Public Class TdsSession
    Private ReadOnly client As TcpClient
    Private ReadOnly stream As NetworkStream
    Private ReadOnly folder As String
    Private con As SqliteConnection
    Private packetSize As Integer = 4096

    Sub New(client As TcpClient, folder As String)
        Me.client = client
        Me.stream = client.GetStream()
        Me.folder = folder
    End Sub

    Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg As Byte() = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                Select Case type
                    Case &H12 : Send(PreloginAnswer())
                    Case &H10 : Send(Login(msg))
                    Case &H1 : Send(RunBatch(Encoding.Unicode.GetString(msg, BitConverter.ToInt32(msg, 0), msg.Length - BitConverter.ToInt32(msg, 0)), Nothing))
                    Case &H3 : Send(Rpc(msg))
                    Case &H6 : Send(New TdsWriter().Done(&H20, 0, 0).ToArray())   ' attention acknowledged
                    Case Else : Send(New TdsWriter().Done(0, 0, 0).ToArray())
                End Select
            Loop
        Catch ex As IOException
        Catch ex As Exception
            Console.Error.WriteLine(ex.ToString())
        Finally
            If con IsNot Nothing Then con.Dispose()
            client.Close()
        End Try
    End Sub

    ' A whole message: the payloads of its packets up to the one marked end-of-message.
    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim data As New MemoryStream, header(7) As Byte
        Do
            If Not ReadFull(header) Then Return Nothing
            type = header(0)
            Dim body(header(2) * 256 + header(3) - 9) As Byte
            If Not ReadFull(body) Then Return Nothing
            data.Write(body, 0, body.Length)
            If (header(1) And 1) = 1 Then Return data.ToArray()
        Loop
    End Function

    Private Function ReadFull(buf As Byte()) As Boolean
        Dim got As Integer = 0
        While got < buf.Length
            Dim n As Integer = stream.Read(buf, got, buf.Length - got)
            If n <= 0 Then Return False
            got += n
        End While
        Return True
    End Function

    ' Sends a tabular-result message (type 4) cut into packets of the agreed size.
    Private Sub Send(data As Byte())
        Dim pos As Integer = 0, id As Integer = 1
        Do
            Dim n As Integer = Math.Min(packetSize - 8, data.Length - pos)
            Dim packet(n + 7) As Byte
            packet(0) = 4
            packet(1) = CByte(If(pos + n >= data.Length, 1, 0))
            packet(2) = CByte((n + 8) >> 8)
            packet(3) = CByte((n + 8) And 255)
            ' Bytes 4 and 5 stay zero, whereas SQL Server puts the session's process id (SPID)
            ' there.
            packet(6) = CByte(id And 255)
            Array.Copy(data, pos, packet, 8, n)
            stream.Write(packet, 0, packet.Length)
            pos += n
            id += 1
        Loop Until pos >= data.Length
    End Sub

    ' PRELOGIN answer: VERSION, ENCRYPTION = 2 (not supported, so no TLS), INSTOPT, THREADID, MARS.
    Private Function PreloginAnswer() As Byte()
        Dim options As Byte()() = {New Byte() {11, 0, 0, 0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {0, 0, 0, 0}, New Byte() {0}}
        Dim head As New List(Of Byte), body As New List(Of Byte)
        For k As Integer = 0 To options.Length - 1
            Dim offset As Integer = options.Length * 5 + 1 + body.Count
            head.AddRange(New Byte() {CByte(k), CByte(offset >> 8), CByte(offset And 255), 0, CByte(options(k).Length)})
            body.AddRange(options(k))
        Next
        head.Add(&HFF)
        head.AddRange(body)
        Return head.ToArray()
    End Function

    ' LOGIN7: any login is accepted; the database comes from ibDatabase/cchDatabase (offsets 68 and 70).
    Private Function Login(msg As Byte()) As Byte()
        Dim database As String = Encoding.Unicode.GetString(msg, BitConverter.ToUInt16(msg, 68), BitConverter.ToUInt16(msg, 70) * 2)
        ' An empty name always gives master, whereas SQL Server uses the login's default database.
        If database = "" Then database = "master"
        con = Bridge.Open(folder, database)
        Dim w As New TdsWriter
        w.EnvChange(1, database, "master")
        w.Write(CByte(&HE3)) : w.Write(CUShort(8)) : w.Write(CByte(7))      ' ENVCHANGE collation
        w.Write(CByte(5)) : w.Write(TdsWriter.Collation) : w.Write(CByte(0))
        Dim prog As String = "Microsoft SQL Server"
        w.Write(CByte(&HAD)) : w.Write(CUShort(10 + prog.Length * 2))          ' LOGINACK
        w.Write(CByte(1)) : w.Write(New Byte() {&H74, 0, 0, 4})
        w.BVarChar(prog) : w.Write(New Byte() {11, 0, 0, 0})
        Dim asked As Integer = BitConverter.ToInt32(msg, 8)
        w.EnvChange(4, asked.ToString(), "4096")
        w.Done(0, 0, 0)
        Dim answer As Byte() = w.ToArray()
        packetSize = asked
        Return answer
    End Function

    ' RPC: only sp_executesql (proc id 10): @stmt, @params, then the named parameters.
    Private Function Rpc(msg As Byte()) As Byte()
        Dim stmt As String = ""
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim r As New BinaryReader(New MemoryStream(msg), Encoding.Unicode)
            r.BaseStream.Position = BitConverter.ToInt32(msg, 0)
            Dim nameLength As Integer = r.ReadUInt16()
            Dim proc As String = If(nameLength = &HFFFF, CStr(r.ReadUInt16()), New String(r.ReadChars(nameLength)))
            If proc <> "10" AndAlso proc.ToLowerInvariant() <> "sp_executesql" Then Throw New NotSupportedException("Only sp_executesql is supported, not " & proc)
            r.ReadUInt16()   ' option flags
            Dim index As Integer = 0
            While r.BaseStream.Position < msg.Length
                Dim name As String = New String(r.ReadChars(r.ReadByte()))
                r.ReadByte()   ' status flags
                Dim value As Object = ReadValue(r)
                If index = 0 Then
                    stmt = CStr(value)
                ElseIf index > 1 Then
                    params(name) = value
                End If
                index += 1
            End While
        Catch ex As Exception
            Return New TdsWriter().ErrorToken(ex.Message).Done(&H2, 0, 0).ToArray()
        End Try
        Return RunBatch(stmt, params)
    End Function

    ' One parameter value (TYPE_INFO then data), as the value SQLite gets.
    Private Function ReadValue(r As BinaryReader) As Object
        Dim type As Byte = r.ReadByte()
        Select Case type
            Case &HE7   ' NVARCHAR: max length, collation, then 2-byte length or PLP chunks
                Dim maxLength As Integer = r.ReadUInt16()
                r.ReadBytes(5)
                Dim bytes As Byte() = If(maxLength = &HFFFF, ReadPlp(r), ReadShortBytes(r))
                If bytes Is Nothing Then Return DBNull.Value
                Return Encoding.Unicode.GetString(bytes)
            Case &H26, &H68, &H6D, &H6F   ' INTN, BITN, FLTN, DATETIMN
                r.ReadByte()
                Dim b As Byte() = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then Return DBNull.Value
                Select Case type
                    Case &H26
                        If b.Length = 1 Then Return CLng(b(0))
                        If b.Length = 2 Then Return CLng(BitConverter.ToInt16(b, 0))
                        If b.Length = 4 Then Return CLng(BitConverter.ToInt32(b, 0))
                        Return BitConverter.ToInt64(b, 0)
                    Case &H68
                        Return If(b(0) = 0, 0L, 1L)
                    Case &H6D
                        Return If(b.Length = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
                    Case Else
                        Dim d As DateTime = If(b.Length = 4,
                            New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)),
                            New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToInt32(b, 4) * 10 / 3.0)))
                        Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
                End Select
            Case &H6A, &H6C   ' DECIMALN, NUMERICN: precision, scale; sign byte then the magnitude
                r.ReadByte()
                r.ReadByte()
                Dim scale As Byte = r.ReadByte()
                Dim b As Byte() = r.ReadBytes(r.ReadByte())
                If b.Length = 0 Then Return DBNull.Value
                Dim m(15) As Byte
                Array.Copy(b, 1, m, 0, Math.Min(12, b.Length - 1))
                Return CDbl(New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, scale))
        End Select
        ' Any other TYPE_INFO, such as varbinary or uniqueidentifier, ends the RPC with an error,
        ' unlike SQL Server, which accepts such parameter types.
        Throw New NotSupportedException("Unsupported parameter type 0x" & type.ToString("X2"))
    End Function

    Private Function ReadShortBytes(r As BinaryReader) As Byte()
        Dim length As Integer = r.ReadUInt16()
        Return If(length = &HFFFF, Nothing, r.ReadBytes(length))
    End Function

    Private Function ReadPlp(r As BinaryReader) As Byte()
        If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
        Dim data As New MemoryStream
        Dim chunk As Integer = r.ReadInt32()
        While chunk > 0
            data.Write(r.ReadBytes(chunk), 0, chunk)
            chunk = r.ReadInt32()
        End While
        Return data.ToArray()
    End Function

    ' Runs the statements of a batch; each gives its rows (if any) and a DONE. An error stops the batch.
    Private Function RunBatch(text As String, params As Dictionary(Of String, Object)) As Byte()
        Dim w As New TdsWriter
        Dim lastDone As Integer = -1
        For Each stmt As String In Bridge.SplitStatements(text)
            Dim result As StatementResult
            Try
                result = Bridge.Execute(con, stmt, params)
            Catch ex As Exception
                ' The first failing statement ends the whole batch here, whereas SQL Server goes
                ' on to the next statement after many statement-level errors.
                Return w.ErrorToken(ex.Message.Replace(vbCrLf, ": ")).Done(&H2, 0, 0).ToArray()
            End Try
            If result.IsQuery Then w.Rows(result)
            lastDone = CInt(w.BaseStream.Position) + 1
            If result.IsQuery Then
                w.Done(&H11, &HC1, result.Rows.Count)
            ElseIf result.Changes >= 0 Then
                w.Done(&H11, 0, result.Changes)
            Else
                w.Done(&H1, 0, 0)
            End If
        Next
        If lastDone < 0 Then Return w.Done(0, 0, 0).ToArray()
        Dim answer As Byte() = w.ToArray()
        answer(lastDone) = CByte(answer(lastDone) And &HFE)   ' the last DONE has no DONE_MORE
        Return answer
    End Function

End Class
