Imports System.Collections.Generic
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq

''' <summary>Import-direction table work: disable/enable constraints and
'''   triggers, empty, bulk-load a streamed entry with SqlBulkCopy, reseed
'''   identity, count.</summary>
Public Class TableImporter

    Private ReadOnly _target As SqlTarget
    Private ReadOnly _database As String
    Private ReadOnly _log As RunLog

    Public Sub New(target As SqlTarget, database As String, log As RunLog)
        _target = target
        _database = database
        _log = log
    End Sub

    ''' <summary>Whether the table exists on the target.</summary>
    Public Function TableExists(table As String) As Boolean
        ' Each query method opens and closes its own connection.
        Using con = _target.Open(_database)
            Return _target.TableExists(con, table)
        End Using
    End Function

    ''' <summary>Names of the target table's non-computed columns (its computed
    '''   ones when computed is set), in column order.</summary>
    Public Function TargetColumns(table As String, Optional computed As Boolean = False) As List(Of String)
        Dim out As New List(Of String)
        Using con = _target.Open(_database),
              cmd = con.CreateCommand()
            ' The table is matched by name only, not by schema. Computed columns are listed
            ' apart because they cannot be inserted.
            cmd.CommandText = "SELECT c.name FROM sys.columns c JOIN sys.tables t ON t.object_id = c.object_id WHERE t.name = @t AND c.is_computed = 0 ORDER BY c.column_id"
            If computed Then cmd.CommandText = "SELECT c.name FROM sys.computed_columns c JOIN sys.tables t ON t.object_id = c.object_id WHERE t.name = @t ORDER BY c.column_id"
            cmd.Parameters.AddWithValue("@t", table)
            Using rdr = cmd.ExecuteReader()
                While rdr.Read()
                    out.Add(SqlTarget.Str(rdr(0)))
                End While
            End Using
        End Using
        Return out
    End Function

    ''' <summary>Whether the target table carries an identity column, so the
    '''   load knows to CHECKIDENT after inserting explicit values.</summary>
    Public Function HasIdentity(table As String) As Boolean
        Using con = _target.Open(_database),
              cmd = con.CreateCommand()
            cmd.CommandText = "SELECT COUNT(*) FROM sys.identity_columns ic JOIN sys.tables t ON t.object_id = ic.object_id WHERE t.name = @t"
            cmd.Parameters.AddWithValue("@t", table)
            Return CInt(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>Whether any foreign key references this table as its parent
    '''   -- TRUNCATE needs this false. The referenced table is matched by
    '''   NAME.</summary>
    Public Function IsReferencedByForeignKey(table As String) As Boolean
        Using con = _target.Open(_database),
              cmd = con.CreateCommand()
            ' A self-referencing foreign key also counts. SQL Server refuses TRUNCATE on a
            ' referenced table even while its constraints are disabled.
            cmd.CommandText = "SELECT COUNT(*) FROM sys.foreign_keys fk JOIN sys.tables t ON t.object_id = fk.referenced_object_id WHERE t.name = @t"
            cmd.Parameters.AddWithValue("@t", table)
            Return CInt(cmd.ExecuteScalar()) > 0
        End Using
    End Function

    ''' <summary>NOCHECK the tables' constraints and disable their triggers;
    '''   tables missing on the target are skipped.</summary>
    Public Sub DisableConstraints(tables As IEnumerable(Of String))
        Using con = _target.Open(_database)
            For Each t In tables
                If Not _target.TableExists(con, t) Then Continue For
                ' NOCHECK affects foreign key and check constraints. Primary key and unique
                ' constraints stay enforced.
                Exec(con, "ALTER TABLE " + SqlTarget.Bracket(t) + " NOCHECK CONSTRAINT ALL")
                Exec(con, "ALTER TABLE " + SqlTarget.Bracket(t) + " DISABLE TRIGGER ALL")
            Next
        End Using
    End Sub

    ''' <summary>Re-enable the constraints, checking existing rows first; if
    '''   that check fails, a warning is logged and the constraints are
    '''   re-enabled untrusted instead. Triggers are re-enabled last.</summary>
    Public Sub EnableConstraints(tables As IEnumerable(Of String))
        Using con = _target.Open(_database)
            For Each t In tables
                If Not _target.TableExists(con, t) Then Continue For
                Try
                    ' WITH CHECK validates existing rows, which leaves the constraints trusted.
                    ' The fallback CHECK without it enables them unvalidated, and a failure of
                    ' that fallback is swallowed.
                    Exec(con, "ALTER TABLE " + SqlTarget.Bracket(t) + " WITH CHECK CHECK CONSTRAINT ALL")
                Catch ex As Exception
                    _log.Warn("Constraint check failed on " + t + " after load: " + ex.Message +
                              ". Constraints are re-enabled untrusted.")
                    Try
                        Exec(con, "ALTER TABLE " + SqlTarget.Bracket(t) + " CHECK CONSTRAINT ALL")
                    Catch
                    End Try
                End Try
                ' This runs outside the Try. If it throws, the remaining tables keep their
                ' constraints and triggers disabled.
                Exec(con, "ALTER TABLE " + SqlTarget.Bracket(t) + " ENABLE TRIGGER ALL")
            Next
        End Using
    End Sub

    ''' <summary>Empty a table: TRUNCATE when nothing references it, DELETE
    '''   otherwise.</summary>
    Public Sub EmptyTable(table As String)
        Using con = _target.Open(_database)
            ' This opens a second connection alongside con.
            If IsReferencedByForeignKey(table) Then
                ' DELETE leaves the identity seed as it was, while TRUNCATE resets it.
                Exec(con, "DELETE FROM " + SqlTarget.Bracket(table))
            Else
                Exec(con, "TRUNCATE TABLE " + SqlTarget.Bracket(table))
            End If
        End Using
    End Sub

    ''' <summary>Bulk-load one table from its streamed entry (SqlBulkCopy,
    '''   TableLock, KeepIdentity, KeepNulls, column mappings by name). A
    '''   column in the data that the target lacks throws before a single row
    '''   lands. Then reseed identity and check the stream's declared row
    '''   count. Returns the rows loaded.</summary>
    Public Function LoadTable(table As String, data As Stream,
                              Optional progress As Action(Of Long) = Nothing) As Long
        Dim rows As Long
        Using reader = New TableDataFile.TableDataReader(data)
            Dim targetCols = New HashSet(Of String)(TargetColumns(table),
                               StringComparer.OrdinalIgnoreCase)
            Dim computedCols = New HashSet(Of String)(TargetColumns(table, True),
                                 StringComparer.OrdinalIgnoreCase)
            ' Only data columns missing on the target are rejected; one the target computes is
            ' left unmapped. Target columns absent from the data are not checked here.
            Dim extra = reader.Columns.Where(Function(c) Not targetCols.Contains(c.Name) AndAlso
                                                         Not computedCols.Contains(c.Name)) _
                                      .Select(Function(c) c.Name).ToList()
            If extra.Count > 0 Then
                Throw New InvalidOperationException(
                    "Table " & table & ": the package has columns the target lacks: " & String.Join(", ", extra) &
                    ". Run the upgrade package's schema step on the target first.")
            End If
            Using tcon = _target.Open(_database)
                ' There is no external transaction, so batches already sent stay in the table if a
                ' later batch fails.
                Using bc As New SqlBulkCopy(tcon, SqlBulkCopyOptions.KeepIdentity Or
                                                  SqlBulkCopyOptions.TableLock Or
                                                  SqlBulkCopyOptions.KeepNulls, Nothing)
                    bc.DestinationTableName = SqlTarget.Bracket(table)
                    bc.BatchSize = 5000
                    bc.BulkCopyTimeout = 0
                    ' SqlRowsCopied fires every 5,000 rows with a cumulative count. Rows after the
                    ' last multiple of 5,000 are not reported.
                    bc.NotifyAfter = 5000
                    If progress IsNot Nothing Then _
                        AddHandler bc.SqlRowsCopied,
                            Sub(s, e) progress(e.RowsCopied)
                    For Each column In reader.Columns.Where(Function(c) Not computedCols.Contains(c.Name))
                        ' Mapping is by name, so the column order in the data need not match the
                        ' target.
                        bc.ColumnMappings.Add(column.Name, column.Name)
                    Next
                    bc.WriteToServer(reader)
                End Using

                ' KeepIdentity inserts the exported identity values. RESEED without a value raises
                ' the current identity to the column maximum when it is lower.
                If HasIdentity(table) Then
                    Try
                        Exec(tcon, "DBCC CHECKIDENT (" + SqlTarget.Bracket(table) + ", RESEED)")
                    Catch ex As Exception
                        ' A failed reseed is only logged, and the load still counts as done.
                        _log.Warn("CHECKIDENT on " & table & ": " & ex.Message)
                    End Try
                End If
            End Using
            ' A truncated stream must fail loudly: the declared row count
            ' has to match the rows actually read.
            If reader.DeclaredRowCount >= 0 AndAlso reader.DeclaredRowCount <> reader.RowsRead Then _
                Throw New IO.InvalidDataException(
                    "Table " & table & ": stream declared " & reader.DeclaredRowCount &
                    " rows but " & reader.RowsRead & " were read.")
            ' The row count check above runs after the bulk copy has committed, so a mismatch
            ' throws with the rows already in the table. A negative declared count skips the
            ' check.
            rows = reader.RowsRead
        End Using
        Return rows
    End Function

    ''' <summary>Target row count of a table.</summary>
    Public Function CountRows(table As String) As Long
        Using con = _target.Open(_database)
            Return _target.CountRows(con, table, "", Nothing)
        End Using
    End Function

    Private Sub Exec(con As SqlConnection, sql As String)
        _log.Sql(sql)
        Using cmd = con.CreateCommand()
            ' A timeout of 0 means no limit, so long ALTER, DELETE or DBCC statements are not cut
            ' off.
            cmd.CommandTimeout = 0
            cmd.CommandText = sql
            cmd.ExecuteNonQuery()
        End Using
    End Sub

End Class
