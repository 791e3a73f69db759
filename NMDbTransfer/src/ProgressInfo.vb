''' <summary>
''' One progress report from an extract or load: the stage, what it is doing, and a percentage
''' (-1 when none is known).
''' </summary>
Public Class ProgressInfo
    Public ReadOnly Property Stage As String
    Public ReadOnly Property Detail As String
    Public ReadOnly Property Percent As Integer

    Public Sub New(stage As String, detail As String, percent As Integer)
        Me.Stage = stage
        Me.Detail = detail
        Me.Percent = percent
    End Sub
End Class
