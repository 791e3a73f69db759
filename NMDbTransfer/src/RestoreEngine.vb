Option Strict On
Option Explicit On

Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Text.RegularExpressions
Imports CodeEx

Imports System.Data
Imports System.Data.SqlClient

''' <summary>
''' Machine configuration handling for a restore: the parent/child config-table
''' list and the machine snapshot (Capture/Reapply), so the host keeps its own
''' configuration rows after a database is restored over it.
''' </summary>
Public Class MachineConfigSnapshot
    ''' <summary>
    ''' Order matters. Reapply empties tables in reverse group order and loads them parents first,
    ''' each group in this array order.
    ''' </summary>
    Public Shared ReadOnly ParentTables() As String = New String() _
        {"NMConnections", "ServiceDevices", "DBSourceConnections", "EmailSettings", "SiteInfos",
         "SUpdateDatas", "SUpdateClients"}

    ''' <summary>
    ''' These are the tables whose rows depend on the parent tables, so they are emptied first and
    ''' loaded last.
    ''' </summary>
    Public Shared ReadOnly ChildTables() As String = New String() _
        {"IMSettings", "IPOutputItems", "ServiceDAppDatas", "CPSettings", "PagerConSettings"}

    ''' <summary>
    ''' Snapshot-target tables: the parent tables, then the child tables.
    ''' </summary>
    Public Shared Function AllTables() As List(Of String)
        ' Parents come first. Capture writes zip entries in this order.
        Dim l As New List(Of String)(ParentTables)
        l.AddRange(ChildTables)
        Return l
    End Function

    Public Class CapturedTable
        Public Property Table As String
        Public Property RowCount As Long
    End Class

    ''' <summary>
    ''' Write a snapshot of the machine-config tables on a database to a zip
    ''' (one .nmdt entry per table), using the table exporter.
    ''' </summary>
    Public Shared Function Capture(target As SqlTarget, database As String,
                                   snapshotPath As String, log As RunLog) As List(Of CapturedTable)
        Dim captured As New List(Of CapturedTable)
        ' snapshotPath must include a directory part, because Directory.CreateDirectory throws on
        ' the empty string that Path.GetDirectoryName returns for a bare file name.
        Directory.CreateDirectory(Path.GetDirectoryName(snapshotPath))
        ' FileMode.Create overwrites any earlier snapshot at this path.
        Using fs As New FileStream(snapshotPath, FileMode.Create, FileAccess.Write)
            Using z As New ZipArchive(fs, ZipArchiveMode.Create)
                Using cn = target.Open(database)
                    For Each table In AllTables()
                        ' Tables this database lacks are skipped, so the snapshot can hold fewer
                        ' entries than AllTables. Reapply reloads only the tables that have
                        ' entries.
                        If target.TableExists(cn, table) Then
                            ' The entry name table & TableDataFile.Extension must stay in step with
                            ' Reapply, which finds tables by entry name without extension and opens
                            ' entries with GetEntry(t & TableDataFile.Extension).
                            Dim entry = TableExporter.ExportTable(cn, table, "", Nothing, Nothing, z, table & TableDataFile.Extension, Nothing)
                            captured.Add(New CapturedTable With {.Table = table, .RowCount = entry.RowCount})
                            log.Info("Machine config captured: " & table & " (" & entry.RowCount & " rows)")
                        End If
                    Next
                End Using
            End Using
        End Using
        log.Ok("Machine configuration snapshot written to " & snapshotPath)
        Return captured
    End Function

    ''' <summary>
    ''' Re-apply a machine-config snapshot to the (now restored) database: the
    ''' restored database's copies of the snapshot tables are emptied and the
    ''' snapshot's rows are loaded in their place, with constraints disabled on
    ''' those tables while this runs.
    ''' </summary>
    Public Shared Sub Reapply(target As SqlTarget, database As String,
                              snapshotPath As String, log As RunLog)
        Dim imp As New TableImporter(target, database, log)

        Using fs As New FileStream(snapshotPath, FileMode.Open, FileAccess.Read)
            Using z As New ZipArchive(fs, ZipArchiveMode.Read)
                Dim inSnapshot As List(Of String) =
                    z.Entries.Select(Function(e) Path.GetFileNameWithoutExtension(e.FullName)).ToList()
                ' Only tables the snapshot carries and this database has.
                Dim reload As List(Of String) = AllTables() _
                    .Where(Function(t) inSnapshot.Contains(t, StringComparer.OrdinalIgnoreCase) AndAlso
                                       imp.TableExists(t)).ToList()
                ' Returning here happens before any constraint is touched, so an empty or
                ' non-matching snapshot changes nothing.
                If reload.Count = 0 Then
                    log.Warn("Machine config snapshot has nothing to re-apply.")
                    Return
                End If

                ' Only the tables in reload get their constraints disabled. The Finally re-enables
                ' constraints on that same list even when emptying or loading throws.
                imp.DisableConstraints(reload)
                Try
                    ' Children before parents.
                    For Each c In ChildTables.Where(Function(x) reload.Contains(x, StringComparer.OrdinalIgnoreCase))
                        ' Child tables are emptied before parent tables, so no child row is left
                        ' pointing at a parent row that has already been deleted.
                        imp.EmptyTable(c)
                    Next
                    For Each c In ParentTables.Where(Function(x) reload.Contains(x, StringComparer.OrdinalIgnoreCase))
                        imp.EmptyTable(c)
                    Next
                    ' Parents before children on the way back in.
                    For Each t In ParentTables.Concat(ChildTables).Where(
                            Function(x) reload.Contains(x, StringComparer.OrdinalIgnoreCase))
                        Using s = z.GetEntry(t & TableDataFile.Extension).Open()
                            Dim rows = imp.LoadTable(t, s, Nothing)
                            log.Ok("Machine config re-applied: " & t & " (" & rows & " rows)")
                        End Using
                    Next
                Finally
                    imp.EnableConstraints(reload)
                End Try
            End Using
        End Using
    End Sub


