' Builds one zip package (.nmdb) from the live database and, when requested and present, the
' archive database on the same server. Run probes the server, decides which databases to include,
' picks the site name and output path, and fills a manifest with source and archiving facts. It
' discovers shards once, then handles each database through ExtractNative (backup file) or
' ExtractTables (schema script plus per-table data). Every entry's hash and size go into the
' manifest, which is written last as manifest.json. Progress goes through Report, and cancellation
' is checked between databases and between tables.
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Threading

''' <summary>
''' Orchestrates the Build flow. Each database in the package is either backed up
''' in native SQL format with BACKUP DATABASE (SQL writes the .bak on the host and
''' it is copied into the package) or exported table by table, depending on the
''' selected mode. A manifest describing the package is written last.
''' </summary>
Public Class Extractor
    ''' <summary>
    ''' Settings read by Run. Run overwrites a blank OutputFile with the generated default path, so
    ''' the caller can read the final path back from here.
    ''' </summary>
    Public Class Options
        Property Target As SqlTarget
        Property LiveDatabase As String = "NotifyMe"
        Property IncludeArchive As Boolean = True
        Property ArchiveDatabase As String = "NotifyMeArchive"
        Property Mode As PackageManifest.PackageMode = PackageManifest.PackageMode.WholeDatabase
        ''' <summary>
        ''' Nothing means an open bound. Fmt logs it as "open", and the bounds are passed on to
        ''' shard intersection and WhereFor.
        ''' </summary>
        Property DateFrom As Date?
        Property DateTo As Date?
        ''' <summary>
        ''' Read only in CustomTables mode, and only for the live database.
        ''' </summary>
        Property CustomTables As List(Of String) = New List(Of String)()
        Property OutputFile As String = ""
        ''' <summary>Folder the SQL Server writes the native backup into (UNC when remote).</summary>
        Property HostStagingFolder As String = ""
        Property SiteName As String = ""
    End Class

    Private ReadOnly _o As Options
    Private ReadOnly _log As RunLog
    Private ReadOnly _progress As IProgress(Of ProgressInfo)
    Private ReadOnly _cancel As CancellationToken
    ' The report plan is built once and then filtered for each database in the package.
    Private _reportPlan As List(Of ReportSubset.TablePlan)

    Public Sub New(o As Options, log As RunLog, progress As IProgress(Of ProgressInfo), cancel As CancellationToken)
        _o = o
        _log = log
        _progress = progress
        _cancel = cancel
    End Sub

    ''' <summary>
    ''' When no progress sink was given, nothing is reported. A pct of -1 is the default used for
    ''' steps with no measured percentage.
    ''' </summary>
    Private Sub Report(stage As String, detail As String, Optional pct As Integer = -1)
        If _progress IsNot Nothing Then _progress.Report(New ProgressInfo(stage, detail, pct))
    End Sub

    ''' <summary>NotifyMe-DbPackage_[siteName]_[date].nmdb</summary>
    Public Shared Function DefaultFileName(siteName As String) As String
        ' A blank site name falls back to the machine name. The stamp is local time to the minute,
        ' so two runs for the same site in the same minute produce the same name, and Run's
        ' FileMode.Create then replaces the earlier file.
        Return $"NotifyMe-DbPackage_{RunLog.Sanitise(If(String.IsNullOrWhiteSpace(siteName), Environment.MachineName, siteName))}_{Date.Now:yyyyMMdd-HHmm}.nmdb"
    End Function

    ''' <summary>
    ''' Returns the machine name when SiteInfos is missing, when the value is blank, or when
    ''' anything throws, including a failed connection. TOP 1 has no ORDER BY, so with several rows
    ''' any one of them may be returned.
    ''' </summary>
    Public Shared Function ReadSiteName(target As SqlTarget, database As String) As String
        Try
            Using c = target.Open(database)
                If Not target.TableExists(c, "SiteInfos") Then Return Environment.MachineName
                Using cmd = c.CreateCommand()
                    cmd.CommandText = "SELECT TOP 1 CONVERT(varchar(200), SiteName) FROM SiteInfos"
                    Dim n = SqlTarget.Str(cmd.ExecuteScalar())
                    Return If(String.IsNullOrWhiteSpace(n), Environment.MachineName, n)
                End Using
            End Using
        Catch
            Return Environment.MachineName
        End Try
    End Function

    Public Function Run() As PackageManifest
        Dim t = _o.Target
        ' Probes only when Info has not been filled yet. Everything below reads t.Info.
        If t.Info Is Nothing Then t.Probe()
        _log.Info($"Source: {t.ServerName} ({t.Info.VersionName} {t.Info.ProductVersion}, {t.Info.Edition}, host {t.Info.MachineName}{If(t.Info.IsLocalHost, " = this machine", " = remote")})")
        _log.Info($"Mode: {_o.Mode}{If(_o.DateFrom.HasValue OrElse _o.DateTo.HasValue, $" range {Fmt(_o.DateFrom)} to {Fmt(_o.DateTo)}", "")}")

        ' -- databases: the live database, plus the archive database when requested --
        Dim live = t.GetDatabaseInfo(_o.LiveDatabase)
        ' A missing live database aborts the run. A missing archive database only produces a
        ' warning further down.
        If Not live.Exists Then Throw New InvalidOperationException($"Database '{_o.LiveDatabase}' does not exist on {t.ServerName}")
        ' Item1 is the database name, Item2 the role ("Live" or "Archive"), and Item3 its server
        ' info. ExtractTables compares Item2 with "Live" to decide whether custom tables apply.
        Dim dbs As New List(Of Tuple(Of String, String, SqlTarget.DatabaseInfo)) From {
            Tuple.Create(_o.LiveDatabase, "Live", live)}
        If _o.IncludeArchive Then
            ' An invalid archive name aborts the run before the server is queried for it. It does
            ' not fall back to live-only.
            If Not RegistryDiscovery.IsValidCatalogName(_o.ArchiveDatabase) Then
                Throw New InvalidOperationException($"Archive database name '{_o.ArchiveDatabase}' is not a valid catalog name.")
            End If
            Dim arc = t.GetDatabaseInfo(_o.ArchiveDatabase)
            If arc.Exists Then
                dbs.Add(Tuple.Create(_o.ArchiveDatabase, "Archive", arc))
            Else
                _log.Warn($"Archive database '{_o.ArchiveDatabase}' does not exist on this server - live database only.")
            End If
        End If
        For Each d In dbs
            _log.Info($"Database {d.Item1} ({d.Item2}): {d.Item3.SizeMB:N0} MB, collation {d.Item3.Collation}, compat {d.Item3.CompatibilityLevel}")
        Next
        ' An explicit SiteName wins. Otherwise the name is read from the live database.
        Dim siteName = If(String.IsNullOrWhiteSpace(_o.SiteName), ReadSiteName(t, _o.LiveDatabase), _o.SiteName)
        If String.IsNullOrWhiteSpace(_o.OutputFile) Then _
            _o.OutputFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), DefaultFileName(siteName))
        ' GetFullPath resolves a relative name against the current directory before its folder is
        ' created.
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(_o.OutputFile)))

        Dim m = New PackageManifest() With {
            .ToolVersion = My.Application.Info.Version.ToString(),
            .CreatedUtc = PackageManifest.IsoNow(),
            .SiteName = siteName,
            .SourceServerName = t.Info.ServerNameProperty,
            .SourceMachineName = t.Info.MachineName,
            .SourceProductVersion = t.Info.ProductVersion,
            .SourceEdition = t.Info.Edition,
            .SourceEngineEdition = t.Info.EngineEdition,
            .Mode = _o.Mode.ToString(),
            .DateFrom = PackageManifest.IsoDate(_o.DateFrom),
            .DateTo = PackageManifest.IsoDate(_o.DateTo)}
        ' The archiving facts travel in the package, but are only read from the
        ' registry when SQL runs on this machine.
        Dim reg = RegistryDiscovery.Read()
        ' The registry is always read, but its values are stored in the manifest only when SQL
        ' Server runs on this machine.
        If reg.ArchivingKeyFound AndAlso t.Info.IsLocalHost Then
            m.Archiving = New PackageManifest.ArchivingValues() With {
                .Present = True, .ArchivingDatabase = reg.ArchivingDatabase,
                .ArchivePeriodMonths = reg.ArchivePeriodMonths, .LastArchivedPK = reg.LastArchivedPK,
                .LastArchivedDate = PackageManifest.IsoDate(reg.LastArchivedDate)}
            _log.Info($"Archiving registry captured: LastArchivedDate={reg.LastArchivedDate:yyyy-MM-dd} LastArchivedPK={reg.LastArchivedPK} period={reg.ArchivePeriodMonths} months")
        Else
            _log.Info($"Archiving registry not captured ({If(t.Info.IsLocalHost, "key not present", "SQL host is not this machine")}).")
        End If

        ' -- discover date-partitioned shards once for all databases in the package --
        Dim shards = ShardDiscovery.Discover(t, dbs.Select(Function(d) d.Item1), _log)

        _log.Info($"Writing package {_o.OutputFile}")
        ' The buffer is 1 << 20 = 1,048,576 bytes. leaveOpen lets the zip finish writing its
        ' central directory on disposal before the FileStream closes.
        Using fs = New FileStream(_o.OutputFile, FileMode.Create, FileAccess.ReadWrite, FileShare.None, 1 << 20)
            Using zip = New ZipArchive(fs, ZipArchiveMode.Create, leaveOpen:=True)
                For Each d In dbs
                    ' Cancellation surfaces as an exception that propagates out of Run.
                    _cancel.ThrowIfCancellationRequested()
                    Dim de = New PackageManifest.DatabaseEntry() With {.Name = d.Item1, .Role = d.Item2, .Collation = d.Item3.Collation, .CompatibilityLevel = d.Item3.CompatibilityLevel, .IsTrustworthyOn = d.Item3.IsTrustworthyOn, .SizeMB = d.Item3.SizeMB}
                    If _o.Mode = PackageManifest.PackageMode.WholeDatabase Then
                        ExtractNative(t, d.Item1, de, zip, m)
                    Else
                        ExtractTables(t, d.Item1, d.Item2 = "Live", shards, de, zip, m)
                    End If
                    ' Added only after extraction has filled in the entry's Kind, files, tables
                    ' and triggers.
                    m.Databases.Add(de)
                Next
                Report("Manifest", "writing manifest.json", -1)
                ' Written last so it contains every entry hash recorded in m.Entries above.
                TableExporter.WriteTextEntry(zip, "manifest.json", m.ToJson())
            End Using
        End Using
        ' Read after both Using blocks close, so the length is the finished file size. For
        ' example, 52,428,800 bytes / 1,048,576.0 prints as 50.0 MB.
        _log.Ok($"Package complete: {_o.OutputFile} ({New FileInfo(_o.OutputFile).Length / 1048576.0:N1} MB)")
        Return m
    End Function

    Private Sub ExtractNative(t As SqlTarget, db As String, de As PackageManifest.DatabaseEntry, zip As ZipArchive, m As PackageManifest)
        de.Kind = "Native"
        ' Throws here, before any backup runs, when no usable host folder can be found.
        Dim folder = ResolveHostFolder(t)
        Dim fileName = $"NMDbTransfer_{RunLog.Sanitise(db)}_{Date.Now:yyyyMMdd-HHmmss}.bak"
        Report($"Backup {db}", "BACKUP DATABASE running on the SQL host", 0)
        ' Returns the backup's path as seen by the SQL host. The callback turns each reported
        ' percentage into a progress update.
        Dim hostPath = NativeBackup.Backup(t, db, folder, fileName, _log, Sub(p) Report($"Backup {db}", $"BACKUP DATABASE {p}%", p))
        Report($"Backup {db}", "RESTORE VERIFYONLY", -1)
        ' The backup is verified first. Its file list is then stored in the manifest with each
        ' file's logical name, type and original physical path.
        NativeBackup.VerifyOnly(t, hostPath, _log)
        For Each bf In NativeBackup.FileList(t, hostPath)
            de.LogicalFiles.Add(New PackageManifest.LogicalFile() With {.LogicalName = bf.LogicalName, .Type = bf.Type, .OriginalPath = bf.PhysicalName})
        Next

        ' The host's path is opened directly from this machine. This works when SQL runs locally
        ' or when the folder is a UNC share reachable from here.
        Dim localPath = hostPath
        If Not File.Exists(localPath) Then _
            Throw New FileNotFoundException($"The backup was written on the SQL host at '{hostPath}' but this machine cannot read it. Use a UNC staging folder both the SQL service account and this tool can reach, or run the tool on the SQL host.", hostPath)

        Dim entryPath = $"databases/{db}/{db}.bak"
        Report($"Package {db}", "adding backup to package", 0)
        ' Percentage is done * 100 \ total, so 300 MB of 1,200 MB gives 25. A zero total reports 0
        ' and avoids dividing by zero.
        Dim written = TableExporter.WriteEntryFromFile(zip, entryPath, localPath, CompressionLevel.Fastest,
            Sub(done, total) Report($"Package {db}", $"adding backup to package {done \ 1048576} / {total \ 1048576} MB", CInt(If(total > 0, done * 100 \ total, 0))))
        de.BackupEntry = entryPath
        m.Entries.Add(New PackageManifest.FileEntry() With {.Path = entryPath, .Sha256 = written.Sha256, .Bytes = written.Bytes})
        ' Only the first 12 characters of the hash are logged. The full value is in the manifest.
        _log.Ok($"Packaged {db}.bak ({written.Bytes \ 1048576} MB, sha256 {written.Sha256.Substring(0, 12)}...)")

        ' Tidy the host - the backup now lives in the package.
        Try
            ' A failed delete is only a warning, because the backup is already inside the package.
            File.Delete(localPath)
        Catch ex As Exception
            _log.Warn($"Temporary backup left on the host: {localPath} ({ex.Message})")
        End Try
    End Sub

    ''' <summary>
    ''' Order of choice: an explicit staging folder, then the server's default backup path (only
    ''' when SQL is local), otherwise an error.
    ''' </summary>
    Private Function ResolveHostFolder(t As SqlTarget) As String
        If Not String.IsNullOrWhiteSpace(_o.HostStagingFolder) Then Return _o.HostStagingFolder
        If t.Info.IsLocalHost AndAlso Not String.IsNullOrWhiteSpace(t.Info.DefaultBackupPath) Then Return t.Info.DefaultBackupPath
        Throw New InvalidOperationException("The SQL Server is on another machine. Enter a UNC staging folder (\\server\share) that the SQL service account can write and this tool can read, or choose the table-by-table mode which needs no host folder.")
    End Function

    ''' <summary>
    ''' Builds a table plan for the mode and removes duplicates. It scripts every table's schema
    ''' into one schema.sql entry, then exports each table's rows to its own entry, recording each
    ''' in both the database entry and the manifest.
    ''' </summary>
    Private Sub ExtractTables(t As SqlTarget, db As String, isLive As Boolean, shards As List(Of ShardDiscovery.Shard), de As PackageManifest.DatabaseEntry, zip As ZipArchive, m As PackageManifest)
        de.Kind = "Tables"
        Dim plan As New List(Of ReportSubset.TablePlan)()
        Select Case _o.Mode
            Case PackageManifest.PackageMode.ReportSubset
                ' Built once from the live database and the shards of all databases, then reused
                ' for the archive database. Each call keeps the rows whose Database matches db,
                ' ignoring case.
                If _reportPlan Is Nothing Then _reportPlan = ReportSubset.BuildPlan(t, _o.LiveDatabase, shards, _o.DateFrom, _o.DateTo, _log)
                plan = _reportPlan.Where(Function(p) String.Equals(p.Database, db, StringComparison.OrdinalIgnoreCase)).ToList()
            Case PackageManifest.PackageMode.AllTablesTableMode
                For Each tbl In t.ListUserTables(db)
                    plan.Add(New ReportSubset.TablePlan() With {.Table = tbl, .Database = db, .MachineSpecific = ReportSubset.IsMachineSpecific(tbl)})
                Next
            Case PackageManifest.PackageMode.CustomTables
                Dim have = New HashSet(Of String)(t.ListUserTables(db), StringComparer.OrdinalIgnoreCase)
                ' Custom tables are taken only from the live database. The archive database
                ' contributes only its shards below.
                If isLive Then
                    For Each tbl In _o.CustomTables
                        If Not have.Contains(tbl) Then _log.Warn($"Custom table '{tbl}' does not exist in {db} - skipped") : Continue For
                        ' FactTables pairs a table name (Item1) with its date column (Item2). A
                        ' table not listed gets an empty DateColumn.
                        Dim fact = ReportSubset.FactTables.FirstOrDefault(Function(f) String.Equals(f.Item1, tbl, StringComparison.OrdinalIgnoreCase))
                        plan.Add(New ReportSubset.TablePlan() With {.Table = tbl, .Database = db, .DateColumn = If(fact IsNot Nothing, fact.Item2, ""), .MachineSpecific = ReportSubset.IsMachineSpecific(tbl)})
                    Next
                End If
                ' Shards are always added: the sensor lookup indexes whole, the other
                ' shards when they intersect the date range.
                For Each s In shards.Where(Function(x) x.Database = db)
                    If s.Kind = ShardDiscovery.ShardKind.SensorIndex Then
                        plan.Add(New ReportSubset.TablePlan() With {.Table = s.Table, .Database = db, .IsLookup = True, .IsShard = True})
                    ElseIf s.Intersects(_o.DateFrom, _o.DateTo) Then
                        plan.Add(New ReportSubset.TablePlan() With {.Table = s.Table, .Database = db, .DateColumn = "Time_Received", .IsShard = True})
                    End If
                Next
        End Select
        ' Keeps the first plan row per table name, ignoring case. For example, a custom table that
        ' is also found as a shard keeps the custom row, because custom rows are added first.
        plan = plan.GroupBy(Function(p) p.Table, StringComparer.OrdinalIgnoreCase).Select(Function(g) g.First()).ToList()
        ' The DatabaseEntry is still added by Run, with Kind "Tables" and no schema or table
        ' entries.
        If plan.Count = 0 Then _log.Warn($"No tables selected from {db}") : Return

        Using conn = t.Open(db)
            Report($"Schema {db}", $"scripting {plan.Count} tables", -1)
            ' All schemas are scripted before any data is exported, so schema.sql precedes the
            ' data entries in the zip. Triggers are recorded as "Table.Trigger".
            Dim scripter As New SchemaScripter(conn)
            Dim schemas As New List(Of SchemaScripter.TableSchema)()
            For Each p In plan
                _cancel.ThrowIfCancellationRequested()
                Dim sch = scripter.Script(p.Table)
                schemas.Add(sch)
                For Each tg In sch.TriggerNames : de.Triggers.Add(p.Table & "." & tg) : Next
            Next
            Dim schemaEntry = $"databases/{db}/schema.sql"
            Dim schemaWritten = TableExporter.WriteTextEntry(zip, schemaEntry, SchemaScripter.BuildScript(schemas))
            de.SchemaEntry = schemaEntry
            m.Entries.Add(New PackageManifest.FileEntry() With {.Path = schemaEntry, .Sha256 = schemaWritten.Sha256, .Bytes = schemaWritten.Bytes})

            Dim idx = 0
            For Each p In plan
                _cancel.ThrowIfCancellationRequested()
                idx += 1
                ' An empty WHERE means unranged. The date bounds are passed to ExportTable only
                ' when a WHERE clause exists.
                Dim where = ReportSubset.WhereFor(p, _o.DateFrom, _o.DateTo)
                Dim entry = $"databases/{db}/tables/{p.Table}{TableDataFile.Extension}"
                ' Percentage counts finished-or-current tables: table 3 of 8 gives 3 * 100 \ 8 =
                ' 37.
                Report($"Export {db}", $"({idx}/{plan.Count}) {p.Table}{If(where <> "", " [ranged]", "")}", idx * 100 \ plan.Count)
                Dim written = TableExporter.ExportTable(conn, p.Table, where, If(where = "", CType(Nothing, Date?), _o.DateFrom), If(where = "", CType(Nothing, Date?), _o.DateTo), zip, entry, Sub(rows) Report($"Export {db}", $"({idx}/{plan.Count}) {p.Table} {rows:N0} rows", idx * 100 \ plan.Count))
                ' Matches the scripted schema by case-sensitive name equality with the plan's
                ' table name.
                Dim sch = schemas.First(Function(s) s.Name = p.Table)
                de.Tables.Add(New PackageManifest.TableEntry() With {.Name = p.Table, .RowCount = written.RowCount, .HasIdentity = sch.HasIdentity, .DateColumn = p.DateColumn, .Entry = entry, .MachineSpecific = p.MachineSpecific, .IsLookup = p.IsLookup})
                m.Entries.Add(New PackageManifest.FileEntry() With {.Path = entry, .Sha256 = written.Sha256, .Bytes = written.Bytes})
                _log.Info($"{db}.{p.Table}: {written.RowCount:N0} rows, {written.Bytes \ 1024:N0} KB" & If(where <> "", $" (WHERE {where})", "") & If(p.MachineSpecific, " [machine-specific]", ""))
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Formats a bound for the log as yyyy-MM-dd, or "open" when it has no value.
    ''' </summary>
    Private Shared Function Fmt(d As Date?) As String
        Return If(d.HasValue, d.Value.ToString("yyyy-MM-dd"), "open")
    End Function
End Class
