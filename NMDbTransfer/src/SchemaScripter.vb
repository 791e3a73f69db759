' Reads a dbo table's definition from the SQL Server catalog views and turns it into T-SQL that
' can recreate the table elsewhere. It also joins many tables' SQL into one re-runnable script and
' runs such a script batch by batch. The constructor reads the source database's collation once.
' Script then queries the same connection for columns, indexes and keys, foreign keys and
' triggers, in that order, and fills a TableSchema. BuildScript writes every table before any
' index, foreign key or trigger, so foreign keys find their referenced tables already created.
' Each statement gets an existence guard and a GO line, and RunScript splits on those GO lines.
Imports System.Data.SqlClient
Imports System.Text
Imports System.Text.RegularExpressions

Public Class SchemaScripter

    ''' <summary>
    ''' Connection shared by every query in Script; it must stay open for the life of this object.
    ''' </summary>
    Private ReadOnly _con As SqlConnection
    ''' <summary>
    ''' Collation of the source database, read once so ColumnTypeSql can omit COLLATE on columns
    ''' that just use the database default.
    ''' </summary>
    Private ReadOnly _dbCollation As String

    ''' <summary>
    ''' Runs a query immediately, so the connection must already be open when the object is built.
    ''' </summary>
    Public Sub New(ByVal con As SqlConnection)
        _con = con
        Using cmd As SqlCommand = con.CreateCommand()
            cmd.CommandText = "SELECT CONVERT(varchar(200), DATABASEPROPERTYEX(DB_NAME(),'Collation'))"
            _dbCollation = SqlTarget.Str(cmd.ExecuteScalar())
        End Using
    End Sub

    ''' <summary>
    ''' Used for every table, column, index and constraint name written into the generated SQL.
    ''' </summary>
    Public Shared Function BracketName(ByVal name As String) As String
        Return SqlTarget.Bracket(name)
    End Function


    ''' <summary>
    ''' Builds the full schema for one table in the dbo schema. It runs four reader queries one
    ''' after another on the shared connection, and each reader is closed before the next opens.
    ''' Column definitions and the primary key go into CreateSql, while indexes, foreign keys and
    ''' triggers go into separate lists so BuildScript can order them across tables.
    ''' </summary>
    Public Function Script(ByVal table As String) As TableSchema

        Dim schema As New TableSchema() With {.Name = table}

        ' ----- columns -----
        Dim columnDefs As New List(Of String)()
        Using cmd As SqlCommand = _con.CreateCommand()
            ' One row per column, in column_id order so the CREATE TABLE keeps the source column
            ' order. The left joins give NULL default and computed values, and identity seed and
            ' increment of 0 when a column has none.
            cmd.CommandText = _
 "SELECT c.column_id, c.name AS ColumnName, ty.name AS TypeName, c.max_length AS MaxLength, c.precision AS [Precision], c.scale AS Scale, " & _
 "       c.is_nullable AS IsNullable, c.collation_name AS CollationName, " & _
 "       CASE WHEN ic.column_id IS NULL THEN 0 ELSE 1 END AS IsIdentity, " & _
 "       CONVERT(bigint, ISNULL(ic.seed_value, 0)) AS IdentitySeed, CONVERT(bigint, ISNULL(ic.increment_value, 0)) AS IdentityIncrement, " & _
 "       dc.name AS DefaultName, dc.definition AS DefaultDefinition, c.is_computed AS IsComputed, " & _
 "       cc.definition AS ComputedDefinition, cc.is_persisted AS IsPersisted " & _
"FROM sys.tables t " & _
"JOIN sys.schemas s ON s.schema_id = t.schema_id " & _
"JOIN sys.columns c ON c.object_id = t.object_id " & _
"JOIN sys.types ty ON ty.user_type_id = c.user_type_id " & _
"LEFT JOIN sys.identity_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id " & _
"LEFT JOIN sys.default_constraints dc ON dc.parent_object_id = c.object_id AND dc.parent_column_id = c.column_id " & _
"LEFT JOIN sys.computed_columns cc ON cc.object_id = c.object_id AND cc.column_id = c.column_id " & _
"WHERE s.name = 'dbo' AND t.name = @t ORDER BY c.column_id"
            ' The table name is passed as a parameter, so a name containing quotes needs no
            ' escaping here.
            cmd.Parameters.AddWithValue("@t", table)
            Using r As SqlDataReader = cmd.ExecuteReader()
                While r.Read()
                    Dim colName As String = CStr(r("ColumnName"))
                    ' Computed columns are scripted with their definition, so indexes and keys on
                    ' them still find them, but are left out of Columns, as they take no data.
                    If CBool(r("IsComputed")) Then
                        columnDefs.Add("    " & BracketName(colName) & " AS " & CStr(r("ComputedDefinition")) & If(CBool(r("IsPersisted")), " PERSISTED", ""))
                        Continue While
                    End If
                    ' Columns lists only the columns that hold data; computed columns never reach
                    ' this line.
                    schema.Columns.Add(colName)
                    ' IsIdentity is computed in the query as 0 or 1, so it is read as an integer
                    ' rather than a bit.
                    Dim isIdentity As Boolean = CInt(r("IsIdentity")) = 1
                    If isIdentity Then schema.HasIdentity = True

                    ' Column SQL looks like [Qty] [int] IDENTITY(1,1) NOT NULL.
                    columnDefs.Add("    " & BracketName(colName) & " " & ColumnTypeSql(r, isIdentity))
                End While
            End Using
        End Using

        ' ----- indexes (incl primary key) -----
        Dim pkSql As String = ""
        Using cmd As SqlCommand = _con.CreateCommand()
            ' The ORDER BY groups each index's rows together, puts key columns before included
            ' ones, and keeps keys in key_ordinal order. Heaps (type 0) and hypothetical indexes
            ' are excluded.
            cmd.CommandText = _
 "SELECT i.name AS IndexName, i.index_id, i.is_primary_key, i.is_unique, i.is_unique_constraint, i.type_desc AS TypeDesc, i.filter_definition AS FilterDefinition, " & _
 "       ic.key_ordinal, ic.is_descending_key, ic.is_included_column, c.name AS ColumnName " & _
"FROM sys.indexes i " & _
"JOIN sys.tables t ON t.object_id = i.object_id " & _
"JOIN sys.schemas s ON s.schema_id = t.schema_id " & _
"JOIN sys.index_columns ic ON ic.object_id = i.object_id AND ic.index_id = i.index_id " & _
"JOIN sys.columns c ON c.object_id = ic.object_id AND c.column_id = ic.column_id " & _
"WHERE s.name = 'dbo' AND t.name = @t AND i.type > 0 AND i.is_hypothetical = 0 " & _
"ORDER BY i.index_id, ic.is_included_column, ic.key_ordinal"
            cmd.Parameters.AddWithValue("@t", table)

            ' Rows are merged per index name; order keeps first-seen order, which is index_id
            ' order, so the output is stable.
            Dim indexes As New Dictionary(Of String, IndexBuild)()
            Dim order As New List(Of String)()

            Using r As SqlDataReader = cmd.ExecuteReader()
                While r.Read()
                    Dim ixName As String = CStr(r("IndexName"))
                    Dim ib As IndexBuild = Nothing
                    ' Index-level flags are taken from the first row of each index only, since
                    ' they repeat on every row.
                    If Not indexes.TryGetValue(ixName, ib) Then
                        ib = New IndexBuild() With {.Name = ixName, _
                            .IsPk = CBool(r("is_primary_key")), _
                            .IsUnique = CBool(r("is_unique")), _
                            .IsUniqueConstraint = CBool(r("is_unique_constraint")), _
                            .Clustered = CStr(r("TypeDesc")).ToUpperInvariant() = "CLUSTERED", _
                            .Filter = SqlTarget.Str(r("FilterDefinition"))}
                        indexes.Add(ixName, ib)
                        order.Add(ixName)
                    End If
                    Dim colName As String = CStr(r("ColumnName"))
                    ' Included columns get no sort direction; key columns get ASC or DESC, e.g.
                    ' [Created] DESC.
                    If CBool(r("is_included_column")) Then
                        ib.Included.Add(BracketName(colName))
                    Else
                        ib.Keys.Add(BracketName(colName) & If(CBool(r("is_descending_key")), " DESC", " ASC"))
                        ' Because key rows arrive in key_ordinal order, PkColumns lists the
                        ' primary key columns in key order.
                        If ib.IsPk Then schema.PkColumns.Add(colName)
                    End If
                End While
            End Using

            For Each ixName As String In order
                Dim ib As IndexBuild = indexes(ixName)
                ' Any type_desc other than CLUSTERED is scripted as NONCLUSTERED.
                Dim clust As String = If(ib.Clustered, "CLUSTERED", "NONCLUSTERED")

                If ib.IsPk Then
                    ' Primary key declared inline in CREATE TABLE.
                    pkSql = "    CONSTRAINT " & BracketName(ib.Name) & " PRIMARY KEY " & clust _
                        & " (" & String.Join(", ", ib.Keys) & ")"
                ElseIf ib.IsUniqueConstraint Then
                    ' Unique constraints are rebuilt as constraints, not plain unique indexes, so
                    ' they keep their constraint identity. They have no INCLUDE or filter part.
                    schema.IndexSql.Add("ALTER TABLE " & BracketName(table) & " ADD CONSTRAINT " & BracketName(ib.Name) _
                        & " UNIQUE " & clust & " (" & String.Join(", ", ib.Keys) & ");")
                Else
                    ' e.g. CREATE UNIQUE NONCLUSTERED INDEX [IX_Code] ON [Item] ([Code] ASC)
                    ' INCLUDE ([Name]).
                    Dim sql As String = "CREATE " & If(ib.IsUnique, "UNIQUE ", "") & clust _
                        & " INDEX " & BracketName(ib.Name) & " ON " & BracketName(table) _
                        & " (" & String.Join(", ", ib.Keys) & ")"
                    If ib.Included.Count > 0 Then
                        sql &= " INCLUDE (" & String.Join(", ", ib.Included) & ")"
                    End If
                    ' A filtered index keeps its filter, e.g. WHERE ([Code] IS NOT NULL).
                    If ib.Filter <> "" Then sql &= " WHERE " & ib.Filter
                    schema.IndexSql.Add(sql & ";")
                End If
            Next
        End Using

        ' ----- create table statement -----
        Dim create As New StringBuilder()
        ' The table name is bracketed but not schema-qualified, so the table is created in the
        ' executing user's default schema.
        create.AppendLine("CREATE TABLE " & BracketName(table) & " (")
        Dim parts As New List(Of String)(columnDefs)
        ' The primary key constraint, if any, follows the last column definition inside the
        ' parentheses.
        If pkSql <> "" Then parts.Add(pkSql)
        ' Joining with a comma and newline puts no comma after the last part, as CREATE TABLE
        ' requires.
        create.AppendLine(String.Join("," & Environment.NewLine, parts))
        create.AppendLine(");")
        schema.CreateSql = create.ToString()

        ' ----- foreign keys (added later, with NOCHECK so existing data doesn't block setup) -----
        Using cmd As SqlCommand = _con.CreateCommand()
            ' One row per column pair of each foreign key, ordered by key name and
            ' constraint_column_id, so parent and referenced columns line up pairwise.
            cmd.CommandText = _
 "SELECT fk.name AS FkName, rt.name AS RefTable, fk.delete_referential_action_desc AS OnDelete, fk.update_referential_action_desc AS OnUpdate, " & _
 "       pc.name AS ParentColumn, rc.name AS RefColumn, fkc.constraint_column_id " & _
"FROM sys.foreign_keys fk " & _
"JOIN sys.tables pt ON pt.object_id = fk.parent_object_id " & _
"JOIN sys.schemas ps ON ps.schema_id = pt.schema_id " & _
"JOIN sys.tables rt ON rt.object_id = fk.referenced_object_id " & _
"JOIN sys.foreign_key_columns fkc ON fkc.constraint_object_id = fk.object_id " & _
"JOIN sys.columns pc ON pc.object_id = fkc.parent_object_id AND pc.column_id = fkc.parent_column_id " & _
"JOIN sys.columns rc ON rc.object_id = fkc.referenced_object_id AND rc.column_id = fkc.referenced_column_id " & _
"WHERE ps.name = 'dbo' AND pt.name = @t ORDER BY fk.name, fkc.constraint_column_id"
            cmd.Parameters.AddWithValue("@t", table)

            Dim fks As New Dictionary(Of String, FkBuild)()
            Dim fkOrder As New List(Of String)()
            Using r As SqlDataReader = cmd.ExecuteReader()
                While r.Read()
                    Dim name As String = CStr(r("FkName"))
                    Dim fk As FkBuild = Nothing
                    ' The table and action values repeat on each row of a key, so only the first
                    ' row for a name creates the entry.
                    If Not fks.TryGetValue(name, fk) Then
                        fk = New FkBuild() With {.Name = name, .RefTable = CStr(r("RefTable")), _
                            .OnDelete = CStr(r("OnDelete")), .OnUpdate = CStr(r("OnUpdate"))}
                        fks.Add(name, fk)
                        fkOrder.Add(name)
                    End If
                    ' ParentCols and RefCols are filled in the same step, so index i of each list
                    ' is one column pair.
                    fk.ParentCols.Add(BracketName(CStr(r("ParentColumn"))))
                    fk.RefCols.Add(BracketName(CStr(r("RefColumn"))))
                End While
            End Using

            For Each name As String In fkOrder
                Dim fk As FkBuild = fks(name)
                Dim sql As String = "ALTER TABLE " & BracketName(table) & " WITH NOCHECK ADD CONSTRAINT " & BracketName(fk.Name) _
                    & " FOREIGN KEY (" & String.Join(", ", fk.ParentCols) & ")" _
                    & " REFERENCES " & BracketName(fk.RefTable) & " (" & String.Join(", ", fk.RefCols) & ")"
                ' NO_ACTION is the server default and is left out; other values lose their
                ' underscore, e.g. SET_NULL becomes ON DELETE SET NULL.
                If fk.OnDelete <> "NO_ACTION" Then sql &= " ON DELETE " & fk.OnDelete.Replace("_", " ")
                If fk.OnUpdate <> "NO_ACTION" Then sql &= " ON UPDATE " & fk.OnUpdate.Replace("_", " ")
                schema.ForeignKeySql.Add(sql & ";")
            Next
        End Using

        ' ----- triggers (copied verbatim) -----
        Using cmd As SqlCommand = _con.CreateCommand()
            ' System-shipped triggers are excluded; the stored definition is the full CREATE
            ' TRIGGER text.
            cmd.CommandText = _
 "SELECT tr.name, m.definition, tr.is_disabled " & _
"FROM sys.triggers tr " & _
"JOIN sys.tables t ON t.object_id = tr.parent_id " & _
"JOIN sys.schemas s ON s.schema_id = t.schema_id " & _
"JOIN sys.sql_modules m ON m.object_id = tr.object_id " & _
"WHERE s.name = 'dbo' AND t.name = @t AND tr.is_ms_shipped = 0 ORDER BY tr.name"
            cmd.Parameters.AddWithValue("@t", table)
            Using r As SqlDataReader = cmd.ExecuteReader()
                While r.Read()
                    ' TriggerNames gets one entry per trigger, while TriggerSql may get two
                    ' (definition plus DISABLE). BuildScript relies on that pattern to pair names
                    ' with definitions.
                    schema.TriggerNames.Add(CStr(r("name")))
                    schema.TriggerSql.Add(SqlTarget.Str(r("definition")))
                    ' A disabled trigger is recreated enabled and then disabled by a separate
                    ' statement placed right after its definition.
                    If CBool(r("is_disabled")) Then
                        schema.TriggerSql.Add("DISABLE TRIGGER " & BracketName(CStr(r("name"))) & " ON " & BracketName(table) & ";")
                    End If
                End While
            End Using
        End Using

        Return schema
    End Function

    ''' <summary>
    ''' Reads the current reader row of the columns query and returns the column's type plus
    ''' collation, identity, nullability and default clause.
    ''' </summary>
    Private Function ColumnTypeSql(ByVal r As IDataRecord, ByVal isIdentity As Boolean) As String
        ' Lower-cased so the Select Case matches regardless of how the catalog spells the type
        ' name.
        Dim typeName As String = CStr(r("TypeName")).ToLowerInvariant()
        Dim maxLen As Integer = CInt(r("MaxLength"))
        Dim prec As Integer = CInt(r("Precision"))
        Dim scale As Integer = CInt(r("Scale"))
        Dim collation As String = SqlTarget.Str(r("CollationName"))

        Dim typeSql As String
        Select Case typeName
            Case "sysname"
                typeSql = "[nvarchar](128)"
            Case "char", "varchar", "binary", "varbinary"
                typeSql = BracketName(typeName) & "(" & If(maxLen = -1, "max", maxLen.ToString()) & ")"
            Case "nchar", "nvarchar"
                ' max_length is in bytes and these types use two bytes per character, so 100 gives
                ' nvarchar(50); -1 means max.
                typeSql = BracketName(typeName) & "(" & If(maxLen = -1, "max", (maxLen \ 2).ToString()) & ")"
            Case "decimal", "numeric"
                typeSql = BracketName(typeName) & "(" & prec & ", " & scale & ")"
            Case "datetime2", "datetimeoffset", "time"
                typeSql = BracketName(typeName) & "(" & scale & ")"
            Case "float"
                ' 53 is the default precision and is left out, so prec 53 gives [float] and prec
                ' 24 gives [float](24).
                typeSql = BracketName(typeName) & If(prec <> 53, "(" & prec & ")", "")
            Case Else
                typeSql = BracketName(typeName)
        End Select

        ' Collation is written only when it differs from the source database's default; in every
        ' other case the column takes the target database's default.
        If collation <> "" AndAlso collation <> _dbCollation Then
            typeSql &= " COLLATE " & collation
        End If

        If isIdentity Then
            ' Seed and increment were converted to bigint in the query, e.g. seed 1000 and
            ' increment 1 give IDENTITY(1000,1).
            typeSql &= " IDENTITY(" & CLng(r("IdentitySeed")) & "," & CLng(r("IdentityIncrement")) & ")"
        End If

        typeSql &= If(CBool(r("IsNullable")), " NULL", " NOT NULL")

        Dim defName As String = SqlTarget.Str(r("DefaultName"))
        Dim defDef As String = SqlTarget.Str(r("DefaultDefinition"))
        ' The default is written as a named constraint using its stored definition, e.g.
        ' CONSTRAINT [DF_Item_Qty] DEFAULT ((0)).
        If defName <> "" AndAlso defDef <> "" Then
            typeSql &= " CONSTRAINT " & BracketName(defName) & " DEFAULT " & defDef
        End If

        Return typeSql
    End Function


    ''' <summary>
    ''' The input is enumerated four times, once per pass, so it should be a list rather than a
    ''' one-shot query.
    ''' </summary>
    Public Shared Function BuildScript(ByVal schemas As IEnumerable(Of TableSchema)) As String
        Dim sb As New StringBuilder()
        sb.AppendLine("-- NotifyMe DbTransfer schema script. Generated " & DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"))
        sb.AppendLine("-- Every statement is guarded so it can be re-run against a database that already has some of the tables.")

        ' 1) tables
        For Each schema As TableSchema In schemas
            ' Table names are doubled on single quotes for the N'' literal, e.g. Order's becomes
            ' Order''s, and the table is created only if no user table of that name exists.
            sb.AppendLine("IF OBJECT_ID(N'dbo." & schema.Name.Replace("'", "''") & "', N'U') IS NULL")
            sb.AppendLine("BEGIN")
            sb.AppendLine(Indent(schema.CreateSql))
            sb.AppendLine("END")
            sb.AppendLine("GO")
        Next

        ' 2) indexes / unique constraints
        For Each schema As TableSchema In schemas
            For Each statement As String In schema.IndexSql
                ' Group 1 catches CREATE ... INDEX [name]; group 2 catches ALTER TABLE ... ADD
                ' CONSTRAINT [name] for unique constraints. Both kinds show up in sys.indexes by
                ' that name.
                Dim nameMatch As Match = Regex.Match(statement, "INDEX \[([^\]]+)\]|CONSTRAINT \[([^\]]+)\]")
                Dim ixName As String = If(nameMatch.Groups(1).Success, nameMatch.Groups(1).Value, nameMatch.Groups(2).Value)
                ' The check is scoped to this table, since index names only need to be unique per
                ' table.
                sb.AppendLine("IF NOT EXISTS (SELECT 1 FROM sys.indexes WHERE name = N'" & ixName.Replace("'", "''") & "' AND object_id = OBJECT_ID(N'dbo." & schema.Name.Replace("'", "''") & "'))")
                sb.AppendLine("    " & statement)
                sb.AppendLine("GO")
            Next
        Next

        ' 3) foreign keys
        For Each schema As TableSchema In schemas
            For Each statement As String In schema.ForeignKeySql
                Dim nameMatch As Match = Regex.Match(statement, "CONSTRAINT \[([^\]]+)\]")
                ' Foreign key names are checked across the whole database, not per table.
                sb.AppendLine("IF NOT EXISTS (SELECT 1 FROM sys.foreign_keys WHERE name = N'" & nameMatch.Groups(1).Value.Replace("'", "''") & "')")
                sb.AppendLine("    " & statement)
                sb.AppendLine("GO")
            Next
        Next

        ' 4) triggers
        For Each schema As TableSchema In schemas
            ' Counts only real trigger definitions, so it indexes TriggerNames correctly even when
            ' DISABLE statements are interleaved in TriggerSql.
            Dim triggerIndex As Integer = 0
            For i As Integer = 0 To schema.TriggerSql.Count - 1
                Dim statement As String = schema.TriggerSql(i)
                If statement.TrimStart().StartsWith("DISABLE TRIGGER", StringComparison.OrdinalIgnoreCase) Then
                    sb.AppendLine(statement)
                Else
                    ' If the lists ever fall out of step, the name becomes empty rather than the
                    ' index going out of range.
                    Dim trName As String = If(triggerIndex < schema.TriggerNames.Count, schema.TriggerNames(triggerIndex), "")
                    triggerIndex += 1
                    ' CREATE/ALTER TRIGGER must be the first statement in its batch.
                    sb.AppendLine("IF OBJECT_ID(N'dbo." & trName.Replace("'", "''") & "', N'TR') IS NULL")
                    ' Running the definition through EXEC lets the IF guard come first in the
                    ' batch. The definition's quotes are doubled to fit inside the N'' literal.
                    sb.AppendLine("EXEC(N'" & statement.Replace("'", "''") & "')")
                End If
                ' Each trigger statement and each DISABLE statement ends its own batch.
                sb.AppendLine("GO")
            Next
        Next

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Normalises CRLF to LF, drops blank lines, and prefixes every remaining line with four
    ''' spaces, so CreateSql reads nested under BEGIN.
    ''' </summary>
    Private Shared Function Indent(ByVal sql As String) As String
        Return String.Join(Environment.NewLine, _
            sql.Replace(vbCrLf, vbLf).Split(New Char() {ChrW(10)}).Where(Function(l) l.Length > 0).Select(Function(l) "    " & l))
    End Function

    ''' <summary>Split a script on GO batch separators and execute each batch.</summary>
    Public Shared Sub RunScript(ByVal con As SqlConnection, ByVal script As String, ByVal log As RunLog)
        ' Splits only on lines that hold nothing but GO (any case, surrounding whitespace
        ' allowed), so GO inside other text is left alone. Batches run in script order, and an
        ' exception from any batch stops the rest.
        For Each batch As String In Regex.Split(script, "^\s*GO\s*$", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
            Dim sql As String = batch.Trim()
            If sql.Length = 0 Then Continue For
            ' A batch made only of -- comment lines or blank lines is skipped rather than sent to
            ' the server.
            Dim onlyComments As Boolean = sql.Split(New Char() {ChrW(10)}).All(Function(l) _
                l.TrimStart().StartsWith("--") OrElse l.Trim().Length = 0)
            If onlyComments Then Continue For
            Using cmd As SqlCommand = con.CreateCommand()
                ' Ten minutes per batch.
                cmd.CommandTimeout = 600
                cmd.CommandText = sql
                cmd.ExecuteNonQuery()
            End Using
        Next
    End Sub


    ' ---------------------------------------------------------------------------------
    Public Class TableSchema
        Public Property Name As String
        Public Property HasIdentity As Boolean
        ''' <summary>
        ''' Filled in primary key order by Script; stays empty when the table has no primary key.
        ''' </summary>
        Public Property PkColumns As List(Of String) = New List(Of String)()
        Public Property CreateSql As String = ""
        Public Property IndexSql As List(Of String) = New List(Of String)()
        Public Property ForeignKeySql As List(Of String) = New List(Of String)()
        ''' <summary>
        ''' Trigger definitions, each possibly followed by its DISABLE TRIGGER statement.
        ''' </summary>
        Public Property TriggerSql As List(Of String) = New List(Of String)()
        ''' <summary>
        ''' One name per trigger, in the same order as the definitions in TriggerSql.
        ''' </summary>
        Public Property TriggerNames As List(Of String) = New List(Of String)()
        ''' <summary>
        ''' Only non-computed columns, in column_id order.
        ''' </summary>
        Public Property Columns As List(Of String) = New List(Of String)()
    End Class

    ''' <summary>
    ''' Gathers one index's flags and bracketed column lists while its reader rows are merged.
    ''' </summary>
    Private Class IndexBuild
        Public Name As String
        Public IsPk As Boolean
        Public IsUnique As Boolean
        Public IsUniqueConstraint As Boolean
        Public Clustered As Boolean
        Public Filter As String
        Public Keys As New List(Of String)()
        Public Included As New List(Of String)()
    End Class

    ''' <summary>
    ''' Gathers one foreign key's referenced table, actions and paired column lists while its reader
    ''' rows are merged.
    ''' </summary>
    Private Class FkBuild
        Public Name As String
        Public RefTable As String
        Public OnDelete As String
        Public OnUpdate As String
        Public ParentCols As New List(Of String)()
        Public RefCols As New List(Of String)()
    End Class
End Class
