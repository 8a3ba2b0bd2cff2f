''' <summary>
''' Writes objects as rows of one destination table.
''' </summary>
Friend Module RowWriter

    ''' <summary>
    ''' Inserts each item as one row with one parameterized INSERT, over a connection of its own
    ''' opened on DataController.ConnectionString. There is no transaction, so each row is
    ''' committed as its INSERT runs; a failing row throws and leaves the rows before it stored.
    ''' Every public property becomes a column of the same name, except where renames holds the
    ''' member name followed by its column name. A property that is Nothing goes in as DBNull, and
    ''' an enum as its number.
    ''' </summary>
    Friend Sub InsertRows(table As String, items As IEnumerable, ParamArray renames() As String)
        Using con As New SqlConnection(DataController.ConnectionString)
            con.Open()

            For Each item In items
                Using cmd As New SqlCommand
                    Dim columns As New List(Of String)
                    Dim values As New List(Of String)

                    cmd.Connection = con

                    For Each prop In item.GetType().GetProperties()
                        Dim column As String = prop.Name
                        For i As Integer = 0 To renames.Length - 2 Step 2
                            If renames(i) = prop.Name Then column = renames(i + 1)
                        Next

                        Dim value As Object = prop.GetValue(item, Nothing)
                        If value Is Nothing Then
                            value = DBNull.Value
                        ElseIf TypeOf value Is [Enum] Then
                            value = Convert.ToInt32(value)
                        End If

                        columns.Add("[" & column & "]")
                        values.Add("@p" & values.Count)
                        cmd.Parameters.AddWithValue(values(values.Count - 1), value)
                    Next

                    cmd.CommandText = "INSERT INTO [" & table & "] (" & String.Join(", ", columns) & ") " & _
                                      "VALUES (" & String.Join(", ", values) & ")"
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

End Module
