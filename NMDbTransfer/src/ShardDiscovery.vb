Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Linq

''' <summary>
''' Finds the physical tables that split the archive and sensor data by date,
''' together with the date range each one covers.
'''
''' Archive tables are named "MDyyyyMMyyyyMM": the first month and the last
''' month of the data are embedded in the name.
'''
''' Sensor data tables are named "SensorDatas_yyyyMMddHHmm". Their range comes
''' from the SensorTables index, which records FirstDate .. LastDate for each
''' registered table (TableName column). For a table missing from the index,
''' the date in its name is taken as the end of its range.
''' </summary>
Public Class ShardDiscovery

    ''' <summary>
    ''' SensorIndex is the SensorTables table itself and carries no range.
    ''' </summary>
    Public Enum ShardKind
        CallArchive
        SensorShard
        SensorIndex
    End Enum

    Public Class Shard
        Public Property Table As String
        Public Property Database As String
        Public Property Kind As ShardKind
        ''' <summary>
        ''' A RangeEnd of Nothing means an open end. ToString shows a range only when RangeStart
        ''' is set.
        ''' </summary>
        Public Property RangeStart As DateTime?       '' null = unbounded
        Public Property RangeEnd As DateTime?
        ''' <summary>
        ''' -1 means not counted, and Discover leaves it at -1.
        ''' </summary>
        Public Property RowCount As Long = -1

        Public Overrides Function ToString() As String
            Return Database & "." & Table &
                   " (" & Kind.ToString() &
                   If(RangeStart.HasValue,
                       " " & RangeStart.Value.ToString("yyyy-MM-dd") & " to " &
                       If(RangeEnd.HasValue, RangeEnd.Value.ToString("yyyy-MM-dd"), "open"), "") & ")"
        End Function

        '' can the shard hold rows in the range [dateFrom, dateTo]?
        '' missing bounds are treated as unbounded; the interval is inclusive
        Public Function Intersects(dateFrom As DateTime?, dateTo As DateTime?) As Boolean
            If Not dateFrom.HasValue AndAlso Not dateTo.HasValue Then Return True
            ' With no start, only the end can rule the shard out. The SensorTables index, with
            ' no end either, always qualifies; an unregistered sensor shard whose end lies before
            ' dateFrom does not.
            If Not RangeStart.HasValue Then Return Not (dateFrom.HasValue AndAlso RangeEnd.HasValue AndAlso RangeEnd.Value < dateFrom.Value)
            If dateTo.HasValue AndAlso RangeStart.Value > dateTo.Value Then Return False
            ' The bounds are inclusive: a shard ending 2023-07-01 00:00 matches a dateFrom of
            ' exactly 2023-07-01.
            If dateFrom.HasValue AndAlso RangeEnd.HasValue AndAlso RangeEnd.Value < dateFrom.Value Then Return False
            Return True
        End Function
    End Class

    ''' <summary>Lists every archive or sensor shard table of the given
    ''' databases, including the SensorTables index itself.</summary>
    Public Shared Function Discover(target As SqlTarget, databases As IEnumerable(Of String), log As RunLog) As List(Of Shard)
        Dim shards As New List(Of Shard)()
        For Each databaseName In databases
            If String.IsNullOrWhiteSpace(databaseName) Then
                Continue For   '' no database name - nothing to look for
            End If

            Dim tables As List(Of String)
            Try
                ' A database whose tables cannot be listed is skipped, and the others are
                ' still searched.
                tables = target.ListUserTables(databaseName)
            Catch ex As Exception
                log.Warn("Could not list tables in " & databaseName & ": " & ex.Message)
                Continue For
            End Try

            '' the SensorTables index carries the data range of every sensor shard;
            '' the TableName column is the registry of existing shards
            Dim sensorRangeByShard As New Dictionary(Of String, Tuple(Of DateTime, DateTime))(StringComparer.OrdinalIgnoreCase)
            If tables.Any(Function(n) String.Equals(n, "SensorTables", StringComparison.OrdinalIgnoreCase)) Then
                ' The index is added before its rows are read, so it is listed even when
                ' reading fails. Every sensor shard then falls back to the date in its name.
                shards.Add(New Shard() With {.Table = "SensorTables", .Database = databaseName, .Kind = ShardKind.SensorIndex})
                Try
                    Using con As SqlConnection = target.Open(databaseName)
                        Using cmd As SqlCommand = con.CreateCommand()
                            cmd.CommandText = "SELECT TableName, FirstDate, LastDate FROM SensorTables"
                            Using reader As SqlDataReader = cmd.ExecuteReader()
                                While reader.Read()
                                    Dim shardTable As String = SqlTarget.Str(reader("TableName"))
                                    ' A NULL bound becomes MinValue or MaxValue, so a
                                    ' registered shard always ends up with both RangeStart and
                                    ' RangeEnd set.
                                    Dim firstDate As DateTime = If(TypeOf reader("FirstDate") Is DBNull, DateTime.MinValue, CType(reader("FirstDate"), DateTime))
                                    Dim lastDate As DateTime = If(TypeOf reader("LastDate") Is DBNull, DateTime.MaxValue, CType(reader("LastDate"), DateTime))
                                    ' Empty names are skipped, and the first row wins for a
                                    ' repeated name. Lookups ignore case.
                                    If shardTable <> "" AndAlso Not sensorRangeByShard.ContainsKey(shardTable) Then
                                        sensorRangeByShard.Add(shardTable, Tuple.Create(firstDate, lastDate))
                                    End If
                                End While
                            End Using
                        End Using
                    End Using
                Catch ex As Exception
                    log.Warn("SensorTables in " & databaseName & " could not be read: " & ex.Message)
                End Try
            End If

            For Each tableName In tables
                ' Names of this length and prefix whose digits do not parse as yyyyMM are
                ' skipped without a warning.
                If tableName.Length = 14 AndAlso tableName.StartsWith("MD", StringComparison.OrdinalIgnoreCase) Then
                    ' MDyyyyMMyyyyMM - naming convention of the monthly shards
                    Dim fromDate, toDate As DateTime
                    If DateTime.TryParseExact(tableName.Substring(2, 6), "yyyyMM", CultureInfo.InvariantCulture, DateTimeStyles.None, fromDate) AndAlso
                       DateTime.TryParseExact(tableName.Substring(8, 6), "yyyyMM", CultureInfo.InvariantCulture, DateTimeStyles.None, toDate) Then
                        ' Example: MD202301202306 gives 2023-01-01 to 2023-07-01. The end is
                        ' the first instant after the last month.
                        shards.Add(New Shard() With {.Table = tableName, .Database = databaseName, .Kind = ShardKind.CallArchive,
                                                     .RangeStart = fromDate,
                                                     .RangeEnd = toDate.AddMonths(1)})
                    End If
                ElseIf tableName.StartsWith("SensorDatas_", StringComparison.OrdinalIgnoreCase) Then
                    Dim shard As New Shard() With {.Table = tableName, .Database = databaseName,
                                                   .Kind = ShardKind.SensorShard}
                    Dim range As Tuple(Of DateTime, DateTime) = Nothing
                    If sensorRangeByShard.TryGetValue(tableName, range) Then
                        shard.RangeStart = range.Item1
                        shard.RangeEnd = range.Item2
                    Else
                        '' an unregistered shard - the date in its name marks the end of its range
                        Dim d As DateTime
                        ' Example: SensorDatas_202403151200 gives RangeEnd 2024-03-15 12:00
                        ' and no start. A name that does not parse leaves both bounds empty.
                        If DateTime.TryParseExact(tableName.Substring("SensorDatas_".Length), "yyyyMMddHHmm", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then
                            shard.RangeEnd = d
                        End If
                    End If
                    ' The shard is added whether or not a range was found.
                    shards.Add(shard)
                End If
            Next
        Next
        For Each shard In shards
            log.Info("Shard found: " & shard.ToString())
        Next
        ' The SensorTables index counts as a shard, so a database holding only that table does
        ' not reach this message.
        If shards.Count = 0 Then
            log.Info("No archive shard tables found.")
        End If
        Return shards
    End Function
End Class
