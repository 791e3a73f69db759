' STAND-IN for SQL Server: the in-memory model of the SQL Server stand-in (see Program.vb).

''' <summary>The whole server: facts, logins, databases and the open sessions.</summary>
Public Class ServerModel
    Public Property MachineName As String = Environment.MachineName
    Public Property InstanceName As String
    Public Property ProductVersion As String = "16.0.1000.6"
    Public Property Edition As String = "Developer Edition (64-bit)"
    Public Property EngineEdition As Integer = 3
    Public Const Collation As String = "SQL_Latin1_General_CP1_CI_AS"
    Public Property DataFolder As String
    Public ReadOnly Logins As New List(Of Login)
    Public ReadOnly Databases As New List(Of Database)
    Public ReadOnly Sessions As New List(Of Session)
    Public ReadOnly Lock As New Object
    Private _nextSpid As Integer = 51

    Public ReadOnly Property ServerName As String
        Get
            Return MachineName & If(String.IsNullOrEmpty(InstanceName), "", "\" & InstanceName)
        End Get
    End Property

    Public Function Folder(kind As String) As String
        Dim f = Path.Combine(DataFolder, kind)
        Directory.CreateDirectory(f)
        Return f & "/"
    End Function

    Public Function Db(name As String) As Database
        Return Databases.FirstOrDefault(Function(d) String.Equals(d.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function LoginNamed(name As String) As Login
        Return Logins.FirstOrDefault(Function(l) String.Equals(l.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function LoginBySid(sid As Byte()) As Login
        Return Logins.FirstOrDefault(Function(l) sid IsNot Nothing AndAlso l.Sid.SequenceEqual(sid))
    End Function

    Public Function NewSpid() As Integer
        SyncLock Lock
            _nextSpid += 1
            Return _nextSpid - 1
        End SyncLock
    End Function

    Public Function CreateDatabase(name As String, owner As Login) As Database
        ' The Id is one past the highest existing Id, or 5 for an empty list; with master at Id 1,
        ' as Start adds it, the next database gets 2, whereas SQL Server keeps 2 to 4 for tempdb,
        ' model and msdb.
        Dim d As New Database With {.Name = name, .OwnerSid = owner.Sid, .Id = Databases.Select(Function(x) x.Id).DefaultIfEmpty(4).Max() + 1}
        ' Only the Data and Log folders are created; no .mdf or .ldf file is written, whereas SQL
        ' Server creates both.
        d.Files.Add(New DbFile With {.LogicalName = name, .PhysicalName = Folder("Data") & name & ".mdf", .Type = "ROWS", .FileId = 1})
        d.Files.Add(New DbFile With {.LogicalName = name & "_log", .PhysicalName = Folder("Log") & name & "_log.ldf", .Type = "LOG", .FileId = 2})
        Databases.Add(d)
        Return d
    End Function
End Class

<Serializable>
Public Class Login
    Public Name As String
    Public Sid As Byte()
    Public Password As String
End Class

Public Class Session
    Public Spid As Integer
    Public Login As Login
    Public Host As String = ""
    Public Program As String = ""
    Public Database As String = "master"
    Public LoginDatabase As String = "master"
    Public Client As Net.Sockets.TcpClient
    ''' <summary>Set by "insert bulk": the table and options the next bulk-load message fills.</summary>
    Public PendingBulk As Tuple(Of Table, Boolean)
    ''' <summary>
    ''' Ended by SINGLE_USER WITH ROLLBACK IMMEDIATE. The socket stays open: the client's next request
    ''' starts a new session on it, as SqlClient reconnects an idle pooled connection that was killed.
    ''' </summary>
    Public Killed As Boolean
End Class

<Serializable>
Public Class Database
    Public Name As String
    Public Id As Integer
    Public OwnerSid As Byte()
    Public Collation As String = ServerModel.Collation
    Public CompatibilityLevel As Integer = 160
    Public Trustworthy As Boolean
    Public SingleUser As Boolean
    Public Files As New List(Of DbFile)
    Public Users As New List(Of DbUser)
    Public Tables As New List(Of Table)
    Public NextObjectId As Integer = 1000

    Public Function Table(name As String) As Table
        Return Tables.FirstOrDefault(Function(t) String.Equals(t.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public Function NewObjectId() As Integer
        NextObjectId += 1
        Return NextObjectId
    End Function

    ''' <summary>Pages of 8 KB, as sys.master_files reports them.</summary>
    Public Function FilePages(f As DbFile) As Long
        ' Sizes follow a formula: a log always gives 128 pages, a data file 256 plus one per ten
        ' rows across the database's tables, so 1,000 rows give 356; SQL Server reports each
        ' file's real size.
        If f.Type = "LOG" Then Return 128
        Return 256 + Tables.Sum(Function(t) CLng(t.Rows.Count)) \ 10
    End Function
End Class

<Serializable>
Public Class DbFile
    Public LogicalName As String
    Public PhysicalName As String
    Public Type As String
    Public FileId As Integer
End Class

<Serializable>
Public Class DbUser
    Public Name As String
    Public Sid As Byte()
End Class

<Serializable>
Public Class Table
    Public Name As String
    Public ObjectId As Integer
    Public Columns As New List(Of Column)
    Public Indexes As New List(Of Index)
    Public ForeignKeys As New List(Of ForeignKey)
    Public Triggers As New List(Of Trigger)
    Public Rows As New List(Of Object())
    Public IdentityCurrent As Long?

    Public Function ColumnIndex(name As String) As Integer
        Return Columns.FindIndex(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
    End Function

    Public ReadOnly Property IdentityColumn As Column
        Get
            Return Columns.FirstOrDefault(Function(c) c.IsIdentity)
        End Get
    End Property
End Class

<Serializable>
Public Class Column
    Public Name As String
    Public ColumnId As Integer
    Public Type As String
    ''' <summary>Bytes, -1 for (max).</summary>
    Public MaxLength As Integer
    Public Precision As Integer
    Public Scale As Integer
    Public Nullable As Boolean = True
    Public Collation As String
    Public IsIdentity As Boolean
    Public Seed As Long = 1
    Public Increment As Long = 1
    Public DefaultName As String
    Public DefaultDefinition As String
    ''' <summary>A computed column's definition, Nothing for a stored column.</summary>
    Public Computed As String
    Public Persisted As Boolean
End Class

<Serializable>
Public Class Index
    Public Name As String
    Public IndexId As Integer
    Public ObjectId As Integer
    Public IsPrimaryKey As Boolean
    Public IsUnique As Boolean
    Public IsUniqueConstraint As Boolean
    Public Clustered As Boolean
    Public Keys As New List(Of Tuple(Of String, Boolean))
    Public Included As New List(Of String)
    ''' <summary>A filtered index's WHERE predicate, Nothing when it has none.</summary>
    Public Filter As String
End Class

<Serializable>
Public Class ForeignKey
    Public Name As String
    Public ObjectId As Integer
    Public RefTable As String
    Public Columns As New List(Of String)
    Public RefColumns As New List(Of String)
    Public OnDelete As String = "NO_ACTION"
    Public OnUpdate As String = "NO_ACTION"
    Public Enabled As Boolean = True
End Class

<Serializable>
Public Class Trigger
    Public Name As String
    Public ObjectId As Integer
    Public Definition As String
    Public Disabled As Boolean
End Class
