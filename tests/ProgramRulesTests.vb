Imports System.Data
Imports Microsoft.Win32
Imports NMDbTransfer

''' <summary>The rules the program's jobs rest on, without a server.</summary>
Public Class ProgramRulesTests

    ''' <summary>
    ''' The values are chosen so a lossy round trip fails: 9000000000 does not fit in an Int32, 12.5
    ''' has a fraction, and each nested list holds one item. ParseIso returns Nothing for both empty
    ''' and unparseable text.
    ''' </summary>
    <Fact>
    Public Sub Manifest_RoundTripsThroughJsonWithNestedListsAndArchiving()
        Dim m As New PackageManifest With {.SiteName = "Site", .Mode = PackageManifest.PackageMode.WholeDatabase.ToString(),
            .DateFrom = PackageManifest.IsoDate(#1/2/2020#), .CreatedUtc = PackageManifest.IsoNow(),
            .Archiving = New PackageManifest.ArchivingValues With {.Present = True, .LastArchivedPK = 9000000000L, .ArchivePeriodMonths = 6, .LastArchivedDate = "2021-01-01T00:00:00"}}
        Dim de As New PackageManifest.DatabaseEntry With {.Name = "NotifyMe", .Role = "Live", .SizeMB = 12.5}
        de.LogicalFiles.Add(New PackageManifest.LogicalFile With {.LogicalName = "NotifyMe", .Type = "D"})
        de.Tables.Add(New PackageManifest.TableEntry With {.Name = "MessageDatas", .RowCount = 3, .HasIdentity = True})
        de.Triggers.Add("MessageDatas.trg")
        m.Databases.Add(de)
        m.Entries.Add(New PackageManifest.FileEntry With {.Path = "databases/NotifyMe/schema.sql", .Sha256 = "ab", .Bytes = 5})

        Dim r = PackageManifest.FromJson(m.ToJson())
        Assert.Equal(PackageManifest.PackageMode.WholeDatabase, r.ModeEnum)
        Assert.Equal(#1/2/2020#, PackageManifest.ParseIso(r.DateFrom).Value)
        Assert.Equal(9000000000L, r.Archiving.LastArchivedPK)
        Assert.True(r.Archiving.Present)
        Dim rd = r.Databases.Single()
        Assert.Equal(12.5, rd.SizeMB)
        Assert.Equal("D", rd.LogicalFiles.Single().Type)
        Assert.True(rd.Tables.Single().HasIdentity)
        Assert.Equal("MessageDatas.trg", rd.Triggers.Single())
        Assert.Equal(5L, r.Entries.Single().Bytes)
        Assert.Null(PackageManifest.ParseIso(""))
        Assert.Null(PackageManifest.ParseIso("yesterday"))
    End Sub

    ''' <summary>
    ''' Both registry views are cleared because Read can find the key in either one (the found view
    ''' is returned in View). Passing False ignores a missing key.
    ''' </summary>
    Private Shared Sub ClearRegistry()
        For Each v In {RegistryView.Registry64, RegistryView.Registry32}
            RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, v).DeleteSubKeyTree(RegistryDiscovery.KeyPath, False)
        Next
    End Sub

    <Fact>
    Public Sub RegistryDiscovery_ReadsWrittenValuesAndReportsAnUndecryptablePassword()
        ' The test starts from an empty registry, so Found must be False before anything is
        ' written.
        ClearRegistry()
        Assert.False(RegistryDiscovery.Read().Found)
        Try
            ' Values are written through Registry.LocalMachine's default view, and Read must still
            ' find them.
            Dim k = Registry.LocalMachine.CreateSubKey(RegistryDiscovery.KeyPath)
            k.SetValue("ServerName", "127.0.0.1,1433")
            k.SetValue("Database", "NotifyMe")
            k.SetValue("UserId", "nmuser")
            k.SetValue("SiteName", "Site A")
            ' The password is stored encrypted with the site name "Site A" as one of its inputs,
            ' and Read must decrypt it back to "pw" with an empty PasswordError.
            k.SetValue("Password", ALTEVIA.SolvoTra.EncryptAsByte("pw", "", "Site A"))
            Dim s = RegistryDiscovery.Read()
            Assert.True(s.Found)
            Assert.Equal("127.0.0.1,1433", s.ServerName)
            Assert.Equal("nmuser", s.UserId)
            Assert.Equal("pw", s.Password)
            Assert.Equal("", s.PasswordError)
            Assert.False(s.ArchivingKeyFound)

            Using log As New RunLog("test")
                ' The archiving values go to the same view Read found the key in. Read returns
                ' them, and the date comes back to the second.
                RegistryDiscovery.WriteArchiving(s.View, "Arc", 6, 42, #5/6/2022 7:08:09 AM#, log)
            End Using
            ' Changing SiteName alone makes the stored password undecryptable. Read must then give
            ' an empty Password and a non-empty PasswordError instead of throwing.
            k.SetValue("SiteName", "Site B")
            s = RegistryDiscovery.Read()
            Assert.True(s.ArchivingKeyFound)
            Assert.Equal("Arc", s.ArchivingDatabase)
            Assert.Equal(42L, s.LastArchivedPK)
            Assert.Equal(#5/6/2022 7:08:09 AM#, s.LastArchivedDate)
            Assert.Equal("", s.Password)
            Assert.NotEqual("", s.PasswordError)
        Finally
            ClearRegistry()
        End Try
    End Sub

    <Fact>
    Public Sub IsValidCatalogName_AcceptsIdentifiersOnly()
        ' Names may start with a letter or underscore. Empty or Nothing names are refused, as are
        ' names with brackets, semicolons or spaces, names starting with a digit, and a
        ' 129-character name.
        Assert.True(RegistryDiscovery.IsValidCatalogName("NotifyMeArchive"))
        Assert.True(RegistryDiscovery.IsValidCatalogName("_x1"))
        Assert.False(RegistryDiscovery.IsValidCatalogName(""))
        Assert.False(RegistryDiscovery.IsValidCatalogName(Nothing))
        Assert.False(RegistryDiscovery.IsValidCatalogName("a]; DROP DATABASE x"))
        Assert.False(RegistryDiscovery.IsValidCatalogName("1abc"))
        Assert.False(RegistryDiscovery.IsValidCatalogName(New String("a"c, 129)))
    End Sub

    <Fact>
    Public Sub ReportSubset_WhereForAndRangeClause()
        ' With both dates the clause is a half-open range: inclusive at @dateFrom and exclusive at
        ' @dateTo. A missing bound drops its half, and with no dates at all the clause is empty.
        Assert.Equal("[t] >= @dateFrom AND [t] < @dateTo", ReportSubset.RangeClause("t", #1/1/2020#, #1/1/2021#))
        Assert.Equal("[t] < @dateTo", ReportSubset.RangeClause("t", Nothing, #1/1/2021#))
        Assert.Equal("", ReportSubset.RangeClause("t", Nothing, Nothing))
        Dim p As New ReportSubset.TablePlan With {.DateColumn = "Time_Received"}
        ' WhereFor builds its clause on the plan's DateColumn. A WhereOverride replaces the clause
        ' whatever the dates are, and a lookup plan always gets an empty clause, so lookups are
        ' taken whole.
        Assert.Equal("", ReportSubset.WhereFor(p, Nothing, Nothing))
        Assert.Equal("[Time_Received] >= @dateFrom", ReportSubset.WhereFor(p, #1/1/2020#, Nothing))
        p.WhereOverride = "x = 1"
        Assert.Equal("x = 1", ReportSubset.WhereFor(p, #1/1/2020#, Nothing))
        Assert.Equal("", ReportSubset.WhereFor(New ReportSubset.TablePlan With {.IsLookup = True}, #1/1/2020#, #1/1/2021#))
    End Sub

    <Fact>
    Public Sub Shard_IntersectsAtItsBounds()
        ' This shard covers 1/1/2023 to 7/1/2023 with both ends inclusive. A from date exactly at
        ' RangeEnd still intersects, but one a minute later does not; likewise a to date exactly
        ' at RangeStart does. Nothing means no bound on that side.
        Dim s As New ShardDiscovery.Shard With {.RangeStart = #1/1/2023#, .RangeEnd = #7/1/2023#}
        Assert.True(s.Intersects(#7/1/2023#, Nothing))
        Assert.False(s.Intersects(#7/1/2023 12:01:00 AM#, Nothing))
        Assert.True(s.Intersects(Nothing, #1/1/2023#))
        Assert.False(s.Intersects(Nothing, #12/31/2022#))
        Assert.True(s.Intersects(Nothing, Nothing))
        ' An unregistered shard, with only the end from its name, is ruled out by that end.
        Assert.False(New ShardDiscovery.Shard With {.RangeEnd = #1/1/2000#}.Intersects(#1/1/2020#, Nothing))
        ' A shard with only an end still intersects when the from date falls before that end.
        Assert.True(New ShardDiscovery.Shard With {.RangeEnd = #1/1/2000#}.Intersects(#12/1/1999#, Nothing))
    End Sub

    <Fact>
    Public Sub NativeBackup_PlanMovesReusesExistingFilesThenNewNames()
        ' The server defaults are the fallback directories for a database that does not exist yet:
        ' data files go to DefaultDataPath, the log to DefaultLogPath.
        Dim info As New SqlTarget.ServerInfo With {.DefaultDataPath = "/data/", .DefaultLogPath = "/log/"}
        Dim files = {New NativeBackup.BackupFileInfo With {.LogicalName = "NM", .Type = "D"},
                     New NativeBackup.BackupFileInfo With {.LogicalName = "NM2", .Type = "D"},
                     New NativeBackup.BackupFileInfo With {.LogicalName = "NM_log", .Type = "L"}}
        ' For a new database, the first data file is named after the database, later data files
        ' get _1, _2 and so on, and the log file gets _log.ldf.
        Dim fresh = NativeBackup.PlanMoves(files, New SqlTarget.DatabaseInfo With {.Exists = False}, "New", info)
        Assert.Equal("/data/New.mdf", fresh("NM"))
        Assert.Equal("/data/New_1.mdf", fresh("NM2"))
        Assert.Equal("/log/New_log.ldf", fresh("NM_log"))

        ' For an existing database, the data file's path is reused even though its logical name
        ' differs from the backup's ("Other" and NM); the log is matched by its logical name. The
        ' second data file gets a new _1 name in the directory of the reused file.
        Dim existing As New SqlTarget.DatabaseInfo With {.Exists = True}
        existing.Files.Add(New SqlTarget.DbFile With {.LogicalName = "Other", .PhysicalName = "/srv/db/Old.mdf", .TypeDesc = "ROWS"})
        existing.Files.Add(New SqlTarget.DbFile With {.LogicalName = "NM_log", .PhysicalName = "/srv/log/Old_log.ldf", .TypeDesc = "LOG"})
        Dim over = NativeBackup.PlanMoves(files, existing, "Old", info)
        Assert.Equal("/srv/db/Old.mdf", over("NM"))
        ' CombineHostPath builds the expected path the way the planner joins directory and file
        ' name on the server host.
        Assert.Equal(SqlTarget.CombineHostPath("/srv/db", "Old_1.mdf"), over("NM2"))
        Assert.Equal("/srv/log/Old_log.ldf", over("NM_log"))

        ' The existing data file is claimed by name by the second backup file, so the first gets a
        ' new path that is not the claimed one.
        Dim claimed As New SqlTarget.DatabaseInfo With {.Exists = True}
        claimed.Files.Add(New SqlTarget.DbFile With {.LogicalName = "NM2", .PhysicalName = "/data/Old.mdf", .TypeDesc = "ROWS"})
        ' NM2 takes /data/Old.mdf because its logical name matches. NM would otherwise reuse the
        ' same file, so it gets /data/Old_1.mdf instead.
        Dim apart = NativeBackup.PlanMoves(files, claimed, "Old", info)
        Assert.Equal("/data/Old_1.mdf", apart("NM"))
        Assert.Equal("/data/Old.mdf", apart("NM2"))
    End Sub

    <Fact>
    Public Sub TableDataFile_RoundTripsEveryTypeCodeAndNulls()
        ' One value of each type TableDataFile writes; the last, a Char at index 14, checks that
        ' Char keeps its own type code. The second row has DBNull in every column.
        Dim values As Object() = {True, CByte(7), CShort(-3), 42, 9000000000L, 1.5F, 2.25, 123.4567D, #3/4/2021 5:06:07 AM#,
            New DateTimeOffset(2021, 3, 4, 5, 6, 7, TimeSpan.FromHours(10)), TimeSpan.FromMinutes(90), Guid.NewGuid(), "héllo", New Byte() {1, 2, 0}, "x"c}
        Dim dt As New DataTable()
        For i = 0 To values.Length - 1
            dt.Columns.Add("c" & i, values(i).GetType())
        Next
        dt.Rows.Add(values)
        dt.Rows.Add(values.Select(Function(v) CObj(DBNull.Value)).ToArray())
        Using ms As New MemoryStream()
            ' Write returns the number of rows written (2 here). The stream is rewound before
            ' reading it back.
            Assert.Equal(2L, TableDataFile.Write(dt.CreateDataReader(), "T", ms))
            ms.Position = 0
            Using r As New TableDataFile.TableDataReader(ms)
                Assert.Equal("T", r.TableName)
                Assert.Equal(CByte(TableDataFile.TypeCode.Char), CByte(r.Columns(14).Code))
                Assert.True(r.Read())
                For i = 0 To values.Length - 1
                    Assert.Equal(values(i), r.GetValue(i))
                Next
                Assert.True(r.Read())
                Assert.True(Enumerable.Range(0, values.Length).All(Function(i) r.IsDBNull(i)))
                ' After the last row Read returns False. DeclaredRowCount, read after the end,
                ' must agree with the rows written.
                Assert.False(r.Read())
                Assert.Equal(2L, r.DeclaredRowCount)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub SchemaScripter_BuildScriptGuardsEveryStatement()
        ' The table name holds an apostrophe, and its CREATE statement holds a blank line, to test
        ' quoting and re-indenting.
        Dim s As New SchemaScripter.TableSchema With {.Name = "O'Brien", .CreateSql = "CREATE TABLE [dbo].[O'Brien] (" & vbCrLf & vbCrLf & "[Id] int)"}
        s.IndexSql.Add("CREATE NONCLUSTERED INDEX [IX_a] ON [dbo].[O'Brien] ([Id])")
        s.ForeignKeySql.Add("ALTER TABLE [dbo].[O'Brien] WITH NOCHECK ADD CONSTRAINT [FK_a] FOREIGN KEY ([Id]) REFERENCES [dbo].[P] ([Id])")
        s.TriggerSql.Add("CREATE TRIGGER [tr'x] ON [dbo].[O'Brien] AFTER INSERT AS SELECT 'a'")
        s.TriggerSql.Add("DISABLE TRIGGER [tr'x] ON [dbo].[O'Brien]")
        s.TriggerNames.Add("tr'x")
        Dim script = SchemaScripter.BuildScript({s})
        ' Quotes are doubled inside N'' literals, while bracketed names keep a single quote. The
        ' blank line is dropped and the body is indented four spaces inside BEGIN/END. Line
        ' endings are normalized before the comparison.
        Assert.Contains("IF OBJECT_ID(N'dbo.O''Brien', N'U') IS NULL" & vbCrLf & "BEGIN" & vbCrLf & "    CREATE TABLE [dbo].[O'Brien] (" & vbCrLf & "    [Id] int)" & vbCrLf & "END" & vbCrLf & "GO", script.Replace(Environment.NewLine, vbCrLf))
        Assert.Contains("WHERE name = N'IX_a' AND object_id = OBJECT_ID(N'dbo.O''Brien'))", script)
        Assert.Contains("sys.foreign_keys WHERE name = N'FK_a')", script)
        ' A trigger is guarded by its own object id of type TR, and its body runs through
        ' EXEC(N'...') with every quote doubled. CREATE TRIGGER must start its own batch, so it
        ' cannot sit directly under an IF.
        Assert.Contains("IF OBJECT_ID(N'dbo.tr''x', N'TR') IS NULL", script)
        Assert.Contains("EXEC(N'CREATE TRIGGER [tr''x] ON [dbo].[O''Brien] AFTER INSERT AS SELECT ''a''')", script)
        ' Statements must come in dependency order: table, indexes, foreign keys, then trigger
        ' statements such as DISABLE TRIGGER.
        Assert.True(script.IndexOf("CREATE TABLE") < script.IndexOf("INDEX [IX_a]") AndAlso script.IndexOf("INDEX [IX_a]") < script.IndexOf("FK_a") AndAlso script.IndexOf("FK_a") < script.IndexOf("DISABLE TRIGGER"))
    End Sub
End Class
