Imports System.Configuration
Imports System.Data.Common
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports ConversionStorage

Partial Public Class frmMain
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()

        ' The log is kept across runs: each start appends to the file the setting names.
        mLogWriter = New StreamWriter(ConfigurationManager.AppSettings("LogFile"), True)
        mLogWriter.AutoFlush = True
    End Sub

    ''' <summary>
    ''' Writes one line to the conversion log.
    ''' </summary>
    Public Sub WriteLogEntry(ByVal message As String)
        mLogWriter.WriteLine(message)
    End Sub

    ''' <summary>
    ''' Shows the message in the status label, and writes it to the log as well when log is True.
    ''' </summary>
    Public Sub UpdateStatus(ByVal message As String, ByVal log As Boolean)
        lblStatus.Text = message
        lblStatus.Refresh()

        If log Then WriteLogEntry(message)
    End Sub

    ''' <summary>
    ''' Fills the department list from the destination database named in txtDestDatabase.
    ''' </summary>
    Public Sub LoadDepartments()
        Dim conDest As New SqlConnection(DestConnectionString())
        Dim cmdDest As New SqlCommand("SELECT DepartmentName FROM Departments ORDER BY DepartmentName", conDest)
        Dim drDest As SqlDataReader

        cboDepartments.Items.Clear()
        conDest.Open()

        drDest = cmdDest.ExecuteReader
        Do While drDest.Read
            cboDepartments.Items.Add(drDest("DepartmentName") & "")
        Loop

        drDest.Close()
        cmdDest.Dispose()
        conDest.Close()
    End Sub

    Private Function DestConnectionString() As String
        Return Replace(ConfigurationManager.AppSettings("DestConnectionString"), "{0}", txtDestDatabase.Text)
    End Function

    ''' <summary>
    ''' Runs the conversion chosen in the list: opens the source connection of the type that its
    ''' routine takes and the destination connection, then closes both.
    ''' </summary>
    Private Sub btnConvert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConvert.Click

        Dim conversion As String = lstConversions.Text
        Dim conSrc As DbConnection
        Dim conDest As New SqlConnection(DestConnectionString())

        If lstConversions.SelectedIndex < 0 Then Exit Sub

        Select Case conversion
            Case "Book Types", "Oracle Documents", "Party Addresses", "Images Cyririo WY", "Images"
                conSrc = New OdbcConnection(Replace(ConfigurationManager.AppSettings("OdbcConnectionString"), "{0}", txtSrcDatabase.Text))
            Case Else
                conSrc = New OleDbConnection(Replace(ConfigurationManager.AppSettings("OleDbConnectionString"), "{0}", txtSrcDatabase.Text))
        End Select

        ' The storage library writes into the same destination database.
        DataController.ConnectionString = conDest.ConnectionString

        conSrc.Open()
        conDest.Open()
        mWarning = False
        UpdateStatus("Converting " & conversion, False)

        Select Case conversion
            Case "Book Types" : ConvertBookTypes(conSrc, conDest)
            Case "Instruments" : ConvertInstruments(conSrc, conDest)
            Case "Cities and Subdivisions" : ConvertCitiesAndSubs(conSrc, conDest)
            Case "Documents" : ConvertDocs(conSrc, conDest)
            Case "Oracle Documents" : ConvertOracleDocs(conSrc, conDest)
            Case "Legal Notes" : UpdateLegalNotes(conSrc, conDest)
            Case "Spiritwood Legals" : ConvertSpiritwoodLegals(conSrc, conDest)
            Case "Legals" : ConvertLegals(conSrc, conDest)
            Case "Parties" : ConvertParties(conSrc, conDest)
            Case "Marriage Licenses" : ConvertMarriageLicenses(conSrc, conDest)
            Case "Customers" : ConvertCustomers(conSrc, conDest)
            Case "Party Addresses" : ConvertPartyAddresses(conSrc, conDest)
            Case "Related Docs" : ConvertRelatedDocs(conSrc, conDest)
            Case "Assessor Numbers" : ConvertAssessorNumbers(conSrc, conDest)
            Case "Images Cyririo WY" : ConvertImagesCyririoWY(conSrc, conDest)
            Case "Images Ralvonix" : ConvertImagesRalvonix(conSrc, conDest)
            Case "Images" : ConvertImages(conSrc, conDest)
        End Select

        conSrc.Close()
        conDest.Close()

        If Not mWarning Then UpdateStatus(conversion & " conversion finished.", False)

    End Sub

End Class
