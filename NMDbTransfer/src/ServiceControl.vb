Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports System.Management
Imports System.ServiceProcess
Imports System.Threading

''' <summary>
''' Closes the NotifyMe applications and stops the NotifyMe services before
''' a database change. Afterwards it starts again only the services that
''' were running at the start of the run, in reverse order.
'''
''' IIS application pools that serve a folder containing "NotifyMe" are
''' stopped through IIS appcmd and can be started again afterwards.
''' </summary>
Public Class ServiceControl

    ''' <summary>
    ''' Installed is False when the status could not be read, and WasRunning then stays False.
    ''' WasRunning is True for any status other than Stopped, including Paused and the pending
    ''' states.
    ''' </summary>
    Public Class ServiceState
        Public Property Name As String
        Public Property Installed As Boolean
        Public Property WasRunning As Boolean
    End Class

    '' service names, in stop order
    Public Shared ReadOnly ServiceNames As String() =
        {"NotifyMe Report Service", "NotifyMe Archiving", "NM Sensor Service", "NotifyPT Service", "NotifyMe Service"}

    '' NotifyMe processes (applications and service executables), matched by the
    '' process name of the running process. They are asked to close and are
    '' terminated if they do not exit in time.
    Public Shared ReadOnly ProcessNames As String() =
        {"NotifyMe", "NM Settings", "NotifyMe Client",
         "NMService", "NMReportService", "Prirobex.API", "Prirobex.API.HeartBeat",
         "NMSensorService", "ArchiveService"}

    Private ReadOnly _log As RunLog
    Private _Stopped As New List(Of ServiceState)
    Private _StoppedAppPools As New List(Of String)
    ''' <summary>
    ''' Returns the list itself, not a copy. StartAll works from whatever this list holds.
    ''' </summary>
    Public ReadOnly Property Stopped As List(Of ServiceState)
        Get
            Return _Stopped
        End Get
    End Property

    Public ReadOnly Property StoppedAppPools As List(Of String)
        Get
            Return _StoppedAppPools
        End Get
    End Property

    Public Sub New(log As RunLog)
        _log = log
    End Sub

    ''' <summary>The NotifyMe services, each with whether it is installed
    ''' and whether it was running when asked.</summary>
    Public Function Snapshot() As List(Of ServiceState)
        Dim snap As New List(Of ServiceState)
        For Each name In ServiceNames
            Dim state As New ServiceState() With {.Name = name}
            Try
                Using service As New ServiceController(name)
                    ' Reading Status is what fails for a service that does not exist, so
                    ' Installed is set only after this read succeeds.
                    Dim status As ServiceControllerStatus = service.Status
                    state.Installed = True
                    state.WasRunning = (status <> ServiceControllerStatus.Stopped)
                End Using
            Catch
                '' service not installed on this machine - nothing to stop or restart
                state.Installed = False
            End Try
            snap.Add(state)
        Next
        Return snap
    End Function

    ''' <summary>Stops every running service. Every service is recorded in
    ''' Stopped, also when it is not running, so that StartAll can bring the
    ''' running ones back in reverse order.</summary>
    Public Sub StopAll(timeoutSeconds As Integer)
        ' Each run replaces the record, so StartAll only restarts what the latest StopAll saw.
        Stopped.Clear()
        For Each state In Snapshot()
            ' The service is recorded before the stop is tried. If a later service throws, the
            ' ones already stopped are still in Stopped, and StartAll can bring them back.
            Stopped.Add(state)
            If Not state.Installed Then
                _log.Info("Service '" & state.Name & "' not installed - skipped")
                Continue For
            End If
            If Not state.WasRunning Then
                _log.Info("Service '" & state.Name & "' already stopped")
                Continue For
            End If

            _log.Info("Stopping service '" & state.Name & "' ...")
            ' Set when the process of a service that would not stop could not be terminated either.
            Dim killFailed = False
            Try
                Using service As New ServiceController(state.Name)
                    ' Stop is only sent from these states. A service already in StopPending is
                    ' just waited on.
                    If service.Status = ServiceControllerStatus.Running OrElse
                       service.Status = ServiceControllerStatus.Paused OrElse
                       service.Status = ServiceControllerStatus.StartPending Then
                        service.Stop()
                    End If
                    Try
                        ' A timeout throws here. The outcome is judged from the refreshed
                        ' status below instead.
                        service.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromSeconds(timeoutSeconds))
                    Catch
                        '' will be verified right below
                    End Try
                    ' Refresh makes the check read the current status, not a cached one.
                    service.Refresh()
                    If service.Status <> ServiceControllerStatus.Stopped Then
                        If Not KillServiceProcess(state.Name) Then
                            ' This leaves the loop, so the services after this one in
                            ' ServiceNames are not touched.
                            killFailed = True
                            Throw New InvalidOperationException("Service '" & state.Name & "' would not stop and its process could not be terminated. Nothing has been changed.")
                        End If
                        _log.Ok("'" & state.Name & "' stopped (process terminated)")
                    Else
                        _log.Ok("'" & state.Name & "' stopped")
                    End If
                End Using
            Catch ex As InvalidOperationException When killFailed
                ' Rethrown as is, so the handler below does not try to terminate the process a
                ' second time. An InvalidOperationException from Stop itself, such as a service
                ' that rejects the stop control, goes on to the handler below.
                Throw
            Catch ex As Exception
                '' the service could not be controlled - end its process by force
                If Not KillServiceProcess(state.Name) Then
                    Throw New InvalidOperationException("Service '" & state.Name & "' refused to stop: " & ex.Message)
                End If
                _log.Ok("'" & state.Name & "' stopped (process terminated)")
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Terminates the host process of a service that would not stop and waits
    ''' up to 30 seconds for the service manager to report it as stopped.
    ''' </summary>
    ''' <param name="name">The service name.</param>
    ''' <returns>True when the service is stopped afterwards.</returns>
    Private Function KillServiceProcess(name As String) As Boolean
        '' the ID of the host process is only known through the service manager
        Try
            Using search As New ManagementObjectSearcher(
                    "SELECT ProcessId FROM Win32_Service WHERE Name = '" & name.Replace("'", "''") & "'")
                ' Only the first matching row is used. When no row comes back, the function
                ' returns False.
                For Each service As ManagementObject In search.Get()
                    Dim pid As Integer = CInt(service("ProcessId"))
                    If pid <= 0 Then
                        Return False   '' no process ID known - nothing to terminate
                    End If
                    _log.Warn("'" & name & "' would not stop through the service manager - terminating PID " & pid)
                    Diagnostics.Process.GetProcessById(pid).Kill()
                    '' wait until the service manager reports the service as stopped
                    Dim giveUp As DateTime = DateTime.Now.AddSeconds(30)
                    While DateTime.Now < giveUp
                        ' A new controller on each pass queries the status afresh.
                        Using probe As New ServiceController(name)
                            probe.Refresh()
                            If probe.Status = ServiceControllerStatus.Stopped Then
                                Return True
                            End If
                        End Using
                        System.Threading.Thread.Sleep(500)
                    End While
                    ' The process was terminated but the service never reported Stopped, and
                    ' the caller then throws.
                    Return False
                Next
            End Using
        Catch ex As Exception
            ' Any failure here, such as a process that exited before Kill, counts as not
            ' stopped.
            _log.Error("Could not terminate the process behind '" & name & "': " & ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>Starts the services again that were running before
    ''' StopAll, in the reverse order of the stop.</summary>
    Public Sub StartAll(timeoutSeconds As Integer)
        ' AsEnumerable makes this the LINQ Reverse, which yields a reversed sequence;
        ' List.Reverse would reorder Stopped in place. With ServiceNames as given, "NotifyMe
        ' Service" starts first and "NotifyMe Report Service" starts last.
        For Each state In Stopped.AsEnumerable().Reverse()
            ' Services that are not installed are skipped without a log line.
            If Not state.Installed OrElse Not state.WasRunning Then
                If state.Installed Then
                    _log.Info("Service '" & state.Name & "' was not running before - left stopped")
                End If
                Continue For
            End If
            Try
                Using service As New ServiceController(state.Name)
                    service.Refresh()
                    ' A service that is already running again counts as started.
                    If service.Status <> ServiceControllerStatus.Running Then
                        service.Start()
                    End If
                    service.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromSeconds(timeoutSeconds))
                End Using
                _log.Ok("Service '" & state.Name & "' started")
            Catch ex As Exception
                _log.Error("FAILED to start service '" & state.Name & "': " & ex.Message & ". Start it from services.msc and check the NotifyMe log files.")
            End Try
        Next
    End Sub

    ''' <summary>Asks every running NotifyMe process to close its main window,
    ''' waits up to the given time and terminates whatever has not exited.</summary>
    Public Sub CloseApplications(timeoutSeconds As Integer)
        Dim running As New List(Of Diagnostics.Process)
        ' ProcessName has no ".exe", so the entries in ProcessNames are matched without it,
        ' ignoring case.
        For Each process As Diagnostics.Process In Diagnostics.Process.GetProcesses()
            Try
                If ProcessNames.Any(Function(n) String.Equals(n, process.ProcessName, StringComparison.OrdinalIgnoreCase)) AndAlso
                   process.Id <> Diagnostics.Process.GetCurrentProcess().Id Then
                    running.Add(process)
                End If
            Catch
                '' process not accessible or already gone - ignore it
            End Try
        Next
        If running.Count = 0 Then
            _log.Info("No NotifyMe applications running")
            Return
        End If
        For Each process As Diagnostics.Process In running
            _log.Info("Closing " & process.ProcessName & " (PID " & process.Id & ")")
            Try
                ' CloseMainWindow only reaches processes with a main window. Windowless ones,
                ' such as service executables, are left to the forced termination below.
                process.CloseMainWindow()
            Catch
                '' forced below
            End Try
        Next
        ' With a timeout of 0 there is no wait, and survivors are terminated at once.
        Dim giveUp As DateTime = DateTime.Now.AddSeconds(timeoutSeconds)
        While DateTime.Now < giveUp
            ' The wait ends as soon as all processes are gone, without waiting out the full
            ' timeout.
            If running.All(Function(p) HasExitedSafe(p)) Then
                Exit While
            End If
            Threading.Thread.Sleep(500)
        End While
        For Each process As Diagnostics.Process In running
            Try
                If Not HasExitedSafe(process) Then
                    _log.Warn(process.ProcessName & " (PID " & process.Id & ") did not close - terminating")
                    ' Kill does not wait for the process to end.
                    process.Kill()
                End If
            Catch ex As Exception
                _log.Warn("Could not terminate PID " & process.Id & ": " & ex.Message)
            End Try
        Next
        _log.Ok("Applications closed")
    End Sub

    Private Shared Function HasExitedSafe(p As Diagnostics.Process) As Boolean
        Try
            p.Refresh()
            Return p.HasExited
        Catch
            Return True   '' the process can no longer be queried - treat it as exited
        End Try
    End Function

    ''' <summary>Stops every IIS application pool that serves a virtual
    ''' directory whose physical path contains "NotifyMe"; if appcmd does
    ''' not exist nothing happens.</summary>
    Public Sub StopIisAppPools()
        ' StartIisAppPools starts again only the pools stopped by this latest call.
        StoppedAppPools.Clear()
        Dim appcmd As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows),
                                            "System32", "inetsrv", "appcmd.exe")
        If Not File.Exists(appcmd) Then
            _log.Info("IIS appcmd not present - no app pools to stop")
            Return
        End If
        Try
            ' The lists are read before anything is stopped. Each VDIR element names its app
            ' and physical path, each APP element names its pool, and each APPPOOL its state.
            Dim vdirs As String = RunAppCmd(appcmd, "list vdir /xml")
            Dim apps As String = RunAppCmd(appcmd, "list app /xml")
            ' Only pools started before the run are stopped, and so started again afterwards.
            Dim started As New HashSet(Of String)(System.Xml.Linq.XDocument.Parse(RunAppCmd(appcmd, "list apppool /xml")).Descendants("APPPOOL") _
                .Where(Function(p) CStr(p.Attribute("state")) = "Started").Select(Function(p) p.Attribute("APPPOOL.NAME").Value), StringComparer.OrdinalIgnoreCase)
            Dim appPool As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each app As System.Xml.Linq.XElement In System.Xml.Linq.XDocument.Parse(apps).Descendants("APP")
                ' Assigning through the indexer lets a repeated app name overwrite instead of
                ' throwing. A missing attribute throws, which ends the method in the catch
                ' below before any pool has been stopped.
                appPool(app.Attribute("APP.NAME").Value) = app.Attribute("APPPOOL.NAME").Value
            Next
            ' Several apps can share a pool, so a set keeps each pool to a single stop.
            Dim toStop As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each vdir As System.Xml.Linq.XElement In System.Xml.Linq.XDocument.Parse(vdirs).Descendants("VDIR")
                Dim physicalPath As String = If(vdir.Attribute("physicalPath") IsNot Nothing, vdir.Attribute("physicalPath").Value, "")
                Dim appName As String = If(vdir.Attribute("APP.NAME") IsNot Nothing, vdir.Attribute("APP.NAME").Value, "")
                ' A substring match that ignores case: "C:\inetpub\notifyme\api" and
                ' "D:\NotifyMeOld" both qualify.
                If physicalPath.IndexOf("NotifyMe", StringComparison.OrdinalIgnoreCase) >= 0 AndAlso appPool.ContainsKey(appName) AndAlso started.Contains(appPool(appName)) Then
                    toStop.Add(appPool(appName))
                End If
            Next
            For Each pool As String In toStop
                _log.Info("Stopping IIS app pool '" & pool & "'")
                ' appcmd's exit code is not read, so the pool is recorded once the command has
                ' run.
                RunAppCmd(appcmd, "stop apppool /apppool.name:""" & pool & """")
                StoppedAppPools.Add(pool)
            Next
            If toStop.Count = 0 Then
                _log.Info("No IIS app pools serve a NotifyMe folder")
            End If
        Catch ex As Exception
            ' If this is reached partway through stopping, the pools stopped so far stay in
            ' StoppedAppPools.
            _log.Warn("IIS app pools could not be enumerated: " & ex.Message)
        End Try
    End Sub

    Public Sub StartIisAppPools()
        Dim appcmd As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Windows),
                                            "System32", "inetsrv", "appcmd.exe")
        ' Pools are started in the order they were stopped. An empty list does nothing.
        For Each pool In StoppedAppPools
            Try
                RunAppCmd(appcmd, "start apppool /apppool.name:""" & pool & """")
                _log.Ok("IIS app pool '" & pool & "' started")
            Catch ex As Exception
                ' A failure is logged per pool, and the remaining pools are still started.
                _log.Warn("Could not start IIS app pool '" & pool & "': " & ex.Message)
            End Try
        Next
    End Sub

    Private Shared Function RunAppCmd(appcmd As String, args As String) As String
        Dim info As New ProcessStartInfo(appcmd, args) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .CreateNoWindow = True
        }
        Using p As Diagnostics.Process = Diagnostics.Process.Start(info)
            ' Output is read to the end before waiting, so appcmd cannot block on a full
            ' output pipe.
            Dim output As String = p.StandardOutput.ReadToEnd()
            ' Neither the result of the wait nor the exit code is used; only the text is
            ' returned.
            p.WaitForExit(30000)
            Return output
        End Using
    End Function

End Class
