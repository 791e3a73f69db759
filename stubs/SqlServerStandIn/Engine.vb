' STAND-IN for SQL Server: the statements of the SQL Server stand-in (see Program.vb). It is not a SQL
' engine: it recognises each statement form that NMDbTransfer, SqlClient and the seed script send and
' acts on the in-memory model; anything else answers error 102.
Imports System.Globalization
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography

Public Class Engine
    Private ReadOnly _server As ServerModel
    Private _s As Session
    Private _p As Dictionary(Of String, Object)
    Private _infos As List(Of String)
    Private Const Name As String = "((?:\[(?:[^\]]|\]\])+\]|\w+)(?:\.(?:\[(?:[^\]]|\]\])+\]|\w+))*)"
    Private Const Ident As String = "(\[(?:[^\]]|\]\])+\]|\w+)"
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Public Sub New(server As ServerModel)
        _server = server
    End Sub

    Public Function Execute(s As Session, sql As String, params As Dictionary(Of String, Object), infos As List(Of String)) As List(Of Object)
        _s = s : _p = params : _infos = infos
        Dim results As New List(Of Object)
        Run(sql, results)
        Return results
    End Function

    ' ---------------------------------------------------------------- names and values
    Private Shared Function Unq(n As String) As String
        n = n.Trim()
        If n.StartsWith("[") AndAlso n.EndsWith("]") Then Return n.Substring(1, n.Length - 2).Replace("]]", "]")
        Return n
    End Function

    ''' <summary>The last part of a dotted name, brackets removed: [dbo].[T] and dbo.T give T.</summary>
    Private Shared Function Last(n As String) As String
        Dim parts = Regex.Matches(n, Ident)
        Return Unq(parts(parts.Count - 1).Value)
    End Function

    Private ReadOnly Property Db As Database
        Get
            Return _server.Db(_s.Database)
        End Get
    End Property

    Private Function Tbl(n As String, Optional d As Database = Nothing) As Table
        Dim t = If(d, Db)?.Table(Last(n))
        If t Is Nothing Then Throw New ServerError(208, $"Invalid object name '{Last(n)}'.")
        Return t
    End Function

    Private Function DbNamed(n As String) As Database
        Dim d = _server.Db(Unq(n))
        If d Is Nothing Then Throw New ServerError(911, $"Database '{Unq(n)}' does not exist. Make sure that the name is entered correctly.")
        Return d
    End Function

    Private Function Param(n As String) As Object
        Dim v As Object = Nothing
        If Not _p.TryGetValue(n, v) Then Throw New ServerError(137, $"Must declare the scalar variable ""{n}"".")
        Return v
    End Function

    ''' <summary>A string operand: @param, N'text' or 'text'.</summary>
    Private Function Text(operand As String) As String
        operand = operand.Trim()
        If operand.StartsWith("@") Then Return CStr(Param(operand))
        Dim m = Regex.Match(operand, "^N?'(.*)'$", RegexOptions.Singleline)
        Return m.Groups(1).Value.Replace("''", "'")
    End Function

    Private Shared Function FsPath(p As String) As String
        Return p.Replace("\", "/")
    End Function

    Private Shared Function Int(name As String) As ColDef
        Return New ColDef(name, "int", 4)
    End Function
    Private Shared Function NVar(name As String, Optional chars As Integer = 128) As ColDef
        Return New ColDef(name, "nvarchar", chars * 2)
    End Function
    Private Shared Function Bit(name As String) As ColDef
        Return New ColDef(name, "bit", 1)
    End Function

    ' ---------------------------------------------------------------- dispatch
    Private Sub Run(sql As String, results As List(Of Object))
        Dim s = Regex.Replace(sql, "^(\s*--[^\n]*(\n|$))+", "").Trim()
        Dim m As Match
        ' SET options are accepted and change nothing.
        Do
            m = Regex.Match(s, "^SET\s+(?!FMTONLY ON select)[A-Z_]+(\s+[A-Z_]+)*\s+(ON|OFF|-?\d+)\s*(;|$)", RegexOptions.IgnoreCase)
            If Not m.Success Then Exit Do
            s = s.Substring(m.Length).Trim()
        Loop
        Do
            m = Regex.Match(s, ";?\s*SET\s+[A-Z_]+\s+(ON|OFF)\s*;?\s*$", RegexOptions.IgnoreCase)
            If Not m.Success OrElse m.Index = 0 Then Exit Do
            s = s.Substring(0, m.Index).Trim()
        Loop
        If s = "" Then Return
        Dim c = Regex.Replace(s, "\s+", " ")
        Dim opt = RegexOptions.IgnoreCase Or RegexOptions.Singleline

        m = Regex.Match(s, "^select @@trancount; SET FMTONLY ON select \* from " & Name & " SET FMTONLY OFF\s*;?\s*exec .*?sp_tablecollations_\d+ ", opt)
        If m.Success Then BulkMetadata(Tbl(m.Groups(1).Value), results) : Return
        m = Regex.Match(s, "^insert bulk " & Name & "\s*\((.*)\)\s*(with\s*\((.*)\))?$", opt)
        If m.Success Then
            _s.PendingBulk = Tuple.Create(Tbl(m.Groups(1).Value), m.Groups(4).Value.ToUpperInvariant().Contains("KEEP_NULLS"))
            results.Add(Nothing) : Return
        End If

        m = Regex.Match(s, "^IF OBJECT_ID\(N'((?:[^']|'')*)',\s*N'(U|TR)'\) IS NULL\s*(.*)$", opt)
        If m.Success Then
            Dim n = Last(m.Groups(1).Value.Replace("''", "'"))
            Dim exists = If(m.Groups(2).Value.ToUpperInvariant() = "U", Db.Table(n) IsNot Nothing, Db.Tables.Any(Function(t) t.Triggers.Any(Function(tr) String.Equals(tr.Name, n, StringComparison.OrdinalIgnoreCase))))
            If Not exists Then Run(m.Groups(3).Value, results) Else results.Add(Nothing)
            Return
        End If
        m = Regex.Match(s, "^IF NOT EXISTS \(SELECT 1 FROM sys\.indexes WHERE name = N'((?:[^']|'')*)' AND object_id = OBJECT_ID\(N'((?:[^']|'')*)'\)\)\s*(.*)$", opt)
        If m.Success Then
            Dim t = Db.Table(Last(m.Groups(2).Value.Replace("''", "'")))
            Dim ix = m.Groups(1).Value.Replace("''", "'")
            If t Is Nothing OrElse Not t.Indexes.Any(Function(i) String.Equals(i.Name, ix, StringComparison.OrdinalIgnoreCase)) Then Run(m.Groups(3).Value, results) Else results.Add(Nothing)
            Return
        End If
        m = Regex.Match(s, "^IF NOT EXISTS \(SELECT 1 FROM sys\.foreign_keys WHERE name = N'((?:[^']|'')*)'\)\s*(.*)$", opt)
        If m.Success Then
            Dim fk = m.Groups(1).Value.Replace("''", "'")
            If Not Db.Tables.Any(Function(t) t.ForeignKeys.Any(Function(f) String.Equals(f.Name, fk, StringComparison.OrdinalIgnoreCase))) Then Run(m.Groups(2).Value, results) Else results.Add(Nothing)
            Return
        End If
        m = Regex.Match(s, "^IF DB_ID\((@\w+)\) IS NOT NULL\s+(.*)$", opt)
        If m.Success Then
            If _server.Db(CStr(Param(m.Groups(1).Value))) IsNot Nothing Then Run(m.Groups(2).Value, results) Else results.Add(Nothing)
            Return
        End If
        m = Regex.Match(s, "^BEGIN\s+(.*)\s+END$", opt)
        If m.Success Then Run(m.Groups(1).Value, results) : Return
        m = Regex.Match(s, "^EXEC\s*\(\s*N'(.*)'\s*\)$", opt)
        If m.Success Then Run(m.Groups(1).Value.Replace("''", "'"), results) : Return

        If c.EndsWith(";") Then c = c.Substring(0, c.Length - 1).Trim() : s = s.TrimEnd().TrimEnd(";"c)
        Dim r = Catalog(c)
        If r IsNot Nothing Then results.Add(r) : Return
        If Regex.IsMatch(s, "^CREATE\s+TRIGGER\s", opt) Then results.Add(CreateTrigger(s)) : Return
        If Regex.IsMatch(s, "^CREATE\s+TABLE\s", opt) Then results.Add(CreateTable(s)) : Return
        If Regex.IsMatch(s, "^SELECT\s", opt) Then results.Add(SelectStatement(s)) : Return
        If Regex.IsMatch(s, "^INSERT\s+INTO\s", opt) Then results.Add(InsertValues(s)) : Return
        results.Add(Statement(c))
    End Sub

    ' ---------------------------------------------------------------- catalog queries
    Private Function Catalog(c As String) As ResultSet
        If c.Contains("FROM sys.databases d WHERE d.name = @n") Then
            Dim r As New ResultSet(NVar("name"), NVar("collation_name"), New ColDef("compatibility_level", "tinyint", 1), Bit("is_trustworthy_on"), NVar("owner_name"), New ColDef("size_mb", "float", 8))
            Dim d = _server.Db(CStr(Param("@n")))
            If d IsNot Nothing Then r.Rows.Add({d.Name, d.Collation, d.CompatibilityLevel, d.Trustworthy, _server.LoginBySid(d.OwnerSid)?.Name, d.Files.Sum(Function(f) d.FilePages(f)) * 8.0 / 1024})
            Return r
        End If
        If c.Contains("FROM sys.master_files WHERE database_id = DB_ID(@n)") Then
            Dim r As New ResultSet(NVar("name"), NVar("physical_name", 260), NVar("type_desc", 60))
            Dim d = _server.Db(CStr(Param("@n")))
            If d IsNot Nothing Then
                For Each f In d.Files.OrderBy(Function(x) If(x.Type = "ROWS", 0, 1)).ThenBy(Function(x) x.FileId)
                    r.Rows.Add({f.LogicalName, f.PhysicalName, f.Type})
                Next
            End If
            Return r
        End If
        If c.Contains("FROM sys.tables t JOIN sys.schemas s ON s.schema_id = t.schema_id WHERE s.name = 'dbo' AND t.is_ms_shipped = 0") Then
            Dim r As New ResultSet(NVar("name"))
            For Each t In Db.Tables.OrderBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase)
                r.Rows.Add({t.Name})
            Next
            Return r
        End If
        If c.StartsWith("SELECT COUNT(*) FROM sys.tables t JOIN sys.schemas s") Then
            Return Count(If(Db.Table(CStr(Param("@t"))) Is Nothing, 0, 1))
        End If
        If c.Contains("FROM sys.dm_exec_sessions") Then
            Dim r As New ResultSet(New ColDef("session_id", "smallint", 2), NVar("host_name"), NVar("program_name"), NVar("login_name"))
            For Each x In _server.Sessions.Where(Function(o) o IsNot _s AndAlso String.Equals(o.Database, CStr(Param("@db")), StringComparison.OrdinalIgnoreCase) AndAlso
                                                  Not (o.Program = "NotifyMe DbTransfer" AndAlso String.Equals(o.Host, CStr(Param("@host")), StringComparison.OrdinalIgnoreCase)))
                r.Rows.Add({x.Spid, x.Host, x.Program, x.Login.Name})
            Next
            Return r
        End If
        If c.Contains("AS IsPersisted FROM sys.tables t") Then
            Dim r As New ResultSet(Int("column_id"), NVar("ColumnName"), NVar("TypeName"), New ColDef("MaxLength", "smallint", 2), New ColDef("Precision", "tinyint", 1), New ColDef("Scale", "tinyint", 1),
                                   Bit("IsNullable"), NVar("CollationName"), Int("IsIdentity"), New ColDef("IdentitySeed", "bigint", 8), New ColDef("IdentityIncrement", "bigint", 8), NVar("DefaultName"), NVar("DefaultDefinition", 4000), Bit("IsComputed"),
                                   NVar("ComputedDefinition", 4000), Bit("IsPersisted"))
            Dim t = Db.Table(CStr(Param("@t")))
            If t IsNot Nothing Then
                For Each col In t.Columns
                    r.Rows.Add({col.ColumnId, col.Name, col.Type, col.MaxLength, col.Precision, col.Scale, col.Nullable, col.Collation, If(col.IsIdentity, 1, 0),
                                If(col.IsIdentity, col.Seed, 0L), If(col.IsIdentity, col.Increment, 0L), col.DefaultName, col.DefaultDefinition, col.Computed IsNot Nothing,
                                col.Computed, If(col.Computed Is Nothing, Nothing, CObj(col.Persisted))})
                Next
            End If
            Return r
        End If
        If c.Contains("FROM sys.indexes i JOIN sys.tables t") Then
            Dim r As New ResultSet(NVar("IndexName"), Int("index_id"), Bit("is_primary_key"), Bit("is_unique"), Bit("is_unique_constraint"), NVar("TypeDesc", 60), NVar("FilterDefinition", 4000),
                                   New ColDef("key_ordinal", "tinyint", 1), Bit("is_descending_key"), Bit("is_included_column"), NVar("ColumnName"))
            Dim t = Db.Table(CStr(Param("@t")))
            If t IsNot Nothing Then
                For Each ix In t.Indexes.OrderBy(Function(x) x.IndexId)
                    For k = 0 To ix.Keys.Count - 1
                        r.Rows.Add({ix.Name, ix.IndexId, ix.IsPrimaryKey, ix.IsUnique, ix.IsUniqueConstraint, If(ix.Clustered, "CLUSTERED", "NONCLUSTERED"), ix.Filter, k + 1, ix.Keys(k).Item2, False, ix.Keys(k).Item1})
                    Next
                    For Each inc In ix.Included
                        r.Rows.Add({ix.Name, ix.IndexId, ix.IsPrimaryKey, ix.IsUnique, ix.IsUniqueConstraint, If(ix.Clustered, "CLUSTERED", "NONCLUSTERED"), ix.Filter, 0, False, True, inc})
                    Next
                Next
            End If
            Return r
        End If
        If c.Contains("FROM sys.foreign_keys fk JOIN sys.tables pt") Then
            Dim r As New ResultSet(NVar("FkName"), NVar("RefTable"), NVar("OnDelete", 60), NVar("OnUpdate", 60), NVar("ParentColumn"), NVar("RefColumn"), Int("constraint_column_id"))
            Dim t = Db.Table(CStr(Param("@t")))
            If t IsNot Nothing Then
                For Each fk In t.ForeignKeys.OrderBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase)
                    For k = 0 To fk.Columns.Count - 1
                        r.Rows.Add({fk.Name, fk.RefTable, fk.OnDelete, fk.OnUpdate, fk.Columns(k), fk.RefColumns(k), k + 1})
                    Next
                Next
            End If
            Return r
        End If
        If c.Contains("FROM sys.triggers tr JOIN sys.tables t") Then
            Dim r As New ResultSet(NVar("name"), New ColDef("definition", "nvarchar", -1), Bit("is_disabled"))
            Dim t = Db.Table(CStr(Param("@t")))
            If t IsNot Nothing Then
                For Each tr In t.Triggers.OrderBy(Function(x) x.Name, StringComparer.OrdinalIgnoreCase)
                    r.Rows.Add({tr.Name, tr.Definition, tr.Disabled})
                Next
            End If
            Return r
        End If
        If c.StartsWith("SELECT c.name FROM sys.columns c JOIN sys.tables t") OrElse c.StartsWith("SELECT c.name FROM sys.computed_columns c JOIN sys.tables t") Then
            Dim r As New ResultSet(NVar("name"))
            Dim t = Db.Table(CStr(Param("@t")))
            If t IsNot Nothing Then
                For Each col In t.Columns.Where(Function(x) (x.Computed IsNot Nothing) = c.Contains("sys.computed_columns")) : r.Rows.Add({col.Name}) : Next
            End If
            Return r
        End If
        If c.StartsWith("SELECT COUNT(*) FROM sys.identity_columns ic JOIN sys.tables t") Then
            Dim t = Db.Table(CStr(Param("@t")))
            Return Count(If(t IsNot Nothing AndAlso t.IdentityColumn IsNot Nothing, 1, 0))
        End If
        If c.StartsWith("SELECT COUNT(*) FROM sys.foreign_keys fk JOIN sys.tables t ON t.object_id = fk.referenced_object_id") Then
            Dim n = CStr(Param("@t"))
            Return Count(Db.Tables.Sum(Function(t) t.ForeignKeys.Where(Function(f) String.Equals(f.RefTable, n, StringComparison.OrdinalIgnoreCase)).Count()))
        End If
        If c.Contains("FROM sys.database_principals dp LEFT JOIN sys.server_principals sp ON sp.sid = dp.sid") Then
            Dim r As New ResultSet(NVar("name"))
            For Each u In Db.Users.Where(Function(x) _server.LoginBySid(x.Sid) Is Nothing)
                r.Rows.Add({u.Name})
            Next
            Return r
        End If
        If c.StartsWith("SELECT COUNT(*) FROM sys.server_principals WHERE name = @n") Then
            Return Count(If(_server.LoginNamed(CStr(Param("@n"))) Is Nothing, 0, 1))
        End If
        If c.StartsWith("SELECT COUNT(*) FROM sys.database_principals WHERE name = @n") Then
            Return Count(Db.Users.Where(Function(u) String.Equals(u.Name, CStr(Param("@n")), StringComparison.OrdinalIgnoreCase)).Count())
        End If
        Return Nothing
    End Function

    Private Shared Function Count(n As Integer) As ResultSet
        Dim r As New ResultSet(Int(""))
        r.Rows.Add({n})
        Return r
    End Function

    Private Sub BulkMetadata(t As Table, results As List(Of Object))
        Dim tc As New ResultSet(Int(""))
        tc.Rows.Add({0})
        results.Add(tc)
        results.Add(New ResultSet(t.Columns.Select(Function(col) ColDef.FromColumn(col)).ToArray()))
        Dim coll As New ResultSet(Int("colid"), NVar("name"), New ColDef("tds_collation_100", "varbinary", 5), NVar("collation_name"))
        For Each col In t.Columns
            coll.Rows.Add({col.ColumnId, col.Name, If(col.Collation Is Nothing, Nothing, CType(Wire.CollationBytes.Clone(), Byte())), col.Collation})
        Next
        results.Add(coll)
    End Sub

    ' ---------------------------------------------------------------- DDL and the rest
    Private Function Statement(c As String) As Object
        Dim opt = RegexOptions.IgnoreCase
        Dim m As Match
        m = Regex.Match(c, "^CREATE (UNIQUE )?(CLUSTERED |NONCLUSTERED )?INDEX " & Ident & " ON " & Name & " ?\((.*?)\)( INCLUDE ?\((.*?)\))?( WHERE (.*))?$", opt)
        If m.Success Then
            Dim t = Tbl(m.Groups(4).Value)
            t.Indexes.Add(MakeIndex(t, Unq(m.Groups(3).Value), m.Groups(5).Value, m.Groups(2).Value, m.Groups(1).Success, False, False, m.Groups(7).Value))
            If m.Groups(9).Success Then t.Indexes.Last().Filter = m.Groups(9).Value
            Return Nothing
        End If
        m = Regex.Match(c, "^ALTER TABLE " & Name & " ADD CONSTRAINT " & Ident & " (UNIQUE|PRIMARY KEY) ?(CLUSTERED|NONCLUSTERED)? ?\((.*?)\)$", opt)
        If m.Success Then
            Dim t = Tbl(m.Groups(1).Value)
            Dim pk = m.Groups(3).Value.ToUpperInvariant() <> "UNIQUE"
            t.Indexes.Add(MakeIndex(t, Unq(m.Groups(2).Value), m.Groups(5).Value, m.Groups(4).Value, True, Not pk, pk, ""))
            Return Nothing
        End If
        m = Regex.Match(c, "^ALTER TABLE " & Name & " (WITH (NO)?CHECK )?ADD CONSTRAINT " & Ident & " FOREIGN KEY ?\((.*?)\) REFERENCES " & Name & " ?\((.*?)\)(.*)$", opt)
        If m.Success Then
            Dim t = Tbl(m.Groups(1).Value)
            Dim fk As New ForeignKey With {.Name = Unq(m.Groups(4).Value), .ObjectId = Db.NewObjectId(), .RefTable = Tbl(m.Groups(6).Value).Name}
            fk.Columns.AddRange(m.Groups(5).Value.Split(","c).Select(Function(x) Unq(x)))
            fk.RefColumns.AddRange(m.Groups(7).Value.Split(","c).Select(Function(x) Unq(x)))
            Dim rest = m.Groups(8).Value
            Dim d = Regex.Match(rest, "ON DELETE (CASCADE|SET NULL|SET DEFAULT|NO ACTION)", opt)
            If d.Success Then fk.OnDelete = d.Groups(1).Value.ToUpperInvariant().Replace(" ", "_")
            Dim u = Regex.Match(rest, "ON UPDATE (CASCADE|SET NULL|SET DEFAULT|NO ACTION)", opt)
            If u.Success Then fk.OnUpdate = u.Groups(1).Value.ToUpperInvariant().Replace(" ", "_")
            If Not m.Groups(3).Success Then CheckForeignKey(t, fk)
            t.ForeignKeys.Add(fk)
            Return Nothing
        End If
        m = Regex.Match(c, "^ALTER TABLE " & Name & " (NOCHECK|WITH CHECK CHECK|CHECK) CONSTRAINT ALL$", opt)
        If m.Success Then
            Dim t = Tbl(m.Groups(1).Value)
            Dim mode = m.Groups(2).Value.ToUpperInvariant()
            If mode = "WITH CHECK CHECK" Then
                For Each fk In t.ForeignKeys : CheckForeignKey(t, fk) : Next
            End If
            For Each fk In t.ForeignKeys : fk.Enabled = mode <> "NOCHECK" : Next
            Return Nothing
        End If
        m = Regex.Match(c, "^ALTER TABLE " & Name & " (DISABLE|ENABLE) TRIGGER ALL$", opt)
        If m.Success Then
            For Each tr In Tbl(m.Groups(1).Value).Triggers : tr.Disabled = m.Groups(2).Value.ToUpperInvariant() = "DISABLE" : Next
            Return Nothing
        End If
        m = Regex.Match(c, "^(DISABLE|ENABLE) TRIGGER " & Ident & " ON " & Name & "$", opt)
        If m.Success Then
            Dim tr = Tbl(m.Groups(3).Value).Triggers.FirstOrDefault(Function(x) String.Equals(x.Name, Unq(m.Groups(2).Value), StringComparison.OrdinalIgnoreCase))
            If tr Is Nothing Then Throw New ServerError(3701, $"Cannot find the trigger '{Unq(m.Groups(2).Value)}', because it does not exist or you do not have permission.")
            tr.Disabled = m.Groups(1).Value.ToUpperInvariant() = "DISABLE"
            Return Nothing
        End If
        ' DELETE FROM here empties the table without checking foreign keys that reference it and
        ' without firing its triggers, unlike SQL Server, which rejects the delete with error 547
        ' when an enabled foreign key still references a removed row, and runs the table's enabled
        ' DELETE triggers.
        m = Regex.Match(c, "^DELETE FROM " & Name & "$", opt)
        If m.Success Then
            Dim t = Tbl(m.Groups(1).Value)
            Dim n = t.Rows.Count
            t.Rows.Clear()
            Return CLng(n)
        End If
        m = Regex.Match(c, "^TRUNCATE TABLE " & Name & "$", opt)
        If m.Success Then
            Dim t = Tbl(m.Groups(1).Value)
            If Db.Tables.Any(Function(o) o.ForeignKeys.Any(Function(f) String.Equals(f.RefTable, t.Name, StringComparison.OrdinalIgnoreCase))) Then
                Throw New ServerError(4712, $"Cannot truncate table '{t.Name}' because it is being referenced by a FOREIGN KEY constraint.")
            End If
            t.Rows.Clear()
            t.IdentityCurrent = Nothing
            Return Nothing
        End If
        m = Regex.Match(c, "^DBCC CHECKIDENT ?\(" & Name & " ?, ?RESEED\)$", opt)
        If m.Success Then
            Dim t = Tbl(m.Groups(1).Value)
            Dim ic = t.IdentityColumn
            If ic Is Nothing Then Throw New ServerError(7997, $"'{t.Name}' does not contain an identity column.")
            Dim i = t.Columns.IndexOf(ic)
            ' With RESEED and no new value, this stub sets the current identity to the largest
            ' column value whenever the table has rows, even when the current value is already
            ' higher. SQL Server, for a positive increment, resets it only when the current value
            ' is below that maximum.
            Dim max = t.Rows.Where(Function(r) r(i) IsNot Nothing).Select(Function(r) CLng(r(i))).DefaultIfEmpty().Max()
            _infos.Add($"Checking identity information: current identity value '{If(t.IdentityCurrent.HasValue, t.IdentityCurrent.ToString(), "NULL")}', current column value '{If(t.Rows.Count = 0, "NULL", max.ToString())}'.")
            If t.Rows.Count > 0 Then t.IdentityCurrent = max
            _infos.Add("DBCC execution completed. If DBCC printed error messages, contact your system administrator.")
            Return Nothing
        End If
        m = Regex.Match(c, "^CREATE DATABASE " & Ident & "$", opt)
        If m.Success Then
            If _server.Db(Unq(m.Groups(1).Value)) IsNot Nothing Then Throw New ServerError(1801, $"Database '{Unq(m.Groups(1).Value)}' already exists. Choose a different database name.")
            _server.CreateDatabase(Unq(m.Groups(1).Value), _s.Login)
            Return Nothing
        End If
        m = Regex.Match(c, "^USE " & Ident & "$", opt)
        If m.Success Then
            _s.Database = DbNamed(m.Groups(1).Value).Name
            Return _s.Database
        End If
        m = Regex.Match(c, "^CREATE LOGIN " & Ident & " WITH PASSWORD ?= ?(N?'(?:[^']|'')*')", opt)
        If m.Success Then
            If _server.LoginNamed(Unq(m.Groups(1).Value)) IsNot Nothing Then Throw New ServerError(15025, $"The server principal '{Unq(m.Groups(1).Value)}' already exists.")
            _server.Logins.Add(New Login With {.Name = Unq(m.Groups(1).Value), .Password = Text(m.Groups(2).Value), .Sid = Guid.NewGuid().ToByteArray()})
            Return Nothing
        End If
        m = Regex.Match(c, "^CREATE USER " & Ident & " (FOR|FROM) LOGIN " & Ident & "$", opt)
        If m.Success Then
            Dim l = _server.LoginNamed(Unq(m.Groups(3).Value))
            If l Is Nothing Then Throw New ServerError(15007, $"'{Unq(m.Groups(3).Value)}' is not a valid login or you do not have permission.")
            Db.Users.Add(New DbUser With {.Name = Unq(m.Groups(1).Value), .Sid = l.Sid})
            Return Nothing
        End If
        m = Regex.Match(c, "^ALTER USER " & Ident & " WITH LOGIN ?= ?" & Ident & "$", opt)
        If m.Success Then
            Dim u = Db.Users.FirstOrDefault(Function(x) String.Equals(x.Name, Unq(m.Groups(1).Value), StringComparison.OrdinalIgnoreCase))
            Dim l = _server.LoginNamed(Unq(m.Groups(2).Value))
            If u Is Nothing OrElse l Is Nothing Then Throw New ServerError(15151, $"Cannot alter the user '{Unq(m.Groups(1).Value)}', because it does not exist or you do not have permission.")
            u.Sid = l.Sid
            Return Nothing
        End If
        m = Regex.Match(c, "^ALTER DATABASE " & Ident & " SET (SINGLE_USER WITH ROLLBACK IMMEDIATE|MULTI_USER|TRUSTWORTHY ON|TRUSTWORTHY OFF)$", opt)
        If m.Success Then
            Dim d = DbNamed(m.Groups(1).Value)
            Select Case m.Groups(2).Value.ToUpperInvariant()
                Case "MULTI_USER" : d.SingleUser = False
                Case "TRUSTWORTHY ON" : d.Trustworthy = True
                Case "TRUSTWORTHY OFF" : d.Trustworthy = False
                Case Else
                    d.SingleUser = True
                    For Each o In _server.Sessions.Where(Function(x) x IsNot _s AndAlso String.Equals(x.Database, d.Name, StringComparison.OrdinalIgnoreCase)).ToList()
                        _server.Sessions.Remove(o)
                        o.Killed = True
                    Next
                    _infos.Add("Nonqualified transactions are being rolled back. Estimated rollback completion: 100%.")
            End Select
            Return Nothing
        End If
        m = Regex.Match(c, "^ALTER AUTHORIZATION ON DATABASE::" & Ident & " TO " & Ident & "$", opt)
        If m.Success Then
            Dim l = _server.LoginNamed(Unq(m.Groups(2).Value))
            If l Is Nothing Then Throw New ServerError(15151, $"Cannot find the principal '{Unq(m.Groups(2).Value)}', because it does not exist or you do not have permission.")
            DbNamed(m.Groups(1).Value).OwnerSid = l.Sid
            Return Nothing
        End If
        m = Regex.Match(c, "^BACKUP DATABASE " & Ident & " TO DISK ?= ?(@\w+|N?'(?:[^']|'')*')(.*)$", opt)
        If m.Success Then Return Backup(DbNamed(m.Groups(1).Value), FsPath(Text(m.Groups(2).Value)), m.Groups(3).Value)
        m = Regex.Match(c, "^RESTORE (VERIFYONLY|FILELISTONLY) FROM DISK ?= ?(@\w+|N?'(?:[^']|'')*')", opt)
        If m.Success Then
            Dim path = FsPath(Text(m.Groups(2).Value))
            Dim d = ReadBackup(path)
            If m.Groups(1).Value.ToUpperInvariant() = "VERIFYONLY" Then
                _infos.Add($"The backup set on file 1 is valid.")
                Return Nothing
            End If
            Dim r As New ResultSet(NVar("LogicalName"), NVar("PhysicalName", 260), NVar("Type", 1))
            For Each f In d.Files
                r.Rows.Add({f.LogicalName, f.PhysicalName, If(f.Type = "LOG", "L", "D")})
            Next
            Return r
        End If
        m = Regex.Match(c, "^RESTORE DATABASE " & Ident & " FROM DISK ?= ?(@\w+|N?'(?:[^']|'')*')(.*)$", opt)
        If m.Success Then Return Restore(Unq(m.Groups(1).Value), FsPath(Text(m.Groups(2).Value)), m.Groups(3).Value)
        Throw New ServerError(102, "Incorrect syntax: the SQL Server stand-in does not know this statement: " & c)
    End Function

    Private Function MakeIndex(t As Table, n As String, keys As String, kind As String, unique As Boolean, uniqueConstraint As Boolean, pk As Boolean, included As String) As Index
        Dim ix As New Index With {.Name = n, .IndexId = If(kind.Trim().ToUpperInvariant() = "CLUSTERED", 1, Math.Max(2, t.Indexes.Select(Function(x) x.IndexId).DefaultIfEmpty(1).Max() + 1)),
            .ObjectId = t.ObjectId, .IsPrimaryKey = pk, .IsUnique = unique OrElse pk, .IsUniqueConstraint = uniqueConstraint,
            .Clustered = kind.Trim().ToUpperInvariant() = "CLUSTERED" OrElse (pk AndAlso kind.Trim() = "")}
        If ix.Clustered Then ix.IndexId = 1
        For Each k In SplitTop(keys)
            Dim km = Regex.Match(k.Trim(), "^" & Ident & "(\s+(ASC|DESC))?$", RegexOptions.IgnoreCase)
            Dim i = t.ColumnIndex(Unq(km.Groups(1).Value))
            If i < 0 Then Throw New ServerError(1911, $"Column name '{Unq(km.Groups(1).Value)}' does not exist in the target table or view.")
            ix.Keys.Add(Tuple.Create(t.Columns(i).Name, km.Groups(3).Value.ToUpperInvariant() = "DESC"))
        Next
        If included <> "" Then ix.Included.AddRange(SplitTop(included).Select(Function(x) Unq(x)))
        Return ix
    End Function

    ''' <summary>Every row's non-NULL key must exist in the referenced table (error 547).</summary>
    Private Sub CheckForeignKey(t As Table, fk As ForeignKey)
        Dim rt = Tbl(fk.RefTable)
        Dim idx = fk.Columns.Select(Function(x) t.ColumnIndex(x)).ToArray()
        Dim ridx = fk.RefColumns.Select(Function(x) rt.ColumnIndex(x)).ToArray()
        Dim keys As New HashSet(Of String)(rt.Rows.Select(Function(r) String.Join(ChrW(1), ridx.Select(Function(i) Key(r(i))))))
        For Each r In t.Rows
            If idx.Any(Function(i) r(i) Is Nothing) Then Continue For
            If Not keys.Contains(String.Join(ChrW(1), idx.Select(Function(i) Key(r(i))))) Then
                Throw New ServerError(547, $"The ALTER TABLE statement conflicted with the FOREIGN KEY constraint ""{fk.Name}"". The conflict occurred in database ""{Db.Name}"", table ""dbo.{rt.Name}"", column '{fk.RefColumns(0)}'.")
            End If
        Next
    End Sub

    Private Shared Function Key(v As Object) As String
        Return Convert.ToString(v, Inv).ToUpperInvariant()
    End Function

    ''' <summary>Splits on commas outside parentheses and quotes.</summary>
    Private Shared Function SplitTop(s As String) As List(Of String)
        Dim parts As New List(Of String)
        Dim depth = 0, quote = False, start = 0
        For i = 0 To s.Length - 1
            Dim ch = s(i)
            If ch = "'"c Then quote = Not quote
            If quote Then Continue For
            If ch = "("c Then depth += 1
            If ch = ")"c Then depth -= 1
            If ch = ","c AndAlso depth = 0 Then parts.Add(s.Substring(start, i - start).Trim()) : start = i + 1
        Next
        If s.Trim() <> "" Then parts.Add(s.Substring(start).Trim())
        Return parts
    End Function

    Private Function CreateTable(s As String) As Object
        Dim m = Regex.Match(s, "^CREATE\s+TABLE\s+" & Name & "\s*\((.*)\)\s*;?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        If Not m.Success Then Throw New ServerError(102, "Incorrect syntax near CREATE TABLE.")
        Dim n = Last(m.Groups(1).Value)
        If Db.Table(n) IsNot Nothing Then Throw New ServerError(2714, $"There is already an object named '{n}' in the database.")
        Dim t As New Table With {.Name = n, .ObjectId = Db.NewObjectId()}
        Dim constraints As New List(Of String)
        For Each part In SplitTop(m.Groups(2).Value)
            If Regex.IsMatch(part, "^CONSTRAINT\s", RegexOptions.IgnoreCase) Then constraints.Add(part) : Continue For
            ' A computed column keeps its definition; the stand-in evaluates no expression, so it reads as a NULL nvarchar.
            Dim am = Regex.Match(part, "^" & Ident & "\s+AS\s+(.*?)(\s+PERSISTED)?$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If am.Success Then
                t.Columns.Add(New Column With {.Name = Unq(am.Groups(1).Value), .ColumnId = t.Columns.Count + 1, .Type = "nvarchar", .MaxLength = 8000, .Computed = am.Groups(2).Value, .Persisted = am.Groups(3).Success})
                Continue For
            End If
            Dim cm = Regex.Match(part, "^" & Ident & "\s+" & Ident & "\s*(\(\s*(max|\d+)\s*(,\s*(\d+)\s*)?\))?(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim col = MakeColumn(Unq(cm.Groups(1).Value), Unq(cm.Groups(2).Value), cm.Groups(4).Value, cm.Groups(6).Value)
            col.ColumnId = t.Columns.Count + 1
            Dim rest = cm.Groups(7).Value
            Dim dm = Regex.Match(rest, "(CONSTRAINT\s+" & Ident & "\s+)?DEFAULT\s+(.+)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If dm.Success Then
                ' An unnamed default gets the fixed name DF__table__column in this stub, unlike
                ' SQL Server, which adds a generated hexadecimal suffix to the system name it
                ' builds.
                col.DefaultName = If(dm.Groups(2).Success, Unq(dm.Groups(2).Value), $"DF__{n}__{col.Name}")
                col.DefaultDefinition = dm.Groups(3).Value.Trim()
                rest = rest.Substring(0, dm.Index)
            End If
            Dim coll = Regex.Match(rest, "COLLATE\s+(\w+)", RegexOptions.IgnoreCase)
            If coll.Success Then col.Collation = coll.Groups(1).Value
            Dim idm = Regex.Match(rest, "IDENTITY\s*\(\s*(-?\d+)\s*,\s*(-?\d+)\s*\)", RegexOptions.IgnoreCase)
            If idm.Success Then col.IsIdentity = True : col.Seed = CLng(idm.Groups(1).Value) : col.Increment = CLng(idm.Groups(2).Value)
            ' A column listed in a PRIMARY KEY constraint keeps the nullability set on this line,
            ' unlike SQL Server, which makes every primary-key column NOT NULL.
            col.Nullable = Not Regex.IsMatch(rest, "NOT\s+NULL", RegexOptions.IgnoreCase) AndAlso Not col.IsIdentity
            t.Columns.Add(col)
        Next
        Db.Tables.Add(t)
        For Each cp In constraints
            Dim km = Regex.Match(cp, "^CONSTRAINT\s+" & Ident & "\s+(PRIMARY\s+KEY|UNIQUE)\s*(CLUSTERED|NONCLUSTERED)?\s*\((.*)\)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            Dim pk = km.Groups(2).Value.ToUpperInvariant().StartsWith("PRIMARY")
            t.Indexes.Add(MakeIndex(t, Unq(km.Groups(1).Value), km.Groups(4).Value, km.Groups(3).Value, True, Not pk, pk, ""))
        Next
        Return Nothing
    End Function

    Private Function MakeColumn(n As String, type As String, a As String, b As String) As Column
        type = type.ToLowerInvariant()
        Dim c As New Column With {.Name = n, .Type = type}
        Dim arg = If(a = "", -2, If(a.ToLowerInvariant() = "max", -1, CInt(a)))
        Select Case type
            Case "nvarchar", "nchar", "sysname"
                If type = "sysname" Then c.Type = "nvarchar" : arg = 128
                c.MaxLength = If(arg = -1, -1, 2 * If(arg = -2, 1, arg)) : c.Collation = Db.Collation
            Case "varchar", "char"
                c.MaxLength = If(arg = -2, 1, arg) : c.Collation = Db.Collation
            Case "varbinary", "binary" : c.MaxLength = If(arg = -2, 1, arg)
            Case "int" : c.MaxLength = 4 : c.Precision = 10
            Case "bigint" : c.MaxLength = 8 : c.Precision = 19
            Case "smallint" : c.MaxLength = 2 : c.Precision = 5
            Case "tinyint" : c.MaxLength = 1 : c.Precision = 3
            Case "bit" : c.MaxLength = 1 : c.Precision = 1
            Case "float"
                c.Precision = If(arg > 0, If(arg <= 24, 24, 53), 53) : c.MaxLength = If(c.Precision = 24, 4, 8)
                If c.Precision = 24 Then c.Type = "real"
            Case "real" : c.MaxLength = 4 : c.Precision = 24
            Case "decimal", "numeric"
                c.Precision = If(arg > 0, arg, 18) : c.Scale = If(b = "", 0, CInt(b))
                c.MaxLength = If(c.Precision <= 9, 5, If(c.Precision <= 19, 9, If(c.Precision <= 28, 13, 17)))
            Case "datetime" : c.MaxLength = 8 : c.Precision = 23 : c.Scale = 3
            Case "datetime2"
                c.Scale = If(arg >= 0, arg, 7) : c.MaxLength = If(c.Scale <= 2, 6, If(c.Scale <= 4, 7, 8)) : c.Precision = 20 + c.Scale - If(c.Scale = 0, 1, 0)
            Case "date" : c.MaxLength = 3 : c.Precision = 10
            Case "uniqueidentifier" : c.MaxLength = 16
            Case Else
                ' Only the types listed above are accepted here. Other system types, such as time,
                ' datetimeoffset, money or xml, raise error 2715 in this stub, unlike SQL Server,
                ' which knows them.
                Throw New ServerError(2715, $"Column, parameter, or variable #1: Cannot find data type {type}.")
        End Select
        Return c
    End Function

    Private Function CreateTrigger(s As String) As Object
        Dim m = Regex.Match(s, "^CREATE\s+TRIGGER\s+" & Name & "\s+ON\s+" & Name, RegexOptions.IgnoreCase)
        Dim t = Tbl(m.Groups(2).Value)
        t.Triggers.Add(New Trigger With {.Name = Last(m.Groups(1).Value), .ObjectId = Db.NewObjectId(), .Definition = s})
        Return Nothing
    End Function

    ' ---------------------------------------------------------------- values
    ''' <summary>Converts a value to the column's type, as an INSERT or a bulk load stores it.</summary>
    Private Shared Function Conv(c As Column, v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
        Select Case c.Type
            Case "int" : Return Convert.ToInt32(v, Inv)
            Case "bigint" : Return Convert.ToInt64(v, Inv)
            Case "smallint" : Return Convert.ToInt16(v, Inv)
            Case "tinyint" : Return Convert.ToByte(v, Inv)
            Case "bit" : Return If(TypeOf v Is String, CStr(v) = "1" OrElse CStr(v).ToLowerInvariant() = "true", Convert.ToBoolean(v, Inv))
            Case "float" : Return Convert.ToDouble(v, Inv)
            Case "real" : Return Convert.ToSingle(v, Inv)
            ' A decimal value is rounded to the column's scale but never checked against its
            ' precision, unlike SQL Server, which raises arithmetic overflow error 8115 when the
            ' value has too many digits.
            Case "decimal", "numeric" : Return Math.Round(Convert.ToDecimal(v, Inv), c.Scale)
            Case "datetime", "datetime2", "date"
                Dim d = If(TypeOf v Is Date, CDate(v), Date.Parse(CStr(v), Inv))
                Return If(c.Type = "date", d.Date, d)
            Case "uniqueidentifier" : Return If(TypeOf v Is Guid, v, New Guid(CStr(v)))
            Case "varbinary", "binary" : Return CType(v, Byte())
            Case Else
                Dim s = Convert.ToString(v, Inv)
                If c.MaxLength > 0 AndAlso s.Length > c.MaxLength \ If(c.Type.StartsWith("n"), 2, 1) Then
                    Throw New ServerError(8152, "String or binary data would be truncated.")
                End If
                Return s
        End Select
    End Function

    ''' <summary>A column default: ((0)), (N'x'), (getdate()), (newid()).</summary>
    Private Shared Function DefaultValue(c As Column) As Object
        If c.DefaultDefinition Is Nothing Then Return Nothing
        Dim d = c.DefaultDefinition.Trim()
        While d.StartsWith("(") AndAlso d.EndsWith(")")
            d = d.Substring(1, d.Length - 2).Trim()
        End While
        Select Case d.ToLowerInvariant()
            ' getutcdate() gives local time here, the same as getdate(), unlike SQL Server, where
            ' it returns UTC time.
            Case "getdate", "getdate()", "sysdatetime()", "getutcdate()" : Return Conv(c, Date.Now)
            Case "newid()" : Return Guid.NewGuid()
        End Select
        Dim m = Regex.Match(d, "^N?'(.*)'$", RegexOptions.Singleline)
        If m.Success Then Return Conv(c, m.Groups(1).Value.Replace("''", "'"))
        Return Conv(c, Decimal.Parse(d, Inv))
    End Function

    ''' <summary>Fills a new row: given values, then identity and defaults for the rest.</summary>
    Private Shared Function NewRow(t As Table, given As Dictionary(Of String, Object), keepNulls As Boolean) As Object()
        Dim row(t.Columns.Count - 1) As Object
        For i = 0 To t.Columns.Count - 1
            Dim c = t.Columns(i)
            Dim v As Object = Nothing
            Dim has = given.TryGetValue(c.Name, v)
            If c.IsIdentity Then
                ' For a plain INSERT, an explicit identity value is stored without any
                ' IDENTITY_INSERT setting, because SET options are ignored. SQL Server rejects
                ' such an insert with error 544 unless IDENTITY_INSERT is ON for the table.
                If has AndAlso v IsNot Nothing Then
                    row(i) = Conv(c, v)
                    t.IdentityCurrent = Math.Max(If(t.IdentityCurrent, Long.MinValue), CLng(row(i)))
                Else
                    t.IdentityCurrent = If(t.IdentityCurrent.HasValue, t.IdentityCurrent.Value + c.Increment, c.Seed)
                    row(i) = Conv(c, t.IdentityCurrent.Value)
                End If
            ElseIf has AndAlso (v IsNot Nothing OrElse keepNulls) Then
                row(i) = Conv(c, v)
            Else
                row(i) = DefaultValue(c)
            End If
            If row(i) Is Nothing AndAlso Not c.Nullable Then
                Throw New ServerError(515, $"Cannot insert the value NULL into column '{c.Name}', table '{t.Name}'; column does not allow nulls. INSERT fails.")
            End If
        Next
        Return row
    End Function

    Public Function BulkInsert(s As Session, cols As List(Of ColDef), rows As List(Of Object())) As Long
        _s = s
        If s.PendingBulk Is Nothing Then Throw New ServerError(4804, "While reading current row from host, a premature end-of-message was encountered.")
        Dim t = s.PendingBulk.Item1
        For Each r In rows
            Dim given As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For i = 0 To cols.Count - 1 : given(cols(i).Name) = r(i) : Next
            ' Bulk rows are stored without checking primary keys or unique indexes, unlike SQL
            ' Server, which rejects duplicate keys with error 2627 or 2601 during a bulk load too.
            t.Rows.Add(NewRow(t, given, s.PendingBulk.Item2))
        Next
        s.PendingBulk = Nothing
        Return rows.Count
    End Function

    ' ---------------------------------------------------------------- tokens, SELECT and INSERT
    Private Class Tok
        Public Kind As Char   ' i identifier or word, p @param, s string, n number, x hex, o operator
        Public Text As String
        Public Quoted As Boolean
        Public Value As Object
        Public Function Is_(word As String) As Boolean
            Return (Kind = "i"c AndAlso Not Quoted OrElse Kind = "o"c) AndAlso String.Equals(Text, word, StringComparison.OrdinalIgnoreCase)
        End Function
    End Class

    Private _t As List(Of Tok)
    Private _i As Integer

    Private Shared Function Lex(s As String) As List(Of Tok)
        Dim l As New List(Of Tok)
        Dim rx = New Regex("\G\s*(?:(?<s>N?'(?:[^']|'')*')|(?<x>0x[0-9A-Fa-f]*)|(?<n>\d+(?:\.\d+)?(?:[eE][-+]?\d+)?)|(?<b>\[(?:[^\]]|\]\])+\])|(?<p>@@?\w+)|(?<i>[A-Za-z_#][\w$#]*)|(?<o>>=|<=|<>|!=|::|[-+*/(),.;=<>]))", RegexOptions.Singleline)
        Dim pos = 0
        s = s.TrimEnd()
        While pos < s.Length
            Dim m = rx.Match(s, pos)
            If Not m.Success OrElse m.Length = 0 Then Throw New ServerError(102, "Incorrect syntax near '" & s.Substring(pos, Math.Min(20, s.Length - pos)) & "'.")
            pos += m.Length
            If m.Groups("s").Success Then
                Dim v = m.Groups("s").Value
                l.Add(New Tok With {.Kind = "s"c, .Value = v.Substring(v.IndexOf("'"c) + 1, v.Length - v.IndexOf("'"c) - 2).Replace("''", "'")})
            ElseIf m.Groups("x").Success Then
                Dim h = m.Groups("x").Value.Substring(2)
                l.Add(New Tok With {.Kind = "x"c, .Value = Enumerable.Range(0, h.Length \ 2).Select(Function(k) Convert.ToByte(h.Substring(k * 2, 2), 16)).ToArray()})
            ElseIf m.Groups("n").Success Then
                l.Add(New Tok With {.Kind = "n"c, .Value = Decimal.Parse(m.Groups("n").Value, NumberStyles.Float, Inv), .Text = m.Groups("n").Value})
            ElseIf m.Groups("b").Success Then
                l.Add(New Tok With {.Kind = "i"c, .Text = Unq(m.Groups("b").Value), .Quoted = True})
            ElseIf m.Groups("p").Success Then
                l.Add(New Tok With {.Kind = "p"c, .Text = m.Groups("p").Value})
            ElseIf m.Groups("i").Success Then
                l.Add(New Tok With {.Kind = "i"c, .Text = m.Groups("i").Value})
            Else
                l.Add(New Tok With {.Kind = "o"c, .Text = m.Groups("o").Value})
            End If
        End While
        Return l
    End Function

    Private Function Peek(Optional ahead As Integer = 0) As Tok
        Return If(_i + ahead < _t.Count, _t(_i + ahead), New Tok With {.Kind = "e"c, .Text = ""})
    End Function
    Private Function NextTok() As Tok
        _i += 1
        Return Peek(-1)
    End Function
    Private Function Accept(word As String) As Boolean
        If Peek().Is_(word) Then _i += 1 : Return True
        Return False
    End Function
    Private Sub Expect(word As String)
        If Not Accept(word) Then Throw New ServerError(102, $"Incorrect syntax near '{Peek().Text}'; expected '{word}'.")
    End Sub
    ''' <summary>A possibly dotted name; gives its last part.</summary>
    Private Function TokName() As String
        Dim n = NextTok().Text
        While Peek().Is_(".")
            _i += 1
            n = NextTok().Text
        End While
        Return n
    End Function

    ''' <summary>A parsed expression: its evaluator over a row (Nothing outside a table) and its result column.</summary>
    Private Class Expr
        Public Eval As Func(Of Object(), Object)
        Public Col As ColDef
        Public Aggregate As Boolean
    End Class

    Private Function ParseType() As ColDef
        Dim tn = NextTok().Text.ToLowerInvariant()
        Dim a = 0, b = 0
        If Accept("(") Then
            a = If(Accept("max"), -1, CInt(NextTok().Value))
            If Accept(",") Then b = CInt(NextTok().Value)
            Expect(")")
        End If
        Select Case tn
            Case "nvarchar", "nchar" : Return New ColDef("", "nvarchar", If(a = -1, -1, If(a = 0, 60, a * 2)))
            Case "varchar", "char" : Return New ColDef("", "varchar", If(a = 0, 30, a))
            Case "int", "bigint", "smallint", "tinyint", "bit", "float", "real", "datetime", "date", "uniqueidentifier"
                Dim c = MakeColumn("", tn, "", "")
                Return New ColDef("", c.Type, c.MaxLength, c.Precision, c.Scale)
            Case "decimal", "numeric" : Return New ColDef("", "decimal", 17, If(a = 0, 18, a), b)
            Case "datetime2" : Return New ColDef("", "datetime2", 8, 27, If(a = 0, 7, a))
            Case "varbinary", "binary" : Return New ColDef("", "varbinary", If(a = 0, 30, a))
        End Select
        Throw New ServerError(243, $"Type {tn} is not a defined system type.")
    End Function

    Private Function ParseExpr(t As Table) As Expr
        Dim k = NextTok()
        If k.Is_("CONVERT") OrElse k.Is_("CAST") Then
            Expect("(")
            Dim target As ColDef, inner As Expr
            If k.Is_("CONVERT") Then
                target = ParseType() : Expect(",") : inner = ParseExpr(t)
            Else
                inner = ParseExpr(t) : Expect("AS") : target = ParseType()
            End If
            Expect(")")
            Dim col = New Column With {.Type = target.Type, .Scale = target.Scale}
            Return New Expr With {.Col = target, .Eval = Function(r) Conv(col, inner.Eval(r))}
        End If
        If k.Is_("COUNT") OrElse k.Is_("COUNT_BIG") Then
            Expect("(") : Expect("*") : Expect(")")
            Return New Expr With {.Aggregate = True, .Col = If(k.Is_("COUNT"), Int(""), New ColDef("", "bigint", 8))}
        End If
        If k.Is_("SERVERPROPERTY") Then
            Expect("(")
            Dim p = CStr(NextTok().Value)
            Expect(")")
            Dim v = ServerProperty(p)
            Return New Expr With {.Col = If(TypeOf v Is Integer, Int(""), NVar("", 500)), .Eval = Function(r) v}
        End If
        If k.Is_("DATABASEPROPERTYEX") Then
            Expect("(")
            Dim d = If(Peek().Is_("DB_NAME"), Db, Nothing)
            If d IsNot Nothing Then _i += 1 : Expect("(") : Expect(")") Else d = DbNamed(CStr(NextTok().Value))
            Expect(",")
            Dim p = CStr(NextTok().Value)
            Expect(")")
            Return New Expr With {.Col = NVar(""), .Eval = Function(r) If(p.ToLowerInvariant() = "collation", d.Collation, Nothing)}
        End If
        If k.Is_("DB_NAME") Then
            Expect("(") : Expect(")")
            Return New Expr With {.Col = NVar(""), .Eval = Function(r) Db.Name}
        End If
        If k.Is_("NULL") Then Return New Expr With {.Col = Int(""), .Eval = Function(r) Nothing}
        Select Case k.Kind
            Case "p"c
                ' @@TRANCOUNT always reads 0 because this stub keeps no transactions, unlike SQL
                ' Server, which counts the session's open transactions.
                If k.Text.ToUpperInvariant() = "@@TRANCOUNT" Then Return New Expr With {.Col = Int(""), .Eval = Function(r) 0}
                If k.Text.ToUpperInvariant() = "@@SPID" Then Return New Expr With {.Col = New ColDef("", "smallint", 2), .Eval = Function(r) _s.Spid}
                Dim v = Param(k.Text)
                Return New Expr With {.Col = NVar(""), .Eval = Function(r) v}
            Case "s"c : Return New Expr With {.Col = NVar("", 4000), .Eval = Function(r) k.Value}
            Case "x"c : Return New Expr With {.Col = New ColDef("", "varbinary", -1), .Eval = Function(r) k.Value}
            ' Every numeric literal is typed decimal(38,10) here, unlike SQL Server, which types a
            ' literal such as 1 as int and 1.5 as decimal(2,1).
            Case "n"c : Return New Expr With {.Col = New ColDef("", "decimal", 17, 38, 10), .Eval = Function(r) k.Value}
            Case "o"c
                If k.Text = "-" Then
                    Dim inner = ParseExpr(t)
                    Return New Expr With {.Col = inner.Col, .Eval = Function(r) -CDec(inner.Eval(r))}
                End If
            Case "i"c
                _i -= 1
                Dim n = TokName()
                If t Is Nothing Then Throw New ServerError(207, $"Invalid column name '{n}'.")
                Dim ci = t.ColumnIndex(n)
                If ci < 0 Then Throw New ServerError(207, $"Invalid column name '{n}'.")
                Return New Expr With {.Col = ColDef.FromColumn(t.Columns(ci)), .Eval = Function(r) r(ci)}
        End Select
        Throw New ServerError(102, $"Incorrect syntax near '{k.Text}'.")
    End Function

    Private Function ServerProperty(p As String) As Object
        Select Case p.ToLowerInvariant()
            Case "productversion" : Return _server.ProductVersion
            Case "edition" : Return _server.Edition
            Case "engineedition" : Return _server.EngineEdition
            Case "machinename" : Return _server.MachineName
            Case "instancename" : Return If(String.IsNullOrEmpty(_server.InstanceName), Nothing, _server.InstanceName)
            Case "servername" : Return _server.ServerName
            Case "instancedefaultdatapath" : Return _server.Folder("Data")
            Case "instancedefaultlogpath" : Return _server.Folder("Log")
            Case "instancedefaultbackuppath" : Return _server.Folder("Backup")
            Case "collation" : Return ServerModel.Collation
        End Select
        Return Nothing
    End Function

    ''' <summary>Compares two values the way the WHERE forms need: dates, numbers, then text without case.</summary>
    Private Shared Function Compare(a As Object, b As Object) As Integer?
        If a Is Nothing OrElse b Is Nothing Then Return Nothing
        If TypeOf a Is Date OrElse TypeOf b Is Date Then Return Date.Compare(Convert.ToDateTime(a, Inv), Convert.ToDateTime(b, Inv))
        ' Strings always compare ordinally and ignore case, unlike SQL Server, which compares by
        ' collation, so a case-sensitive collation tells 'a' from 'A' there but not here.
        If TypeOf a Is String OrElse TypeOf b Is String OrElse TypeOf a Is Guid OrElse TypeOf b Is Guid Then Return String.Compare(Convert.ToString(a, Inv), Convert.ToString(b, Inv), StringComparison.OrdinalIgnoreCase)
        If TypeOf a Is Boolean Then a = If(CBool(a), 1, 0)
        If TypeOf b Is Boolean Then b = If(CBool(b), 1, 0)
        Return Convert.ToDouble(a, Inv).CompareTo(Convert.ToDouble(b, Inv))
    End Function

    ''' <summary>pred := cond { AND cond }; cond := expr op expr | expr IN (SELECT col FROM t [WHERE pred]) | ( pred ).</summary>
    Private Function ParsePredicate(t As Table) As Func(Of Object(), Boolean)
        Dim conds As New List(Of Func(Of Object(), Boolean))
        Do
            If Peek().Is_("(") AndAlso Not Peek(1).Is_("SELECT") Then
                _i += 1
                conds.Add(ParsePredicate(t))
                Expect(")")
            Else
                Dim left = ParseExpr(t)
                Dim op = NextTok()
                If op.Is_("IN") Then
                    Expect("(") : Expect("SELECT")
                    Dim colName = TokName()
                    Expect("FROM")
                    Dim inner = Tbl(TokName())
                    Dim ci = inner.ColumnIndex(colName)
                    Dim pred As Func(Of Object(), Boolean) = Function(r) True
                    If Accept("WHERE") Then pred = ParsePredicate(inner)
                    Expect(")")
                    Dim keys = New HashSet(Of String)(inner.Rows.Where(pred).Where(Function(r) r(ci) IsNot Nothing).Select(Function(r) Key(r(ci))))
                    conds.Add(Function(r)
                                  Dim v = left.Eval(r)
                                  Return v IsNot Nothing AndAlso keys.Contains(Key(v))
                              End Function)
                Else
                    Dim right = ParseExpr(t)
                    Dim o = op.Text
                    conds.Add(Function(r)
                                  Dim c = Compare(left.Eval(r), right.Eval(r))
                                  If Not c.HasValue Then Return False
                                  Select Case o
                                      Case "=" : Return c = 0
                                      Case "<>", "!=" : Return c <> 0
                                      Case "<" : Return c < 0
                                      Case "<=" : Return c <= 0
                                      Case ">" : Return c > 0
                                      Case ">=" : Return c >= 0
                                  End Select
                                  Throw New ServerError(102, $"Incorrect syntax near '{o}'.")
                              End Function)
                End If
            End If
        Loop While Accept("AND")
        Return Function(r) conds.All(Function(f) f(r))
    End Function

    Private Function SelectStatement(s As String) As ResultSet
        _t = Lex(s) : _i = 0
        Expect("SELECT")
        Dim top = -1
        If Accept("TOP") Then top = CInt(NextTok().Value)
        ' The select list is parsed after FROM is known, so the columns resolve against the table.
        Dim listStart = _i, depth = 0
        While Peek().Kind <> "e"c AndAlso Not (depth = 0 AndAlso Peek().Is_("FROM"))
            If Peek().Is_("(") Then depth += 1
            If Peek().Is_(")") Then depth -= 1
            _i += 1
        End While
        Dim t As Table = Nothing
        Dim pred As Func(Of Object(), Boolean) = Function(r) True
        Dim listEnd = _i
        If Accept("FROM") Then
            t = Tbl(TokName())
            If Accept("WHERE") Then pred = ParsePredicate(t)
        End If
        ' An ORDER BY clause is accepted but never read, so rows come back in insertion order, and
        ' TOP takes the first rows in that order. SQL Server sorts them.
        If Peek().Kind <> "e"c AndAlso Not Peek().Is_("ORDER") AndAlso Not Peek().Is_(";") Then Throw New ServerError(102, $"Incorrect syntax near '{Peek().Text}'.")
        Dim afterAll = _i
        _i = listStart
        Dim items As New List(Of Expr)
        If Peek().Is_("*") Then
            _i += 1
            items.AddRange(t.Columns.Select(Function(c, ci) New Expr With {.Col = ColDef.FromColumn(c), .Eval = Function(r) r(ci)}))
        Else
            Do
                Dim e = ParseExpr(t)
                If Accept("AS") OrElse (Peek().Kind = "i"c AndAlso _i < listEnd) Then e.Col.Name = NextTok().Text
                items.Add(e)
            Loop While Accept(",")
        End If
        _i = afterAll
        Dim rs As New ResultSet(items.Select(Function(e) e.Col).ToArray())
        If t Is Nothing Then
            rs.Rows.Add(items.Select(Function(e) e.Eval(Nothing)).ToArray())
            Return rs
        End If
        Dim rows = t.Rows.Where(pred).ToList()
        If items.Any(Function(e) e.Aggregate) Then
            ' When COUNT appears beside plain columns, the other items come back NULL here, unlike
            ' SQL Server, which rejects such a list without GROUP BY with error 8120.
            rs.Rows.Add(items.Select(Function(e) If(e.Aggregate, If(e.Col.Type = "int", CObj(rows.Count), CObj(CLng(rows.Count))), Nothing)).ToArray())
            Return rs
        End If
        For Each r In If(top >= 0, rows.Take(top), rows)
            rs.Rows.Add(items.Select(Function(e) e.Eval(r)).ToArray())
        Next
        Return rs
    End Function

    Private Function InsertValues(s As String) As Object
        _t = Lex(s) : _i = 0
        Expect("INSERT") : Expect("INTO")
        Dim t = Tbl(TokName())
        Dim cols As New List(Of String)
        Expect("(")
        Do : cols.Add(TokName()) : Loop While Accept(",")
        Expect(")") : Expect("VALUES")
        Dim n = 0L
        Do
            Expect("(")
            Dim given As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For k = 0 To cols.Count - 1
                If k > 0 Then Expect(",")
                given(cols(k)) = ParseExpr(Nothing).Eval(Nothing)
            Next
            Expect(")")
            ' Each VALUES row is checked only for NOT NULL. No primary key, unique index or
            ' foreign key is enforced and no trigger fires, unlike SQL Server, which enforces
            ' every enabled constraint and runs enabled INSERT triggers.
            t.Rows.Add(NewRow(t, given, True))
            n += 1
        Loop While Accept(",")
        Return n
    End Function

    ' ---------------------------------------------------------------- BACKUP and RESTORE
    Private Shared ReadOnly BackupMagic As Byte() = Encoding.ASCII.GetBytes("SQLSTANDINBAK1")

    Private Sub Stats(withClause As String, verb As String, d As Database)
        Dim m = Regex.Match(withClause, "STATS\s*=\s*(\d+)", RegexOptions.IgnoreCase)
        If m.Success Then
            Dim stepPct = Math.Max(1, CInt(m.Groups(1).Value))
            For p = stepPct To 100 Step stepPct
                _infos.Add($"{p} percent processed.")
            Next
        End If
        _infos.Add($"{verb} successfully processed {d.Files.Sum(Function(f) d.FilePages(f))} pages.")
    End Sub

    Private Function Backup(d As Database, path As String, withClause As String) As Object
        Dim payload As New MemoryStream()
        ' The backup file holds a marker, a SHA-256 hash and a BinaryFormatter image of the
        ' in-memory database, not SQL Server's backup media format. A real backup file therefore
        ' fails here with error 3241, and SQL Server cannot restore this file.
        Call New BinaryFormatter().Serialize(payload, d)
        Dim body = payload.ToArray()
        Try
            Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
            Using fs As New FileStream(path, FileMode.Create)
                fs.Write(BackupMagic, 0, BackupMagic.Length)
                Using sha = SHA256.Create()
                    fs.Write(sha.ComputeHash(body), 0, 32)
                End Using
                fs.Write(body, 0, body.Length)
            End Using
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            Throw New ServerError(3201, $"Cannot open backup device '{path}'. Operating system error: {ex.Message}")
        End Try
        Stats(withClause, "BACKUP DATABASE", d)
        Return Nothing
    End Function

    Private Shared Function ReadBackup(path As String) As Database
        If Not File.Exists(path) Then Throw New ServerError(3201, $"Cannot open backup device '{path}'. Operating system error 2(The system cannot find the file specified.).")
        Dim all = File.ReadAllBytes(path)
        Dim body = all.Skip(BackupMagic.Length + 32).ToArray()
        Using sha = SHA256.Create()
            If all.Length < BackupMagic.Length + 32 OrElse Not all.Take(BackupMagic.Length).SequenceEqual(BackupMagic) OrElse
               Not sha.ComputeHash(body).SequenceEqual(all.Skip(BackupMagic.Length).Take(32)) Then
                Throw New ServerError(3241, $"The media family on device '{path}' is incorrectly formed. SQL Server cannot process this media family.")
            End If
        End Using
        Return CType(New BinaryFormatter().Deserialize(New MemoryStream(body)), Database)
    End Function

    Private Function Restore(n As String, path As String, withClause As String) As Object
        Dim d = ReadBackup(path)
        Dim existing = _server.Db(n)
        If existing IsNot Nothing Then
            If Not Regex.IsMatch(withClause, "\bREPLACE\b", RegexOptions.IgnoreCase) Then
                Throw New ServerError(3159, $"The tail of the log for the database ""{n}"" has not been backed up.")
            End If
            If _server.Sessions.Any(Function(x) x IsNot _s AndAlso String.Equals(x.Database, n, StringComparison.OrdinalIgnoreCase)) Then
                Throw New ServerError(3101, "Exclusive access could not be obtained because the database is in use.")
            End If
        End If
        For Each mv As Match In Regex.Matches(withClause, "MOVE\s+N?'((?:[^']|'')*)'\s+TO\s+N?'((?:[^']|'')*)'", RegexOptions.IgnoreCase)
            Dim f = d.Files.FirstOrDefault(Function(x) String.Equals(x.LogicalName, mv.Groups(1).Value.Replace("''", "'"), StringComparison.OrdinalIgnoreCase))
            If f Is Nothing Then Throw New ServerError(3234, $"Logical file '{mv.Groups(1).Value}' is not part of database '{d.Name}'. Use RESTORE FILELISTONLY to list the logical file names.")
            f.PhysicalName = FsPath(mv.Groups(2).Value.Replace("''", "'"))
        Next
        d.Name = n
        d.Id = If(existing IsNot Nothing, existing.Id, _server.Databases.Select(Function(x) x.Id).DefaultIfEmpty(4).Max() + 1)
        d.SingleUser = False
        If existing IsNot Nothing Then _server.Databases.Remove(existing)
        _server.Databases.Add(d)
        Stats(withClause, "RESTORE DATABASE", d)
        Return Nothing
    End Function
End Class
