' STAND-IN for SQL Server: the TDS 7.4 side of the SQL Server stand-in (see Program.vb). It answers what
' System.Data.SqlClient sends: PRELOGIN, LOGIN7, SQL batches, RPC sp_executesql, bulk loads and ATTENTION.
Imports System.Net.Sockets

''' <summary>A result column: its SQL type and size.</summary>
Public Class ColDef
    Public Name As String
    Public Type As String
    Public MaxLength As Integer
    Public Precision As Integer
    Public Scale As Integer
    Public Nullable As Boolean = True
    Public IsIdentity As Boolean
    ''' <summary>A fixed-length TDS type, whose values carry no length.</summary>
    Public Fixed As Boolean

    Public Sub New(name As String, type As String, Optional maxLength As Integer = 0, Optional precision As Integer = 0, Optional scale As Integer = 0)
        Me.Name = name : Me.Type = type.ToLowerInvariant() : Me.MaxLength = maxLength : Me.Precision = precision : Me.Scale = scale
    End Sub

    Public Shared Function FromColumn(c As Column) As ColDef
        Return New ColDef(c.Name, c.Type, c.MaxLength, c.Precision, c.Scale) With {.Nullable = c.Nullable, .IsIdentity = c.IsIdentity}
    End Function
End Class

Public Class ResultSet
    Public Columns As New List(Of ColDef)
    Public Rows As New List(Of Object())
    Public Sub New(ParamArray cols As ColDef())
        Columns.AddRange(cols)
    End Sub
End Class

