<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblSrcDatabase = New System.Windows.Forms.Label()
        Me.txtSrcDatabase = New System.Windows.Forms.TextBox()
        Me.btnSrcFile = New System.Windows.Forms.Button()
        Me.lblSrcImages = New System.Windows.Forms.Label()
        Me.txtSrcImages = New System.Windows.Forms.TextBox()
        Me.btnImageBrowse = New System.Windows.Forms.Button()
        Me.lblDestDatabase = New System.Windows.Forms.Label()
        Me.txtDestDatabase = New System.Windows.Forms.TextBox()
        Me.lblDepartment = New System.Windows.Forms.Label()
        Me.cboDepartments = New System.Windows.Forms.ComboBox()
        Me.radCopy = New System.Windows.Forms.RadioButton()
        Me.radCopySkip = New System.Windows.Forms.RadioButton()
        Me.radMove = New System.Windows.Forms.RadioButton()
        Me.chkSearch = New System.Windows.Forms.CheckBox()
        Me.lstConversions = New System.Windows.Forms.ListBox()
        Me.btnConvert = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.dlgFolder = New System.Windows.Forms.FolderBrowserDialog()
        Me.dlgFile = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'lblSrcDatabase
        '
        Me.lblSrcDatabase.AutoSize = True
        Me.lblSrcDatabase.Location = New System.Drawing.Point(12, 15)
        Me.lblSrcDatabase.Name = "lblSrcDatabase"
        Me.lblSrcDatabase.Text = "Source database:"
        '
        'txtSrcDatabase
        '
        Me.txtSrcDatabase.Location = New System.Drawing.Point(150, 12)
        Me.txtSrcDatabase.Name = "txtSrcDatabase"
        Me.txtSrcDatabase.Size = New System.Drawing.Size(290, 20)
        '
        'btnSrcFile
        '
        Me.btnSrcFile.Location = New System.Drawing.Point(446, 10)
        Me.btnSrcFile.Name = "btnSrcFile"
        Me.btnSrcFile.Size = New System.Drawing.Size(75, 23)
        Me.btnSrcFile.Text = "Browse..."
        '
        'lblSrcImages
        '
        Me.lblSrcImages.AutoSize = True
        Me.lblSrcImages.Location = New System.Drawing.Point(12, 44)
        Me.lblSrcImages.Name = "lblSrcImages"
        Me.lblSrcImages.Text = "Source images:"
        '
        'txtSrcImages
        '
        Me.txtSrcImages.Location = New System.Drawing.Point(150, 41)
        Me.txtSrcImages.Name = "txtSrcImages"
        Me.txtSrcImages.Size = New System.Drawing.Size(290, 20)
        '
        'btnImageBrowse
        '
        Me.btnImageBrowse.Location = New System.Drawing.Point(446, 39)
        Me.btnImageBrowse.Name = "btnImageBrowse"
        Me.btnImageBrowse.Size = New System.Drawing.Size(75, 23)
        Me.btnImageBrowse.Text = "Browse..."
        '
        'lblDestDatabase
        '
        Me.lblDestDatabase.AutoSize = True
        Me.lblDestDatabase.Location = New System.Drawing.Point(12, 73)
        Me.lblDestDatabase.Name = "lblDestDatabase"
        Me.lblDestDatabase.Text = "Destination database:"
        '
        'txtDestDatabase
        '
        Me.txtDestDatabase.Location = New System.Drawing.Point(150, 70)
        Me.txtDestDatabase.Name = "txtDestDatabase"
        Me.txtDestDatabase.Size = New System.Drawing.Size(290, 20)
        '
        'lblDepartment
        '
        Me.lblDepartment.AutoSize = True
        Me.lblDepartment.Location = New System.Drawing.Point(12, 102)
        Me.lblDepartment.Name = "lblDepartment"
        Me.lblDepartment.Text = "Department:"
        '
        'cboDepartments
        '
        Me.cboDepartments.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboDepartments.Location = New System.Drawing.Point(150, 99)
        Me.cboDepartments.Name = "cboDepartments"
        Me.cboDepartments.Size = New System.Drawing.Size(290, 21)
        '
        'radCopy
        '
        Me.radCopy.Checked = True
        Me.radCopy.Location = New System.Drawing.Point(150, 128)
        Me.radCopy.Size = New System.Drawing.Size(60, 20)
        Me.radCopy.Name = "radCopy"
        Me.radCopy.Text = "Copy"
        '
        'radCopySkip
        '
        Me.radCopySkip.Location = New System.Drawing.Point(215, 128)
        Me.radCopySkip.Size = New System.Drawing.Size(140, 20)
        Me.radCopySkip.Name = "radCopySkip"
        Me.radCopySkip.Text = "Copy, skip existing"
        '
        'radMove
        '
        Me.radMove.Location = New System.Drawing.Point(360, 128)
        Me.radMove.Size = New System.Drawing.Size(70, 20)
        Me.radMove.Name = "radMove"
        Me.radMove.Text = "Move"
        '
        'chkSearch
        '
        Me.chkSearch.AutoSize = True
        Me.chkSearch.Location = New System.Drawing.Point(150, 154)
        Me.chkSearch.Name = "chkSearch"
        Me.chkSearch.Text = "Search subfolders"
        '
        'lstConversions
        '
        Me.lstConversions.Items.AddRange(New Object() {"Book Types", "Instruments", "Cities and Subdivisions", "Documents", _
            "Oracle Documents", "Legal Notes", "Spiritwood Legals", "Legals", "Parties", "Marriage Licenses", "Customers", _
            "Party Addresses", "Related Docs", "Assessor Numbers", "Images Cyririo WY", "Images Ralvonix", "Images"})
        Me.lstConversions.Location = New System.Drawing.Point(150, 180)
        Me.lstConversions.Name = "lstConversions"
        Me.lstConversions.Size = New System.Drawing.Size(290, 225)
        '
        'btnConvert
        '
        Me.btnConvert.Location = New System.Drawing.Point(446, 180)
        Me.btnConvert.Name = "btnConvert"
        Me.btnConvert.Size = New System.Drawing.Size(75, 23)
        Me.btnConvert.Text = "Convert"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(12, 415)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(500, 20)
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(534, 444)
        Me.Controls.Add(Me.lblSrcDatabase)
        Me.Controls.Add(Me.txtSrcDatabase)
        Me.Controls.Add(Me.btnSrcFile)
        Me.Controls.Add(Me.lblSrcImages)
        Me.Controls.Add(Me.txtSrcImages)
        Me.Controls.Add(Me.btnImageBrowse)
        Me.Controls.Add(Me.lblDestDatabase)
        Me.Controls.Add(Me.txtDestDatabase)
        Me.Controls.Add(Me.lblDepartment)
        Me.Controls.Add(Me.cboDepartments)
        Me.Controls.Add(Me.radCopy)
        Me.Controls.Add(Me.radCopySkip)
        Me.Controls.Add(Me.radMove)
        Me.Controls.Add(Me.chkSearch)
        Me.Controls.Add(Me.lstConversions)
        Me.Controls.Add(Me.btnConvert)
        Me.Controls.Add(Me.lblStatus)
        Me.Name = "frmMain"
        Me.Text = "MelteRex"
        AddHandler Me.txtDestDatabase.Leave, AddressOf Me.txtDestDatabase_Leave
        AddHandler Me.btnSrcFile.Click, AddressOf Me.btnSrcFile_Click
        AddHandler Me.btnImageBrowse.Click, AddressOf Me.btnImageBrowse_Click
        AddHandler Me.radMove.CheckedChanged, AddressOf Me.radMove_CheckedChanged
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents lblSrcDatabase As System.Windows.Forms.Label
    Friend WithEvents btnSrcFile As System.Windows.Forms.Button
    Friend WithEvents lblSrcImages As System.Windows.Forms.Label
    Friend WithEvents btnImageBrowse As System.Windows.Forms.Button
    Friend WithEvents lblDestDatabase As System.Windows.Forms.Label
    Friend WithEvents txtDestDatabase As System.Windows.Forms.TextBox
    Friend WithEvents lblDepartment As System.Windows.Forms.Label
    Friend WithEvents radMove As System.Windows.Forms.RadioButton
    Friend WithEvents lstConversions As System.Windows.Forms.ListBox
    Friend WithEvents btnConvert As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label

End Class
