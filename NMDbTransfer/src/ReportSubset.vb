''' <summary>
''' The shared "what to copy" policy for a summary-report subset transfer:
''' which tables are carried across and how each is sliced.
''' </summary>
Public Class ReportSubset

    ''' <summary>Fact tables, the dated data summary reports are built from.</summary>
    Public Shared ReadOnly FactTables As Tuple(Of String, String)() = {
        Tuple.Create("MessageDatas", "Time_Received"),
        Tuple.Create("SensorDatas", "Time_Received"),
        Tuple.Create("CMeZoneDatas", "currentdate"),
        Tuple.Create("CMeCounts", "curtime"),
        Tuple.Create("ApplicationEvents", "Date_Time"),
        Tuple.Create("CMCancelDatas", "CancelDate"),
        Tuple.Create("MemberVisitDatas", "VisitTime"),
        Tuple.Create("WalkthroughRuns", "StartedAt"),
        Tuple.Create("CompIncidents", "")
    }

    ''' <summary>Small reference tables joined in full so reports render.</summary>
    Public Shared ReadOnly LookupTables As String() = {
        "NotifyEvents", "NotifyGroups", "NEImages", "Zones", "ZoneSequences",
        "Venues", "NMMachines", "ScheduledEvents", "MemberGroups", "NMUsers",
        "NMUserUGroups", "UserGroups", "Escalations", "EscalationGroups",
        "Definitions", "AnaSensors", "SensorCategorys", "SensorBaseUnits",
        "NotifyMachineGroups", "NMGMachines", "CMeZones", "CMeDevices",
        "CMeFlowAreas", "Walkthroughs", "WalkthroughSteps", "ReportInfos",
        "ReportInfoUsers", "Customers", "CompBehaviours", "CompBehaviourTypes",
        "CompIncPersons", "CompImages", "ServiceDevices", "SiteInfos"
    }

    ''' <summary>
    ''' Per-install tables left at the target's own values on a report
    ''' subset.
    ''' </summary>
    Public Shared ReadOnly MachineSpecificTables As String() = {
        "NMConnections", "ServiceDevices", "ServiceDAppDatas",
        "DBSourceConnections", "EmailSettings", "IMSettings",
        "IPOutputItems", "CPSettings", "PagerConSettings",
        "SiteInfos", "SUpdateDatas", "SUpdateClients"
    }

    ''' <summary>True when <paramref name="table"/> is a machine-specific table.</summary>
    Public Shared Function IsMachineSpecific(table As String) As Boolean
        ' This match is case-insensitive, like the source table set. ServiceDevices and
        ' SiteInfos appear in both LookupTables and this list, so they are planned as lookups
        ' flagged MachineSpecific.
        Return MachineSpecificTables.Any(
            Function(t) String.Equals(t, table, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' One NotifyMe table to carry across, with how it is sliced.
    ''' </summary>
    Public Class TablePlan
        Public Property Table As String
        Public Property Database As String
        ''' <summary>Name of the column filtered by, or "" when unfiltered.</summary>
        Public Property DateColumn As String = ""
        ''' <summary>
        ''' When this is non-empty, WhereFor returns it in place of any DateColumn range.
        ''' </summary>
        Public Property WhereOverride As String = ""
        ''' <summary>
        ''' Lookup plans have no DateColumn, so WhereFor gives "" and the whole table is copied.
        ''' </summary>
        Public Property IsLookup As Boolean
        Public Property MachineSpecific As Boolean
        ''' <summary>
        ''' The Database of a shard plan is the shard's own database, not the live database.
        ''' </summary>
        Public Property IsShard As Boolean
        Public Overrides Function ToString() As String
            Return Database & "." & Table
        End Function
    End Class

    ''' <summary>
    ''' Walks the fact tables, lookup tables and discovered shards against
    ''' the real live-database table list, emitting a TablePlan per table
    ''' that should be carried across for a report subset.
    ''' </summary>
    Public Shared Function BuildPlan(target As SqlTarget, liveDb As String,
                                     shards As IEnumerable(Of ShardDiscovery.Shard),
                                     dateFrom As Date?, dateTo As Date?,
                                     log As RunLog) As List(Of TablePlan)

        Dim plan As New List(Of TablePlan)

        ' Case-insensitive, so a table whose name differs only in casing at the source still
        ' matches.
        Dim sourceTables As New HashSet(Of String)(
            target.ListUserTables(liveDb), StringComparer.OrdinalIgnoreCase)

        ' A fact table with an empty date column, such as CompIncidents, is always copied in
        ' full.
        For Each fact In FactTables
            If Not sourceTables.Contains(fact.Item1) Then
                log.Info("Report subset: " & fact.Item1 & " not present at source, skipped.")
                Continue For
            End If
            ' Only the column is recorded here. The date bounds are applied later by WhereFor.
            plan.Add(New TablePlan With {.Table = fact.Item1, .Database = liveDb, .DateColumn = fact.Item2})
        Next

        ' WalkthroughRunSteps has no date column; it slices by joining to WalkthroughRuns.StartedAt.
        If sourceTables.Contains("WalkthroughRunSteps") AndAlso sourceTables.Contains("WalkthroughRuns") Then
            Dim wrs As New TablePlan With {.Table = "WalkthroughRunSteps", .Database = liveDb}
            ' With no date given, WhereOverride stays "" and the whole table is copied.
            If dateFrom IsNot Nothing OrElse dateTo IsNot Nothing Then
                ' The subquery uses the same @dateFrom/@dateTo parameters, so the executed
                ' statement must bind them. WalkthroughRuns is unqualified and resolves in the
                ' database the query runs against.
                wrs.WhereOverride = "[WalkthroughRun_ID] IN (SELECT [WalkthroughRun_ID] FROM [WalkthroughRuns] WHERE " &
                                    ReportSubset.RangeClause("StartedAt", dateFrom, dateTo) & ")"
            End If
            plan.Add(wrs)
        End If

        ' Lookup tables missing at the source are skipped without a log line, unlike fact
        ' tables.
        For Each lk In LookupTables
            If sourceTables.Contains(lk) Then
                plan.Add(New TablePlan With {.Table = lk, .Database = liveDb,
                                             .IsLookup = True, .MachineSpecific = IsMachineSpecific(lk)})
            End If
        Next

        For Each shard In shards
            Select Case shard.Kind
                Case ShardDiscovery.ShardKind.CallArchive, ShardDiscovery.ShardKind.SensorShard
                    ' Archive shards whose range does not intersect the dates are dropped. The
                    ' ones kept are filtered on Time_Received like MessageDatas.
                    If shard.Intersects(dateFrom, dateTo) Then
                        plan.Add(New TablePlan With {.Table = shard.Table, .Database = shard.Database,
                                                     .DateColumn = "Time_Received", .IsShard = True})
                    Else
                        log.Info("Shard " & shard.Table & " outside the date range, skipped.")
                    End If
                ' Sensor index shards are copied whole whatever the date range. Any other
                ' shard kind adds nothing.
                Case ShardDiscovery.ShardKind.SensorIndex
                    plan.Add(New TablePlan With {.Table = shard.Table, .Database = shard.Database,
                                                 .IsLookup = True, .IsShard = True})
            End Select
        Next

        ' The order is fact tables, WalkthroughRunSteps, lookups, then shards.
        Return plan
    End Function

    ''' <summary>
    ''' A range predicate over <paramref name="column"/> from the From/To
    ''' dates (start-inclusive, end-exclusive; If only one is given, only
    ''' that bound applies). Returns "" If neither date is given.
    ''' </summary>
    Public Shared Function RangeClause(column As String, dateFrom As Date?, dateTo As Date?) As String
        Dim parts As New List(Of String)
        ' The end bound is exclusive, so a dateTo at midnight leaves that day out. With both
        ' dates this gives "Bracket(column) >= @dateFrom AND Bracket(column) < @dateTo".
        If dateFrom IsNot Nothing Then parts.Add(SqlTarget.Bracket(column) & " >= @dateFrom")
        If dateTo IsNot Nothing Then parts.Add(SqlTarget.Bracket(column) & " < @dateTo")
        Return String.Join(" AND ", parts)
    End Function

    ''' <summary>
    ''' The WHERE predicate for <paramref name="plan"/> over the given date
    ''' range, without the leading "WHERE". An explicit WhereOverride wins,
    ''' else the range clause over the plan's DateColumn, else "".
    ''' </summary>
    Public Shared Function WhereFor(plan As TablePlan, dateFrom As Date?, dateTo As Date?) As String
        If plan.WhereOverride <> "" Then Return plan.WhereOverride
        If plan.DateColumn = "" Then Return ""
        ' With no dates at all, a dated table is copied whole.
        If dateFrom Is Nothing AndAlso dateTo Is Nothing Then Return ""
        Return ReportSubset.RangeClause(plan.DateColumn, dateFrom, dateTo)
    End Function
End Class
