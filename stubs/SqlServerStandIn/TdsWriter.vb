' Stand-in for Microsoft SQL Server: writes the TDS tokens of its answers (ENVCHANGE, ERROR, DONE,
' COLMETADATA and ROW with bigint, float, nvarchar and varbinary columns).
Imports System.Globalization
Imports System.Linq

''' <summary>
''' Collects TDS tokens in a memory stream, written little-endian through BinaryWriter. Done and
''' ErrorToken return the writer so that calls can be chained, and ToArray hands the token stream to
''' the session, which cuts it into packets.
''' </summary>
Public Class TdsWriter
    Inherits BinaryWriter

    ' SQL_Latin1_General_CP1_CI_AS
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Sub New()
        MyBase.New(New MemoryStream, Encoding.Unicode)
    End Sub

    Function ToArray() As Byte()
        Return DirectCast(BaseStream, MemoryStream).ToArray()
    End Function

    Sub BVarChar(s As String)
        Write(CByte(s.Length))
        Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Sub EnvChange(type As Byte, newValue As String, oldValue As String)
        Write(CByte(&HE3))
        Write(CUShort(3 + (newValue.Length + oldValue.Length) * 2))
        Write(type)
        BVarChar(newValue)
        BVarChar(oldValue)
    End Sub

    Function Done(status As Integer, command As Integer, count As Long) As TdsWriter
        Write(CByte(&HFD))
        Write(CUShort(status))
        Write(CUShort(command))
        Write(count)
        Return Me
    End Function

    ' ERROR token: number 50000, state 1, class 16, the message.
    Function ErrorToken(message As String) As TdsWriter
        If message.Length > 2000 Then message = message.Substring(0, 2000)
        ' The server name is always this fixed text, whereas SQL Server reports its own instance
        ' name.
        Dim server As String = "SqlServerStandIn"
        Write(CByte(&HAA))
        Write(CUShort(4 + 1 + 1 + 2 + message.Length * 2 + 1 + server.Length * 2 + 1 + 4))
        Write(50000)
        Write(CByte(1))
        Write(CByte(16))
        Write(CUShort(message.Length))
        Write(Encoding.Unicode.GetBytes(message))
        BVarChar(server)
        BVarChar("")
        ' The line number is always 1 and the procedure name is empty, whereas SQL Server gives
        ' the failing line and procedure.
        Write(1)
        Return Me
    End Function

    ' COLMETADATA then a ROW per row. A column's type comes from its values: all integers -> bigint,
    ' all numbers -> float, all blobs -> varbinary, anything else (or all NULL) -> nvarchar; (max) when long.
    Sub Rows(result As StatementResult)
        Dim n As Integer = result.Columns.Count
        Dim kinds(n - 1) As Char, long_(n - 1) As Boolean
        Write(CByte(&H81))
        Write(CUShort(n))
        For c As Integer = 0 To n - 1
            Dim col As Integer = c
            Dim values As List(Of Object) = result.Rows.Select(Function(row) row(col)).Where(Function(v) Not IsDBNull(v)).ToList()
            kinds(c) = "S"c
            If values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long) Then
                kinds(c) = "I"c
            ElseIf values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Long OrElse TypeOf v Is Double) Then
                kinds(c) = "F"c
            ElseIf values.Count > 0 AndAlso values.All(Function(v) TypeOf v Is Byte()) Then
                kinds(c) = "B"c
                long_(c) = values.Any(Function(v) DirectCast(v, Byte()).Length > 8000)
            Else
                long_(c) = values.Any(Function(v) AsText(v).Length > 4000)
            End If
            Write(0UI)            ' user type
            Write(CUShort(1))     ' flags: nullable
            Select Case kinds(c)
                Case "I"c : Write(CByte(&H26)) : Write(CByte(8))
                Case "F"c : Write(CByte(&H6D)) : Write(CByte(8))
                Case "B"c : Write(CByte(&HA5)) : Write(CUShort(If(long_(c), &HFFFF, 8000)))
                Case Else : Write(CByte(&HE7)) : Write(CUShort(If(long_(c), &HFFFF, 8000))) : Write(Collation)
            End Select
            Dim name As String = result.Columns(c)
            BVarChar(If(name.Length > 128, name.Substring(0, 128), name))
        Next

        For Each row As Object() In result.Rows
            Write(CByte(&HD1))
            For c As Integer = 0 To n - 1
                Dim v As Object = row(c)
                If kinds(c) = "I"c OrElse kinds(c) = "F"c Then
                    If IsDBNull(v) Then
                        Write(CByte(0))
                    Else
                        Write(CByte(8))
                        If kinds(c) = "I"c Then Write(CLng(v)) Else Write(CDbl(v))
                    End If
                Else
                    Dim bytes As Byte() = Nothing
                    If Not IsDBNull(v) Then bytes = If(kinds(c) = "B"c, DirectCast(v, Byte()), Encoding.Unicode.GetBytes(AsText(v)))
                    If long_(c) Then
                        Plp(bytes)
                    ElseIf bytes Is Nothing Then
                        Write(CUShort(&HFFFF))
                    Else
                        Write(CUShort(bytes.Length))
                        Write(bytes)
                    End If
                End If
            Next
        Next
    End Sub

    Private Sub Plp(bytes As Byte())
        If bytes Is Nothing Then
            Write(ULong.MaxValue)
            Return
        End If
        Write(CULng(bytes.Length))
        If bytes.Length > 0 Then
            Write(bytes.Length)
            Write(bytes)
        End If
        Write(0)
    End Sub

    Private Shared Function AsText(v As Object) As String
        If TypeOf v Is Byte() Then Return Encoding.UTF8.GetString(DirectCast(v, Byte()))
        If TypeOf v Is Double Then Return CDbl(v).ToString("R", CultureInfo.InvariantCulture)
        Return Convert.ToString(v, CultureInfo.InvariantCulture)
    End Function

End Class
