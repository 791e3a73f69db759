Namespace Global.CR.Bytes
''' <summary>
''' A growing byte buffer for the splitters: bytes are appended at the end and whole messages are
''' taken off the front. GetString maps one character to each byte, so string and byte indexes agree.
''' </summary>
Public Class ByteAppender
    Private _bytes As New List(Of Byte)

    Public Sub New()
    End Sub
    Public Sub New(bytes As IEnumerable(Of Byte))
        _bytes.AddRange(bytes)
    End Sub

    Public ReadOnly Property Length As Integer
        Get
            Return _bytes.Count
        End Get
    End Property

    Public Sub Append(ba As ByteAppender)
        _bytes.AddRange(ba._bytes)
    End Sub

    Public Function IndexOf(b As Byte) As Integer
        Return _bytes.IndexOf(b)
    End Function

    ''' <summary>Takes the first count bytes off the buffer and returns them.</summary>
    Public Function RemoveStart1(count As Integer) As ByteAppender
        Dim n = New ByteAppender(_bytes.GetRange(0, count))
        _bytes.RemoveRange(0, count)
        Return n
    End Function

    Public Function GetString() As String
        Return New String(_bytes.Select(Function(b) ChrW(b)).ToArray())
    End Function
End Class
End Namespace
