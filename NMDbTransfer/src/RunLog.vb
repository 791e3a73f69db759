' Every public level method funnels into Write, which stamps the line, appends it to the file
' under the lock, and then raises LineWritten outside the lock, so handlers never run while the
' lock is held. Warn and Error also bump their counters before writing. The constructor opens the
' writer and logs a header line, and Dispose closes it. Handlers run synchronously on whichever
' thread made the logging call.
Imports System.IO
Imports System.Text

''' <summary>
''' Per-run log. Mirrors every line to a timestamped file under
''' ProgramData so a mid-run failure can be tailed, and raises
''' LineWritten for each line. Thread-safe via a private lock.
''' </summary>
Public Class RunLog
    Implements IDisposable

    Public Enum Level
        Info
        Ok
        Warn
        [Error]
        Sql
    End Enum

    Public Class LogLine
        Public Property Time As Date
        Public Property Kind As Level
        Public Property Text As String
        Public Overrides Function ToString() As String

            Dim tag As String
            Select Case Kind
                Case Level.Ok : tag = "  OK "
                Case Level.Warn : tag = "WARN "
                Case Level.Error : tag = "ERROR"
                Case Level.Sql : tag = " SQL "
                Case Else : tag = "     "
            End Select

            ' The tag is always five characters, so the message text lines up in columns; a
            ' warning reads like "14:03:07.250 WARN  disk low".
            Return Time.ToString("HH:mm:ss.fff") & " " & tag & " " & Text
        End Function
    End Class

    Public Event LineWritten(line As LogLine)

    Public Shared ReadOnly Property LogFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                "NotifyMe", "DbTransfer", "Logs")
        End Get
    End Property

    ReadOnly _lock As New Object
    Dim _writer As StreamWriter
    Public ReadOnly Property FilePath As String

    Public Sub New(runName As String)

        Directory.CreateDirectory(LogFolder)

        ' The start-time prefix makes log files sort in run order, and the run name is sanitised
        ' because it becomes part of a file path.
        _FilePath = Path.Combine(LogFolder, Date.Now.ToString("yyyyMMdd-HHmmss") & "_" & Sanitise(runName) & ".log")

        ' UTF8Encoding(False) writes no byte-order mark, and AutoFlush sends each WriteLine
        ' straight to disk.
        _writer = New StreamWriter(FilePath, False, New UTF8Encoding(False)) With {.AutoFlush = True}

        Info("NotifyMe DbTransfer " & My.Application.Info.Version.ToString() & " on " & Environment.MachineName & " as " & Environment.UserName)

    End Sub

    ''' <summary>
    ''' For example, "Site A/B" becomes "Site_A_B", and a null or blank name becomes "run".
    ''' </summary>
    Public Shared Function Sanitise(name As String) As String
        If String.IsNullOrWhiteSpace(name) Then Return "run"

        Dim sb As New StringBuilder()
        For Each c As Char In name
            If Char.IsLetterOrDigit(c) OrElse c = "-"c OrElse c = "_"c OrElse c = "."c Then
                sb.Append(c)
            Else
                sb.Append("_"c)
            End If
        Next
        Return sb.ToString()
    End Function

    Public Sub Info(text As String)
        Write(Level.Info, text)
    End Sub
    Public Sub Ok(text As String)
        Write(Level.Ok, text)
    End Sub
    Public Sub Warn(text As String)
        SyncLock _lock
            ' The counter is updated under the same lock as file writes, so concurrent calls don't
            ' lose increments.
            WarnCount += 1 ' keep by-level tallies complete
        End SyncLock
        Write(Level.Warn, text)
    End Sub
    Public Sub [Error](text As String)

        SyncLock _lock
            ErrorCount += 1 ' keep by-level tallies complete
        End SyncLock

        Write(Level.Error, text)
    End Sub
    Public Sub Sql(statement As String)
        Write(Level.Sql, statement)
    End Sub

    Private Sub Write(kind As Level, text As String)
        ' A null message is stored as "", so formatting and event handlers never see Nothing.
        Dim line As New LogLine With {.Time = Date.Now, .Kind = kind, .Text = If(text, "")}

        SyncLock _lock
            ' After Dispose the writer is Nothing, so lines are no longer written to the file but
            ' are still raised to listeners.
            If _writer IsNot Nothing Then _writer.WriteLine(line.ToString())
        End SyncLock

        RaiseEvent LineWritten(line)
    End Sub

    Public Property ErrorCount As Integer
    Public Property WarnCount As Integer

    Public Sub Dispose() Implements IDisposable.Dispose

        SyncLock _lock

            ' A second Dispose call returns here without doing anything, and returning inside
            ' SyncLock still releases the lock.
            If _writer Is Nothing Then Return

            _writer.Flush()
            _writer.Dispose()
            _writer = Nothing
        End SyncLock
    End Sub
End Class