''' <summary>A server error: becomes an ERROR token, and a SqlException in the client.</summary>
Public Class ServerError
    Inherits Exception
    Public ReadOnly Number As Integer
    Public ReadOnly Severity As Byte
    Public Sub New(number As Integer, message As String, Optional severity As Byte = 16)
        MyBase.New(message)
        Me.Number = number : Me.Severity = severity
    End Sub
End Class

''' <summary>Reads TDS values from a message.</summary>
Public Class TdsIn
    Public ReadOnly Data As Byte()
    Public Pos As Integer
    Public Sub New(data As Byte(), Optional pos As Integer = 0)
        Me.Data = data : Me.Pos = pos
    End Sub
    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= Data.Length
        End Get
    End Property
    Public Function U8() As Byte
        Pos += 1
        Return Data(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2
        Return BitConverter.ToUInt16(Data, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4
        Return BitConverter.ToInt32(Data, Pos - 4)
    End Function
    Public Function U64() As ULong
        Pos += 8
        Return BitConverter.ToUInt64(Data, Pos - 8)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Array.Copy(Data, Pos, b, 0, n)
        Pos += n
        Return b
    End Function
    Public Function UStr(chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function

    ''' <summary>TYPE_INFO as the client writes it for a parameter or a bulk-load column.</summary>
    Public Function TypeInfo(name As String) As ColDef
        Dim t = U8()
        Dim c As ColDef
        Select Case t
            Case &H30 : c = New ColDef(name, "tinyint", 1) With {.Fixed = True}
            Case &H34 : c = New ColDef(name, "smallint", 2) With {.Fixed = True}
            Case &H38 : c = New ColDef(name, "int", 4) With {.Fixed = True}
            Case &H7F : c = New ColDef(name, "bigint", 8) With {.Fixed = True}
            Case &H32 : c = New ColDef(name, "bit", 1) With {.Fixed = True}
            Case &H3B : c = New ColDef(name, "real", 4) With {.Fixed = True}
            Case &H3E : c = New ColDef(name, "float", 8) With {.Fixed = True}
            Case &H3D : c = New ColDef(name, "datetime", 8) With {.Fixed = True}
            Case &H26
                Dim n = U8()
                c = New ColDef(name, Choose(If(n = 8, 4, If(n = 4, 3, n)), "tinyint", "smallint", "int", "bigint"), n)
            Case &H68 : U8() : c = New ColDef(name, "bit", 1)
            Case &H6D : c = New ColDef(name, If(U8() = 4, "real", "float"))
            Case &H6F : c = New ColDef(name, "datetime", U8())
            Case &H6E : c = New ColDef(name, "money", U8())
            Case &H24 : U8() : c = New ColDef(name, "uniqueidentifier", 16)
            Case &H6A, &H6C
                Dim n = U8()
                c = New ColDef(name, "decimal", n, U8(), U8())
            Case &H28 : c = New ColDef(name, "date", 3)
            Case &H29, &H2A, &H2B
                c = New ColDef(name, If(t = &H29, "time", If(t = &H2A, "datetime2", "datetimeoffset")), 0, 0, U8())
            Case &HA7, &HAF, &HE7, &HEF, &HA5, &HAD
                Dim n = U16()
                If t <> &HA5 AndAlso t <> &HAD Then Bytes(5)
                c = New ColDef(name, If(t = &HA7 OrElse t = &HAF, "varchar", If(t = &HE7 OrElse t = &HEF, "nvarchar", "varbinary")), If(n = &HFFFF, -1, n))
            Case Else
                ' Other types, such as text, ntext, image, xml or sql_variant, raise error 102
                ' here, though SQL Server reads them.
                Throw New ServerError(102, "The SQL Server stand-in does not read TDS type 0x" & t.ToString("X2") & ".")
        End Select
        Return c
    End Function

    ''' <summary>One value of the given TYPE_INFO, Nothing for NULL.</summary>
    Public Function Value(c As ColDef) As Object
        Select Case c.Type
            Case "varchar", "nvarchar", "varbinary"
                Dim raw As Byte()
                If c.MaxLength = -1 Then
                    Dim total = U64()
                    If total = ULong.MaxValue Then Return Nothing
                    Dim ms As New MemoryStream()
                    Do
                        Dim n = I32()
                        If n = 0 Then Exit Do
                        ms.Write(Data, Pos, n) : Pos += n
                    Loop
                    raw = ms.ToArray()
                Else
                    Dim n = U16()
                    If n = &HFFFF Then Return Nothing
                    raw = Bytes(n)
                End If
                If c.Type = "nvarchar" Then Return Encoding.Unicode.GetString(raw)
                ' varchar bytes are decoded as code page 1252 whatever collation the TYPE_INFO
                ' gave, whereas SQL Server uses that collation's code page.
                If c.Type = "varchar" Then Return Wire.Ansi.GetString(raw)
                Return raw
        End Select
        Dim len = If(c.Fixed, c.MaxLength, CInt(U8()))
        If len = 0 Then Return Nothing
        Dim b = Bytes(len)
        Select Case c.Type
            Case "tinyint" : Return b(0)
            Case "smallint" : Return BitConverter.ToInt16(b, 0)
            Case "int" : Return BitConverter.ToInt32(b, 0)
            Case "bigint" : Return BitConverter.ToInt64(b, 0)
            Case "bit" : Return b(0) <> 0
            Case "real", "float" : Return If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case "money"
                Dim v = If(len = 4, CLng(BitConverter.ToInt32(b, 0)), (CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4))
                Return CDec(v) / 10000D
            Case "datetime"
                If len = 4 Then Return New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2))
                Return New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0))
            Case "uniqueidentifier" : Return New Guid(b)
            Case "decimal"
                Dim m As Decimal = 0
                For i = len - 1 To 1 Step -1
                    m = m * 256D + b(i)
                Next
                m /= CDec(Math.Pow(10, c.Scale))
                Return If(b(0) = 1, m, -m)
            Case "date" : Return Wire.DateFromDays(b, 0)
            Case "datetime2", "time", "datetimeoffset"
                Dim tl = Wire.TimeLength(c.Scale)
                Dim ticks As Long = 0
                For i = tl - 1 To 0 Step -1
                    ticks = ticks * 256 + b(i)
                Next
                ticks *= CLng(Math.Pow(10, 7 - c.Scale))
                If c.Type = "time" Then Return New TimeSpan(ticks)
                Dim d = Wire.DateFromDays(b, tl).AddTicks(ticks)
                If c.Type = "datetime2" Then Return d
                Return New DateTimeOffset(d, TimeSpan.Zero).ToOffset(TimeSpan.FromMinutes(BitConverter.ToInt16(b, tl + 3)))
        End Select
        Return Nothing
    End Function
End Class

