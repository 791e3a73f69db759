<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    Friend WithEvents tabs As System.Windows.Forms.TabControl
    Friend WithEvents tabConnection As System.Windows.Forms.TabPage
    Friend WithEvents tabExtract As System.Windows.Forms.TabPage
    Friend WithEvents tabLoad As System.Windows.Forms.TabPage
    Friend WithEvents tabLog As System.Windows.Forms.TabPage

    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents txtDatabase As System.Windows.Forms.TextBox
    Friend WithEvents chkArchive As System.Windows.Forms.CheckBox
    Friend WithEvents txtArchive As System.Windows.Forms.TextBox
    Friend WithEvents rbWindows As System.Windows.Forms.RadioButton
    Friend WithEvents rbSql As System.Windows.Forms.RadioButton
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents txtStaging As System.Windows.Forms.TextBox
    Friend WithEvents btnTest As System.Windows.Forms.Button
    Friend WithEvents txtServerInfo As System.Windows.Forms.TextBox

    Friend WithEvents rbWhole As System.Windows.Forms.RadioButton
    Friend WithEvents rbReports As System.Windows.Forms.RadioButton
    Friend WithEvents rbAll As System.Windows.Forms.RadioButton
    Friend WithEvents rbCustom As System.Windows.Forms.RadioButton
    Friend WithEvents chkRange As System.Windows.Forms.CheckBox
    Friend WithEvents dtFrom As System.Windows.Forms.DateTimePicker
    Friend WithEvents dtTo As System.Windows.Forms.DateTimePicker
    Friend WithEvents clbTables As System.Windows.Forms.CheckedListBox
    Friend WithEvents btnLoadTables As System.Windows.Forms.Button
    Friend WithEvents txtOutput As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowseOut As System.Windows.Forms.Button
    Friend WithEvents btnExtract As System.Windows.Forms.Button
    Friend WithEvents btnCancelExtract As System.Windows.Forms.Button
    Friend WithEvents prgExtract As System.Windows.Forms.ProgressBar
    Friend WithEvents lblExtractStage As System.Windows.Forms.Label

    Friend WithEvents txtPackage As System.Windows.Forms.TextBox
    Friend WithEvents btnBrowsePkg As System.Windows.Forms.Button
    Friend WithEvents txtLiveName As System.Windows.Forms.TextBox
    Friend WithEvents txtArchiveName As System.Windows.Forms.TextBox
    Friend WithEvents chkLoadArchive As System.Windows.Forms.CheckBox
    Friend WithEvents chkPreserve As System.Windows.Forms.CheckBox
    Friend WithEvents chkArchReg As System.Windows.Forms.CheckBox
    Friend WithEvents chkForce As System.Windows.Forms.CheckBox
    Friend WithEvents chkCreateTables As System.Windows.Forms.CheckBox
    Friend WithEvents chkStopServices As System.Windows.Forms.CheckBox
    Friend WithEvents chkSkipBackup As System.Windows.Forms.CheckBox
    Friend WithEvents chkSourceIsClone As System.Windows.Forms.CheckBox
    Friend WithEvents btnPlan As System.Windows.Forms.Button
    Friend WithEvents btnExecute As System.Windows.Forms.Button
    Friend WithEvents btnCancelLoad As System.Windows.Forms.Button
    Friend WithEvents txtPlan As System.Windows.Forms.TextBox
    Friend WithEvents prgLoad As System.Windows.Forms.ProgressBar
    Friend WithEvents lblLoadStage As System.Windows.Forms.Label

    Friend WithEvents txtLog As System.Windows.Forms.RichTextBox
    Friend WithEvents btnOpenLogFolder As System.Windows.Forms.Button

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.SuspendLayout()
        Me.Text = "NotifyMe DbTransfer"
        ClientSize = New Size(920, 660)
        MinimumSize = New Size(760, 560)
        StartPosition = FormStartPosition.CenterScreen
        Me.Font = New Font("Segoe UI", 9.0F)

        tabs = New TabControl With {.Dock = DockStyle.Fill}
        tabConnection = New TabPage("1. Connection")
        tabExtract = New TabPage("2. Extract")
        tabLoad = New TabPage("3. Load")
        tabLog = New TabPage("Log")
        tabs.TabPages.AddRange(New TabPage() {tabConnection, tabExtract, tabLoad, tabLog})
        Me.Controls.Add(tabs)

        ' Connection tab
        Dim y As Integer = 16
        tabConnection.Controls.Add(MakeLabel("SQL Server \ instance", 16, y, 120))
        txtServer = New TextBox With {.Location = New Point(180, y), .Size = New Size(380, 23)}
        tabConnection.Controls.Add(txtServer)
        y += 32
        tabConnection.Controls.Add(MakeLabel("NotifyMe database", 16, y, 120))
        txtDatabase = New TextBox With {.Location = New Point(180, y), .Size = New Size(240, 23), .Text = "NotifyMe"}
        tabConnection.Controls.Add(txtDatabase)
        y += 32
        chkArchive = New CheckBox With {.Text = "Include archive database", .Location = New Point(16, y), .Size = New Size(160, 23), .Checked = True}
        tabConnection.Controls.Add(chkArchive)
        txtArchive = New TextBox With {.Location = New Point(180, y), .Size = New Size(240, 23), .Text = "NotifyMeArchive"}
        tabConnection.Controls.Add(txtArchive)
        y += 40
        rbWindows = New RadioButton With {.Text = "Windows authentication", .Location = New Point(16, y), .Size = New Size(180, 23), .Checked = True}
        rbSql = New RadioButton With {.Text = "SQL login", .Location = New Point(200, y), .Size = New Size(100, 23)}
        tabConnection.Controls.AddRange(New Control() {rbWindows, rbSql})
        y += 30
        tabConnection.Controls.Add(MakeLabel("User", 16, y, 120))
        txtUser = New TextBox With {.Location = New Point(180, y), .Size = New Size(240, 23), .Enabled = False}
        tabConnection.Controls.Add(txtUser)
        y += 30
        tabConnection.Controls.Add(MakeLabel("Password", 16, y, 120))
        txtPassword = New TextBox With {.Location = New Point(180, y), .Size = New Size(240, 23), .UseSystemPasswordChar = True, .Enabled = False}
        tabConnection.Controls.Add(txtPassword)
        y += 40
        tabConnection.Controls.Add(MakeLabel("Staging folder on SQL host", 16, y, 160))
        txtStaging = New TextBox With {.Location = New Point(180, y), .Size = New Size(560, 23)}
        tabConnection.Controls.Add(txtStaging)
        y += 26
        Dim hint As Label = MakeLabel("Leave blank when the SQL Server is this machine (its default backup folder is used). For a remote server enter a \\server\share the SQL service account can write and this tool can read.", 180, y, 640)
        hint.Size = New Size(640, 40)
        tabConnection.Controls.Add(hint)
        y += 48
        btnTest = New Button With {.Text = "Test connection", .Location = New Point(180, y), .Size = New Size(140, 30)}
        tabConnection.Controls.Add(btnTest)
        y += 40
        txtServerInfo = New TextBox With {.Location = New Point(16, y), .Size = New Size(870, 220), .Multiline = True, .ReadOnly = True,
                                          .ScrollBars = ScrollBars.Vertical,
                                          .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                                          .Font = New Font("Consolas", 9.0F)}
        tabConnection.Controls.Add(txtServerInfo)

        ' Extract tab
        y = 16
        tabExtract.Controls.Add(MakeLabel("What to extract", 16, y, 120))
        rbWhole = New RadioButton With {.Text = "Whole database(s)  (native backup; the recovery path)", .Location = New Point(180, y), .Size = New Size(420, 23), .Checked = True}
        y += 26
        rbReports = New RadioButton With {.Text = "Report tables only  (fact tables + their lookups)", .Location = New Point(180, y), .Size = New Size(420, 23)}
        y += 26
        rbAll = New RadioButton With {.Text = "All tables, table-by-table  (when a native backup cannot be used)", .Location = New Point(180, y), .Size = New Size(480, 23)}
        y += 26
        rbCustom = New RadioButton With {.Text = "Custom table list", .Location = New Point(180, y), .Size = New Size(200, 23)}
        tabExtract.Controls.AddRange(New Control() {rbWhole, rbReports, rbAll, rbCustom})
        y += 34
        chkRange = New CheckBox With {.Text = "Date range (history tables only)", .Location = New Point(16, y), .Size = New Size(200, 23), .Enabled = False}
        dtFrom = New DateTimePicker With {.Location = New Point(230, y), .Size = New Size(130, 23), .Format = DateTimePickerFormat.Short, .Enabled = False, .Value = DateTime.Today.AddMonths(-12)}
        dtTo = New DateTimePicker With {.Location = New Point(400, y), .Size = New Size(130, 23), .Format = DateTimePickerFormat.Short, .Enabled = False, .Value = DateTime.Today.AddDays(1)}
        tabExtract.Controls.AddRange(New Control() {chkRange, MakeLabel("to", 370, y, 24), dtFrom, dtTo})
        y += 34
        tabExtract.Controls.Add(MakeLabel("Custom tables", 16, y, 120))
        clbTables = New CheckedListBox With {.Location = New Point(180, y), .Size = New Size(420, 150), .CheckOnClick = True, .Enabled = False}
        btnLoadTables = New Button With {.Text = "List tables", .Location = New Point(610, y), .Size = New Size(110, 28), .Enabled = False}
        tabExtract.Controls.AddRange(New Control() {clbTables, btnLoadTables})
        y += 160
        tabExtract.Controls.Add(MakeLabel("Package file", 16, y, 120))
        txtOutput = New TextBox With {.Location = New Point(180, y), .Size = New Size(540, 23)}
        btnBrowseOut = New Button With {.Text = "...", .Location = New Point(726, y - 1), .Size = New Size(40, 25)}
        tabExtract.Controls.AddRange(New Control() {txtOutput, btnBrowseOut})
        y += 40
        btnExtract = New Button With {.Text = "Extract", .Location = New Point(180, y), .Size = New Size(140, 32)}
        btnCancelExtract = New Button With {.Text = "Cancel", .Location = New Point(330, y), .Size = New Size(100, 32), .Enabled = False}
        tabExtract.Controls.AddRange(New Control() {btnExtract, btnCancelExtract})
        y += 44
        prgExtract = New ProgressBar With {.Location = New Point(16, y), .Size = New Size(870, 20), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tabExtract.Controls.Add(prgExtract)
        y += 26
        lblExtractStage = New Label With {.Location = New Point(16, y), .Size = New Size(870, 40), .Anchor = AnchorStyles.Top Or AnchorStyles.Left Or AnchorStyles.Right}
        tabExtract.Controls.Add(lblExtractStage)

        ' Load tab
        y = 16
        tabLoad.Controls.Add(MakeLabel("Package file", 16, y, 120))
        txtPackage = New TextBox With {.Location = New Point(180, y), .Size = New Size(540, 23)}
        btnBrowsePkg = New Button With {.Text = "...", .Location = New Point(726, y - 1), .Size = New Size(40, 25)}
        tabLoad.Controls.AddRange(New Control() {txtPackage, btnBrowsePkg})
        y += 32
        tabLoad.Controls.Add(MakeLabel("Load live DB as", 16, y, 120))
        txtLiveName = New TextBox With {.Location = New Point(180, y), .Size = New Size(240, 23)}
        tabLoad.Controls.Add(txtLiveName)
        tabLoad.Controls.Add(MakeLabel("(blank = name in package)", 430, y, 200))
        y += 30
        chkLoadArchive = New CheckBox With {.Text = "Load archive DB as", .Location = New Point(16, y), .Size = New Size(160, 23), .Checked = True}
        txtArchiveName = New TextBox With {.Location = New Point(180, y), .Size = New Size(240, 23)}
        tabLoad.Controls.AddRange(New Control() {chkLoadArchive, txtArchiveName})
        y += 36
        chkPreserve = New CheckBox With {.Text = "Preserve this server's machine configuration (connections, devices, SMTP, paths, licence)", .Location = New Point(16, y), .Size = New Size(600, 23), .Checked = True}
        y += 26
        chkArchReg = New CheckBox With {.Text = "Write the package's archiving registry values (LastArchivedDate etc.) to this machine", .Location = New Point(16, y), .Size = New Size(600, 23), .Checked = True}
        y += 26
        chkStopServices = New CheckBox With {.Text = "Stop NotifyMe services and applications first, restart after", .Location = New Point(16, y), .Size = New Size(600, 23), .Checked = True}
        y += 26
        chkCreateTables = New CheckBox With {.Text = "Create tables missing on the target (table-mode packages)", .Location = New Point(16, y), .Size = New Size(600, 23), .Checked = True}
        y += 26
        chkForce = New CheckBox With {.Text = "Force: roll back any connection still open (SINGLE_USER WITH ROLLBACK IMMEDIATE)", .Location = New Point(16, y), .Size = New Size(600, 23)}
        y += 26
        chkSkipBackup = New CheckBox With {.Text = "Skip the pre-load backup of the target  (not recommended)", .Location = New Point(16, y), .Size = New Size(600, 23)}
        y += 26
        chkSourceIsClone = New CheckBox With {.Text = "Source is a clone of this server (replica with the same computer and instance name)", .Location = New Point(16, y), .Size = New Size(640, 23)}
        tabLoad.Controls.AddRange(New Control() {chkPreserve, chkArchReg, chkStopServices, chkCreateTables, chkForce, chkSkipBackup, chkSourceIsClone})
        y += 36
        btnPlan = New Button With {.Text = "Show plan", .Location = New Point(16, y), .Size = New Size(140, 32)}
        btnExecute = New Button With {.Text = "Execute load", .Location = New Point(166, y), .Size = New Size(140, 32), .Enabled = False}
        btnCancelLoad = New Button With {.Text = "Cancel", .Location = New Point(316, y), .Size = New Size(100, 32), .Enabled = False}
        tabLoad.Controls.AddRange(New Control() {btnPlan, btnExecute, btnCancelLoad})
        y += 42
        txtPlan = New TextBox With {.Location = New Point(16, y), .Size = New Size(870, 200), .Multiline = True, .ReadOnly = True,
                                    .ScrollBars = ScrollBars.Both, .WordWrap = False,
                                    .Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right,
                                    .Font = New Font("Consolas", 9.0F)}
        tabLoad.Controls.Add(txtPlan)
        prgLoad = New ProgressBar With {.Location = New Point(16, 585), .Size = New Size(870, 18), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        lblLoadStage = New Label With {.Location = New Point(16, 606), .Size = New Size(870, 22), .Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right}
        tabLoad.Controls.AddRange(New Control() {prgLoad, lblLoadStage})

        ' Log tab
        txtLog = New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True, .Font = New Font("Consolas", 9.0F), .WordWrap = False}
        Dim logPanel As New Panel With {.Dock = DockStyle.Bottom, .Height = 40}
        btnOpenLogFolder = New Button With {.Text = "Open log folder", .Location = New Point(8, 6), .Size = New Size(140, 28)}
        logPanel.Controls.Add(btnOpenLogFolder)
        tabLog.Controls.Add(txtLog)
        tabLog.Controls.Add(logPanel)

        Me.ResumeLayout(False)
    End Sub
End Class
