Imports System.Globalization
Imports System.Runtime.InteropServices
''' <summary>
''' Entry point for the NotifyMe data-transfer tool.
'''
''' Running the EXE with no arguments opens the GUI (the <see cref="frmMain"/> window).
''' Passing a verb launches the Console tool instead — extract/load run
''' unattended from the command line. Examples:
'''
'''   NMDbTransfer extract --server HOST --user sa --pass SECRET ^
'''                        --db NotifyMe --archive NotifyMeArchive --mode whole ^
'''                        --out C:\out\nm_1213.nmdb
'''
'''   NMDbTransfer extract --server HOST --user sa --pass SECRET ^
'''                        --db NotifyMe --mode reports --from 2019-11-01 --to 2021-01-01 ^
'''                        --out C:\out\nm_int.nmdb
'''
'''   NMDbTransfer load --server LIVEPC --user sa --pass SECRET ^
'''                     --package C:\out\nm_1213.nmdb --live-name NotifyMeClient --force
'''
''' When running from the GUI the form owns the connection + progress UI;
''' the CLI is for unattended operation.
''' </summary>
Public Module Program

    <DllImport("kernel32.dll")> Private Function AttachConsole(dwProcessId As Integer) As Boolean
    End Function
    <DllImport("kernel32.dll")> Private Function AllocConsole() As Boolean
    End Function

    <STAThread>
    Public Function Main(args As String()) As Integer
        ' A double-clicked / no-arg Windows EXE has no console, so creating
        ' the GUI is the default path.  When we get arguments we attach (or
        ' allocate) a console so that CLI verbs can write progress — then
        ' run the verb flow and exit.
        If args IsNot Nothing AndAlso args.Length > 0 Then
            ' Attaching to the parent console (-1) lets output appear in the shell that launched
            ' the EXE; a new console is allocated only when there is no parent console, e.g. when
            ' run from Explorer with arguments.
            If Not AttachConsole(-1) Then AllocConsole()
            Return RunCli(args)
        End If

        ' SetCompatibleTextRenderingDefault must run before any window is created, so both calls
        ' stay ahead of New frmMain().
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New frmMain())
        Return 0
    End Function

    ' ------------------------------------------------------------------------
    '  CLI
    ' ------------------------------------------------------------------------
    Private Function Arg(args As String(),
                         name As String,
                         Optional dflt As String = Nothing) As String
        ' Returns the value following --name, or dflt if not present.
        ' `name` includes the leading dashes (e.g. "--server").
        For i As Integer = 0 To args.Length - 2
            If String.Equals(args(i), name, StringComparison.OrdinalIgnoreCase) Then
                Return args(i + 1)
            End If
        Next
        Return dflt
    End Function

    ''' <summary>
    ''' This matches the name anywhere in args, including a position that is another option's value.
    ''' </summary>
    Private Function Has(args As String(), name As String) As Boolean
        Return args.Any(Function(a) String.Equals(a, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Private Function RunCli(args As String()) As Integer
        Dim verb = args(0).ToLowerInvariant()

        ' Resolve connection defaults from the registry.
        Dim regSettings = RegistryDiscovery.Read()

        Dim t As New SqlTarget With {
            .ServerName = Arg(args, "--server", regSettings.ServerName)
        }

        ' An explicit --user overrides both --windows and the registry credentials. Windows auth
        ' is used only when there is no --user and either --windows is given or the registry has
        ' no UserId.
        If Has(args, "--user") Then
            t.WindowsAuth = False
            t.UserId = Arg(args, "--user")
            t.Password = Arg(args, "--pass", "")
        ElseIf Has(args, "--windows") OrElse String.IsNullOrEmpty(regSettings.UserId) Then
            t.WindowsAuth = True
        Else
            t.WindowsAuth = False
            t.UserId = regSettings.UserId
            t.Password = regSettings.Password
        End If

        t.StagingFolderOnHost = Arg(args, "--hoststaging", "")

        Using log As New RunLog(verb)
            AddHandler log.LineWritten, Sub(l) Console.WriteLine(l.ToString())
            ' The console has no synchronization context, so progress callbacks run on the thread
            ' pool and may print out of order with log lines.
            Dim p = New Progress(Of ProgressInfo)(Sub(pi) Console.WriteLine("  ... " & pi.Stage & ": " & pi.Detail))

            Try
                Select Case verb
                    Case "extract"
                        Dim opts As New Extractor.Options With {.Target = t}
                        opts.LiveDatabase = Arg(args, "--db", If(regSettings.Database, "NotifyMe"))
                        ' The If() above only replaces Nothing, so this also covers an empty or
                        ' blank name from the registry or the command line.
                        If String.IsNullOrWhiteSpace(opts.LiveDatabase) Then opts.LiveDatabase = "NotifyMe"
                        opts.IncludeArchive = Not Has(args, "--no-archive")
                        opts.ArchiveDatabase = Arg(args, "--archive", regSettings.ArchivingDatabase)

                        Dim modeStr = Arg(args, "--mode", "whole").ToLowerInvariant()
                        Select Case modeStr
                            Case "whole" : opts.Mode = PackageManifest.PackageMode.WholeDatabase
                            Case "reports" : opts.Mode = PackageManifest.PackageMode.ReportSubset
                            Case "all" : opts.Mode = PackageManifest.PackageMode.AllTablesTableMode
                            Case "custom" : opts.Mode = PackageManifest.PackageMode.CustomTables
                            Case Else
                                Throw New ArgumentException("--mode must be whole, reports, all or custom")
                        End Select

                        Dim tables = Arg(args, "--tables", "")
                        If tables <> "" Then
                            ' A value like "A, ,B" yields ["A","B"]: names are trimmed and empty
                            ' entries are dropped.
                            opts.CustomTables = tables.Split(","c).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToList()
                        End If
                        Dim fromStr = Arg(args, "--from", "")
                        Dim toStr = Arg(args, "--to", "")
                        ' The invariant culture makes "2019-11-01" parse the same on any machine
                        ' locale. A bad date throws, which the Catch turns into exit code 1.
                        If fromStr <> "" Then _
                            opts.DateFrom = DateTime.Parse(fromStr, CultureInfo.InvariantCulture)
                        If toStr <> "" Then _
                            opts.DateTo = DateTime.Parse(toStr, CultureInfo.InvariantCulture)

                        opts.OutputFile = Arg(args, "--out", "")
                        opts.HostStagingFolder = t.StagingFolderOnHost

                        ' With CancellationToken.None, CLI runs cannot be cancelled once started.
                        Dim extractor As New Extractor(opts, log, p, System.Threading.CancellationToken.None)
                        extractor.Run()

                    Case "load"
                        Dim opts As New Loader.Options With {.Target = t}
                        opts.PackagePath = Arg(args, "--package", "")
                        If String.IsNullOrWhiteSpace(opts.PackagePath) Then _
                            Throw New ArgumentException("--package is required")
                        opts.LiveDatabaseName = Arg(args, "--live-name", "")
                        opts.ArchiveDatabaseName = Arg(args, "--archive-name", "")
                        opts.LoadArchive = Not Has(args, "--no-archive")
                        opts.PreserveMachineConfig = Not Has(args, "--no-preserve-config")
                        opts.ApplyArchivingRegistry = Not Has(args, "--no-archiving-registry")
                        opts.StopServices = Not Has(args, "--no-services")
                        opts.ForceDisconnect = Has(args, "--force")
                        opts.CreateMissingTables = Not Has(args, "--no-create-tables")
                        opts.SkipPreLoadBackup = Has(args, "--skip-preload-backup")
                        ' --source-is-clone tells the loader that the source
                        ' package represents a clone of operational data.
                        opts.SourceIsClone = Has(args, "--source-is-clone")
                        ' Pass on the host's staging folder (from --hoststaging)
                        ' and the NotifyMe SQL Server login from the registry.
                        opts.HostStagingFolder = t.StagingFolderOnHost
                        ' The login always comes from the registry, even when --user overrides the
                        ' connection credentials.
                        opts.NotifyMeLogin = regSettings.UserId

                        ' Build plan first, display it, and let the operator
                        ' decide.  --plan returns the plan with exit code
                        ' without executing; otherwise execute immediately
                        ' unless the plan reports blockers, in which case
                        ' execution is refused.
                        Dim loader As New Loader(opts, log, p, System.Threading.CancellationToken.None)
                        Dim plan = loader.BuildPlan()
                        Console.WriteLine("---- PLAN ----")
                        For Each ln In plan.Lines
                            Console.WriteLine(ln)
                        Next
                        For Each w In plan.Warnings
                            Console.WriteLine("WARNING: " & w)
                        Next
                        For Each b In plan.Blockers
                            Console.WriteLine("BLOCKED: " & b)
                        Next
                        Console.WriteLine("--------------")

                        If Has(args, "--plan") Then
                            ' With --plan, the exit code reports feasibility only: 0 means the
                            ' plan can execute, 1 means it is blocked.
                            Return If(plan.CanExecute, 0, 1)
                        End If
                        If Not plan.CanExecute Then Return 1
                        loader.Execute()

                    Case Else
                        Console.WriteLine("Usage: NMDbTransfer extract|load [options]  (see README.md)")
                        ' Exit code 2 is reserved for usage errors; 1 means failure or blockers; 0
                        ' means success.
                        Return 2
                End Select

                Console.WriteLine("Done. Log: " & log.FilePath)
                ' A run that finishes without an exception still exits 1 if any error was logged.
                Return If(log.ErrorCount > 0, 1, 0)

            Catch ex As Exception
                log.Error(ex.GetType().Name & ": " & ex.Message)
                Console.WriteLine("FAILED. Log: " & log.FilePath)
                Return 1
            End Try
        End Using
    End Function
End Module