End Class

''' <summary>
''' Native SQL Server backup handling: backup, verify, file list, the MOVE
''' planner, restore, post-restore owner/login repair and empty-database creation.
''' </summary>
Public Class NativeBackup

    ''' <summary>Logical/type rows from a backup's FILELISTONLY.</summary>
    Public Class BackupFileInfo
        Public Property LogicalName As String
        Public Property PhysicalName As String   ' original host path (on the source server)
        Public Property Type As String           ' "D" data, "L" log
    End Class

    ''' <summary>
    ''' BACKUP DATABASE on the server to a host path. Returns the host path
    ''' written, so the caller can verify it before the destructive restore.
    ''' COPY_ONLY: the live database's backup chain is left alone.
    ''' INIT/FORMAT: overwrite any stale file. CHECKSUM/STATS: page verification
    ''' and progress messages.
    ''' </summary>
    Public Shared Function Backup(target As SqlTarget, database As String,
                                  hostFolder As String, fileName As String,
                                  log As RunLog, Optional progress As Action(Of Integer) = Nothing) As String
        Dim hostPath = SqlTarget.CombineHostPath(hostFolder, fileName)
        ' COMPRESSION only where the server supports it.
        Dim compress = (target.Info IsNot Nothing AndAlso target.Info.SupportsBackupCompression)
        Dim sql = "BACKUP DATABASE " & SqlTarget.Bracket(database) & " TO DISK = @path WITH COPY_ONLY, INIT, FORMAT, " &
                  "CHECKSUM, STATS = 5, NAME = @name" & If(compress, ", COMPRESSION", "")
        ' The parameter values are substituted here only for the log text. The command that runs
        ' still uses @path and @name.
        log.Sql(sql.Replace("@path", "'" & hostPath & "'").Replace("@name", "'NotifyMe DbTransfer " & database & "'"))
        Using cn = target.Open("master")
            ' With this False, a failed BACKUP still raises an exception from ExecuteNonQuery
            ' instead of arriving as an info message.
            cn.FireInfoMessageEventOnUserErrors = False
            AddHandler cn.InfoMessage, Sub(s, e)
                                           For Each err As SqlError In e.Errors
                                               ' STATS = 5 produces messages such as "35 percent
                                               ' processed." These go to progress when it is set.
                                               ' When progress is Nothing they are dropped rather
                                               ' than logged.
                                               Dim pct = ParsePercent(err.Message)
                                               If pct >= 0 Then
                                                   If progress IsNot Nothing Then progress(pct)
                                               Else
                                                   log.Info("  " & err.Message)
                                               End If
                                           Next
                                       End Sub
            Using cmd = cn.CreateCommand()
                cmd.CommandTimeout = 0   ' backup of the whole database can run long
                cmd.CommandText = sql
                cmd.Parameters.AddWithValue("@path", hostPath)
                ' This must match the name written to the log a few lines above.
                cmd.Parameters.AddWithValue("@name", "NotifyMe DbTransfer " & database)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        log.Ok("Backup of " & database & " written to " & hostPath)
        Return hostPath
    End Function

    ''' <summary>RESTORE VERIFYONLY: checks the backup file is readable and
    ''' complete before the destructive restore.</summary>
    Public Shared Sub VerifyOnly(target As SqlTarget, hostPath As String, log As RunLog)
        Using cn = target.Open("master")
            Using cmd = cn.CreateCommand()
                cmd.CommandTimeout = 0
                ' WITH CHECKSUM checks the page checksums that Backup writes with CHECKSUM.
                cmd.CommandText = "RESTORE VERIFYONLY FROM DISK = @path WITH CHECKSUM"
                cmd.Parameters.AddWithValue("@path", hostPath)
                cmd.ExecuteNonQuery()
            End Using
        End Using
        log.Ok("RESTORE VERIFYONLY passed for " & hostPath)
    End Sub

    ''' <summary>RESTORE FILELISTONLY: the logical names and original physical
    ''' paths inside a backup, for planning the MOVE clauses.</summary>
    Public Shared Function FileList(target As SqlTarget, hostPath As String) As List(Of BackupFileInfo)
        Dim l As New List(Of BackupFileInfo)
        Using cn = target.Open("master")
            Using cmd = cn.CreateCommand()
                cmd.CommandTimeout = 0
                cmd.CommandText = "RESTORE FILELISTONLY FROM DISK = @path"
                cmd.Parameters.AddWithValue("@path", hostPath)
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        l.Add(New BackupFileInfo With {
                                .LogicalName = SqlTarget.Str(rdr("LogicalName")),
                                .PhysicalName = SqlTarget.Str(rdr("PhysicalName")),
                                .Type = SqlTarget.Str(rdr("Type"))})
                    End While
                End Using
            End Using
        End Using
        Return l
    End Function

    ''' <summary>
    ''' Plan a MOVE map for the restore: logical name -> target host path. Each
    ''' backup file is relocated onto the server's own paths, reusing the
    ''' target's existing files of that kind when the database exists and
    ''' generating name.mdf / name_log.ldf for anything beyond them.
    ''' Pure planning - no SQL.
    ''' </summary>
    Public Shared Function PlanMoves(files As IEnumerable(Of BackupFileInfo),
                                     existing As SqlTarget.DatabaseInfo,
                                     targetDbName As String,
                                     info As SqlTarget.ServerInfo) As Dictionary(Of String, String)
        ' Keys are compared case-insensitively. A repeated logical name overwrites the earlier
        ' entry.
        Dim moves As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' An existing file that a backup file claims by logical name is that file's alone.
        Dim claimed = Function(x As SqlTarget.DbFile) files.Any(Function(f) String.Equals(x.LogicalName, f.LogicalName, StringComparison.OrdinalIgnoreCase))
        ' Paths no further file may get: the claimed files' and each one planned below.
        Dim taken As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If existing IsNot Nothing AndAlso existing.Exists Then taken.UnionWith(existing.Files.Where(claimed).Select(Function(x) x.PhysicalName))

        ' Reusable targets: the existing database's unclaimed files of each kind.
        Dim reusableData = If(existing IsNot Nothing AndAlso existing.Exists,
            existing.Files.Where(Function(f) f.TypeDesc = "ROWS" AndAlso Not claimed(f)).ToList(), New List(Of SqlTarget.DbFile)())
        Dim reusableLog = If(existing IsNot Nothing AndAlso existing.Exists,
            existing.Files.Where(Function(f) f.TypeDesc = "LOG" AndAlso Not claimed(f)).ToList(), New List(Of SqlTarget.DbFile)())
        Dim dataUsed = 0, logUsed = 0

        For Each f In files
            ' A file whose logical name matches an existing file reuses that file's path and does
            ' not advance dataUsed or logUsed.
            Dim reuse = If(existing IsNot Nothing AndAlso existing.Exists,
                existing.Files.FirstOrDefault(Function(x) String.Equals(x.LogicalName, f.LogicalName,
                                                                         StringComparison.OrdinalIgnoreCase)), Nothing)
            If reuse IsNot Nothing Then
                moves(f.LogicalName) = reuse.PhysicalName
            ElseIf f.Type = "D" Then
                ' Positional reuse: the n-th data file from the backup, counting all data files
                ' seen so far, gets the n-th existing ROWS file.
                If dataUsed < reusableData.Count Then
                    moves(f.LogicalName) = reusableData(dataUsed).PhysicalName
                    taken.Add(moves(f.LogicalName))
                Else
                    ' New data files go beside the first reusable data file. When there is none,
                    ' they go to the server's default data path.
                    Dim dir = If(reusableData.Count > 0, Path.GetDirectoryName(reusableData(0).PhysicalName), info.DefaultDataPath)
                    ' For example, with targetDbName "Sales" and no reusable files, the first data
                    ' file becomes Sales.mdf and the third becomes Sales_2.mdf. A taken name moves
                    ' on to the next number.
                    Dim n = dataUsed
                    Do
                        moves(f.LogicalName) = SqlTarget.CombineHostPath(dir, targetDbName & If(n = 0, "", "_" & n) & ".mdf")
                        n += 1
                    Loop Until taken.Add(moves(f.LogicalName))
                End If
                dataUsed += 1
            Else
                If logUsed < reusableLog.Count Then
                    moves(f.LogicalName) = reusableLog(logUsed).PhysicalName
                    taken.Add(moves(f.LogicalName))
                Else
                    Dim dir = If(reusableLog.Count > 0, Path.GetDirectoryName(reusableLog(0).PhysicalName),
                                 If(String.IsNullOrWhiteSpace(info.DefaultLogPath), info.DefaultDataPath, info.DefaultLogPath))
                    ' For example, "Sales" gives Sales_log.ldf and then Sales_log1.ldf, with no
                    ' underscore before the number, unlike data files.
                    Dim n = logUsed
                    Do
                        moves(f.LogicalName) = SqlTarget.CombineHostPath(dir, targetDbName & "_log" & If(n = 0, "", n.ToString()) & ".ldf")
                        n += 1
                    Loop Until taken.Add(moves(f.LogicalName))
                End If
                logUsed += 1
            End If
        Next
        Return moves
    End Function

    ''' <summary>
    ''' RESTORE DATABASE from a host path with REPLACE and the planned MOVE
    ''' clauses. An existing database is put into SINGLE_USER first and is
    ''' returned to MULTI_USER afterwards, whether or not the restore succeeded.
    ''' </summary>
    Public Shared Sub Restore(target As SqlTarget, database As String, hostPath As String,
                              moves As Dictionary(Of String, String), dbExists As Boolean,
                              log As RunLog, Optional progress As Action(Of Integer) = Nothing)
        Using cn = target.Open("master")
            AddHandler cn.InfoMessage, Sub(s, e)
                                           For Each err As SqlError In e.Errors
                                               Dim pct = ParsePercent(err.Message)
                                               If pct >= 0 Then
                                                   If progress IsNot Nothing Then progress(pct)
                                               Else
                                                   log.Info("  " & err.Message)
                                               End If
                                           Next
                                       End Sub
            ' ROLLBACK IMMEDIATE rolls back and disconnects other sessions so RESTORE can get
            ' exclusive use. This connection is on master, so it does not hold the database
            ' itself.
            If dbExists Then
                Dim singleUser = "ALTER DATABASE " & SqlTarget.Bracket(database) & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE"
                log.Sql(singleUser)
                Using cmd = cn.CreateCommand()
                    cmd.CommandTimeout = 0
                    cmd.CommandText = singleUser
                    cmd.ExecuteNonQuery()
                End Using
            End If
            Dim moveClauses = String.Join(", ", moves.Select(
                Function(kv) "MOVE N'" & kv.Key.Replace("'", "''") & "' TO N'" & kv.Value.Replace("'", "''") & "'"))
            Dim sql = "RESTORE DATABASE " & SqlTarget.Bracket(database) & " FROM DISK = @path WITH REPLACE, CHECKSUM, STATS = 5" &
                      If(moveClauses <> "", ", " & moveClauses, "")
            log.Sql(sql.Replace("@path", "'" & hostPath & "'"))
            Try
                Using cmd = cn.CreateCommand()
                    cmd.CommandTimeout = 0
                    cmd.CommandText = sql
                    cmd.Parameters.AddWithValue("@path", hostPath)
                    cmd.ExecuteNonQuery()
                End Using
            Finally
                Try
                    Using cmd = cn.CreateCommand()
                        cmd.CommandTimeout = 0
                        ' DB_ID guards the case where the restore failed and the database does not
                        ' exist. Errors here are only logged, so they do not hide the restore's
                        ' own exception.
                        cmd.CommandText = "IF DB_ID(@db) IS NOT NULL ALTER DATABASE " & SqlTarget.Bracket(database) & " SET MULTI_USER"
                        cmd.Parameters.AddWithValue("@db", database)
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    log.Warn("Could not return " & database & " to MULTI_USER: " & ex.Message)
                End Try
            End Try
        End Using
        ' This is reached only when the restore statement did not throw.
        log.Ok("RESTORE of " & database & " complete")
    End Sub

    ''' <summary>
    ''' After a restore: set the owner to sa, optionally TRUSTWORTHY ON, re-link
    ''' orphaned database users to logins of the same name, and warn when the
    ''' preferred login has no user in the database.
    ''' </summary>
    Public Shared Sub PostRestoreFixups(target As SqlTarget, database As String, wantTrustworthy As Boolean,
                                        preferredLogin As String, log As RunLog)
        Using cn = target.Open("master")
            Try
                ' A failure to change the owner is only a warning, and the remaining fixups still
                ' run.
                Dim owner = "ALTER AUTHORIZATION ON DATABASE::" & SqlTarget.Bracket(database) & " TO [sa]"
                log.Sql(owner)
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = owner
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                log.Warn("Could not set database owner to sa: " & ex.Message)
            End Try
            If wantTrustworthy Then
                Try
                    Dim trust = "ALTER DATABASE " & SqlTarget.Bracket(database) & " SET TRUSTWORTHY ON"
                    log.Sql(trust)
                    Using cmd = cn.CreateCommand()
                        cmd.CommandText = trust
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    log.Warn("Could not set TRUSTWORTHY ON: " & ex.Message)
                End Try
            End If
        End Using

        ' This connection is opened on the restored database, because the principals queried below
        ' are per-database.
        Using cn = target.Open(database)
            Dim orphans As New List(Of String)
            Using cmd = cn.CreateCommand()
                ' Orphans are SQL (S) and Windows (U) users whose SID matches no server login.
                ' authentication_type <> 0 leaves out users created without a login, and the
                ' built-in users are excluded by name.
                cmd.CommandText = "SELECT dp.name FROM sys.database_principals dp LEFT JOIN sys.server_principals sp ON sp.sid = dp.sid " &
                                  "WHERE dp.type IN ('S','U') AND dp.authentication_type <> 0 AND sp.sid IS NULL " &
                                  "AND dp.name NOT IN ('dbo','guest','INFORMATION_SCHEMA','sys')"
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        orphans.Add(SqlTarget.Str(rdr(0)))
                    End While
                End Using
            End Using
            For Each user In orphans
                Dim hasLogin As Boolean
                Using cmd = cn.CreateCommand()
                    ' The login is matched by name, not SID. ALTER USER ... WITH LOGIN then points
                    ' the user at that login's SID.
                    cmd.CommandText = "SELECT COUNT(*) FROM sys.server_principals WHERE name = @n"
                    cmd.Parameters.AddWithValue("@n", user)
                    hasLogin = CInt(cmd.ExecuteScalar()) > 0
                End Using
                If hasLogin Then
                    Dim relink = "ALTER USER " & SqlTarget.Bracket(user) & " WITH LOGIN = " & SqlTarget.Bracket(user)
                    log.Sql(relink)
                    Try
                        Using cmd = cn.CreateCommand()
                            cmd.CommandText = relink
                            cmd.ExecuteNonQuery()
                        End Using
                        log.Ok("Re-linked orphaned user " & user & " to its login")
                    Catch ex As Exception
                        log.Warn("Could not re-link user " & user & ": " & ex.Message)
                    End Try
                Else
                    ' Nothing is created for these users. They are only reported.
                    log.Warn("Database user '" & user & "' has no matching login on this server. Create the login (CREATE LOGIN [" &
                             user & "] ...) and run ALTER USER [" & user & "] WITH LOGIN = [" & user & "].")
                End If
            Next
            ' The preferred login is checked only when it was not already among the orphans. It is
            ' compared against database user names.
            If Not String.IsNullOrWhiteSpace(preferredLogin) AndAlso
               Not orphans.Any(Function(o) String.Equals(o, preferredLogin, StringComparison.OrdinalIgnoreCase)) Then
                Using cmd = cn.CreateCommand()
                    cmd.CommandText = "SELECT COUNT(*) FROM sys.database_principals WHERE name = @n"
                    cmd.Parameters.AddWithValue("@n", preferredLogin)
                    If CInt(cmd.ExecuteScalar()) = 0 Then
                        log.Warn("The NotifyMe login '" & preferredLogin & "' from the registry has no user in " & database &
                                 ". NotifyMe may not connect until one is created.")
                    End If
                End Using
            End If
        End Using
    End Sub

    ''' <summary>
    ''' CREATE DATABASE with the server's defaults.
    ''' </summary>
    Public Shared Sub CreateEmptyDatabase(target As SqlTarget, database As String, log As RunLog)
        Dim sql As String = "CREATE DATABASE " & SqlTarget.Bracket(database)
        log.Sql(sql)
        Using cn = target.Open("master")
            Using cmd = cn.CreateCommand()
                cmd.CommandTimeout = 0
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        End Using
        log.Ok("Created empty database " & database)
    End Sub

    ''' <summary>
    ''' "35 percent processed." gives 35. A message that does not start with a number followed by
    ''' "percent processed" gives -1.
    ''' </summary>
    Private Shared Function ParsePercent(message As String) As Integer
        Dim m = Regex.Match(message, "^(\d+) percent processed")
        Return If(m.Success, Integer.Parse(m.Groups(1).Value), -1)
    End Function
End Class
