' Loads a package (a zip holding manifest.json and the entries it lists) onto a SQL Server target
' in two phases. BuildPlan reads the manifest, probes the target and builds a read-only report of
' lines, warnings and blockers. Execute rebuilds that plan and refuses while any blocker remains.
' It then checks every entry's SHA-256, stops services, checks open sessions, and takes a pre-load
' backup of each existing database before a native restore or a per-table reload. Options is read
' throughout; staged files are deleted and stopped services restarted in a Finally block whatever
' fails.
Imports System.IO.Compression
Imports Microsoft.Win32

''' <summary>
''' Loads a verified package onto a live server. Native packages are restored; table-by-table
''' packages are imported table by table, and the database is created when it is missing. The target's
''' machine configuration is captured and re-applied around the restore, a pre-load backup is taken,
''' and services and open connections are handled before anything is overwritten.
''' </summary>
Public Class Loader

    ''' <summary>
    ''' Settings read by both BuildPlan and Execute; the same instance must stay unchanged between
    ''' planning and execution, because Execute re-plans from it.
    ''' </summary>
    Public Class Options
        Public Property Target As SqlTarget
        Public Property PackagePath As String = ""
        ''' <summary>Optional rename of the live database and of the archive database.</summary>
        Public Property LiveDatabaseName As String = ""
        Public Property ArchiveDatabaseName As String = ""
        ''' <summary>
        ''' When False, entries with Role "Archive" are dropped by DatabasesToLoad, and the
        ''' archiving registry step is skipped as well.
        ''' </summary>
        Public Property LoadArchive As Boolean = True
        ''' <summary>Keep the target's connections, devices, printers and paths (recommended). Untick to install the package's copy verbatim.</summary>
        Public Property PreserveMachineConfig As Boolean = True
        Public Property ApplyArchivingRegistry As Boolean = True
        Public Property StopServices As Boolean = True
        ''' <summary>
        ''' Only decides whether Execute continues when sessions are still open; it logs that
        ''' SINGLE_USER WITH ROLLBACK IMMEDIATE will handle them.
        ''' </summary>
        Public Property ForceDisconnect As Boolean = False
        Public Property CreateMissingTables As Boolean = True
        Public Property SkipPreLoadBackup As Boolean = False
        ''' <summary>
        ''' Tick this only when the source is a replica cloned from this exact machine (same computer
        ''' and same instance name). Otherwise loading a package carrying this server's name onto
        ''' itself is refused.
        ''' </summary>
        Public Property SourceIsClone As Boolean = False
        ''' <summary>
        ''' Takes precedence over the target's default backup path in ResolveHostFolder; required
        ''' when the SQL host is not this machine.
        ''' </summary>
        Public Property HostStagingFolder As String = ""
        ''' <summary>
        ''' Handed unchanged to NativeBackup.PostRestoreFixups after each native restore.
        ''' </summary>
        Public Property NotifyMeLogin As String = ""
    End Class

    ''' <summary>Result of the read-only planning step. The UI shows it and the user confirms before execution.</summary>
    Public Class Plan
        Public Property Manifest As PackageManifest
        Public Property Lines As New List(Of String)
        Public Property Blockers As New List(Of String)
        Public Property Warnings As New List(Of String)
        ''' <summary>
        ''' Only the blocker count decides this; warnings never stop a load.
        ''' </summary>
        Public ReadOnly Property CanExecute As Boolean
            Get
                Return Blockers.Count = 0
            End Get
        End Property
    End Class

    Private ReadOnly _o As Options
    Private ReadOnly _log As RunLog
    Private ReadOnly _progress As IProgress(Of ProgressInfo)
    Private ReadOnly _cancel As Threading.CancellationToken
    Public Sub New(ByVal o As Options, ByVal log As RunLog, ByVal progress As IProgress(Of ProgressInfo), ByVal cancel As Threading.CancellationToken)
        _o = o : _log = log : _progress = progress : _cancel = cancel
    End Sub
    ''' <summary>
    ''' A pct of -1 is passed for stages with no measurable progress; nothing is reported when no
    ''' progress sink was supplied.
    ''' </summary>
    Private Sub Report(ByVal stage As String, ByVal detail As String, Optional ByVal pct As Integer = -1)
        If _progress IsNot Nothing Then _progress.Report(New ProgressInfo(stage, detail, pct))
    End Sub

    ''' <summary>
    ''' Opens the zip read-only and parses only manifest.json; a zip without that entry is rejected
    ''' as not being a package.
    ''' </summary>
    Public Shared Function ReadManifest(ByVal packagePath As String) As PackageManifest
        Using zip As ZipArchive = ZipFile.OpenRead(packagePath)
            Dim e = zip.GetEntry("manifest.json")
            If e Is Nothing Then Throw New IO.InvalidDataException("Not a NotifyMe DbTransfer package: manifest.json missing.")
            Using sr As New IO.StreamReader(e.Open())
                Return PackageManifest.FromJson(sr.ReadToEnd())
            End Using
        End Using
    End Function

    ''' <summary>Name the entry will have on the target: the archive database keeps its purpose, so it goes to the archive name, never to the live name.</summary>
    Private Function TargetNameFor(ByVal de As PackageManifest.DatabaseEntry) As String
        If de.Role = "Archive" Then Return If(String.IsNullOrWhiteSpace(_o.ArchiveDatabaseName), de.Name, _o.ArchiveDatabaseName)
        Return If(String.IsNullOrWhiteSpace(_o.LiveDatabaseName), de.Name, _o.LiveDatabaseName)
    End Function
    ''' <summary>
    ''' Keeps every non-archive entry and keeps archive entries only when LoadArchive is set; the
    ''' planning and execution loops all go through this filter.
    ''' </summary>
    Private Function DatabasesToLoad(ByVal m As PackageManifest) As List(Of PackageManifest.DatabaseEntry)
        Return m.Databases.Where(Function(d) d.Role <> "Archive" OrElse _o.LoadArchive).ToList()
    End Function

    ''' <summary>
    ''' Runs entirely read-only apart from probing the target, so it can be shown to the user first
    ''' and is called again by Execute.
    ''' </summary>
    Public Function BuildPlan() As Plan
        Dim result As New Plan()
        Dim m = ReadManifest(_o.PackagePath)
        result.Manifest = m
        Dim t = _o.Target
        ' Probing fills t.Info, which every later check reads.
        If t.Info Is Nothing Then t.Probe()

        result.Lines.Add("Package: " & _o.PackagePath)
        result.Lines.Add("  created " & m.CreatedUtc & " UTC by DbTransfer " & m.ToolVersion & ", site '" & m.SiteName & "'")
        result.Lines.Add("  source " & m.SourceServerName & " (" & m.SourceProductVersion & ", " & m.SourceEdition & "), mode " & m.Mode &
                       If(m.DateFrom <> "" OrElse m.DateTo <> "", ", range " & m.DateFrom & " to " & m.DateTo, ""))
        result.Lines.Add("Target: " & t.ServerName & " (" & t.Info.VersionName & " " & t.Info.ProductVersion & ", " & t.Info.Edition & ", host " & t.Info.MachineName & If(t.Info.IsLocalHost, " = this machine", " = remote") & ")")

        ' Hard stops before anything is touched.
        Dim srcMajor = 0, srcMinor = 0
        ' Only the first two version parts are used: "15.0.2000.5" gives 15 and 0. A null or
        ' single-part version leaves both at 0, so the downgrade check below can never fire.
        Dim sv = If(m.SourceProductVersion, "").Split("."c)
        If sv.Length >= 2 Then Integer.TryParse(sv(0), srcMajor) : Integer.TryParse(sv(1), srcMinor)

        Dim toLoad = DatabasesToLoad(m)
        ' The downgrade block applies only when a Native entry is being loaded; for example, a
        ' target at 14.x against a source at 15.0 is blocked, while table-mode entries load across
        ' versions.
        If toLoad.Any(Function(d) d.Kind = "Native") AndAlso
           (t.Info.Major < srcMajor OrElse (t.Info.Major = srcMajor AndAlso t.Info.Minor < srcMinor)) Then
            result.Blockers.Add("Target SQL Server " & t.Info.ProductVersion & " is older than the source " & m.SourceProductVersion & ": a native backup cannot be restored downwards. Extract again in table-by-table mode.")
        End If

        ' A same-name reload over the source itself stays blocked, unless the operator confirms the
        ' source is a clone of this machine.
        If String.Equals(m.SourceServerName, t.Info.ServerNameProperty, StringComparison.OrdinalIgnoreCase) Then
            ' Only databases whose target name equals their package name count as an overwrite of
            ' the source; a rename turns the case into a warning.
            Dim sameName = DatabasesToLoad(m).Where(Function(d) String.Equals(TargetNameFor(d), d.Name, StringComparison.OrdinalIgnoreCase)).Select(Function(d) d.Name).ToList()
            If sameName.Count > 0 Then
                If _o.SourceIsClone Then
                    result.Warnings.Add("The package's server name '" & m.SourceServerName & "' matches this instance. You have confirmed the source is a CLONE (replica) of this machine, so " & String.Join(", ", sameName) & " will be replaced with the package's copy. If the package was in fact extracted from THIS server, stop now.")
                    If Not String.IsNullOrEmpty(m.CreatedUtc) Then result.Lines.Add("Package created " & m.CreatedUtc & " UTC; this machine's clock now " & DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss") & " UTC.")
                Else
                    For Each n In sameName
                        result.Blockers.Add("The package's server name '" & m.SourceServerName & "' is this instance's name and database '" & n & "' would be loaded over itself. If the source is a replica CLONED from this machine (same computer and instance name), tick 'Source is a clone of this server' (command line: --source-is-clone); otherwise give it a different target name.")
                    Next
                End If
            Else
                result.Warnings.Add("The package's server name matches this instance; loading under different database names.")
            End If
        End If

        ' Each line shows the mapping from package name to target name and what happens to any
        ' existing database there: a native load replaces it, a table load only reloads the listed
        ' tables.
        For Each de In DatabasesToLoad(m)
            Dim targetName = TargetNameFor(de)
            Dim di = t.GetDatabaseInfo(targetName)
            result.Lines.Add("Database " & de.Name & " (" & de.Role & ", " & de.Kind & ", " & de.SizeMB.ToString("N0") & " MB) -> " & targetName &
                           If(di.Exists, " (EXISTS, " & di.SizeMB.ToString("N0") & " MB, will be " & If(de.Kind = "Native", "REPLACED", "partly reloaded") & ")", " (will be created)"))
            ' 10240 MB is the Express size limit named in the message; exceeding it only warns
            ' here.
            If t.Info.IsExpress AndAlso de.SizeMB > 10240 Then result.Warnings.Add(targetName & ": " & de.SizeMB.ToString("N0") & " MB exceeds the 10 GB SQL Server Express limit.")

            If de.Kind = "Native" Then
                If di.Exists Then
                    For Each f In di.Files
                        result.Lines.Add("    keep file " & f.LogicalName & " at " & f.PhysicalName)
                    Next
                Else
                    result.Lines.Add("    files go to " & t.Info.DefaultDataPath & " / " & t.Info.DefaultLogPath)
                End If
                ' Preserving config needs an existing target database to read from; otherwise the
                ' package's copy is used with a warning.
                If de.Role = "Live" AndAlso _o.PreserveMachineConfig Then
                    If di.Exists Then
                        result.Lines.Add("    machine configuration of the TARGET is preserved: " & String.Join(", ", MachineConfigSnapshot.AllTables()))
                        For Each line In MachineConfigRowDiffs(t, targetName, de)
                            result.Lines.Add("      " & line)
                        Next
                    Else
                        result.Warnings.Add(targetName & " does not exist yet, so there is no machine configuration to preserve; the package's connections, devices and paths will be used.")
                    End If
                ElseIf de.Role = "Live" Then
                    result.Warnings.Add("Machine configuration will be OVERWRITTEN with the package's (true clone). Fix IPs, COM ports, paths and licence afterwards.")
                End If
            Else
                ' In table mode, machine-specific tables get no snapshot protection, so each one
                ' is warned about separately below.
                result.Lines.Add("    " & de.Tables.Count & " tables, " & de.Tables.Sum(Function(x) x.RowCount).ToString("N0") & " rows; each table is emptied and reloaded" & If(_o.CreateMissingTables, ", missing tables are created", ""))
                For Each x In de.Tables.Where(Function(tbl) tbl.MachineSpecific)
                    result.Warnings.Add(targetName & "." & x.Name & " is machine-specific and WILL be replaced with the package's rows (table mode).")
                Next
            End If
        Next

        If Not _o.SkipPreLoadBackup Then
            ' ResolveHostFolder throws when no folder can be found; its message becomes a blocker
            ' here instead of failing the plan.
            Try
                result.Lines.Add("Pre-load backup of every existing target database to " & ResolveHostFolder(t) & " (COPY_ONLY, CHECKSUM)")
            Catch ex As Exception
                result.Blockers.Add(ex.Message)
            End Try
        Else
            result.Warnings.Add("Pre-load backup SKIPPED by option.")
        End If
        If _o.StopServices Then
            Dim sc As New ServiceControl(_log)
            ' The snapshot records which services are installed and running, so the plan can show
            ' their state before the stop.
            Dim st = sc.Snapshot()
            result.Lines.Add("Services stopped then restarted: " & String.Join(", ", st.Where(Function(s) s.Installed).Select(Function(s) s.Name & If(s.WasRunning, " (running)", " (stopped)"))))
            result.Lines.Add("Applications closed: " & String.Join(", ", ServiceControl.ProcessNames))
        Else
            result.Warnings.Add("Services will NOT be stopped. Any open NotifyMe connection blocks the restore unless Force is ticked.")
        End If

        ' Counts sessions on the target names, not the package names, because those are the
        ' databases that will be overwritten.
        Dim held = t.ActiveSessions(DatabasesToLoad(m).Select(Function(d) TargetNameFor(d)))
        If held.Count > 0 Then
            result.Lines.Add("Active connections right now (" & held.Count & "):")
            For Each h In held.Take(10) : result.Lines.Add("    " & h) : Next
            If Not _o.ForceDisconnect AndAlso Not _o.StopServices Then result.Warnings.Add("Connections are open and neither service stop nor Force is selected.")
        End If

        ' The registry values are applied only for a whole-database package that includes the
        ' archive; the same condition plus IsLocalHost gates the write in Execute.
        If m.Archiving IsNot Nothing AndAlso m.Archiving.Present AndAlso _o.ApplyArchivingRegistry AndAlso m.ModeEnum = PackageManifest.PackageMode.WholeDatabase AndAlso _o.LoadArchive Then
            If t.Info.IsLocalHost Then
                result.Lines.Add("Archiving registry values written to this machine: LastArchivedDate=" & m.Archiving.LastArchivedDate & " LastArchivedPK=" & m.Archiving.LastArchivedPK & " ArchivePeriodMonths=" & m.Archiving.ArchivePeriodMonths)
            Else
                result.Warnings.Add("Archiving registry values are in the package but the SQL host is another machine; they will not be written. Set them on the server running the NotifyMe services.")
            End If
        End If

        ' Besides its own meaning, this blocker keeps Execute's checksum loop from dividing by a
        ' zero entry count.
        If result.Manifest.Entries.Count = 0 Then result.Blockers.Add("Package manifest lists no entries.")
        Return result
    End Function

    ''' <summary>
    ''' Row-count lines for the plan only; any failure, such as the database being unreachable,
    ''' collapses into one explanatory line so the plan still builds.
    ''' </summary>
    Private Function MachineConfigRowDiffs(ByVal t As SqlTarget, ByVal dbName As String, ByVal de As PackageManifest.DatabaseEntry) As List(Of String)
        Dim res As New List(Of String)
        Try
            Using db = t.Open(dbName)
                For Each tbl In MachineConfigSnapshot.AllTables()
                    ' Tables absent on the target are skipped rather than reported.
                    If Not t.TableExists(db, tbl) Then Continue For
                    Dim hostCount = t.CountRows(db, tbl, "", Nothing)
                    Dim pkg = de.Tables.FirstOrDefault(Function(x) String.Equals(x.Name, tbl, StringComparison.OrdinalIgnoreCase))
                    res.Add(tbl & ": target keeps " & hostCount & " rows" & If(pkg IsNot Nothing, " (package has " & pkg.RowCount & ")", ""))
                Next
            End Using
        Catch ex As Exception
            res.Add("(row counts unavailable: " & ex.Message & ")")
        End Try
        Return res
    End Function

    ''' <summary>
    ''' Order: explicit staging folder, then the local server's default backup path, then failure. A
    ''' remote server with no staging folder always fails here.
    ''' </summary>
    Private Function ResolveHostFolder(ByVal t As SqlTarget) As String
        If Not String.IsNullOrWhiteSpace(_o.HostStagingFolder) Then Return _o.HostStagingFolder
        If t.Info.IsLocalHost AndAlso Not String.IsNullOrWhiteSpace(t.Info.DefaultBackupPath) Then Return t.Info.DefaultBackupPath
        Throw New InvalidOperationException("The SQL Server is on another machine. Enter a UNC staging folder (\\server\share) that the SQL service account can write and this tool can read.")
    End Function

    Public Sub Execute()
        ' Re-planning checks the blockers against the target's current state, not the state the
        ' user saw earlier.
        Dim result = BuildPlan()
        If Not result.CanExecute Then Throw New InvalidOperationException("Load refused: " & String.Join(" | ", result.Blockers))
        Dim m = result.Manifest
        Dim t = _o.Target
        ' Local time stamp shared by every backup and staged file name and by the config snapshot
        ' of this run, so one run's files group together.
        Dim stamp = DateTime.Now.ToString("yyyyMMdd-HHmmss")

        Report("Verify", "checking package checksums", 0)
        ' Every entry is hashed before anything on the target changes, so a corrupt package fails
        ' with nothing touched. Progress is entries done * 100 \ total; for example, 3 of 8
        ' reports 37.
        Using zip As ZipArchive = ZipFile.OpenRead(_o.PackagePath)
            Dim i = 0
            For Each de In m.Entries
                _cancel.ThrowIfCancellationRequested()
                i += 1
                Dim ent = zip.GetEntry(de.Path)
                If ent Is Nothing Then Throw New IO.InvalidDataException("Package entry missing: " & de.Path)
                Report("Verify", "(" & i & "/" & m.Entries.Count & ") " & de.Path, i * 100 \ m.Entries.Count)
                If Not String.Equals(TableExporter.HashEntry(ent), de.Sha256, StringComparison.OrdinalIgnoreCase) Then
                    Throw New IO.InvalidDataException("Checksum mismatch on " & de.Path & ": the package is corrupt or was altered. Nothing has been changed.")
                End If
            Next
        End Using
        _log.Ok("All " & m.Entries.Count & " package entries verified")

        ' The host staging folder, needed by the pre-load backup and by every native restore; a
        ' table package loaded with the pre-load backup skipped needs none.
        Dim hostFolder = If(_o.SkipPreLoadBackup AndAlso DatabasesToLoad(m).All(Function(d) d.Kind <> "Native"), "", ResolveHostFolder(t))
        Dim sc As New ServiceControl(_log)
        Dim stagedFiles As New List(Of String)

        ' Set only after StopAll returns, so the Finally block restarts services only if they were
        ' actually stopped; a failure later in the stop sequence still triggers the restart.
        Dim servicesStopped = False
        Try
            If _o.StopServices Then
                Report("Services", "stopping NotifyMe services and applications", -1)
                sc.StopAll(60)
                servicesStopped = True
                sc.CloseApplications(30)
                sc.StopIisAppPools()
            End If

            ' Checked after the stop, because stopping services is expected to drop most
            ' connections; anything left either aborts before any change or proceeds under Force.
            Dim held = t.ActiveSessions(DatabasesToLoad(m).Select(Function(d) TargetNameFor(d)))
            If held.Count > 0 Then
                For Each h In held : _log.Warn("Open connection: " & h) : Next
                If Not _o.ForceDisconnect Then Throw New InvalidOperationException(held.Count & " connection(s) are still open on the target database(s). Close them or tick Force (ROLLBACK IMMEDIATE) and run again. Nothing has been changed.")
                _log.Warn("Force selected: open connections will be rolled back by SINGLE_USER WITH ROLLBACK IMMEDIATE")
            End If

            Using zip As ZipArchive = ZipFile.OpenRead(_o.PackagePath)
                ' Databases are handled one at a time in manifest order. A failure part-way leaves
                ' the earlier databases loaded, with their pre-load backups in the host folder.
                For Each de In DatabasesToLoad(m)
                    _cancel.ThrowIfCancellationRequested()
                    Dim targetName = TargetNameFor(de)
                    Dim existing = t.GetDatabaseInfo(targetName)

                    ' Pre-load backup first, whatever happens next, so the current data stays recoverable.
                    If existing.Exists AndAlso Not _o.SkipPreLoadBackup Then
                        Report("Backup " & targetName, "pre-load backup of the target", 0)
                        NativeBackup.Backup(t, targetName, hostFolder, "NMDbTransfer_PRELOAD_" & RunLog.Sanitise(targetName) & "_" & stamp & ".bak",
                                            _log, Sub(pc) Report("Backup " & targetName, "pre-load backup " & pc & "%", pc))
                    End If

                    If de.Kind = "Native" Then
                        LoadNative(zip, de, targetName, existing, hostFolder, stamp, stagedFiles)
                    Else
                        LoadTables(zip, de, targetName, existing)
                    End If
                Next
            End Using

            ' A remote SQL host is excluded because the write goes to this machine's registry.
            If m.Archiving IsNot Nothing AndAlso m.Archiving.Present AndAlso _o.ApplyArchivingRegistry AndAlso m.ModeEnum = PackageManifest.PackageMode.WholeDatabase AndAlso _o.LoadArchive AndAlso t.Info.IsLocalHost Then
                Dim rs = RegistryDiscovery.Read()
                Dim lad = PackageManifest.ParseIso(m.Archiving.LastArchivedDate)
                Dim archName = If(String.IsNullOrWhiteSpace(_o.ArchiveDatabaseName), m.Archiving.ArchivingDatabase, _o.ArchiveDatabaseName)
                ' Falls back to the 64-bit registry view when no existing settings were found, and
                ' to 1900-01-01 when the package's last-archived date does not parse.
                RegistryDiscovery.WriteArchiving(If(rs.Found, rs.View, RegistryView.Registry64), archName, m.Archiving.ArchivePeriodMonths, m.Archiving.LastArchivedPK, If(lad.HasValue, lad.Value, New DateTime(1900, 1, 1)), _log)
            End If
        Finally
            ' Cleanup errors are swallowed so that a locked staged file cannot prevent the service
            ' restart that follows.
            For Each f In stagedFiles
                Try : IO.File.Delete(f) : Catch : End Try
            Next
            If servicesStopped Then
                Report("Services", "restarting NotifyMe services", -1)
                sc.StartIisAppPools()
                sc.StartAll(90)
            End If
        End Try
        _log.Ok("Load complete. If the source site ran a different NotifyMe version, run the upgrade package's schema step (Update-Schema.cmd) on this server next.")
    End Sub

    ''' <summary>
    ''' Stages the packaged .bak in the host folder, verifies it and plans the file moves; the
    ''' target's machine config is captured just before the restore and re-applied just after it.
    ''' </summary>
    Private Sub LoadNative(ByVal zip As ZipArchive, ByVal d As PackageManifest.DatabaseEntry, ByVal name As String, ByVal existing As SqlTarget.DatabaseInfo, ByVal hostFolder As String, ByVal stamp As String, ByVal stagedFiles As List(Of String))
        Dim t = _o.Target
        Dim ent = zip.GetEntry(d.BackupEntry)
        ' The name carries the target name and run stamp, so two databases in one run never
        ' collide.
        Dim hostFile = SqlTarget.CombineHostPath(hostFolder, "NMDbTransfer_LOAD_" & RunLog.Sanitise(name) & "_" & stamp & ".bak")

        ' Stage the backup where the SQL service can read it.
        Report("Stage " & name, "extracting backup to " & hostFile, 0)
        ' Extraction streams through a 1 MB file buffer rather than reading the entry into memory.
        Using s = ent.Open(), fs As New IO.FileStream(hostFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None, 1048576)
            Dim buf(524288) As Byte : Dim n = 0L
            Do
                Dim r = s.Read(buf, 0, buf.Length) : If r <= 0 Then Exit Do
                fs.Write(buf, 0, r) : n += r
                ' Reports roughly every 64 MB: when the running total falls within one buffer
                ' length past a multiple of 64 MB. For example, 67,108,864 + 100,000 bytes leaves
                ' 100,000, below the buffer size, so it reports 64 MB. An unknown entry length
                ' reports 0%.
                If n Mod (64 * 1024 * 1024) < buf.Length Then Report("Stage " & name, "extracting backup " & (n \ 1048576) & " MB", CInt(If(ent.Length > 0, n * 100 \ ent.Length, 0)))
            Loop
        End Using
        ' Registered only after the copy completes; Execute's Finally deletes every registered
        ' file.
        stagedFiles.Add(hostFile)
        _log.Ok("Backup staged at " & hostFile)

        NativeBackup.VerifyOnly(t, hostFile, _log)

        ' The moves come from the backup's own file list combined with the existing database's
        ' files, so a replaced database keeps its current file locations.
        Dim moves = NativeBackup.PlanMoves(NativeBackup.FileList(t, hostFile), existing, name, t.Info)
        For Each kv In moves : _log.Info("  MOVE " & kv.Key & " -> " & kv.Value) : Next

        Dim configSnapshot As String = Nothing
        ' Only a live database that already exists has a config to keep, matching the conditions
        ' BuildPlan reported.
        If d.Role = "Live" AndAlso _o.PreserveMachineConfig AndAlso existing.Exists Then
            Report("Config " & name, "capturing the target's machine configuration", -1)
            ' The snapshot is kept in a Snapshots folder beside the log folder and is not deleted
            ' afterwards.
            configSnapshot = IO.Path.Combine(RunLog.LogFolder, "..", "Snapshots", RunLog.Sanitise(name) & "_machineconfig_" & stamp & ".nmcfg")
            configSnapshot = IO.Path.GetFullPath(configSnapshot)
            MachineConfigSnapshot.Capture(t, name, configSnapshot, _log)
        End If

        Report("Restore " & name, "RESTORE DATABASE", 0)
        ' existing.Exists is passed so the restore can treat replacing a database differently from
        ' creating one.
        NativeBackup.Restore(t, name, hostFile, moves, existing.Exists, _log, Sub(pc) Report("Restore " & name, "RESTORE DATABASE " & pc & "%", pc))
        Report("Restore " & name, "post-restore fixups", -1)
        NativeBackup.PostRestoreFixups(t, name, d.IsTrustworthyOn, _o.NotifyMeLogin, _log)

        ' Re-applied only after the post-restore fixups, so the target's rows replace the
        ' package's machine-specific rows in the restored database.
        If configSnapshot IsNot Nothing Then
            Report("Config " & name, "re-applying the target's machine configuration", -1)
            MachineConfigSnapshot.Reapply(t, name, configSnapshot, _log)
        End If
    End Sub

    ''' <summary>
    ''' Table mode: creates the database if needed, optionally runs the package schema script for
    ''' missing tables, then empties and reloads each listed table with constraints disabled.
    ''' </summary>
    Private Sub LoadTables(ByVal zip As ZipArchive, ByVal d As PackageManifest.DatabaseEntry, ByVal name As String, ByVal existing As SqlTarget.DatabaseInfo)
        Dim t = _o.Target
        If Not existing.Exists Then NativeBackup.CreateEmptyDatabase(t, name, _log)
        Dim imp As New TableImporter(t, name, _log)

        If _o.CreateMissingTables AndAlso Not String.IsNullOrEmpty(d.SchemaEntry) Then
            ' The schema script runs whole, against the database, whenever at least one listed
            ' table is missing.
            Dim needed = d.Tables.Where(Function(x) Not imp.TableExists(x.Name)).Select(Function(x) x.Name).ToList()
            If needed.Count > 0 Then
                Report("Schema " & name, "creating " & needed.Count & " missing tables", -1)
                _log.Info("Creating missing tables in " & name & ": " & String.Join(", ", needed))
                Using sr As New IO.StreamReader(zip.GetEntry(d.SchemaEntry).Open())
                    Using db = t.Open(name) : SchemaScripter.RunScript(db, sr.ReadToEnd(), _log) : End Using
                End Using
            End If
        End If

        Dim tableNames = d.Tables.Select(Function(x) x.Name).ToList()
        ' Checked again after any script run; a table still missing stops the load before any
        ' table is emptied.
        Dim missing = tableNames.Where(Function(tableName) Not imp.TableExists(tableName)).ToList()
        If missing.Count > 0 Then Throw New InvalidOperationException("Tables missing on the target " & name & ": " & String.Join(", ", missing) & ". Enable 'create missing tables' or add them first.")

        ' Constraints are disabled across every listed table first, so the load order of parent
        ' and child tables does not matter; the Finally block re-enables them even after a failure
        ' or cancellation.
        imp.DisableConstraints(tableNames)
        Try
            Dim done = 0
            For Each x In d.Tables
                _cancel.ThrowIfCancellationRequested()
                done += 1
                ' Progress is by table count, not rows: table 2 of 5 reports 40 while it loads.
                Report("Load " & name, "(" & done & "/" & d.Tables.Count & ") " & x.Name & " emptying", done * 100 \ d.Tables.Count)
                ' Each table is emptied right before its own load, so a failure part-way leaves
                ' the earlier tables reloaded and the current one possibly empty.
                imp.EmptyTable(x.Name)
                Using s = zip.GetEntry(x.Entry).Open()
                    Dim loaded = imp.LoadTable(x.Name, s, Sub(rows) Report("Load " & name, "(" & done & "/" & d.Tables.Count & ") " & x.Name & " " & rows.ToString("N0") & " / " & x.RowCount.ToString("N0") & " rows", done * 100 \ d.Tables.Count))
                    ' A row count that differs from the manifest is logged but does not stop the
                    ' load.
                    _log.Ok(name & "." & x.Name & ": " & loaded.ToString("N0") & " rows loaded" & If(loaded <> x.RowCount, " (manifest said " & x.RowCount & ")", ""))
                End Using
            Next
        Finally
            Report("Load " & name, "re-enabling constraints and triggers", -1)
            imp.EnableConstraints(tableNames)
        End Try
    End Sub

End Class