''' <summary>Writes TDS tokens.</summary>
Public Module Wire
    Public ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    Public ReadOnly CollationBytes As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Function TimeLength(scale As Integer) As Integer
        Return If(scale <= 2, 3, If(scale <= 4, 4, 5))
    End Function

    Public Function DateFromDays(b As Byte(), at As Integer) As Date
        Return New Date(1, 1, 1).AddDays(b(at) Or (CInt(b(at + 1)) << 8) Or (CInt(b(at + 2)) << 16))
    End Function

    Sub BVarChar(w As BinaryWriter, s As String)
        s = If(s, "")
        w.Write(CByte(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub USVarChar(w As BinaryWriter, s As String)
        s = If(s, "")
        w.Write(CUShort(s.Length)) : w.Write(Encoding.Unicode.GetBytes(s))
    End Sub

    Private Function IsString(t As String) As Boolean
        Return t = "nvarchar" OrElse t = "nchar" OrElse t = "sysname" OrElse t = "varchar" OrElse t = "char" OrElse t = "varbinary" OrElse t = "binary"
    End Function

    ''' <summary>A NOT NULL number, bit or datetime goes as its fixed-length type, as SQL Server sends it.</summary>
    Private Function FixedType(c As ColDef) As Byte
        If c.Nullable Then Return 0
        Select Case c.Type
            Case "tinyint" : Return &H30
            Case "smallint" : Return &H34
            Case "int" : Return &H38
            Case "bigint" : Return &H7F
            Case "bit" : Return &H32
            Case "float" : Return &H3E
            Case "real" : Return &H3B
            Case "datetime" : Return &H3D
        End Select
        Return 0
    End Function

    Sub WriteTypeInfo(w As BinaryWriter, c As ColDef)
        If FixedType(c) <> 0 Then w.Write(FixedType(c)) : Return
        Select Case c.Type
            Case "tinyint" : w.Write(CByte(&H26)) : w.Write(CByte(1))
            Case "smallint" : w.Write(CByte(&H26)) : w.Write(CByte(2))
            Case "int" : w.Write(CByte(&H26)) : w.Write(CByte(4))
            Case "bigint" : w.Write(CByte(&H26)) : w.Write(CByte(8))
            Case "bit" : w.Write(CByte(&H68)) : w.Write(CByte(1))
            Case "float" : w.Write(CByte(&H6D)) : w.Write(CByte(8))
            Case "real" : w.Write(CByte(&H6D)) : w.Write(CByte(4))
            Case "decimal", "numeric" : w.Write(CByte(&H6A)) : w.Write(CByte(17)) : w.Write(CByte(c.Precision)) : w.Write(CByte(c.Scale))
            Case "datetime" : w.Write(CByte(&H6F)) : w.Write(CByte(8))
            Case "datetime2" : w.Write(CByte(&H2A)) : w.Write(CByte(c.Scale))
            Case "date" : w.Write(CByte(&H28))
            Case "uniqueidentifier" : w.Write(CByte(&H24)) : w.Write(CByte(16))
            Case "varchar", "char" : w.Write(CByte(&HA7)) : w.Write(If(c.MaxLength = -1, UShort.MaxValue, CUShort(c.MaxLength))) : w.Write(CollationBytes)
            Case "varbinary", "binary" : w.Write(CByte(&HA5)) : w.Write(If(c.MaxLength = -1, UShort.MaxValue, CUShort(c.MaxLength)))
            ' Types with no case above, such as money, smalldatetime, time or datetimeoffset, go
            ' out as nvarchar (8000 bytes unless a string type) carrying their invariant text, and
            ' char and binary go out as varchar and varbinary, whereas SQL Server sends each in
            ' its own TDS type.
            Case Else : w.Write(CByte(&HE7)) : w.Write(If(c.MaxLength = -1, UShort.MaxValue, CUShort(If(IsString(c.Type), c.MaxLength, 8000)))) : w.Write(CollationBytes)
        End Select
    End Sub

    Sub WriteValue(w As BinaryWriter, c As ColDef, v As Object)
        If TypeOf v Is DBNull Then v = Nothing
        If FixedType(c) <> 0 AndAlso v IsNot Nothing Then
            ' The length byte that the nullable form writes first is left out.
            Dim ms As New MemoryStream()
            Using b As New BinaryWriter(ms)
                WriteValue(b, New ColDef(c.Name, c.Type, c.MaxLength, c.Precision, c.Scale), v)
            End Using
            Dim bytes = ms.ToArray()
            w.Write(bytes, 1, bytes.Length - 1)
            Return
        End If
        Select Case c.Type
            Case "tinyint", "smallint", "int", "bigint"
                Dim n = If(c.Type = "tinyint", 1, If(c.Type = "smallint", 2, If(c.Type = "int", 4, 8)))
                If v Is Nothing Then w.Write(CByte(0)) : Return
                w.Write(CByte(n))
                Select Case n
                    Case 1 : w.Write(CByte(v))
                    Case 2 : w.Write(CShort(v))
                    Case 4 : w.Write(CInt(v))
                    Case Else : w.Write(CLng(v))
                End Select
            Case "bit"
                If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(1)) : w.Write(CByte(If(CBool(v), 1, 0)))
            Case "float"
                If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(8)) : w.Write(CDbl(v))
            Case "real"
                If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(4)) : w.Write(CSng(v))
            Case "decimal", "numeric"
                If v Is Nothing Then w.Write(CByte(0)) : Return
                Dim d = Math.Round(CDec(v), c.Scale)
                Dim m = Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale)))
                Dim bits = Decimal.GetBits(m)
                w.Write(CByte(17)) : w.Write(CByte(If(d < 0, 0, 1)))
                w.Write(bits(0)) : w.Write(bits(1)) : w.Write(bits(2)) : w.Write(0)
            Case "datetime"
                If v Is Nothing Then w.Write(CByte(0)) : Return
                Dim d = CDate(v)
                w.Write(CByte(8)) : w.Write(CInt((d.Date - New Date(1900, 1, 1)).TotalDays))
                w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
            Case "datetime2", "date"
                If v Is Nothing Then w.Write(CByte(0)) : Return
                Dim d = CDate(v)
                Dim tl = If(c.Type = "date", 0, TimeLength(c.Scale))
                w.Write(CByte(tl + 3))
                If tl > 0 Then
                    Dim t = d.TimeOfDay.Ticks \ CLng(Math.Pow(10, 7 - c.Scale))
                    For i = 0 To tl - 1
                        w.Write(CByte((t >> (8 * i)) And &HFF))
                    Next
                End If
                Dim days = CInt((d.Date - New Date(1, 1, 1)).TotalDays)
                w.Write(CByte(days And &HFF)) : w.Write(CByte((days >> 8) And &HFF)) : w.Write(CByte((days >> 16) And &HFF))
            Case "uniqueidentifier"
                If v Is Nothing Then w.Write(CByte(0)) Else w.Write(CByte(16)) : w.Write(CType(v, Guid).ToByteArray())
            Case Else
                Dim raw As Byte() = Nothing
                If v IsNot Nothing Then
                    If c.Type = "varbinary" OrElse c.Type = "binary" Then
                        raw = CType(v, Byte())
                    ElseIf c.Type = "varchar" OrElse c.Type = "char" Then
                        raw = Ansi.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                    Else
                        raw = Encoding.Unicode.GetBytes(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture))
                    End If
                End If
                If c.MaxLength = -1 Then
                    If raw Is Nothing Then w.Write(ULong.MaxValue) : Return
                    w.Write(CULng(raw.Length))
                    If raw.Length > 0 Then w.Write(raw.Length) : w.Write(raw)
                    w.Write(0)
                Else
                    If raw Is Nothing Then w.Write(UShort.MaxValue) Else w.Write(CUShort(raw.Length)) : w.Write(raw)
                End If
        End Select
    End Sub

    Sub WriteResult(w As BinaryWriter, rs As ResultSet)
        w.Write(CByte(&H81)) : w.Write(CUShort(rs.Columns.Count))
        For Each c In rs.Columns
            w.Write(0)
            w.Write(CUShort(If(c.Nullable, 1, 0) Or 8 Or If(c.IsIdentity, &H10, 0)))
            WriteTypeInfo(w, c)
            BVarChar(w, c.Name)
        Next
        For Each r In rs.Rows
            w.Write(CByte(&HD1))
            For i = 0 To rs.Columns.Count - 1
                WriteValue(w, rs.Columns(i), r(i))
            Next
        Next
    End Sub

    Public Const DoneMore As Integer = 1, DoneError As Integer = 2, DoneCount As Integer = &H10, DoneAttn As Integer = &H20

    Sub Done(w As BinaryWriter, token As Byte, status As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(&HC1)) : w.Write(count)
    End Sub

    Sub Message(w As BinaryWriter, isError As Boolean, number As Integer, severity As Byte, text As String, server As String)
        Dim body As New MemoryStream()
        Using b As New BinaryWriter(body)
            b.Write(number) : b.Write(CByte(1)) : b.Write(severity)
            USVarChar(b, text) : BVarChar(b, server) : BVarChar(b, "") : b.Write(1)
        End Using
        Dim bytes = body.ToArray()
        w.Write(CByte(If(isError, &HAA, &HAB))) : w.Write(CUShort(bytes.Length)) : w.Write(bytes)
    End Sub

    Sub EnvChange(w As BinaryWriter, type As Byte, newValue As String, oldValue As String)
        Dim body As New MemoryStream()
        Using b As New BinaryWriter(body)
            b.Write(type) : BVarChar(b, newValue) : BVarChar(b, oldValue)
        End Using
        Dim bytes = body.ToArray()
        w.Write(CByte(&HE3)) : w.Write(CUShort(bytes.Length)) : w.Write(bytes)
    End Sub
