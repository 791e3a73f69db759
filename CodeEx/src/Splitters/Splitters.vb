Imports CR.Bytes

Namespace Splitters
''' <summary> Splitters take Byteappenders and split them into byteappenders
''' </summary>
Public MustInherit Class Splitterbase
    ''' <summary>
    ''' Bytes from every AddBa call build up here. RemoveMessages takes complete messages off the
    ''' front and leaves any trailing partial message for the next call.
    ''' </summary>
    Protected _ba As New ByteAppender
    ''' <summary>
    ''' A message shorter than this is removed from the buffer but not returned. The default is 2.
    ''' </summary>
    Protected _minlength As Integer = 2

    Public Sub AddBa(ba As ByteAppender)
        _ba.Append(ba)
    End Sub

    ''' <summary> the remove Messages function </summary>
    Public MustOverride Function RemoveMessages() As List(Of ByteAppender)

End Class

Public Class EndCharSplitter
    Inherits Splitterbase

    Private _EndCharacterByte As Byte

    Public Sub New(EndCharacterByte As Byte, Optional minlength As Integer = 2)
        _EndCharacterByte = EndCharacterByte
        _minlength = minlength
    End Sub

    ''' <summary>
    ''' Loops until no end byte remains, so one call can return several messages.
    ''' </summary>
    Public Overrides Function RemoveMessages() As List(Of ByteAppender)
        Dim l As New List(Of ByteAppender)
        Dim b As Byte = _EndCharacterByte
        Dim ind As Integer

        Do
            'find the index of expected end of message
            ind = _ba.IndexOf(b)

            If ind > -1 Then
                ' The count includes the end byte itself. For example, an end byte at index 4
                ' gives 5.
                Dim nba = _ba.RemoveStart1(ind + 1)
                If nba.Length >= _minlength Then l.Add(nba)

            Else
                Exit Do
            End If
        Loop

        Return l
    End Function


End Class

Public Class StartEndStringSplitter
    Inherits Splitterbase
    Private _EndChars As String
    Private _startChars As String
    Public Sub New(EndChars As String, StartChars As String, Optional minlength As Integer = 2)
        _EndChars = EndChars
        _startChars = StartChars
        _minlength = minlength
    End Sub
    Public Overrides Function RemoveMessages() As List(Of ByteAppender)
        Dim l As New List(Of ByteAppender)
        Dim ind As Integer
        Dim s As String = ""
        Do
            s = _ba.GetString
            'find the index of expected end of message
            ind = s.IndexOf(_EndChars)

            If ind > -1 Then
                ' The end index is kept so the buffer can be cut at the end marker when no start
                ' marker is present.
                Dim endind As Integer = ind
                'look for the start
                ind = s.IndexOf(_startChars)
                If ind > -1 AndAlso ind < endind Then
                    'drop what comes before the start, then get the messge from the start through the end
                    _ba.RemoveStart1(ind)
                    Dim nba = _ba.RemoveStart1(endind - ind + _EndChars.Length)
                    If nba.Length >= _minlength Then l.Add(nba)
                Else
                    'the end was before the start, so start right at the end char
                    _ba.RemoveStart1(endind + 1)
                End If

            Else
                Exit Do
            End If
        Loop

        Return l
    End Function


End Class

Public Class EndStringSplitter
    Inherits Splitterbase
    Private _EndChars As String
    ''' <summary>
    ''' Later RemoveMessages calls search the bytes already buffered with the new marker.
    ''' </summary>
    Public Sub SetEndChars(EndChars As String)
        _EndChars = EndChars
    End Sub
    Public Sub New(EndChars As String, Optional minlength As Integer = 2)
        _EndChars = EndChars
        _minlength = minlength
    End Sub
    Public Overrides Function RemoveMessages() As List(Of ByteAppender)
        Dim l As New List(Of ByteAppender)
        Dim ind As Integer
        Do
            'find the index of expected end of message
            ind = _ba.GetString.IndexOf(_EndChars)

            If ind > -1 Then
                ' Adding the marker length makes the count cover the whole end string. For
                ' example, a two-character marker found at 6 gives 8.
                Dim nba = _ba.RemoveStart1(ind + _EndChars.Length)
                If nba.Length >= _minlength Then l.Add(nba)

            Else
                Exit Do
            End If
        Loop

        Return l
    End Function


End Class
End Namespace
