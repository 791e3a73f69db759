Imports Microsoft.Win32
Imports NMDbTransfer

''' <summary>The window's jobs (it needs a display: Xvfb on a headless machine) and the command line's own answers.</summary>
<Collection("StandIn")>
Public Class WindowTests
    ''' <summary>
    ''' Shared fixture from the "StandIn" collection; it supplies the server address, the extraction
    ''' target and fresh package paths used below.
    ''' </summary>
    Private ReadOnly _f As StandInFixture

    Public Sub New(f As StandInFixture)
        _f = f
    End Sub

    ''' <summary>
    ''' Pumps the message loop every 20 ms, for at most 30 seconds, so work posted back to the
    ''' window can run; the final assertion rechecks the condition and uses the given control's text
    ''' as the failure message, so a timeout shows what the window displayed.
    ''' </summary>
    Private Shared Sub WaitFor(condition As Func(Of Boolean), shown As Windows.Forms.Control)
        Dim until = Date.Now.AddSeconds(30)
        While Not condition() AndAlso Date.Now < until
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(condition(), shown.Text)
    End Sub

    ''' <summary>Runs the body on a thread of its own with the window's synchronization context, as Application.Run gives it.</summary>
    Private Shared Sub OnWindowThread(body As Action)
        ' Holds any exception from the worker thread so that, after Join, it is rethrown on the
        ' calling thread with its original stack trace; without it a failing body would pass
        ' silently.
        Dim err As Runtime.ExceptionServices.ExceptionDispatchInfo = Nothing
        Dim t As New Threading.Thread(Sub()
                                          Try
                                              Threading.SynchronizationContext.SetSynchronizationContext(New Windows.Forms.WindowsFormsSynchronizationContext())
                                              body()
                                          Catch ex As Exception
                                              err = Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex)
                                          End Try
                                      End Sub)
        ' Windows Forms controls need a single-threaded apartment, and the apartment must be set
        ' before Start.
        t.SetApartmentState(Threading.ApartmentState.STA)
        t.Start()
        t.Join()
        If err IsNot Nothing Then err.Throw()
    End Sub

    Private Shared Sub ClearRegistry()
        ' False makes the delete succeed quietly when the key is absent, so this works both before
        ' and after a test.
        Registry.LocalMachine.DeleteSubKeyTree(RegistryDiscovery.KeyPath, False)
    End Sub

    <Fact>
    Public Sub Window_FillsFromRegistryTestsTheConnectionAndListsTables()
        ' The body runs on the window thread so the form's background work can post results to the
        ' context that WaitFor pumps.
        OnWindowThread(AddressOf FillsFromRegistryTestsTheConnectionAndListsTables)
    End Sub

    Private Sub FillsFromRegistryTestsTheConnectionAndListsTables()
        ' No settings exist yet, so the first form must show its defaults and the no-settings
        ' notice.
        ClearRegistry()
        Using f As New frmMain()
            f.Show()
            Assert.Equal(4, f.tabs.TabPages.Count)
            Assert.Contains("No NotifyMe registry settings", f.txtServerInfo.Text)
            Assert.EndsWith(".nmdb", f.txtOutput.Text)
        End Using
        Try
            Dim k = Registry.LocalMachine.CreateSubKey(RegistryDiscovery.KeyPath)
            k.SetValue("ServerName", _f.Server)
            k.SetValue("Database", "NotifyMe")
            k.SetValue("UserId", "sa")
            k.SetValue("SiteName", "Harbour View")
            ' The password is stored as bytes from EncryptAsByte keyed with the site name; the
            ' form is expected to turn it back into the plain text checked below.
            k.SetValue("Password", ALTEVIA.SolvoTra.EncryptAsByte(StandInFixture.Password, "", "Harbour View"))
            Using f As New frmMain()
                f.Show()
                Assert.Equal(_f.Server, f.txtServer.Text)
                Assert.True(f.rbSql.Checked)
                Assert.Equal(StandInFixture.Password, f.txtPassword.Text)
                f.btnTest.PerformClick()
                ' Waiting for either outcome lets a failed connection end the wait early, with its
                ' text shown in the failure message.
                WaitFor(Function() f.txtServerInfo.Text.Contains("Connection OK.") OrElse f.txtServerInfo.Text.Contains("FAILED"), f.txtServerInfo)
                Assert.Contains("= THIS machine", f.txtServerInfo.Text)
                Assert.Contains("NotifyMeArchive : 3 MB (archive)", f.txtServerInfo.Text)
                Assert.Contains("Shard tables: 4", f.txtServerInfo.Text)

                f.tabs.SelectedTab = f.tabExtract
                f.rbCustom.Checked = True
                f.btnLoadTables.PerformClick()
                WaitFor(Function() f.clbTables.Items.Count > 0, f.txtServerInfo)
                ' Checked items are compared in list order, so both the default selection and its
                ' order are asserted.
                Assert.Equal({"MessageDatas", "SensorDatas", "WalkthroughRuns"}, f.clbTables.CheckedItems.Cast(Of String)().ToArray())

                f.tabs.SelectedTab = f.tabConnection
                f.txtServer.Text = ""
                ' No wait follows, so the empty-name message is expected to be in place as soon as
                ' PerformClick returns.
                f.btnTest.PerformClick()
                Assert.Contains("FAILED: Enter the SQL Server name.", f.txtServerInfo.Text)
            End Using
        Finally
            ' Cleanup in Finally keeps a failed assertion from leaving settings that would change
            ' other tests.
            ClearRegistry()
        End Try
    End Sub

    <Fact>
    Public Sub CommandLine_UsageAndFailureExitCodes()
        ' An unknown verb is expected to give exit code 2 with the usage text; a failed run gives
        ' 1.
        Dim usage = StandInFixture.RunProgram({"bogus"})
        Assert.Equal(2, usage.Item1)
        Assert.Contains("Usage: NMDbTransfer extract|load", usage.Item2)
        ' A missing package and port 1 on localhost make the load fail, and its output names the
        ' log file.
        Dim failed = StandInFixture.RunProgram({"load", "--plan", "--package", "/nonexistent.nmdb", "--server", "127.0.0.1,1", "--user", "sa", "--pass", "x"})
        Assert.Equal(1, failed.Item1)
        ' 13 is the length of "FAILED. Log: ", so the substring starts at the path; IndexOf takes
        ' the first occurrence.
        Dim logPath = failed.Item2.Substring(failed.Item2.IndexOf("FAILED. Log: ") + 13).Trim()
        Assert.Contains("ERROR", File.ReadAllText(logPath))
    End Sub

    <Fact>
    Public Sub Extract_CancelledStopsWithOperationCanceled()
        Dim cts As New Threading.CancellationTokenSource()
        ' The token is cancelled before Run starts, so the run is expected to stop with
        ' OperationCanceledException instead of producing a package.
        cts.Cancel()
        Using log As New RunLog("test")
            Dim o As New Extractor.Options With {.Target = _f.Target(), .Mode = PackageManifest.PackageMode.AllTablesTableMode, .OutputFile = _f.NewPackage("cancelled")}
            Assert.Throws(Of OperationCanceledException)(Function() New Extractor(o, log, Nothing, cts.Token).Run())
        End Using
    End Sub
End Class