End Module

''' <summary>One client connection: reads its messages and answers them.</summary>
Public Class Connection
    Private ReadOnly _server As ServerModel
    Private ReadOnly _engine As Engine
    Private ReadOnly _stream As NetworkStream
    Private ReadOnly _session As New Session
    Private _reset As Boolean

    Public Sub New(server As ServerModel, client As TcpClient)
        _server = server
        _engine = New Engine(server)
        _stream = client.GetStream()
        _session.Client = client
    End Sub

    Private Function ReadMessage(ByRef type As Byte) As Byte()
        Dim ms As New MemoryStream()
        Dim header(7) As Byte
        Do
            If Not ReadExactly(header, 8) Then Return Nothing
            type = header(0)
            ' This reset bit only makes Run return the session to its login database; SQL Server's
            ' reset also clears other session state such as temporary tables and SET options.
            If (header(1) And &H8) <> 0 Then _reset = True
            Dim len = (CInt(header(2)) << 8) Or header(3)
            Dim body(len - 9) As Byte
            If Not ReadExactly(body, len - 8) Then Return Nothing
            ms.Write(body, 0, len - 8)
            If (header(1) And 1) <> 0 Then Return ms.ToArray()
        Loop
    End Function

    Private Function ReadExactly(buf As Byte(), n As Integer) As Boolean
        Dim got = 0
        While got < n
            Dim r = _stream.Read(buf, got, n - got)
            If r <= 0 Then Return False
            got += r
        End While
        Return True
    End Function

    Private Sub Send(type As Byte, payload As Byte())
        Const size As Integer = 4096
        Dim pos = 0, id = 1
        Do
            Dim n = Math.Min(size - 8, payload.Length - pos)
            Dim last = pos + n >= payload.Length
            Dim p(n + 7) As Byte
            p(0) = type : p(1) = CByte(If(last, 1, 0)) : p(2) = CByte((n + 8) >> 8) : p(3) = CByte((n + 8) And &HFF)
            p(4) = CByte(_session.Spid >> 8) : p(5) = CByte(_session.Spid And &HFF) : p(6) = CByte(id And &HFF)
            Array.Copy(payload, pos, p, 8, n)
            _stream.Write(p, 0, p.Length)
            pos += n : id += 1
            If last Then Exit Do
        Loop
    End Sub

    Public Sub Run()
        Try
            Do
                Dim type As Byte
                Dim msg = ReadMessage(type)
                If msg Is Nothing Then Exit Do
                If _reset Then _session.Database = _session.LoginDatabase : _reset = False
                If _session.Killed Then
                    SyncLock _server.Lock
                        _session.Killed = False
                        _session.Spid = _server.NewSpid()
                        _session.Database = If(_server.Db(_session.LoginDatabase)?.Name, "master")
                        _server.Sessions.Add(_session)
                    End SyncLock
                End If
                Dim out As New MemoryStream()
                Dim w As New BinaryWriter(out)
                Select Case type
                    Case &H12 : PreLogin(w)
                    Case &H10 : If Not Login(msg, w) Then Send(4, out.ToArray()) : Exit Do
                    Case &H1 : Batch(w, ReadText(msg), Nothing, False)
                    Case &H3 : Rpc(msg, w)
                    Case &H7 : Bulk(msg, w)
                    ' Requests are handled one at a time, so an ATTENTION is only read once the
                    ' previous request is fully answered and nothing is cancelled; this DONE just
                    ' acknowledges it, while SQL Server stops the running request.
                    Case &H6 : Done(w, &HFD, DoneAttn, 0)
                    Case Else : Done(w, &HFD, 0, 0)
                End Select
                Send(4, out.ToArray())
            Loop
        Catch ex As IOException
        Catch ex As ObjectDisposedException
        Catch ex As Exception
            Console.Error.WriteLine("SQL Server stand-in: connection ended: " & ex.ToString())
        Finally
            SyncLock _server.Lock
                _server.Sessions.Remove(_session)
            End SyncLock
            _session.Client.Close()
        End Try
    End Sub

    Private Sub PreLogin(w As BinaryWriter)
        ' VERSION, ENCRYPTION (NOT_SUP), INSTOPT, THREADID, MARS
        Dim opts = {New Byte() {16, 0, 3, 232, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {0}}
        Dim offset = 5 * 5 + 1
        For i = 0 To 4
            w.Write(CByte(i)) : w.Write(CByte(offset >> 8)) : w.Write(CByte(offset And &HFF)) : w.Write(CByte(0)) : w.Write(CByte(opts(i).Length))
            offset += opts(i).Length
        Next
        w.Write(CByte(&HFF))
        For Each o In opts : w.Write(o) : Next
    End Sub

    Private Function Field(msg As Byte(), at As Integer) As String
        Dim off = BitConverter.ToUInt16(msg, at), len = BitConverter.ToUInt16(msg, at + 2)
        Return Encoding.Unicode.GetString(msg, off, len * 2)
    End Function

    Private Function Login(msg As Byte(), w As BinaryWriter) As Boolean
        Dim user = Field(msg, 40)
        Dim pw = BitConverter.ToUInt16(msg, 44)
        Dim raw(BitConverter.ToUInt16(msg, 46) * 2 - 1) As Byte
        For i = 0 To raw.Length - 1
            Dim b = msg(pw + i) Xor &HA5
            raw(i) = CByte(((b And &HF) << 4) Or (b >> 4))
        Next
        Dim password = Encoding.Unicode.GetString(raw)
        _session.Host = Field(msg, 36)
        _session.Program = Field(msg, 48)
        Dim db = Field(msg, 68)
        ' An empty database name means master, as a Login holds no default database; SQL Server
        ' uses the login's default database.
        If db = "" Then db = "master"
        SyncLock _server.Lock
            Dim l = _server.LoginNamed(user)
            ' Any LOGIN7 asking for integrated security is refused with 18456, as are an unknown
            ' name and a wrong password; SQL Server would try Windows authentication instead.
            If (msg(25) And &H80) <> 0 OrElse l Is Nothing OrElse l.Password <> password Then
                Message(w, True, 18456, 14, If((msg(25) And &H80) <> 0, "Login failed. The login is from an untrusted domain and cannot be used with Integrated authentication.", $"Login failed for user '{user}'."), _server.ServerName)
                Done(w, &HFD, DoneError, 0)
                Return False
            End If
            If db <> "master" AndAlso _server.Db(db) Is Nothing Then
                Message(w, True, 4060, 11, $"Cannot open database ""{db}"" requested by the login. The login failed.", _server.ServerName)
                Done(w, &HFD, DoneError, 0)
                Return False
            End If
            _session.Login = l
            _session.Spid = _server.NewSpid()
            _session.Database = If(_server.Db(db)?.Name, "master")
            _session.LoginDatabase = _session.Database
            _server.Sessions.Add(_session)
        End SyncLock
        EnvChange(w, 1, _session.Database, "master")
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + CollationBytes.Length)) : w.Write(CByte(7)) : w.Write(CByte(CollationBytes.Length)) : w.Write(CollationBytes) : w.Write(CByte(0))
        Dim ack As New MemoryStream()
        Using b As New BinaryWriter(ack)
            b.Write(CByte(1)) : b.Write(New Byte() {&H74, 0, 0, 4}) : BVarChar(b, "Microsoft SQL Server") : b.Write(New Byte() {16, 0, 3, 232})
        End Using
        Dim ackBytes = ack.ToArray()
        w.Write(CByte(&HAD)) : w.Write(CUShort(ackBytes.Length)) : w.Write(ackBytes)
        ' The packet size is always reported as 4096, and Send always splits at 4096 bytes,
        ' whatever size the LOGIN7 asked for; SQL Server adopts the client's requested size.
        EnvChange(w, 4, "4096", "4096")
        Done(w, &HFD, 0, 0)
        Return True
    End Function

    Private Shared Function ReadText(msg As Byte()) As String
        Dim headers = BitConverter.ToInt32(msg, 0)
        Return Encoding.Unicode.GetString(msg, headers, msg.Length - headers)
    End Function

    Private Sub Rpc(msg As Byte(), w As BinaryWriter)
        Dim r As New TdsIn(msg, BitConverter.ToInt32(msg, 0))
        Dim nameLen = r.U16()
        ' The procedure name or id is read and dropped: every RPC runs as if it were
        ' sp_executesql, its first parameter being the SQL text, while SQL Server calls the named
        ' procedure.
        If nameLen = &HFFFF Then r.U16() Else r.UStr(nameLen)
        r.U16()
        Dim values As New List(Of Object)
        Dim params As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        While Not r.AtEnd
            Dim name = r.UStr(r.U8())
            ' Status flags are skipped, so output parameters get no values back, as SQL Server
            ' would send them.
            r.U8()
            Dim v = r.Value(r.TypeInfo(name))
            values.Add(v)
            If name <> "" Then params(name) = v
        End While
        Batch(w, CStr(values(0)), params, True)
    End Sub

    Private Sub Batch(w As BinaryWriter, sql As String, params As Dictionary(Of String, Object), rpc As Boolean)
        Dim infos As New List(Of String)
        Try
            Dim results As List(Of Object)
            ' One server-wide lock covers each batch and bulk load, so sessions never execute at
            ' the same time as they can in SQL Server.
            SyncLock _server.Lock
                results = _engine.Execute(_session, sql, If(params, New Dictionary(Of String, Object)), infos)
            End SyncLock
            ' Informational messages all go ahead of every result, whereas SQL Server interleaves
            ' them with results in statement order.
            For Each i In infos : Message(w, False, 0, 0, i, _server.ServerName) : Next
            For k = 0 To results.Count - 1
                Dim res = results(k)
                Dim more = k < results.Count - 1 OrElse rpc
                If TypeOf res Is ResultSet Then
                    WriteResult(w, CType(res, ResultSet))
                    Done(w, If(rpc, &HFF, &HFD), If(more, DoneMore, 0) Or DoneCount, CType(res, ResultSet).Rows.Count)
                ElseIf TypeOf res Is String Then
                    ' The old database here is always master, while SQL Server sends the database
                    ' the session left.
                    EnvChange(w, 1, CStr(res), "master")
                    Done(w, If(rpc, &HFF, &HFD), If(more, DoneMore, 0), 0)
                Else
                    Done(w, If(rpc, &HFF, &HFD), If(more, DoneMore, 0) Or If(res Is Nothing, 0, DoneCount), If(res Is Nothing, 0, CLng(res)))
                End If
            Next
            If results.Count = 0 AndAlso Not rpc Then Done(w, &HFD, 0, 0)
            If rpc Then w.Write(CByte(&H79)) : w.Write(0) : Done(w, &HFE, 0, 0)
        Catch ex As ServerError
            ' Execute threw, so results of statements that ran before the error are never sent,
            ' only messages and the error; SQL Server has already sent them.
            For Each i In infos : Message(w, False, 0, 0, i, _server.ServerName) : Next
            Message(w, True, ex.Number, ex.Severity, ex.Message, _server.ServerName)
            Done(w, If(rpc, &HFE, &HFD), DoneError, 0)
        End Try
    End Sub

    Private Sub Bulk(msg As Byte(), w As BinaryWriter)
        Dim r As New TdsIn(msg)
        Dim cols As New List(Of ColDef)
        Dim rows As New List(Of Object())
        Do While Not r.AtEnd
            Dim token = r.U8()
            If token = &H81 Then
                Dim n = r.U16()
                For i = 1 To n
                    r.I32() : r.U16()
                    Dim c = r.TypeInfo("")
                    c.Name = r.UStr(r.U8())
                    cols.Add(c)
                Next
            ElseIf token = &HD1 Then
                rows.Add(cols.Select(Function(c) r.Value(c)).ToArray())
            Else
                Exit Do
            End If
        Loop
        Try
            Dim n As Long
            SyncLock _server.Lock
                n = _engine.BulkInsert(_session, cols, rows)
            End SyncLock
            Done(w, &HFD, DoneCount, n)
        Catch ex As ServerError
            Message(w, True, ex.Number, ex.Severity, ex.Message, _server.ServerName)
            Done(w, &HFD, DoneError, 0)
        End Try
    End Sub
End Class
