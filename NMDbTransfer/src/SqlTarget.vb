' Connects to a SQL Server instance and reads snapshots of the server and of single databases from
' it. Probe fills Info, and other code reads Info only after a Probe call; until then Info is
' Nothing. Every method that queries opens its own connection through Open, except TableExists and
' CountRows, which run on a connection the caller supplies. ConnectionString sets the workstation
' ID and a fixed application name, and ActiveSessions filters on those same two values to skip
' this program's own sessions, so they must stay in step.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.Win32

''' <summary>
''' The destination SQL Server, its default directories, and the
''' per-database snapshots read from it.
''' </summary>
Public Class SqlTarget

    ''' <summary>
    ''' Snapshot of instance-level properties built only by Probe; string properties default to ""
    ''' so callers can test them without null checks.
    ''' </summary>
    Public Class ServerInfo
        Public Property ProductVersion As String = ""
        Public Property Major As Integer
        Public Property Minor As Integer
        Public Property Edition As String = ""
        Public Property EngineEdition As Integer
        Public Property MachineName As String = ""
        Public Property InstanceName As String = ""
        Public Property ServerNameProperty As String = ""
        Public Property IsLocalHost As Boolean

        ''' <summary>Instance default paths.</summary>
        Public Property DefaultDataPath As String = ""
        Public Property DefaultLogPath As String = ""
        ''' <summary>The instance backup path, falling back to the default
        ''' data path when none is configured.</summary>
        Public Property DefaultBackupPath As String = ""
        Public Property Collation As String = ""

        ''' <summary>
        ''' Engine-edition code 4 comes from SERVERPROPERTY('EngineEdition'). If Probe could not
        ''' read that value, EngineEdition stays 0 and this returns False.
        ''' </summary>
        Public ReadOnly Property IsExpress As Boolean
            Get
                Return EngineEdition = 4
            End Get
        End Property

        ''' <summary>
        ''' True only for major version 10 or later together with one of the four engine-edition
        ''' codes listed. A Major of 0, left when the version string had no dot, always gives False.
        ''' </summary>
        Public ReadOnly Property SupportsBackupCompression As Boolean
            Get
                Return Major >= 10 AndAlso
                    (EngineEdition = 2 OrElse EngineEdition = 3 _
                     OrElse EngineEdition = 5 OrElse EngineEdition = 8)
            End Get
        End Property

        ''' <summary>
        ''' Maps the major version parsed in Probe to a release label. Any other value, including 0
        ''' when parsing failed, falls through to a generic label such as "SQL Server (major 0)".
        ''' </summary>
        Public ReadOnly Property VersionName As String
            Get
                Select Case Major
                    Case 10 : Return "SQL Server 2008/2008 R2"
                    Case 11 : Return "SQL Server 2012"
                    Case 12 : Return "SQL Server 2014"
                    Case 13 : Return "SQL Server 2016"
                    Case 14 : Return "SQL Server 2017"
                    Case 15 : Return "SQL Server 2019"
                    Case 16 : Return "SQL Server 2022"
                    Case 17 : Return "SQL Server 2025"
                    Case Else : Return "SQL Server (major " & Major & ")"
                End Select
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Result of GetDatabaseInfo. Exists is False when no row matched the name; the other
    ''' properties then keep their defaults and Files stays empty.
    ''' </summary>
    Public Class DatabaseInfo
        Public Property Name As String
        Public Property Exists As Boolean
        Public Property SizeMB As Double
        Public Property Collation As String = ""
        Public Property CompatibilityLevel As Integer
        Public Property IsTrustworthyOn As Boolean
        Public Property Owner As String = ""
        ''' <summary>
        ''' Filled in sys.master_files order, by file type then file_id, so data files come before
        ''' log files.
        ''' </summary>
        Public Property Files As New List(Of DbFile)
    End Class

    Public Class DbFile
        Public Property LogicalName As String
        Public Property PhysicalName As String
        Public Property TypeDesc As String
    End Class

    Public Property ServerName As String = ""
    Public Property WindowsAuth As Boolean = True
    Public Property UserId As String = ""
    Public Property Password As String = ""
    ''' <summary>Admin-confirmed folder on the target host under which we
    ''' create the staging directory.</summary>
    Public Property StagingFolderOnHost As String = ""
    ''' <summary>
    ''' Nothing until Probe succeeds, because Probe assigns it only after every query has finished.
    ''' </summary>
    Public Property Info As ServerInfo

    ''' <summary>
    ''' A blank database name falls back to master. WorkstationID becomes the session host_name that
    ''' ActiveSessions compares. If WindowsAuth is False, UserId and Password are sent as-is.
    ''' </summary>
    Public Function ConnectionString(Optional database As String = "master",
                                     Optional connectTimeout As Integer = 10) As String
        Dim csb As New SqlConnectionStringBuilder()
        csb.DataSource = ServerName
        csb.InitialCatalog = If(String.IsNullOrWhiteSpace(database), "master", database)
        csb.WorkstationID = Environment.MachineName
        If WindowsAuth Then
            csb.IntegratedSecurity = True
        Else
            csb.UserID = UserId
            csb.Password = Password
        End If
        csb.ConnectTimeout = connectTimeout
        csb.ApplicationName = "NotifyMe DbTransfer"
        Return csb.ConnectionString
    End Function

    ''' <summary>
    ''' The connection is returned already open, and the caller owns it and must dispose it. The
    ''' connect timeout is fixed at 10 seconds here.
    ''' </summary>
    Public Function Open(Optional database As String = "master") As SqlConnection
        Dim con As New SqlConnection(ConnectionString(database, 10))
        con.Open()
        Return con
    End Function

    ''' <summary>Loads the ServerInfo snapshot.</summary>
    Public Sub Probe()
        ' The snapshot is built in a local variable and assigned to Info only at the end, so an
        ' exception in the first query leaves the previous Info unchanged.
        Dim si As New ServerInfo()
        Using con = Open("master")
            Using cmd = con.CreateCommand()
                cmd.CommandText =
                    "SELECT CONVERT(varchar(50), SERVERPROPERTY('ProductVersion')) AS pv, " &
                    "       CONVERT(varchar(200), SERVERPROPERTY('Edition')) AS ed, " &
                    "       CONVERT(int, SERVERPROPERTY('EngineEdition')) AS ee, " &
                    "       CONVERT(varchar(200), SERVERPROPERTY('MachineName')) AS mn, " &
                    "       CONVERT(varchar(200), SERVERPROPERTY('InstanceName')) AS inst, " &
                    "       CONVERT(varchar(200), SERVERPROPERTY('ServerName')) AS sn, " &
                    "       CONVERT(varchar(500), SERVERPROPERTY('InstanceDefaultDataPath')) AS dp, " &
                    "       CONVERT(varchar(500), SERVERPROPERTY('InstanceDefaultLogPath')) AS lp, " &
                    "       CONVERT(varchar(200), SERVERPROPERTY('Collation')) AS col"
                Using r = cmd.ExecuteReader()
                    If r.Read() Then
                        si.ProductVersion = Str(r("pv"))
                        si.Edition = Str(r("ed"))
                        ' Str turns DBNull into "", but EngineEdition is an integer, so a null
                        ' value needs its own check and becomes 0.
                        si.EngineEdition = If(TypeOf r("ee") Is DBNull, 0, CInt(r("ee")))
                        si.MachineName = Str(r("mn"))
                        si.InstanceName = Str(r("inst"))
                        si.ServerNameProperty = Str(r("sn"))
                        si.DefaultDataPath = Str(r("dp"))
                        si.DefaultLogPath = Str(r("lp"))
                        si.Collation = Str(r("col"))
                    End If
                End Using
            End Using

            ' The version is split on dots. For example, "15.0.2000.5" gives Major 15 and Minor 0.
            ' With fewer than two parts, or parts that are not numbers, Major and Minor stay 0.
            Dim parts = si.ProductVersion.Split("."c)
            If parts.Length >= 2 Then
                Integer.TryParse(parts(0), si.Major)
                Integer.TryParse(parts(1), si.Minor)
            End If

            ' The instance's backup directory, read from the local registry
            ' when the target is this machine; otherwise via
            ' SERVERPROPERTY('InstanceDefaultBackupPath').
            si.IsLocalHost = String.Equals(si.MachineName, Environment.MachineName,
                                           StringComparison.OrdinalIgnoreCase)
            ' The backup path is resolved in order: the registry when the server is this machine,
            ' then the server property, then the default data path. Each step runs only if the one
            ' before produced a blank value.
            si.DefaultBackupPath = ""
            If si.IsLocalHost Then si.DefaultBackupPath = ReadLocalBackupDirectory(si.InstanceName)
            If String.IsNullOrWhiteSpace(si.DefaultBackupPath) Then
                ' Any error from the server-property query is ignored so that the data-path
                ' fallback below still runs.
                Try
                    Using cmd = con.CreateCommand()
                        cmd.CommandText =
                            "SELECT CONVERT(varchar(500), SERVERPROPERTY('InstanceDefaultBackupPath'))"
                        si.DefaultBackupPath = Str(cmd.ExecuteScalar())
                    End Using
                Catch
                End Try
            End If
            If String.IsNullOrWhiteSpace(si.DefaultBackupPath) Then
                si.DefaultBackupPath = si.DefaultDataPath
            End If
        End Using
        Info = si
    End Sub

    ''' <summary>
    ''' Returns "" rather than throwing whenever a key or value is missing or the registry cannot be
    ''' read. It reads the 64-bit view explicitly, so the result does not depend on the bitness of
    ''' this process.
    ''' </summary>
    Private Shared Function ReadLocalBackupDirectory(instanceName As String) As String
        Try
            ' A blank instance name is the form SERVERPROPERTY('InstanceName') takes for the
            ' default instance, which is registered under MSSQLSERVER.
            Dim inst = If(String.IsNullOrWhiteSpace(instanceName), "MSSQLSERVER", instanceName)
            Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(
                      RegistryHive.LocalMachine, RegistryView.Registry64)
                Using names = baseKey.OpenSubKey(
                          "SOFTWARE\Microsoft\Microsoft SQL Server\Instance Names\SQL", False)
                    If names Is Nothing Then Return ""
                    ' The instance-name key maps the instance to its registry ID, and the backup
                    ' setting sits under that ID's MSSQLServer key.
                    Dim id = TryCast(names.GetValue(inst), String)
                    If String.IsNullOrWhiteSpace(id) Then Return ""
                    Using k = baseKey.OpenSubKey(
                              "SOFTWARE\Microsoft\Microsoft SQL Server\" & id & "\MSSQLServer", False)
                        If k Is Nothing Then Return ""
                        Return If(TryCast(k.GetValue("BackupDirectory"), String), "")
                    End Using
                End Using
            End Using
        Catch
            Return ""
        End Try
    End Function

    Public Function GetDatabaseInfo(name As String) As DatabaseInfo
        Dim di As New DatabaseInfo() With {.Name = name}
        Using con = Open("master")
            Using cmd = con.CreateCommand()
                ' The size column sums the size of all files in the database. Size is counted in 8
                ' KB pages, so 12800 pages × 8 / 1024 gives 100 MB.
                cmd.CommandText =
                    "SELECT d.name, d.collation_name, d.compatibility_level, " &
                    "d.is_trustworthy_on, SUSER_SNAME(d.owner_sid) AS owner_name, " &
                    "       (SELECT SUM(CONVERT(float, size)) * 8.0 / 1024 " &
                    "FROM sys.master_files mf WHERE mf.database_id = d.database_id) AS size_mb " &
                    "FROM sys.databases d WHERE d.name = @n"
                ' The name is passed as a parameter, and a name with no match simply returns no
                ' row.
                cmd.Parameters.AddWithValue("@n", name)
                Using r = cmd.ExecuteReader()
                    If r.Read() Then
                        di.Exists = True
                        di.Collation = Str(r("collation_name"))
                        di.CompatibilityLevel = If(TypeOf r("compatibility_level") Is DBNull, 0, CInt(r("compatibility_level")))
                        di.IsTrustworthyOn = Not TypeOf r("is_trustworthy_on") Is DBNull AndAlso CBool(r("is_trustworthy_on"))
                        di.Owner = Str(r("owner_name"))
                        di.SizeMB = If(TypeOf r("size_mb") Is DBNull, 0.0, CDbl(r("size_mb")))
                    End If
                End Using
            End Using
            ' The file list is read only for a database that exists, and it reuses the same master
            ' connection.
            If di.Exists Then
                Using cmd = con.CreateCommand()
                    cmd.CommandText =
                        "SELECT name, physical_name, type_desc FROM sys.master_files " &
                        "WHERE database_id = DB_ID(@n) ORDER BY type, file_id"
                    cmd.Parameters.AddWithValue("@n", name)
                    Using r = cmd.ExecuteReader()
                        Do While r.Read()
                            di.Files.Add(New DbFile() _
                                         With {.LogicalName = Str(r("name")),
                                               .PhysicalName = Str(r("physical_name")),
                                               .TypeDesc = Str(r("type_desc"))})
                        Loop
                    End Using
                End Using
            End If
        End Using
        Return di
    End Function

    ''' <summary>Base-table names in the database's dbo schema.</summary>
    Public Function ListUserTables(database As String) As List(Of String)
        Dim list As New List(Of String)
        Using con = Open(database)
            Using cmd = con.CreateCommand()
                cmd.CommandText =
                    "SELECT t.name FROM sys.tables t JOIN sys.schemas s ON s.schema_id = t.schema_id " &
                    "WHERE s.name = 'dbo' AND t.is_ms_shipped = 0 ORDER BY t.name"
                Using r = cmd.ExecuteReader()
                    Do While r.Read()
                        list.Add(Str(r(0)))
                    Loop
                End Using
            End Using
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Runs on the caller's connection and database, and matches only tables in the dbo schema.
    ''' </summary>
    Public Function TableExists(con As SqlConnection, table As String) As Boolean
        Using cmd = con.CreateCommand()
            cmd.CommandText =
                "SELECT COUNT(*) FROM sys.tables t JOIN sys.schemas s ON s.schema_id = t.schema_id " &
                "WHERE s.name = 'dbo' AND t.name = @t"
            cmd.Parameters.AddWithValue("@t", table)
            Return CInt(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>
    ''' The table name is bracketed, but whereClause is inserted verbatim as SQL text, so values
    ''' must come in through params. The timeout is 600 seconds because counts on large tables can
    ''' be slow.
    ''' </summary>
    Public Function CountRows(con As SqlConnection, table As String,
                              Optional whereClause As String = "",
                              Optional params As IEnumerable(Of SqlParameter) = Nothing) As Long
        Using cmd = con.CreateCommand()
            cmd.CommandTimeout = 600
            cmd.CommandText = "SELECT COUNT_BIG(*) FROM " & Bracket(table) &
                If(String.IsNullOrWhiteSpace(whereClause), "", " WHERE " & whereClause)
            If params IsNot Nothing Then
                For Each p In params
                    ' Each parameter is copied because a SqlParameter can belong to only one
                    ' command's collection, which lets callers reuse the same parameter objects
                    ' across calls.
                    cmd.Parameters.Add(New SqlParameter(p.ParameterName, p.Value))
                Next
            End If
            Return CLng(cmd.ExecuteScalar())
        End Using
    End Function

    ''' <summary>Active user sessions on the named databases, other than
    ''' this program's own sessions from this machine.</summary>
    Public Function ActiveSessions(databases As IEnumerable(Of String)) As List(Of String)
        Dim list As New List(Of String)
        ' Closes this process's idle pooled connections before counting sessions.
        SqlConnection.ClearAllPools()
        Using con = Open("master")
            ' One query runs per database on a single connection. Each session appears as "db:
            ' session id host / program / login".
            For Each db In databases
                Using cmd = con.CreateCommand()
                    cmd.CommandText =
                        "SELECT s.session_id, s.host_name, s.program_name, s.login_name " &
                        "FROM sys.dm_exec_sessions s " &
                        "WHERE s.database_id = DB_ID(@db) AND s.session_id <> @@SPID " &
                        "AND s.is_user_process = 1 " &
                        "AND NOT (s.program_name = 'NotifyMe DbTransfer' AND s.host_name = @host)"
                    cmd.Parameters.AddWithValue("@db", db)
                    cmd.Parameters.AddWithValue("@host", Environment.MachineName)
                    Using r = cmd.ExecuteReader()
                        Do While r.Read()
                            list.Add(db & ": session " & Str(r("session_id")) & " " &
                                     Str(r("host_name")) & " / " & Str(r("program_name")) &
                                     " / " & Str(r("login_name")))
                        Loop
                    End Using
                End Using
            Next
        End Using
        Return list
    End Function

    ''' <summary>
    ''' Closing brackets are doubled for quoting, so a]b becomes [a]]b]. A Nothing name throws.
    ''' </summary>
    Public Shared Function Bracket(name As String) As String
        Return "[" & name.Replace("]", "]]") & "]"
    End Function

    ''' <summary>
    ''' Turns Nothing and DBNull into "" so query results can be used as strings without null
    ''' checks.
    ''' </summary>
    Public Shared Function Str(o As Object) As String
        If o Is Nothing OrElse TypeOf o Is DBNull Then Return ""
        Return o.ToString()
    End Function

    ''' <summary>
    ''' Joins paths with a backslash unless the folder already ends in a backslash or slash. For
    ''' example, D:\Backup plus x.bak gives D:\Backup\x.bak. A Nothing folder throws.
    ''' </summary>
    Public Shared Function CombineHostPath(folder As String, fileName As String) As String
        If folder.EndsWith("\") OrElse folder.EndsWith("/") Then Return folder & fileName
        Return folder & "\" & fileName
    End Function
End Class
