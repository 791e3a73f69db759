Namespace Dates
''' <summary>Australian date formats, as LMRegistry writes and parses its dates.</summary>
Public Class Standard
    Public Const AusShortDate As String = "dd/MM/yyyy"
    Public Const AusLongDate As String = "dd/MM/yyyy HH:mm:ss"
End Class
End Namespace
