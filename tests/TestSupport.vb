Imports System.Collections.Concurrent
Imports System.Configuration
Imports System.Data.SqlClient
Imports System.Threading
Imports Mono.Data.Sqlite

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs the program's form on one thread, as the program does (its default instance is kept per
''' thread), and makes destination databases from the shipped schema on the SQL Server stand-in.
''' </summary>
Module TestSupport

    Private ReadOnly mWork As New BlockingCollection(Of Action)
    Private mThread As Thread

    Public Sub OnFormThread(ByVal work As Action)
        Dim failure As Exception = Nothing
        Dim done As New ManualResetEventSlim

        If mThread Is Nothing Then
            mThread = New Thread(Sub()
                                     For Each item In mWork.GetConsumingEnumerable()
                                         item()
                                     Next
                                 End Sub)
            mThread.IsBackground = True
            mThread.SetApartmentState(ApartmentState.STA)
            mThread.Start()
        End If

        mWork.Add(Sub()
                      Try
                          work()
                      Catch ex As Exception
                          failure = ex
                      End Try
                      done.Set()
                  End Sub)
        done.Wait()
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    ''' <summary>The program's main window: frmMain's default instance on the form thread.</summary>
    Public ReadOnly Property Form As Global.MelteRex.frmMain
        Get
            Dim f = Global.MelteRex.My.MyProject.Forms.frmMain
            If Not f.Visible Then f.Show()
            Return f
        End Get
    End Property

    ''' <summary>
    ''' Fills the form's boxes, chooses the conversion in the list, presses Convert and answers
    ''' the status label's text.
    ''' </summary>
    Public Function RunConversion(ByVal conversion As String, ByVal source As String, ByVal dest As String,
                                  Optional ByVal images As String = "", Optional ByVal department As String = "Recorder") As String
        Dim status As String = Nothing
        OnFormThread(Sub()
                         Dim f = Form
                         f.txtSrcDatabase.Text = source
                         f.txtSrcImages.Text = images
                         f.txtDestDatabase.Text = dest
                         LeaveBox(f.txtDestDatabase)
                         If department <> "" Then f.cboDepartments.SelectedItem = department
                         f.lstConversions.SelectedItem = conversion
                         f.btnConvert.PerformClick()
                         status = f.lblStatus.Text
                     End Sub)
        Return status
    End Function

    ''' <summary>Raises the box's Leave event, as moving the focus out of it does.</summary>
    Public Sub LeaveBox(ByVal box As System.Windows.Forms.Control)
        GetType(System.Windows.Forms.Control).GetMethod("OnLeave", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(box, New Object() {EventArgs.Empty})
    End Sub

    Public Function ConnectionString(ByVal database As String) As String
        Return Replace(ConfigurationManager.AppSettings("DestConnectionString"), "{0}", database)
    End Function

    ''' <summary>
    ''' A new destination database made from the shipped schema, with one department, the
    ''' docupro user and an image resource path in a new folder.
    ''' </summary>
    Public Function NewDestination() As String
        Dim database As String = "T" & Guid.NewGuid().ToString("N").Substring(0, 12)
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory

        Do Until File.Exists(Path.Combine(dir, "src", "DestinationSchema.sql"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        Loop

        Execute(database, File.ReadAllText(Path.Combine(dir, "src", "DestinationSchema.sql")))
        Execute(database, "INSERT INTO Departments (DepartmentName) VALUES ('Recorder')")
        Execute(database, "INSERT INTO Users (LoginName) VALUES ('docupro')")
        Execute(database, "INSERT INTO Options (OptionKey, OptionValue) VALUES ('resource_path', @p0)", NewFolder())
        Return database
    End Function

    Public Function NewFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "melterex-" & Guid.NewGuid().ToString("N").Substring(0, 12))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A new SQLite file standing for the Access source (the OleDb stand-in reads it), holding what
    ''' the statements make.
    ''' </summary>
    Public Function NewSource(ByVal ParamArray statements() As String) As String
        Dim file As String = Path.Combine(NewFolder(), "source.db")
        Using con As New SqliteConnection("Data Source=" & file), cmd = con.CreateCommand()
            con.Open()
            For Each statement In statements
                cmd.CommandText = statement
                cmd.ExecuteNonQuery()
            Next
        End Using
        Return file
    End Function

    Public Sub Execute(ByVal database As String, ByVal sql As String, ByVal ParamArray values() As Object)
        Using con As New SqlConnection(ConnectionString(database)), cmd As New SqlCommand(sql, con)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            con.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>Every row of the query, each as its column values joined by "|".</summary>
    Public Function Rows(ByVal database As String, ByVal sql As String) As List(Of String)
        Dim result As New List(Of String)
        Using con As New SqlConnection(ConnectionString(database)), cmd As New SqlCommand(sql, con)
            con.Open()
            Using dr = cmd.ExecuteReader()
                Do While dr.Read
                    Dim values(dr.FieldCount - 1) As String
                    For i As Integer = 0 To dr.FieldCount - 1
                        values(i) = dr(i) & ""
                    Next
                    result.Add(String.Join("|", values))
                Loop
            End Using
        End Using
        Return result
    End Function

    ''' <summary>The conversion log as it stands.</summary>
    Public Function LogText() As String
        Using reader As New StreamReader(New FileStream(ConfigurationManager.AppSettings("LogFile"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Return reader.ReadToEnd()
        End Using
    End Function

End Module
