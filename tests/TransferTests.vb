Imports System.Data
Imports System.Data.SqlClient
Imports System.IO.Compression
Imports NMDbTransfer

''' <summary>The program's jobs against the SQL Server stand-in: connection, extract and load.</summary>
<Collection("StandIn")>
Public Class TransferTests
    Private ReadOnly _f As StandInFixture

    Public Sub New(f As StandInFixture)
        _f = f
    End Sub

    ''' <summary>
    ''' Single throws if the database is absent from the manifest. SingleOrDefault returns Nothing
    ''' when the table was not packed, which the Assert.Null checks rely on.
    ''' </summary>
    Private Shared Function Entry(m As PackageManifest, db As String, table As String) As PackageManifest.TableEntry
        Return m.Databases.Single(Function(d) d.Name = db).Tables.SingleOrDefault(Function(t) t.Name = table)
    End Function

    <Fact>
    Public Sub Connection_ProbeDatabasesAndShards()
        Dim t = _f.Target()
        ' Probe fills Info with the host, version and default paths. GetDatabaseInfo reports
        ' Exists False for a missing database instead of throwing.
        t.Probe()
        Assert.True(t.Info.IsLocalHost)
        Assert.Equal(16, t.Info.Major)
        Assert.Equal("SQL Server 2022", t.Info.VersionName)
        Assert.EndsWith("/Backup/", t.Info.DefaultBackupPath)
        Dim live = t.GetDatabaseInfo("NotifyMe")
        Assert.True(live.Exists)
        Assert.True(live.SizeMB > 0)
        Assert.Equal("SQL_Latin1_General_CP1_CI_AS", live.Collation)
        Assert.Equal("sa", live.Owner)
        Assert.Equal({"ROWS", "LOG"}, live.Files.Select(Function(x) x.TypeDesc).ToArray())
        Assert.False(t.GetDatabaseInfo("NoSuchDb").Exists)
        Using log As New RunLog("test")
            ' Discovery scans both databases and must find 4 shards. The sensor shard's start date
            ' and the call-archive kind are checked separately.
            Dim shards = ShardDiscovery.Discover(t, {"NotifyMe", "NotifyMeArchive"}, log)
            Dim sensor = shards.Single(Function(s) s.Table = "SensorDatas_202012312359")
            Assert.Equal(#11/1/2020#, sensor.RangeStart.Value)
            Assert.Equal(ShardDiscovery.ShardKind.CallArchive, shards.Single(Function(s) s.Table = "MD202101202106").Kind)
            Assert.Equal(4, shards.Count)
        End Using
        Dim wrong = _f.Target()
        wrong.Password = "bad"
        ' A wrong password makes Probe throw SqlException with the server's login-failed message.
        Assert.Contains("Login failed for user 'sa'", Assert.Throws(Of SqlException)(Sub() wrong.Probe()).Message)
    End Sub

    <Fact>
    Public Sub ListTablesAndActiveSessions()
        Dim t = _f.Target()
        Dim tables = t.ListUserTables("NotifyMe")
        Assert.Contains("MessageDatas", tables)
        ' The table list is sorted case-insensitively. Filtering it by ReportSubset.FactTables
        ' gives the three fact tables in that order.
        Assert.Equal(tables.OrderBy(Function(x) x, StringComparer.OrdinalIgnoreCase), tables)
        Assert.Equal({"MessageDatas", "SensorDatas", "WalkthroughRuns"}, tables.Where(Function(n) ReportSubset.FactTables.Any(Function(f) f.Item1 = n)).ToArray())
        Using own = t.Open("NotifyMeArchive")
            ' The test's own open connection is not counted. A second connection named "NotifyMe
            ' Client" is reported, and its description contains that name.
            Assert.Empty(t.ActiveSessions({"NotifyMeArchive"}))
            Dim other As New SqlConnectionStringBuilder(t.ConnectionString("NotifyMeArchive")) With {.ApplicationName = "NotifyMe Client"}
            Using o As New SqlConnection(other.ConnectionString)
                o.Open()
                Assert.Contains("NotifyMe Client", t.ActiveSessions({"NotifyMeArchive"}).Single())
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ExtractReports_TakesFactRowsInRangeLookupsWholeAndShardsByRange()
        Dim pkg = _f.NewPackage("reports")
        ' The range 2021-01-01 to 2021-07-01 selects which rows of each fact table and which
        ' shards go into the package.
        Dim r = _f.Cli("extract", "--mode", "reports", "--from", "2021-01-01", "--to", "2021-07-01", "--out", pkg)
        Assert.True(r.Item1 = 0, r.Item2)
        Dim m = Loader.ReadManifest(pkg)
        ' The in-range fact rows and their related rows are packed, and the lookup table Zones
        ' whole. SiteInfos is packed but flagged machine-specific.
        Assert.Equal(2L, Entry(m, "NotifyMe", "MessageDatas").RowCount)
        Assert.Equal(2L, Entry(m, "NotifyMe", "WalkthroughRunSteps").RowCount)
        Assert.Equal(2L, Entry(m, "NotifyMe", "Zones").RowCount)
        Assert.True(Entry(m, "NotifyMe", "SiteInfos").MachineSpecific)
        ' The sensor shard ending 2020-12-31 is outside the range and is left out, and
        ' NMConnections is never packed. The archive shard for the first half of 2021 contributes
        ' its 1 row.
        Assert.Null(Entry(m, "NotifyMe", "SensorDatas_202012312359"))
        Assert.Null(Entry(m, "NotifyMe", "NMConnections"))
        Assert.Equal(1L, Entry(m, "NotifyMeArchive", "MD202101202106").RowCount)
        ' The from date is stored as ISO text with a time part.
        Assert.Equal("2021-01-01T00:00:00", m.DateFrom)
        Using z = ZipFile.OpenRead(pkg)
            Assert.NotNull(z.GetEntry("databases/NotifyMe/schema.sql"))
            Assert.NotNull(z.GetEntry("databases/NotifyMe/tables/MessageDatas.nmdt"))
        End Using
    End Sub

    <Fact>
    Public Sub ExtractAllAndCustom()
        Dim all = _f.NewPackage("all")
        Assert.Equal(0, _f.Cli("extract", "--mode", "all", "--out", all).Item1)
        ' "all" mode packs 12 tables from the live database.
        Assert.Equal(12, Loader.ReadManifest(all).Databases(0).Tables.Count)
        Dim custom = _f.NewPackage("custom")
        Dim r = _f.Cli("extract", "--mode", "custom", "--tables", "Zones,Nope", "--no-archive", "--out", custom)
        Assert.Equal(0, r.Item1)
        ' A custom table that doesn't exist is skipped with a message, and the extract still exits
        ' 0.
        Assert.Contains("Custom table 'Nope' does not exist in NotifyMe - skipped", r.Item2)
        ' With --no-archive only the live database is packed. Its tables are listed as Zones, then
        ' SensorTables, then the shard, in exactly that order.
        Assert.Equal({"Zones", "SensorTables", "SensorDatas_202012312359"}, Loader.ReadManifest(custom).Databases.Single().Tables.Select(Function(t) t.Name).ToArray())
    End Sub

    <Fact>
    Public Sub TablePackage_PlansAndLoadsOntoNewThenExistingDatabase()
        Dim pkg = _f.NewPackage("tables")
        Assert.Equal(0, _f.Cli("extract", "--mode", "all", "--out", pkg).Item1)
        Dim names = {"--package", pkg, "--live-name", "TblCopy", "--archive-name", "TblArc"}
        ' The plan reports that TblCopy does not exist yet and will be created.
        Dim plan = _f.Cli({"load", "--plan"}.Concat(names).ToArray())
        Assert.True(plan.Item1 = 0, plan.Item2)
        Assert.Contains("-> TblCopy (will be created)", plan.Item2)
        ' The second pass loads over the databases the first pass made. Both passes must end with
        ' exactly 4 rows and no constraint-check failure, so reloading replaces rows instead of
        ' adding to them.
        For run = 1 To 2
            Dim r = _f.Cli({"load"}.Concat(names).ToArray())
            Assert.True(r.Item1 = 0, r.Item2)
            Assert.DoesNotContain("Constraint check failed", r.Item2)
            Assert.Equal(4L, CLng(_f.Scalar("TblCopy", "SELECT COUNT_BIG(*) FROM [MessageDatas]")))
        Next
        ' Identity values 100 to 103 and a NULL Cost come through unchanged, and the archive shard
        ' arrives in TblArc with 2 rows.
        Assert.Equal({CObj(100L), 101L, 102L, 103L}, _f.Column("TblCopy", "SELECT MessageData_ID FROM MessageDatas").ToArray())
        Assert.IsType(Of DBNull)(_f.Scalar("TblCopy", "SELECT Cost FROM MessageDatas WHERE MessageData_ID = 102"))
        Assert.Equal("Harbour View", _f.Scalar("TblCopy", "SELECT SiteName FROM SiteInfos"))
        Assert.Equal(2L, CLng(_f.Scalar("TblArc", "SELECT COUNT_BIG(*) FROM [MD202101202106]")))
        ' The identity was reseeded past the loaded rows, so a new row follows them.
        _f.Scalar("TblCopy", "INSERT INTO MessageDatas (Time_Received) VALUES ('2022-01-01')")
        ' The last loaded ID is 103, so the next identity value must be 104.
        Assert.Equal(104L, CLng(_f.Scalar("TblCopy", "SELECT MessageData_ID FROM MessageDatas WHERE Time_Received >= '2022-01-01'")))
    End Sub

    <Fact>
    Public Sub Plan_BlockedOnTheSourceItselfExitsOne()
        Dim pkg = _f.NewPackage("self")
        Assert.Equal(0, _f.Cli("extract", "--mode", "all", "--no-archive", "--out", pkg).Item1)
        ' Without target names the plan lands on the source databases themselves, so it is blocked
        ' and exits 1. --source-is-clone lifts the block.
        Dim r = _f.Cli("load", "--plan", "--package", pkg)
        Assert.Equal(1, r.Item1)
        Assert.Contains("BLOCKED: The package's server name", r.Item2)
        Assert.Equal(0, _f.Cli("load", "--plan", "--package", pkg, "--source-is-clone").Item1)
    End Sub

    <Fact>
    Public Sub TableImporter_ChecksForeignKeysDeclaredRowCountsAndComputedColumns()
        Dim t = _f.Target()
        Using log As New RunLog("test")
            NativeBackup.CreateEmptyDatabase(t, "FkRules", log)
            Using c = t.Open("FkRules")
                ' C holds one row referencing P's single row and one NULL row, under a checked
                ' foreign key.
                For Each stmt In {"CREATE TABLE [P] ([Id] [int] NOT NULL)", "CREATE TABLE [C] ([PId] [int] NULL)", "INSERT INTO [P] ([Id]) VALUES (1)", "INSERT INTO [C] ([PId]) VALUES (1), (NULL)",
                                 "ALTER TABLE [C] WITH CHECK ADD CONSTRAINT [FK_C_P] FOREIGN KEY ([PId]) REFERENCES [P] ([Id])"}
                    Using cmd = c.CreateCommand() : cmd.CommandText = stmt : cmd.ExecuteNonQuery() : End Using
                Next
            End Using
            Dim imp As New TableImporter(t, "FkRules", log)
            ' Emptying P while constraints are disabled orphans C's reference. Re-enabling them
            ' must log exactly one warning instead of throwing, and P stays empty.
            imp.DisableConstraints({"C", "P"})
            imp.EmptyTable("P")
            imp.EnableConstraints({"C", "P"})
            Assert.Equal(1, log.WarnCount)
            Assert.Equal(0L, imp.CountRows("P"))

            Dim dt As New DataTable()
            dt.Columns.Add("Id", GetType(Integer))
            dt.Rows.Add(1)
            Using ms As New MemoryStream()
                TableDataFile.Write(dt.CreateDataReader(), "P", ms)
                Dim bytes = ms.ToArray()
                ' One byte eight from the end of the written file is set to 2, and LoadTable must
                ' refuse the altered file with InvalidDataException.
                bytes(bytes.Length - 8) = 2
                Assert.Throws(Of InvalidDataException)(Function() imp.LoadTable("P", New MemoryStream(bytes)))
            End Using

            ' A column the target computes is left to it; one the target lacks is still refused.
            _f.Scalar("FkRules", "CREATE TABLE [Q] ([Id] [int] IDENTITY(1,1) NOT NULL, [Qty] [int] NOT NULL, [Twice] AS ([Qty]*(2)))")
            dt = New DataTable()
            dt.Columns.Add("Id", GetType(Integer))
            dt.Columns.Add("Qty", GetType(Integer))
            dt.Columns.Add("Twice", GetType(Integer))
            dt.Rows.Add(7, 3, 6)
            Using ms As New MemoryStream()
                TableDataFile.Write(dt.CreateDataReader(), "Q", ms)
                ' The load takes 1 row and keeps the file's identity value 7. Twice is left for
                ' the target to compute.
                Assert.Equal(1L, imp.LoadTable("Q", New MemoryStream(ms.ToArray())))
                Assert.Equal(3, CInt(_f.Scalar("FkRules", "SELECT Qty FROM Q WHERE Id = 7")))
                ' The stream is emptied and rewritten with an extra column Q lacks. The load must
                ' fail with a message naming the missing column.
                dt.Columns.Add("Gone", GetType(Integer))
                ms.SetLength(0)
                TableDataFile.Write(dt.CreateDataReader(), "Q", ms)
                Assert.Contains("lacks: Gone.", Assert.Throws(Of InvalidOperationException)(Function() imp.LoadTable("Q", New MemoryStream(ms.ToArray()))).Message)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SchemaScript_KeepsComputedColumnsAndIndexFilters()
        Dim t = _f.Target()
        Using log As New RunLog("test")
            NativeBackup.CreateEmptyDatabase(t, "SchemaFrom", log)
            NativeBackup.CreateEmptyDatabase(t, "SchemaTo", log)
            ' The source table has a persisted computed column and a filtered unique index on it,
            ' so both must survive scripting.
            _f.Scalar("SchemaFrom", "CREATE TABLE [Q] ([Id] [int] NOT NULL, [Qty] [int] NULL, [Twice] AS ([Qty]*(2)) PERSISTED)")
            _f.Scalar("SchemaFrom", "CREATE UNIQUE NONCLUSTERED INDEX [IX_Q_Twice] ON [Q] ([Twice] ASC) WHERE ([Qty] IS NOT NULL)")
            Dim script As String
            Using c = t.Open("SchemaFrom")
                script = SchemaScripter.BuildScript({New SchemaScripter(c).Script("Q")})
            End Using
            Using c = t.Open("SchemaTo")
                ' The script from SchemaFrom is run on the empty SchemaTo, and the copy is
                ' scripted again to compare.
                SchemaScripter.RunScript(c, script, log)
                Dim copy = New SchemaScripter(c).Script("Q")
                Assert.Contains("[Twice] AS ([Qty]*(2)) PERSISTED", copy.CreateSql)
                ' Columns lists only the stored columns Id and Qty. The computed Twice appears
                ' only in CreateSql, and the index keeps its WHERE filter and ends with a
                ' semicolon.
                Assert.Equal({"Id", "Qty"}, copy.Columns)
                Assert.Equal("CREATE UNIQUE NONCLUSTERED INDEX [IX_Q_Twice] ON [Q] ([Twice] ASC) WHERE ([Qty] IS NOT NULL);", copy.IndexSql.Single())
            End Using
        End Using
    End Sub
End Class
