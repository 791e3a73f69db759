Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Net
Imports Microsoft.Win32
Imports NMDbTransfer

''' <summary>Whole-database extract and native load against the SQL Server stand-in.</summary>
<Collection("StandIn")>
Public Class NativeTests
    ''' <summary>
    ''' One fixture instance is shared by every test in the "StandIn" collection, so databases,
    ''' packages and registry values made by one test are still there for the next; each test
    ''' therefore uses its own package and database names.
    ''' </summary>
    Private ReadOnly _f As StandInFixture

    Public Sub New(f As StandInFixture)
        _f = f
    End Sub

    ''' <summary>
    ''' Extracts both databases as native backups into a fresh package under the fixture's data
    ''' directory. The CLI output is the assertion message, so a failed extract shows why. Callers
    ''' get the package path back.
    ''' </summary>
    Private Function WholePackage(name As String) As String
        Dim pkg = _f.NewPackage(name)
        Dim r = _f.Cli("extract", "--mode", "whole", "--out", pkg)
        Assert.True(r.Item1 = 0, r.Item2)
        Return pkg
    End Function

    <Fact>
    Public Sub ExtractWhole_PacksEachBackupWithItsFilesAndChecksum()
        Dim pkg = WholePackage("whole")
        Dim m = Loader.ReadManifest(pkg)
        ' The manifest keeps the live database first and the archive second, and tests below rely
        ' on Databases(0) being the live one.
        Assert.Equal({"NotifyMe", "NotifyMeArchive"}, m.Databases.Select(Function(d) d.Name).ToArray())
        Dim live = m.Databases(0)
        Assert.Equal("databases/NotifyMe/NotifyMe.bak", live.BackupEntry)
        ' The logical files are listed data first, then log, which is the order PlanMoves receives
        ' them in on load.
        Assert.Equal({"D", "L"}, live.LogicalFiles.Select(Function(f) f.Type).ToArray())
        Using z = ZipFile.OpenRead(pkg)
            ' The checksum is recomputed from the zip entry itself and compared with the
            ' manifest's entry for the same path, so the manifest records the hash of the bytes
            ' actually packed.
            Assert.Equal(TableExporter.HashEntry(z.GetEntry(live.BackupEntry)), m.Entries.Single(Function(e) e.Path = live.BackupEntry).Sha256)
        End Using
        ' No "NMDbTransfer_NotifyMe*" file may remain in the server's Backup folder once the
        ' backups have been copied into the package.
        Assert.Empty(Directory.GetFiles(Path.Combine(_f.DataDir, "Backup"), "NMDbTransfer_NotifyMe*"))
    End Sub

    <Fact>
    Public Sub NativeLoad_OverExistingKeepsTheTargetsMachineConfiguration()
        ' The Finally block removes the registry key, so archiving values written here cannot
        ' change what RegistryDiscovery.Read returns in other tests.
        Try
            Using log As New RunLog("test")
                ' Archiving values are written to the 64-bit view before the extract. The 77
                ' passed here is the LastArchivedPK that the next assertion expects in the
                ' manifest, which shows the extract reads these values from the registry.
                RegistryDiscovery.WriteArchiving(RegistryView.Registry64, "NotifyMeArchive", 6, 77, #3/1/2021#, log)
            End Using
            Dim pkg = WholePackage("native")
            Assert.Equal(77L, Loader.ReadManifest(pkg).Archiving.LastArchivedPK)
            Dim names = {"--package", pkg, "--live-name", "NatCopy", "--archive-name", "NatArc"}
            ' The first load creates NatCopy and NatArc from the backups. The data file lands
            ' under the server's /Data folder with the new database name, and the registry ends up
            ' naming NatArc as the archiving database.
            Dim r = _f.Cli({"load"}.Concat(names).ToArray())
            Assert.True(r.Item1 = 0, r.Item2)
            Assert.Equal(4L, CLng(_f.Scalar("NatCopy", "SELECT COUNT_BIG(*) FROM [MessageDatas]")))
            Assert.EndsWith("/Data/NatCopy.mdf", _f.Target().GetDatabaseInfo("NatCopy").Files(0).PhysicalName)
            Assert.True(_f.Target().GetDatabaseInfo("NatArc").Exists)
            Assert.Equal("NatArc", RegistryDiscovery.Read().ArchivingDatabase)

            ' A row added only on the target stands for machine-specific configuration. Both the
            ' plan and the real reload must report and keep the target's 3 NMConnections rows
            ' instead of taking the package's rows.
            _f.Scalar("NatCopy", "INSERT INTO NMConnections (Host) VALUES (N'target-pc:7000')")
            Dim plan = _f.Cli({"load", "--plan"}.Concat(names).ToArray())
            Assert.Contains("NMConnections: target keeps 3 rows", plan.Item2)
            r = _f.Cli({"load"}.Concat(names).ToArray())
            Assert.True(r.Item1 = 0, r.Item2)
            Assert.Contains("Machine config re-applied: NMConnections (3 rows)", r.Item2)
            Assert.Contains("target-pc:7000", _f.Column("NatCopy", "SELECT Host FROM NMConnections"))
            ' Exactly one pre-load backup of NatCopy exists after both loads, and it was made
            ' before the reload overwrote the database.
            Assert.Single(Directory.GetFiles(Path.Combine(_f.DataDir, "Backup"), "NMDbTransfer_PRELOAD_NatCopy_*"))
        Finally
            ' Passing False makes the delete a no-op when the key is already gone.
            Registry.LocalMachine.DeleteSubKeyTree(RegistryDiscovery.KeyPath, False)
        End Try
    End Sub

    <Fact>
    Public Sub NativeLoad_RefusesOpenSessionsWithoutForceAndAnAlteredPackage()
        Dim pkg = WholePackage("sessions")
        Dim names = {"load", "--package", pkg, "--live-name", "SesCopy", "--no-archive"}
        Assert.Equal(0, _f.Cli(names).Item1)
        ' Pooling is off, so this connection is a real session on SesCopy until the Using block
        ' disposes it. Its application name is the one the session check reports.
        Dim other As New SqlConnectionStringBuilder(_f.Target().ConnectionString("SesCopy")) With {.ApplicationName = "NotifyMe Client", .Pooling = False}
        Using o As New SqlConnection(other.ConnectionString)
            o.Open()
            ' While the session is open a plain load exits 1, and the same load with --force
            ' succeeds.
            Dim r = _f.Cli(names)
            Assert.Equal(1, r.Item1)
            Assert.Contains("connection(s) are still open", r.Item2)
            Assert.Equal(0, _f.Cli(names.Concat({"--force"}).ToArray()).Item1)
        End Using

        ' The last byte of the backup entry is flipped (XOR with &HFF always changes it) and the
        ' entry is rewritten. The manifest's checksum is left as it was, so it no longer matches
        ' the packed bytes.
        Using z = ZipFile.Open(pkg, ZipArchiveMode.Update)
            Dim e = z.GetEntry("databases/NotifyMe/NotifyMe.bak")
            Dim bytes As Byte()
            Using s = e.Open(), ms As New MemoryStream()
                s.CopyTo(ms) : bytes = ms.ToArray()
            End Using
            bytes(bytes.Length - 1) = CByte(bytes(bytes.Length - 1) Xor &HFF)
            e.Delete()
            Using s = z.CreateEntry("databases/NotifyMe/NotifyMe.bak").Open()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End Using
        ' The checksum is checked before any database is made: the load fails and NeverMade must
        ' not exist afterwards.
        Dim bad = _f.Cli("load", "--package", pkg, "--live-name", "NeverMade", "--no-archive")
        Assert.Equal(1, bad.Item1)
        Assert.Contains("Checksum mismatch on databases/NotifyMe/NotifyMe.bak", bad.Item2)
        Assert.False(_f.Target().GetDatabaseInfo("NeverMade").Exists)
    End Sub

    <Fact>
    Public Sub NativeLoad_OntoAnotherServerRelinksOrReportsOrphanedUsersAndRefusesDowngrade()
        Dim pkg = WholePackage("orphans")
        ' A second server on a free port reports version 15.0.2000.5. RunProgram is called
        ' directly because Cli would point the load at the fixture's own server.
        Dim other = SqlServerStandIn.Program.Start({"--port", "0", "--sa-password", StandInFixture.Password, "--data", Path.Combine(_f.DataDir, "other"), "--instance", "OTHER", "--version", "15.0.2000.5"})
        Try
            Dim server = "127.0.0.1," & CType(other.LocalEndpoint, IPEndPoint).Port
            Dim load = {"load", "--package", pkg, "--no-archive", "--server", server, "--user", "sa", "--pass", StandInFixture.Password}
            ' Even --plan exits 1 when the target's version is older than the source's version
            ' recorded in the package.
            Dim r = StandInFixture.RunProgram(load.Concat({"--plan"}).ToArray())
            Assert.Equal(1, r.Item1)
            Assert.Contains("is older than the source 16.0.1000.6", r.Item2)
        Finally
            ' The older server is stopped before a new one starts on the same data directory and
            ' instance name.
            other.Stop()
        End Try
        ' Without --version this server is accepted. The first load restores the database but
        ' finds no 'nmuser' login, and it reports the orphan while still exiting 0.
        other = SqlServerStandIn.Program.Start({"--port", "0", "--sa-password", StandInFixture.Password, "--data", Path.Combine(_f.DataDir, "other"), "--instance", "OTHER"})
        Try
            Dim server = "127.0.0.1," & CType(other.LocalEndpoint, IPEndPoint).Port
            Dim load = {"load", "--package", pkg, "--no-archive", "--server", server, "--user", "sa", "--pass", StandInFixture.Password}
            Dim r = StandInFixture.RunProgram(load)
            Assert.True(r.Item1 = 0, r.Item2)
            Assert.Contains("Database user 'nmuser' has no matching login on this server", r.Item2)
            ' Once the login exists, a forced reload over the existing database must re-link the
            ' orphaned user to it.
            Using c As New SqlConnection($"Server={server};User ID=sa;Password={StandInFixture.Password}"), cmd = c.CreateCommand()
                c.Open()
                cmd.CommandText = "CREATE LOGIN [nmuser] WITH PASSWORD = N'x'"
                cmd.ExecuteNonQuery()
            End Using
            r = StandInFixture.RunProgram(load.Concat({"--force"}).ToArray())
            Assert.True(r.Item1 = 0, r.Item2)
            Assert.Contains("Re-linked orphaned user nmuser to its login", r.Item2)
        Finally
            other.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub ServiceControl_ClosesNotifyMeProcesses()
        Dim exe = Path.Combine(_f.DataDir, "NotifyMe")
        Directory.CreateDirectory(_f.DataDir)
        ' A copy of /bin/sleep named NotifyMe gives a process with that name that runs for 60
        ' seconds unless something ends it.
        File.Copy("/bin/sleep", exe, True)
        Using p = Diagnostics.Process.Start(exe, "60"), log As New RunLog("test")
            Dim lines As New List(Of String)
            ' Lines are captured from the LineWritten event, so the assertions see exactly what
            ' CloseApplications logged.
            AddHandler log.LineWritten, Sub(l) lines.Add(l.Text)
            Call New ServiceControl(log).CloseApplications(0)
            ' The process must be gone within 5 seconds of CloseApplications returning. The log
            ' must name it by PID and end with "Applications closed".
            Assert.True(p.WaitForExit(5000))
            Assert.Contains($"Closing NotifyMe (PID {p.Id})", lines)
            Assert.Contains("Applications closed", lines)
        End Using
    End Sub

    <Fact>
    Public Sub Plan_WarnsOverTheExpressSizeLimit()
        Dim pkg = WholePackage("express")
        ' The manifest entry is replaced by a copy with the live database's size set to 20000 MB,
        ' which is above 10 GB. Nothing else in the package changes.
        Using z = ZipFile.Open(pkg, ZipArchiveMode.Update)
            Dim e = z.GetEntry("manifest.json")
            Dim m As PackageManifest
            Using sr As New StreamReader(e.Open()) : m = PackageManifest.FromJson(sr.ReadToEnd()) : End Using
            m.Databases(0).SizeMB = 20000
            e.Delete()
            Using sw As New StreamWriter(z.CreateEntry("manifest.json").Open()) : sw.Write(m.ToJson()) : End Using
        End Using
        Dim t = _f.Target()
        ' Probe fills Info first; EngineEdition is then overridden on this same object, and the
        ' warning asserted below shows the plan treats that value as Express.
        t.Probe()
        t.Info.EngineEdition = 4
        Using log As New RunLog("test")
            ' The Loader is built in-process, not through the CLI, so the plan sees the overridden
            ' Info. The size limit only adds a warning and leaves CanExecute true.
            Dim plan = New Loader(New Loader.Options With {.Target = t, .PackagePath = pkg, .LiveDatabaseName = "Expr", .LoadArchive = False}, log, Nothing, Threading.CancellationToken.None).BuildPlan()
            Assert.Contains(plan.Warnings, Function(w) w.Contains("exceeds the 10 GB SQL Server Express limit"))
            Assert.True(plan.CanExecute)
        End Using
    End Sub
End Class
