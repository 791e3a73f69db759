' Drives the main window of a database transfer tool, which has three workflows: testing a SQL
' Server connection, extracting databases into a package file, and loading a package onto a target
' server. Each button handler reads the form into an options object, starts a fresh RunLog, and
' runs the Extractor or Loader on a worker thread through Task.Run. Log lines and progress reports
' come back to the UI thread. The fields hold state that persists between clicks. A load can only
' run after "Show plan" has produced an executable plan, which is kept in _lastPlan. SetBusy locks
' the controls while a run is active.
Imports System.Drawing
Imports System.IO
Imports System.Text
Imports System.Threading

Partial Public Class frmMain

    ''' <summary>
    ''' Log of the run in progress. Each run creates a new one, and it is disposed and cleared in
    ''' that handler's Finally block, so it is Nothing between runs.
    ''' </summary>
    Private _log As RunLog
    ''' <summary>
    ''' Token source for the latest extract or load. Both cancel buttons signal it. The plan step
    ''' does not create one.
    ''' </summary>
    Private _cts As CancellationTokenSource
    ''' <summary>
    ''' True while a run is active. FormClosing reads it to warn before the window closes
    ''' mid-transfer.
    ''' </summary>
    Private _busy As Boolean
    ''' <summary>
    ''' Plan from the last successful "Show plan". It is cleared when a new package is chosen, when
    ''' planning fails, or when a load completes, and it gates the Execute button.
    ''' </summary>
    Private _lastPlan As Loader.Plan
    ''' <summary>
    ''' Registry settings read at startup. They are kept so BuildLoadOptions can pass the stored
    ''' user id to the loader.
    ''' </summary>
    Private _reg As RegistryDiscovery.Settings

    ' =========================================================================
    '  Startup
    ' =========================================================================

    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Prefills the connection fields from the registry when settings are found; otherwise the
        ' fields stay blank for manual entry.
        _reg = RegistryDiscovery.Read()
        If _reg.Found Then
            txtServer.Text = _reg.ServerName
            ' A blank registry database name leaves the designer default in txtDatabase instead of
            ' clearing it.
            If Not String.IsNullOrWhiteSpace(_reg.Database) Then
                txtDatabase.Text = _reg.Database
            End If
            txtArchive.Text = _reg.ArchivingDatabase
            ' SQL authentication is selected only when the registry holds a user id; otherwise the
            ' default authentication choice stays.
            If Not String.IsNullOrWhiteSpace(_reg.UserId) Then
                rbSql.Checked = True
                txtUser.Text = _reg.UserId
                txtPassword.Text = _reg.Password
            End If
            AppendInfo($"Registry: NotifyMe settings found ({_reg.View}). Server '{_reg.ServerName}', " &
                       $"database '{_reg.Database}', archive '{_reg.ArchivingDatabase}'" &
                       If(_reg.ArchivingKeyFound, $", LastArchivedDate {_reg.LastArchivedDate:yyyy-MM-dd}", "") & ".")
            If _reg.PasswordError <> "" Then
                AppendInfo("Registry password could not be decrypted: " & _reg.PasswordError)
            End If
        Else
            AppendInfo("No NotifyMe registry settings on this machine. Enter the server details by hand.")
        End If

        ' The default package path is the user's Documents folder plus a file name that Extractor
        ' derives from the machine name.
        txtOutput.Text = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal),
                                      Extractor.DefaultFileName(Environment.MachineName))
    End Sub

    ''' <summary>
    ''' Builds the connection description shared by every workflow. An empty server name throws, and
    ''' each caller's Catch reports the error.
    ''' </summary>
    Private Function BuildTarget() As SqlTarget
        Dim t As New SqlTarget With {
            .ServerName = txtServer.Text.Trim(),
            .WindowsAuth = rbWindows.Checked,
            .UserId = txtUser.Text.Trim(),
            .Password = txtPassword.Text,
            .StagingFolderOnHost = txtStaging.Text.Trim()}
        If t.ServerName = "" Then Throw New InvalidOperationException("Enter the SQL Server name.")
        Return t
    End Function

    Private Sub AppendInfo(text As String)
        txtServerInfo.AppendText(text & Environment.NewLine)
    End Sub

    ''' <summary>
    ''' Streams a RunLog's lines into the colored log box. Each run creates a new RunLog, so each
    ''' log gets exactly one handler.
    ''' </summary>
    Private Sub AttachLog(log As RunLog)
        AddHandler log.LineWritten, Sub(l)
            ' RunLog lines arrive on worker threads; marshal to the UI thread
            If txtLog.IsDisposed Then Return
            ' BeginInvoke queues the update and returns immediately, so a busy worker is never
            ' blocked waiting for the UI.
            txtLog.BeginInvoke(Sub()
                                   ' SelectionColor is set before AppendText so the new text takes
                                   ' this color. Case Else resets the color so a previous red or
                                   ' orange line does not bleed into normal lines.
                                   Select Case l.Kind
                                       Case RunLog.Level.Error : txtLog.SelectionColor = Color.Firebrick
                                       Case RunLog.Level.Warn : txtLog.SelectionColor = Color.DarkOrange
                                       Case RunLog.Level.Ok : txtLog.SelectionColor = Color.DarkGreen
                                       Case RunLog.Level.Sql : txtLog.SelectionColor = Color.SlateGray
                                       Case Else : txtLog.SelectionColor = txtLog.ForeColor
                                   End Select
                                   txtLog.AppendText(l.ToString() & Environment.NewLine)
                                   txtLog.ScrollToCaret()
                               End Sub)
        End Sub
    End Sub

    ''' <summary>
    ''' Locks or unlocks the UI for a run. The progress bars, stage labels and cancel buttons are
    ''' exempt so they keep working during the run.
    ''' </summary>
    Private Sub SetBusy(busy As Boolean)
        _busy = busy
        tabConnection.Enabled = Not busy
        For Each c As Control In tabExtract.Controls
            If c IsNot prgExtract AndAlso c IsNot lblExtractStage AndAlso c IsNot btnCancelExtract Then
                c.Enabled = Not busy
            End If
        Next
        For Each c As Control In tabLoad.Controls
            ' txtPlan is also exempt, so the plan text stays readable and scrollable while
            ' loading.
            If c IsNot prgLoad AndAlso c IsNot lblLoadStage AndAlso c IsNot btnCancelLoad AndAlso c IsNot txtPlan Then
                c.Enabled = Not busy
            End If
        Next
        ' On unlock, the loop has just enabled every Load-tab control, including Execute. This
        ' step then reapplies the mode rules and re-gates Execute on the stored plan, e.g. no plan
        ' means Execute stays disabled.
        If Not busy Then
            ApplyModeEnables()
            btnExecute.Enabled = (_lastPlan IsNot Nothing AndAlso _lastPlan.CanExecute)
        End If
        btnCancelExtract.Enabled = busy
        btnCancelLoad.Enabled = busy
    End Sub

    ''' <summary>
    ''' The date range applies only to the report and custom modes, and the table list only to
    ''' custom. Whole-database and all-tables modes disable both.
    ''' </summary>
    Private Sub ApplyModeEnables()
        Dim hist = rbReports.Checked OrElse rbCustom.Checked
        chkRange.Enabled = hist
        ' The date pickers need both a history mode and the range box ticked.
        dtFrom.Enabled = hist AndAlso chkRange.Checked
        dtTo.Enabled = hist AndAlso chkRange.Checked
        clbTables.Enabled = rbCustom.Checked
        btnLoadTables.Enabled = rbCustom.Checked
    End Sub

    Private Sub ShowError(ex As Exception)
        If _log IsNot Nothing Then _log.Error($"{ex.GetType().Name}: {ex.Message}")
        MessageBox.Show(Me, ex.Message, "NotifyMe DbTransfer", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub

    Private Sub rbAuth_CheckedChanged(sender As Object, e As EventArgs) Handles rbWindows.CheckedChanged, rbSql.CheckedChanged
        txtUser.Enabled = rbSql.Checked
        txtPassword.Enabled = rbSql.Checked
    End Sub

    Private Sub chkArchive_CheckedChanged(sender As Object, e As EventArgs) Handles chkArchive.CheckedChanged
        txtArchive.Enabled = chkArchive.Checked
    End Sub

    ''' <summary>
    ''' Any mode change or range toggle recomputes the enables through ApplyModeEnables.
    ''' </summary>
    Private Sub rbMode_CheckedChanged(sender As Object, e As EventArgs) _
        Handles rbWhole.CheckedChanged, rbReports.CheckedChanged, rbAll.CheckedChanged, rbCustom.CheckedChanged,
                chkRange.CheckedChanged
        ApplyModeEnables()
    End Sub

    Private Sub btnBrowseOut_Click(sender As Object, e As EventArgs) Handles btnBrowseOut.Click
        Using d As New SaveFileDialog With {
            .Filter = "NotifyMe DB package (*.nmdb)|*.nmdb",
            .FileName = Path.GetFileName(txtOutput.Text),
            .InitialDirectory = SafeDir(txtOutput.Text)}
            If d.ShowDialog(Me) = DialogResult.OK Then txtOutput.Text = d.FileName
        End Using
    End Sub

    ''' <summary>
    ''' Returns the folder of a path if it exists, else Documents. GetDirectoryName may throw or
    ''' return Nothing for an empty or malformed path, and both cases fall through to the default.
    ''' </summary>
    Private Shared Function SafeDir(p As String) As String
        Try
            Dim d = Path.GetDirectoryName(p)
            If Directory.Exists(d) Then Return d
        Catch
        End Try
        Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    End Function

    ''' <summary>
    ''' One handler serves both cancel buttons. They share _cts because SetBusy allows only one run
    ''' at a time.
    ''' </summary>
    Private Sub btnCancelExtract_Click(sender As Object, e As EventArgs) _
        Handles btnCancelExtract.Click, btnCancelLoad.Click
        If _cts IsNot Nothing Then _cts.Cancel()
    End Sub

    ' -------------------------------------------------------------------------
    '  Load tab: package picker + plan
    ' -------------------------------------------------------------------------

    Private Sub btnBrowsePkg_Click(sender As Object, e As EventArgs) Handles btnBrowsePkg.Click
        Using d As New OpenFileDialog With {.Filter = "NotifyMe DB package (*.nmdb)|*.nmdb|All files|*.*"}
            If d.ShowDialog(Me) = DialogResult.OK Then
                txtPackage.Text = d.FileName
                ' A new package invalidates any earlier plan, so Execute cannot run a plan
                ' computed for a different file.
                _lastPlan = Nothing
                btnExecute.Enabled = False
                Try
                    ' Only the manifest is read, to summarize the package's databases; a read
                    ' failure is shown in the plan box rather than in a dialog.
                    Dim m = Loader.ReadManifest(d.FileName)
                    txtPlan.Text = "Package from site '" & m.SiteName & "', server " & m.SourceServerName & ", " &
                                   m.Mode & ", created " & m.CreatedUtc & " UTC." & Environment.NewLine &
                                   String.Join(Environment.NewLine,
                                               m.Databases.Select(Function(db) "  " & db.Name & " (" & db.Role &
                                                   ", " & db.Kind & ", " & db.SizeMB.ToString("N0") & " MB, " &
                                                   db.Tables.Count & " tables)")) & Environment.NewLine &
                                   Environment.NewLine &
                                   "Click 'Show plan' to see exactly what a load would do on the target."
                Catch ex As Exception
                    txtPlan.Text = "Cannot read package: " & ex.Message
                End Try
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Collects the load options from the Load tab. BuildTarget runs first, so a missing server
    ''' name is reported before a missing package.
    ''' </summary>
    Private Function BuildLoadOptions() As Loader.Options
        Dim o As New Loader.Options With {.Target = BuildTarget()}
        o.PackagePath = txtPackage.Text.Trim()
        ' OrElse short-circuits, so File.Exists is not called on an empty path; both cases give
        ' the same message.
        If o.PackagePath = "" OrElse Not File.Exists(o.PackagePath) Then
            Throw New InvalidOperationException("Choose a package file.")
        End If
        o.LiveDatabaseName = txtLiveName.Text.Trim()
        o.ArchiveDatabaseName = txtArchiveName.Text.Trim()
        o.LoadArchive = chkLoadArchive.Checked
        o.PreserveMachineConfig = chkPreserve.Checked
        o.ApplyArchivingRegistry = chkArchReg.Checked
        o.StopServices = chkStopServices.Checked
        o.ForceDisconnect = chkForce.Checked
        o.CreateMissingTables = chkCreateTables.Checked
        o.SkipPreLoadBackup = chkSkipBackup.Checked
        o.SourceIsClone = chkSourceIsClone.Checked
        o.HostStagingFolder = txtStaging.Text.Trim()
        ' The login comes from the registry user id and is empty when no settings were read.
        o.NotifyMeLogin = If(_reg IsNot Nothing, _reg.UserId, "")
        Return o
    End Function

    Private Sub btnOpenLogFolder_Click(sender As Object, e As EventArgs) Handles btnOpenLogFolder.Click
        Try
            ' The folder is created first so Explorer opens an existing folder even before any run
            ' has written a log; the call does nothing if the folder exists.
            Directory.CreateDirectory(RunLog.LogFolder)
            Process.Start("explorer.exe", RunLog.LogFolder)
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Closing during a run needs explicit confirmation. Button2 ("No") is the default, so pressing
    ''' Enter keeps the form open.
    ''' </summary>
    Private Sub frmMain_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If _busy AndAlso
           MessageBox.Show(Me, "A transfer is running. Closing now may leave a database half loaded. " &
                           "Close anyway?", "NotifyMe DbTransfer",
                           MessageBoxButtons.YesNo, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
            e.Cancel = True
        End If
    End Sub

    Private Function MakeLabel(text As String, x As Integer, y As Integer, Optional w As Integer = 120) As Label
        ' Moving the label down 3 pixels lines its text up with an input control placed at the
        ' same y.
        Return New Label With {.Text = text, .Location = New Point(x, y + 3), .Size = New Size(w, 20), .AutoSize = False}
    End Function

    ' -------------------------------------------------------------------------
    '  Connection tab: test
    ' -------------------------------------------------------------------------

    Private Async Sub btnTest_Click(sender As Object, e As EventArgs) Handles btnTest.Click
        ' Every failure, including an empty server name, is written to the info box as "FAILED:"
        ' instead of opening a dialog.
        Try
            Dim target = BuildTarget()
            btnTest.Enabled = False
            txtServerInfo.Clear()
            AppendInfo("Connecting to " & target.ServerName & " ...")
            ' Control values are read here on the UI thread, because the worker lambda must not
            ' touch controls.
            Dim databaseName = txtDatabase.Text.Trim()
            Dim archiveName = txtArchive.Text.Trim()
            Dim includeArchive = chkArchive.Checked
            ' Results are gathered on the worker and written to the info box only after the Await
            ' returns to the UI thread.
            Dim messages As New List(Of String)
            Await Task.Run(Sub()
                               ' Probe runs first; the server details in Info are read only after
                               ' it.
                               target.Probe()
                               Dim info = target.Info
                               messages.Add("Server      : " & info.ServerNameProperty & "  (" & info.VersionName & " " & info.ProductVersion & ")")
                               messages.Add("Edition     : " & info.Edition &
                                            If(info.IsExpress, "  [Express: no backup compression, 10 GB limit]", "") &
                                            If(info.SupportsBackupCompression, "  [backup compression available]", ""))
                               messages.Add("Host        : " & info.MachineName &
                                            If(info.IsLocalHost, "  = THIS machine (backups can be staged locally)",
                                               "  = REMOTE (a UNC staging folder is required for whole-database mode)"))
                               messages.Add("Data path   : " & info.DefaultDataPath)
                               messages.Add("Log path    : " & info.DefaultLogPath)
                               messages.Add("Backup path : " & info.DefaultBackupPath)
                               messages.Add("Collation   : " & info.Collation)
                               Dim live = target.GetDatabaseInfo(databaseName)
                               ' A missing database is reported as "NOT FOUND" rather than failing
                               ' the test. N0 formatting rounds the size, e.g. 1234.6 becomes
                               ' "1,235" in an English culture.
                               messages.Add(databaseName & If(live.Exists, " : " & live.SizeMB.ToString("N0") & " MB, collation " & live.Collation &
                                                              ", compat " & live.CompatibilityLevel & ", owner " & live.Owner, " : NOT FOUND"))
                               If includeArchive Then
                                   Dim archive = target.GetDatabaseInfo(archiveName)
                                   messages.Add(archiveName & If(archive.Exists, " : " & archive.SizeMB.ToString("N0") & " MB (archive)", " : not present on this server"))
                               End If
                               ' Shard discovery logs to its own "probe" RunLog, which has no
                               ' handler attached, so its lines do not appear in the log tab.
                               Using probeLog As New RunLog("probe")
                                   Dim shards = ShardDiscovery.Discover(target,
                                                                        If(includeArchive, New String() {databaseName, archiveName}, New String() {databaseName}),
                                                                        probeLog)
                                   ' At most eight shards are named. With ten, the first eight are
                                   ' listed followed by ", ...".
                                   messages.Add("Shard tables: " & shards.Count &
                                                If(shards.Count > 0,
                                                   "  (" & String.Join(", ", shards.Take(8).Select(Function(s) s.Database & "." & s.Table)) &
                                                   If(shards.Count > 8, ", ...", "") & ")", ""))
                               End Using
                           End Sub)
            For Each line In messages
                AppendInfo(line)
            Next
            AppendInfo("Connection OK.")
        Catch ex As Exception
            AppendInfo("FAILED: " & ex.Message)
        Finally
            btnTest.Enabled = True
        End Try
    End Sub

    ' -------------------------------------------------------------------------
    '  Extract tab
    ' -------------------------------------------------------------------------

    Private Async Sub btnLoadTables_Click(sender As Object, e As EventArgs) Handles btnLoadTables.Click
        Try
            Dim target = BuildTarget()
            Dim databaseName = txtDatabase.Text.Trim()
            ' The table list is fetched on a worker thread, and the checked list box is refilled
            ' after the Await on the UI thread.
            Dim tables = Await Task.Run(Function() target.ListUserTables(databaseName))
            clbTables.Items.Clear()
            For Each tableName In tables
                ' Tables whose names exactly match a report fact table start ticked.
                clbTables.Items.Add(tableName, ReportSubset.FactTables.Any(Function(f) f.Item1 = tableName))
            Next
        Catch ex As Exception
            ShowError(ex)
        End Try
    End Sub

    Private Async Sub btnExtract_Click(sender As Object, e As EventArgs) Handles btnExtract.Click
        Try
            Dim o As New Extractor.Options With {.Target = BuildTarget()}
            o.LiveDatabase = txtDatabase.Text.Trim()
            o.IncludeArchive = chkArchive.Checked
            o.ArchiveDatabase = txtArchive.Text.Trim()
            o.HostStagingFolder = txtStaging.Text.Trim()
            ' Exactly one mode radio is checked, so exactly one of these assignments takes effect.
            If rbWhole.Checked Then o.Mode = PackageManifest.PackageMode.WholeDatabase
            If rbReports.Checked Then o.Mode = PackageManifest.PackageMode.ReportSubset
            If rbAll.Checked Then o.Mode = PackageManifest.PackageMode.AllTablesTableMode
            If rbCustom.Checked Then
                o.Mode = PackageManifest.PackageMode.CustomTables
                o.CustomTables = clbTables.CheckedItems.Cast(Of Object)().Select(Function(x) x.ToString()).ToList()
                If o.CustomTables.Count = 0 Then
                    Throw New InvalidOperationException("Tick at least one table (use 'List tables' first).")
                End If
            End If
            ' chkRange.Enabled is tested so a range ticked earlier is ignored once the mode no
            ' longer supports dates.
            If chkRange.Enabled AndAlso chkRange.Checked Then
                o.DateFrom = dtFrom.Value.Date
                o.DateTo = dtTo.Value.Date
            End If
            o.OutputFile = txtOutput.Text.Trim()
            If o.OutputFile = "" Then Throw New InvalidOperationException("Choose where to write the package file.")
            If File.Exists(o.OutputFile) AndAlso
               MessageBox.Show(Me, "Overwrite " & o.OutputFile & "?", "NotifyMe DbTransfer",
                               MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                ' Returning here still runs Finally, which calls SetBusy(False); _log is still
                ' Nothing, so nothing is disposed.
                Return
            End If

            ' The log, token source and busy state are set up only after validation, so a rejected
            ' input leaves no run state behind.
            _log = New RunLog("extract")
            AttachLog(_log)
            _cts = New CancellationTokenSource()
            SetBusy(True)
            tabs.SelectedTab = tabLog

            ' The Progress is created on the UI thread, so its callback runs there. A negative
            ' Percent switches the bar to marquee and leaves Value alone; other values are
            ' clamped, e.g. 137 shows as 100.
            Dim reporter As New Progress(Of ProgressInfo)(Sub(p)
                                                              lblExtractStage.Text = p.Stage & ": " & p.Detail
                                                              prgExtract.Style = If(p.Percent < 0, ProgressBarStyle.Marquee, ProgressBarStyle.Continuous)
                                                              If p.Percent >= 0 Then
                                                                  prgExtract.Value = Math.Min(100, Math.Max(0, p.Percent))
                                                              End If
                                                          End Sub)
            ' The worker captures local copies, so it keeps the log and token of this run even
            ' though Finally later clears _log.
            Dim activeLog = _log
            Dim token = _cts.Token
            Await Task.Run(Sub()
                               Dim worker As New Extractor(o, activeLog, reporter, token)
                               worker.Run()
                           End Sub)

            ' The bar is forced to 100 on success in case the last report was below 100 or in
            ' marquee style.
            prgExtract.Style = ProgressBarStyle.Continuous
            prgExtract.Value = 100
            lblExtractStage.Text = "Done: " & o.OutputFile
            MessageBox.Show(Me, "Package written:" & Environment.NewLine & o.OutputFile & Environment.NewLine &
                            Environment.NewLine & "Log: " & _log.FilePath, "NotifyMe DbTransfer",
                            MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As OperationCanceledException
            lblExtractStage.Text = "Cancelled."
            If _log IsNot Nothing Then _log.Warn("Extract cancelled by the operator")
        Catch ex As Exception
            lblExtractStage.Text = "Failed: " & ex.Message
            ShowError(ex)
        Finally
            ' The marquee style is reset on every exit path so an unfinished run does not leave
            ' the bar animating.
            prgExtract.Style = ProgressBarStyle.Continuous
            SetBusy(False)
            If _log IsNot Nothing Then _log.Dispose()
            _log = Nothing
        End Try
    End Sub

    ' -------------------------------------------------------------------------
    '  Load tab: plan + execute
    ' -------------------------------------------------------------------------

    Private Async Sub btnPlan_Click(sender As Object, e As EventArgs) Handles btnPlan.Click
        Try
            Dim o = BuildLoadOptions()
            ' Planning gets its own log. It passes no progress reporter and
            ' CancellationToken.None, so it reports no progress and cannot be cancelled.
            _log = New RunLog("load-plan")
            AttachLog(_log)
            SetBusy(True)
            Dim planLog = _log
            Dim plan = Await Task.Run(Function()
                                          Dim planner As New Loader(o, planLog, Nothing, CancellationToken.None)
                                          Return planner.BuildPlan()
                                      End Function)
            ' The plan is stored before rendering so SetBusy(False) in Finally can enable Execute
            ' when CanExecute is true.
            _lastPlan = plan
            Dim sb As New StringBuilder()
            For Each line In plan.Lines
                sb.AppendLine(line)
            Next
            ' The text has three sections: plan lines, then warnings, then blockers; an empty
            ' section adds nothing. With no blockers it ends with "Ready".
            If plan.Warnings.Count > 0 Then
                sb.AppendLine()
                For Each warning In plan.Warnings
                    sb.AppendLine("WARNING: " & warning)
                Next
            End If
            If plan.Blockers.Count > 0 Then
                sb.AppendLine()
                For Each blocker In plan.Blockers
                    sb.AppendLine("BLOCKED: " & blocker)
                Next
                sb.AppendLine()
                sb.AppendLine("The load cannot run until the blockers above are resolved.")
            Else
                sb.AppendLine()
                sb.AppendLine("Ready. Review the above, then click 'Execute load'.")
            End If
            txtPlan.Text = sb.ToString()
        Catch ex As Exception
            ' A failed plan clears the stored one so Execute stays disabled.
            _lastPlan = Nothing
            txtPlan.Text = "Plan failed: " & ex.Message
            ShowError(ex)
        Finally
            SetBusy(False)
            If _log IsNot Nothing Then _log.Dispose()
            _log = Nothing
        End Try
    End Sub

    Private Async Sub btnExecute_Click(sender As Object, e As EventArgs) Handles btnExecute.Click
        Try
            ' Execute requires a stored plan that reports CanExecute. SetBusy normally disables
            ' the button otherwise, and this check guards the click anyway.
            If _lastPlan Is Nothing OrElse Not _lastPlan.CanExecute Then
                Throw New InvalidOperationException("Show the plan first.")
            End If
            Dim o = BuildLoadOptions()
            ' The confirmation states whether a pre-load backup will be taken, and Button2 ("No")
            ' is the default.
            Dim prompt = "This will change database(s) on " & o.Target.ServerName & " as described in the plan." &
                         Environment.NewLine & Environment.NewLine &
                         If(o.SkipPreLoadBackup, "NO pre-load backup will be taken.",
                            "A pre-load backup of the existing target database(s) is taken first.") &
                         Environment.NewLine & Environment.NewLine & "Continue?"
            If MessageBox.Show(Me, prompt, "NotifyMe DbTransfer", MessageBoxButtons.YesNo,
                               MessageBoxIcon.Warning, MessageBoxDefaultButton.Button2) <> DialogResult.Yes Then
                Return
            End If

            _log = New RunLog("load")
            AttachLog(_log)
            _cts = New CancellationTokenSource()
            SetBusy(True)
            tabs.SelectedTab = tabLog

            ' Same progress handling as the extract run, applied to the Load tab's bar and stage
            ' label.
            Dim reporter As New Progress(Of ProgressInfo)(Sub(p)
                                                              lblLoadStage.Text = p.Stage & ": " & p.Detail
                                                              prgLoad.Style = If(p.Percent < 0, ProgressBarStyle.Marquee, ProgressBarStyle.Continuous)
                                                              If p.Percent >= 0 Then
                                                                  prgLoad.Value = Math.Min(100, Math.Max(0, p.Percent))
                                                              End If
                                                          End Sub)
            Dim activeLog = _log
            Dim token = _cts.Token
            Await Task.Run(Sub()
                               Dim worker As New Loader(o, activeLog, reporter, token)
                               worker.Execute()
                           End Sub)

            prgLoad.Style = ProgressBarStyle.Continuous
            prgLoad.Value = 100
            lblLoadStage.Text = "Load complete."
            ' The plan is consumed by a successful load, so running again needs a new plan;
            ' Finally then disables Execute.
            _lastPlan = Nothing
            ' A warning icon is shown if the log recorded any error, even though the load
            ' completed.
            MessageBox.Show(Me, "Load complete." & Environment.NewLine & "Warnings: " & _log.WarnCount &
                            ", errors: " & _log.ErrorCount & Environment.NewLine & Environment.NewLine &
                            "Log: " & _log.FilePath, "NotifyMe DbTransfer", MessageBoxButtons.OK,
                            If(_log.ErrorCount > 0, MessageBoxIcon.Warning, MessageBoxIcon.Information))
        Catch ex As OperationCanceledException
            lblLoadStage.Text = "Cancelled."
            If _log IsNot Nothing Then _log.Warn("Load cancelled by the operator")
        Catch ex As Exception
            lblLoadStage.Text = "Failed: " & ex.Message
            ShowError(ex)
        Finally
            prgLoad.Style = ProgressBarStyle.Continuous
            SetBusy(False)
            If _log IsNot Nothing Then _log.Dispose()
            _log = Nothing
        End Try
    End Sub

End Class
