' Copies the rows of any IDataReader into a self-describing binary stream, and reads that stream
' back as a forward-only DbDataReader. Write gets column metadata from ColumnsFrom and writes a
' header. For each row it then writes a marker byte, a null bitmap and the non-null values, and it
' ends with a zero marker and the row count. TableDataReader reads the same layout in the same
' order: its constructor parses the header before any Read, and each Read refills one shared row
' buffer that every getter reads. CodeFor and TypeFor map between .NET types and the byte codes
' both sides switch on, so WriteValue and ReadValue must stay in step.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Text
Imports System.Data
Imports System.Data.Common

Public NotInheritable Class TableDataFile
    ' Table data binary format v1.
    '
    '  Magic "NMDT"  |  Int32 version
    '  String tableName
    '  Int32 columnCount
    '  { String name, String sqlType(e.g.DATETIME), Int32 size, Int32 precision,
    '    Int32 scale, Boolean nullable, Byte typeCode }
    '  then rows, each:  one byte 0x01, a null bitmap (ceil(cols/8) bytes, bit
    '  set = column is NULL), and the non-null values written in column order
    '  per type code (little-endian, BinaryWriter encoding):
    '     1 Boolean (1 byte) .. 7 Double .. 8 Decimal (16 bytes) .. 9 DateTime
    '     (Int64 ticks) .. 10 DateTimeOffset (Int64 ticks + Int16 offset-min)
    '     .. 11 TimeSpan (Int64 ticks) .. 12 Guid (16 bytes)
    '     13 String (BinaryWriter length-prefixed) .. 14 Bytes (Int32 len + raw)
    '     15 Char (UTF-8 encoded)
    '  terminated by a single 0x00 byte, followed by an Int64 of the total
    '  number of rows that were written.

    Public Const Magic As String = "NMDT"
    ''' <summary>
    ''' The reader constructor checks this for exact equality, so changing it makes readers built
    ''' with one value reject streams written with any other.
    ''' </summary>
    Public Const Version As Integer = 1
    Public Const Extension As String = ".nmdt"

    ' Closed set of cell type codes - a code defines both the .NET type and
    ' the exact on-disk representation.
    Public Enum TypeCode As Byte
        ''' <summary>
        ''' Only CodeFor returns this, and ColumnsFrom replaces it with String before the header is
        ''' written, so Write never emits it for a column.
        ''' </summary>
        Unknown = 0
        [Boolean] = 1
        [Byte] = 2
        Int16 = 3
        Int32 = 4
        Int64 = 5
        [Single] = 6
        [Double] = 7
        [Decimal] = 8
        [DateTime] = 9
        [DateTimeOffset] = 10
        TimeSpan = 11
        Guid = 12
        [String] = 13
        Bytes = 14
        [Char] = 15
    End Enum

    ''' <summary>
    ''' Per-column header record; Write serializes its seven stored properties in declaration order
    ''' and the reader constructor reads them back in that same order.
    ''' </summary>
    Public Class ColumnInfo
        Public Property Name As String
        Public Property SqlTypeName As String
        Public Property Size As Integer
        Public Property Precision As Integer
        Public Property Scale As Integer
        Public Property Nullable As Boolean
        Public Property Code As TypeCode

        ''' <summary>
        ''' Not stored: derived from Code through TypeFor, so any code without its own type reports
        ''' String.
        ''' </summary>
        Public ReadOnly Property NetType As Type
            Get
                Return TypeFor(Code)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Private constructor: the outer class only groups shared members and nested types.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Matches by exact type identity, so unlisted types such as UInteger or Nullable(Of Integer)
    ''' return Unknown, and the caller then stores them as strings.
    ''' </summary>
    Public Shared Function CodeFor(t As Type) As TypeCode
        If t Is GetType(Boolean) Then Return TypeCode.Boolean
        If t Is GetType(Byte) Then Return TypeCode.Byte
        If t Is GetType(Short) Then Return TypeCode.Int16
        If t Is GetType(Integer) Then Return TypeCode.Int32
        If t Is GetType(Long) Then Return TypeCode.Int64
        If t Is GetType(Single) Then Return TypeCode.Single
        If t Is GetType(Double) Then Return TypeCode.Double
        If t Is GetType(Decimal) Then Return TypeCode.Decimal
        If t Is GetType(Date) Then Return TypeCode.DateTime
        If t Is GetType(DateTimeOffset) Then Return TypeCode.DateTimeOffset
        If t Is GetType(TimeSpan) Then Return TypeCode.TimeSpan
        If t Is GetType(Guid) Then Return TypeCode.Guid
        If t Is GetType(String) Then Return TypeCode.String
        If t Is GetType(Byte()) Then Return TypeCode.Bytes
        If t Is GetType(Char) Then Return TypeCode.Char
        Return TypeCode.Unknown
    End Function

    ''' <summary>
    ''' Inverse of CodeFor for codes 1 to 15, except that String shares Case Else with Unknown and
    ''' with any out-of-range byte read from a stream, all mapping to String.
    ''' </summary>
    Public Shared Function TypeFor(c As TypeCode) As Type
        Select Case c
            Case TypeCode.Boolean : Return GetType(Boolean)
            Case TypeCode.Byte : Return GetType(Byte)
            Case TypeCode.Int16 : Return GetType(Short)
            Case TypeCode.Int32 : Return GetType(Integer)
            Case TypeCode.Int64 : Return GetType(Long)
            Case TypeCode.Single : Return GetType(Single)
            Case TypeCode.Double : Return GetType(Double)
            Case TypeCode.Decimal : Return GetType(Decimal)
            Case TypeCode.DateTime : Return GetType(Date)
            Case TypeCode.DateTimeOffset : Return GetType(DateTimeOffset)
            Case TypeCode.TimeSpan : Return GetType(TimeSpan)
            Case TypeCode.Guid : Return GetType(Guid)
            Case TypeCode.Bytes : Return GetType(Byte())
            Case TypeCode.Char : Return GetType(Char)
            Case Else : Return GetType(String)
        End Select
    End Function

    ''' <summary>
    ''' Builds one ColumnInfo per schema row, in ordinal order; Write relies on that order matching
    ''' the slots GetValues fills.
    ''' </summary>
    Public Shared Function ColumnsFrom(reader As IDataReader) As List(Of ColumnInfo)
        Dim cols As New List(Of ColumnInfo)
        Dim schema As DataTable = reader.GetSchemaTable
        For Each r As DataRow In schema.Rows
            Dim ci As New ColumnInfo
            ci.Name = CStr(r("ColumnName"))
            ' DataTypeName, NumericPrecision and NumericScale are tested for presence before
            ' indexing, while ColumnSize, AllowDBNull and DataType are indexed directly, so a
            ' schema table without them throws.
            ci.SqlTypeName = If(schema.Columns.Contains("DataTypeName") AndAlso Not TypeOf r("DataTypeName") Is DBNull, CStr(r("DataTypeName")), "")
            ci.Size = If(Not TypeOf r("ColumnSize") Is DBNull, CInt(r("ColumnSize")), 0)
            ci.Precision = If(schema.Columns.Contains("NumericPrecision") AndAlso Not TypeOf r("NumericPrecision") Is DBNull, CInt(r("NumericPrecision")), 0)
            ci.Scale = If(schema.Columns.Contains("NumericScale") AndAlso Not TypeOf r("NumericScale") Is DBNull, CInt(r("NumericScale")), 0)
            ' A DBNull AllowDBNull counts as nullable.
            ci.Nullable = If(Not TypeOf r("AllowDBNull") Is DBNull, CBool(r("AllowDBNull")), True)
            Dim t As Type = CType(r("DataType"), Type)
            ci.Code = CodeFor(t)
            ' Types without a code are written through WriteValue's Case Else as ToString text and
            ' come back from the reader as strings.
            If ci.Code = TypeCode.Unknown Then ci.Code = TypeCode.String
            cols.Add(ci)
        Next
        Return cols
    End Function

    ''' <summary>
    ''' Streams every remaining row of reader to output and returns how many were written; rows the
    ''' reader has already consumed are not included. progress receives the running count every
    ''' progressEvery rows, e.g. with 12000 rows and the default 5000 it is called at 5000 and 10000
    ''' only.
    ''' </summary>
    Public Shared Function Write(reader As IDataReader, table As String,
                                 output As Stream,
                                 Optional progress As Action(Of Long) = Nothing,
                                 Optional progressEvery As Integer = 5000) As Long
        Dim cols As List(Of ColumnInfo) = ColumnsFrom(reader)

        ' UTF-8 without a BOM encodes strings and chars, and leaveOpen True keeps output owned by
        ' the caller; the writer is flushed but never disposed.
        Dim bw As New BinaryWriter(output, New UTF8Encoding(False), True)
        ' The four ASCII bytes go out raw with no length prefix, because the reader checks exactly
        ' four bytes.
        bw.Write(Encoding.ASCII.GetBytes(Magic))
        bw.Write(Version)
        bw.Write(table)
        bw.Write(cols.Count)
        For Each ci In cols
            bw.Write(ci.Name)
            ' BinaryWriter.Write(String) throws on Nothing, so a missing type name is written as
            ' an empty string.
            bw.Write(If(ci.SqlTypeName, ""))
            bw.Write(ci.Size)
            bw.Write(ci.Precision)
            bw.Write(ci.Scale)
            bw.Write(ci.Nullable)
            bw.Write(CByte(ci.Code))
        Next

        Dim n As Integer = cols.Count
        ' One bit per column rounded up: 10 columns give Ceiling(1.25) = 2 bytes, so bmLen is 1
        ' and the array holds indexes 0 and 1; zero columns give an empty array.
        Dim bmLen As Integer = CInt(Math.Ceiling(n / 8.0)) - 1
        Dim bitmap(0 To bmLen) As Byte
        ' One buffer reused for every row; GetValues overwrites the first n slots on each call.
        Dim values(0 To n - 1) As Object
        Dim rowsWritten As Long = 0
        Do While reader.Read
            ' Must be cleared per row because the loop below only ever sets bits.
            Array.Clear(bitmap, 0, bitmap.Length)
            reader.GetValues(values)
            For i = 0 To n - 1
                If values(i) Is Nothing OrElse TypeOf values(i) Is DBNull Then
                    ' Column i sits at bit i Mod 8 of byte i \ 8, least significant first: column
                    ' 10 sets bit 2 of byte 1, value 4.
                    bitmap(i \ 8) = bitmap(i \ 8) Or CByte(1 << (i Mod 8))
                End If
            Next
            ' A nonzero marker announces a row; the reader stops at the first 0 marker.
            bw.Write(CByte(1))
            bw.Write(bitmap)
            ' Null cells write nothing, so the reader must use the same bitmap to know which
            ' values follow.
            For i = 0 To n - 1
                Dim v As Object = values(i)
                If v Is Nothing OrElse TypeOf v Is DBNull Then Continue For
                WriteValue(bw, cols(i).Code, v)
            Next
            rowsWritten += 1
            If progress IsNot Nothing AndAlso rowsWritten Mod progressEvery = 0 Then progress(rowsWritten)
        Loop

        ' Terminator then footer: the reader reads the Int64 only after it meets the zero marker
        ' and exposes it as DeclaredRowCount.
        bw.Write(CByte(0))
        bw.Write(rowsWritten)
        ' Pushes buffered bytes into output, since the writer is left undisposed.
        bw.Flush()
        Return rowsWritten
    End Function

    ''' <summary>
    ''' Each branch must match ReadValue's branch for the same code byte for byte; the VB
    ''' conversions throw if a value cannot be converted to the column's type.
    ''' </summary>
    Private Shared Sub WriteValue(w As BinaryWriter, code As TypeCode, v As Object)
        Select Case code
            Case TypeCode.Boolean : w.Write(CBool(v))
            Case TypeCode.Byte : w.Write(CByte(v))
            Case TypeCode.Int16 : w.Write(CShort(v))
            Case TypeCode.Int32 : w.Write(CInt(v))
            Case TypeCode.Int64 : w.Write(CLng(v))
            Case TypeCode.Single : w.Write(CSng(v))
            Case TypeCode.Double : w.Write(CDbl(v))
            Case TypeCode.Decimal : w.Write(CDec(v))
            ' Only ticks are kept, so DateTime.Kind is not stored and the reader rebuilds values
            ' with Unspecified kind.
            Case TypeCode.DateTime : w.Write(CDate(v).Ticks)
            Case TypeCode.DateTimeOffset
                Dim d As DateTimeOffset = CType(v, DateTimeOffset)
                w.Write(d.Ticks)
                ' The offset is stored as whole minutes in an Int16: +05:30 is written as 330.
                w.Write(CShort(d.Offset.TotalMinutes))
            Case TypeCode.TimeSpan : w.Write(CType(v, TimeSpan).Ticks)
            ' ToByteArray always yields 16 bytes, which is why the reader uses a fixed
            ' ReadBytes(16).
            Case TypeCode.Guid : w.Write(CType(v, Guid).ToByteArray())
            Case TypeCode.Bytes
                Dim b As Byte() = CType(v, Byte())
                ' An explicit Int32 length comes first because BinaryWriter.Write(Byte()) writes
                ' raw bytes with no prefix.
                w.Write(b.Length)
                w.Write(b)
            ' Write(Char) encodes through the writer's UTF-8 encoding, so a char takes one to
            ' three bytes and ReadChar must decode with the same encoding.
            Case TypeCode.Char : w.Write(CChar(v))
            ' Strings, and any code without its own branch, are written as length-prefixed
            ' ToString text.
            Case Else : w.Write(v.ToString)
        End Select
    End Sub

    Public Class TableDataReader
        Inherits DbDataReader
        ' Sequential DbDataReader over a data stream produced by Write: open it,
        ' read the header, and stream each row so that transfer targets can consume a normal data reader.
        ' Read honours the null bitmap, only the non-null values follow the
        ' bitmap on disk and are demultiplexed into the row buffer.

        Private ReadOnly _r As BinaryReader
        ''' <summary>
        ''' Column metadata parsed from the header; fixed after construction and shared by the
        ''' getters and GetSchemaTable.
        ''' </summary>
        Private ReadOnly _cols As List(Of ColumnInfo)
        ''' <summary>
        ''' Current row, overwritten in place by each Read, with DBNull.Value in null cells; getters
        ''' always reflect the latest Read.
        ''' </summary>
        Private ReadOnly _values() As Object
        ''' <summary>
        ''' Scratch bitmap sized once from the column count and refilled by each Read.
        ''' </summary>
        Private ReadOnly _bitmap() As Byte
        ''' <summary>
        ''' Only Close sets it and only IsClosed reports it.
        ''' </summary>
        Private _closed As Boolean
        Private _rowsRead As Long
        ''' <summary>
        ''' Stays -1 until Read meets the terminator and loads the footer; HasRows treats a negative
        ''' value as the end not yet reached.
        ''' </summary>
        Private _declaredCount As Long = -1
        ' The first row marker, when HasRows has read it ahead of Read; -1 when none is held.
        Private _aheadMarker As Integer = -1

        Public ReadOnly Property TableName As String ' header table name
        Public ReadOnly Property Columns As IList(Of ColumnInfo)
            Get
                Return _cols
            End Get
        End Property
        Public ReadOnly Property RowsRead As Long 'Rows read so far
        Get 
            Return _rowsRead 
        End Get
        End Property
        Public ReadOnly Property DeclaredRowCount As Long
            'Row count declared by stream footer, if any.
        Get
            Return _declaredCount 
        End Get
        End Property

        ''' <summary>
        ''' Parses the whole header at once, so a stream not positioned at the start of Write's
        ''' output fails here with InvalidDataException; leaveOpen True leaves the stream with the
        ''' caller.
        ''' </summary>
        Public Sub New(input As Stream)
            _r = New BinaryReader(input, New UTF8Encoding(False), True)
            ' Magic + version
            If Encoding.ASCII.GetString(_r.ReadBytes(4)) <> Magic Then
                Throw New InvalidDataException("Not an NMDT table data stream.")
            End If
            Dim fileVersion As Integer = _r.ReadInt32()
            If fileVersion <> TableDataFile.Version Then
                Throw New InvalidDataException("Unsupported NMDT version " & fileVersion)
            End If
            _TableName = _r.ReadString()
            Dim colCount As Integer = _r.ReadInt32()
            ' A negative count would make the array sizes below invalid, so it is rejected before
            ' any column is parsed.
            If colCount < 0 Then
                Throw New InvalidDataException("Invalid NMDT column count " & colCount)
            End If
            ' Grown as columns are actually read, so the header count alone
            ' does not decide how much is allocated.
            _cols = New List(Of ColumnInfo)()
            For i = 0 To colCount - 1
                Dim c As New ColumnInfo()
                c.Name = _r.ReadString()
                c.SqlTypeName = _r.ReadString()
                c.Size = _r.ReadInt32()
                c.Precision = _r.ReadInt32()
                c.Scale = _r.ReadInt32()
                c.Nullable = _r.ReadBoolean()
                ' The byte is cast without a range check; codes with no branch fall through to
                ' string handling in ReadValue and TypeFor.
                c.Code = CType(_r.ReadByte(), TableDataFile.TypeCode)
                _cols.Add(c)
            Next
            ' ReDim on the ReadOnly fields is allowed because this is the constructor; zero
            ' columns give two empty arrays.
            ReDim _values(colCount - 1)
            ReDim _bitmap(CInt(Math.Ceiling(colCount / 8.0)) - 1)
        End Sub

        ''' <summary>
        ''' Consumes one marker, then the bitmap and the non-null values for that row; at the
        ''' terminator it stores the footer count and returns False. The marker comes from
        ''' _aheadMarker when HasRows has already read it, because both share one stream position.
        ''' </summary>
        Public Overrides Function Read() As Boolean
            Dim marker As Integer = If(_aheadMarker >= 0, _aheadMarker, _r.ReadByte())
            ' Cleared before use so the next Read takes its marker from the stream.
            _aheadMarker = -1
            If marker = 0 Then
                'End of row stream and declared row count.
                _declaredCount = _r.ReadInt64()
                Return False
            End If
            Dim n As Integer = _cols.Count
            ' Bitmap length follows the column count, matching the bmLen + 1 bytes Write emitted
            ' per row.
            _r.Read(_bitmap, 0, _bitmap.Length)
            For i = 0 To n - 1
                ' Same bit layout as Write: column i is bit i Mod 8 of byte i \ 8.
                If (_bitmap(i \ 8) And CByte(1 << (i Mod 8))) <> 0 Then
                    _values(i) = DBNull.Value
                Else
                    ' Cells carry no tag or length of their own, so values must be read in column
                    ' order, skipping nulls, to stay aligned.
                    _values(i) = ReadValue(_cols(i).Code)
                End If
            Next
            _rowsRead += 1
            Return True
        End Function

        ''' <summary>
        ''' Mirror of WriteValue; a mismatch in any branch misaligns every later cell in the stream.
        ''' </summary>
        Private Function ReadValue(code As TypeCode) As Object
            Select Case code
                Case TypeCode.Boolean : Return _r.ReadBoolean()
                Case TypeCode.Byte : Return _r.ReadByte()
                Case TypeCode.Int16 : Return _r.ReadInt16()
                Case TypeCode.Int32 : Return _r.ReadInt32()
                Case TypeCode.Int64 : Return _r.ReadInt64()
                Case TypeCode.Single : Return _r.ReadSingle()
                Case TypeCode.Double : Return _r.ReadDouble()
                Case TypeCode.Decimal : Return _r.ReadDecimal()
                ' Kind is Unspecified because only ticks were stored.
                Case TypeCode.DateTime : Return New DateTime(_r.ReadInt64())
                Case TypeCode.DateTimeOffset
                    Dim ticks As Long = _r.ReadInt64()
                    Dim offsetMin As Short = _r.ReadInt16()
                    ' The DateTimeOffset constructor throws if the offset lies outside ±14 hours;
                    ' the stored value is always whole minutes.
                    Return New DateTimeOffset(ticks, TimeSpan.FromMinutes(offsetMin))
                Case TypeCode.TimeSpan : Return New TimeSpan(_r.ReadInt64())
                Case TypeCode.Guid : Return New Guid(_r.ReadBytes(16))
                Case TypeCode.Bytes
                    Dim byteCount As Integer = _r.ReadInt32()
                    Return ReadByteBlock(byteCount)
                Case TypeCode.Char : Return _r.ReadChar()
                Case Else : Return _r.ReadString()
            End Select
        End Function

        ''' <summary>
        ''' Reads a byte cell with a declared length. Up to 81920 bytes take one ReadBytes call;
        ''' larger cells are read in 81920-byte pieces, so memory grows with the bytes actually
        ''' present rather than the declared length alone. For example, count 200000 is read as
        ''' 81920, 81920 and 36160.
        ''' </summary>
        Private Function ReadByteBlock(count As Integer) As Byte()
            If count < 0 Then
                Throw New InvalidDataException("Invalid NMDT byte length " & count)
            End If
            Const chunk As Integer = 81920
            If count <= chunk Then Return _r.ReadBytes(count)
            Using ms As New MemoryStream()
                Dim remaining As Integer = count
                Do While remaining > 0
                    Dim part As Byte() = _r.ReadBytes(Math.Min(chunk, remaining))
                    ' ReadBytes returns an empty array at end of stream; the loop then stops and
                    ' returns what it gathered, which can be shorter than count.
                    If part.Length = 0 Then Exit Do
                    ms.Write(part, 0, part.Length)
                    remaining -= part.Length
                Loop
                Return ms.ToArray()
            End Using
        End Function

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return _cols.Count
            End Get
        End Property

        Public Overrides Function GetName(ordinal As Integer) As String
            Return _cols(ordinal).Name
        End Function

        ''' <summary>
        ''' Case-insensitive ordinal match returning the first hit, so of two names differing only
        ''' by case the earlier column wins; an unknown name throws IndexOutOfRangeException.
        ''' </summary>
        Public Overrides Function GetOrdinal(name As String) As Integer
            For i = 0 To _cols.Count - 1
                If String.Equals(_cols(i).Name, name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Throw New IndexOutOfRangeException(name)
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            Return _values(ordinal)
        End Function

        ''' <summary>
        ''' Copies as many values as both arrays hold: a 3-slot array over 5 columns gets the first
        ''' 3 and returns 3.
        ''' </summary>
        Public Overrides Function GetValues(values() As Object) As Integer
            Dim n As Integer = Math.Min(values.Length, _values.Length)
            Array.Copy(_values, values, n)
            Return n
        End Function

        ''' <summary>
        ''' Read stores nulls as DBNull.Value, so a type test on the buffered value is enough.
        ''' </summary>
        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return TypeOf _values(ordinal) Is DBNull
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return _cols(ordinal).NetType
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return _cols(ordinal).SqlTypeName
        End Function

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return _values(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return _values(GetOrdinal(name))
            End Get
        End Property

        ''' <summary>
        ''' Rebuilt from header metadata on each call; precision and scale are clamped to
        ''' Short.MaxValue because those schema columns are Int16. Key and uniqueness are not in the
        ''' stream, so both are always reported False.
        ''' </summary>
        Public Overrides Function GetSchemaTable() As DataTable
            Dim st As New DataTable("SchemaTable")
            st.Columns.Add("ColumnName", GetType(String))
            st.Columns.Add("ColumnOrdinal", GetType(Integer))
            st.Columns.Add("ColumnSize", GetType(Integer))
            st.Columns.Add("NumericPrecision", GetType(Short))
            st.Columns.Add("NumericScale", GetType(Short))
            st.Columns.Add("DataType", GetType(Type))
            st.Columns.Add("AllowDBNull", GetType(Boolean))
            st.Columns.Add("IsKey", GetType(Boolean))
            st.Columns.Add("IsUnique", GetType(Boolean))
            st.Columns.Add("DataTypeName", GetType(String))
            For i = 0 To _cols.Count - 1
                Dim c As ColumnInfo = _cols(i)
                st.Rows.Add(c.Name, i, c.Size,
                            CShort(Math.Min(c.Precision, Short.MaxValue)),
                            CShort(Math.Min(c.Scale, Short.MaxValue)),
                            c.NetType, c.Nullable, False, False, c.SqlTypeName)
            Next
            Return st
        End Function

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property
        ''' <summary>
        ''' The peeked byte is parked in _aheadMarker so the next Read uses it instead of the
        ''' stream. Once a row has been read or the footer loaded, no more bytes are consumed and
        ''' the result comes from state alone.
        ''' </summary>
        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                ' Before the first Read the first marker is read ahead: 0 means an empty table.
                If _rowsRead = 0 AndAlso _declaredCount < 0 AndAlso _aheadMarker < 0 Then _aheadMarker = _r.ReadByte()
                Return _rowsRead > 0 OrElse _aheadMarker > 0
            End Get
        End Property
        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return _closed
            End Get
        End Property
        ''' <summary>
        ''' -1, the data-reader value for results that changed no records.
        ''' </summary>
        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return -1
            End Get
        End Property

        ''' <summary>
        ''' Only marks the reader closed; the stream was opened with leaveOpen and stays the
        ''' caller's to dispose.
        ''' </summary>
        Public Overrides Sub Close()
            _closed = True
        End Sub
        ''' <summary>
        ''' A stream holds a single table, so there is never a further result set.
        ''' </summary>
        Public Overrides Function NextResult() As Boolean
            Return False
        End Function
        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function

        ''' <summary>
        ''' Typed getters convert with VB rules rather than a direct unbox, so GetInt32 on an Int64
        ''' cell succeeds when the value fits and throws OverflowException otherwise; on a DBNull
        ''' cell they throw.
        ''' </summary>
        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return CBool(_values(ordinal))
        End Function
        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return CByte(_values(ordinal))
        End Function
        ''' <summary>
        ''' A Nothing buffer returns the full length so the caller can size its buffer first.
        ''' Otherwise at most length bytes are copied from dataOffset: a 10-byte value with
        ''' dataOffset 8 and length 5 copies 2 and returns 2.
        ''' </summary>
        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Dim b As Byte() = CType(_values(ordinal), Byte())
            If buffer Is Nothing Then Return b.Length
            Dim n As Integer = CInt(Math.Min(length, b.Length - dataOffset))
            Array.Copy(b, dataOffset, buffer, bufferOffset, n)
            Return n
        End Function
        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return CChar(_values(ordinal))
        End Function
        ''' <summary>
        ''' Same contract as GetBytes over the string's characters: value "hello" with dataOffset 3
        ''' and length 10 copies "lo" and returns 2.
        ''' </summary>
        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Dim s As String = CStr(_values(ordinal))
            If buffer Is Nothing Then Return s.Length
            Dim n As Integer = CInt(Math.Min(length, s.Length - dataOffset))
            s.CopyTo(CInt(dataOffset), buffer, bufferOffset, n)
            Return n
        End Function
        Public Overrides Function GetDateTime(ordinal As Integer) As Date
            Return CDate(_values(ordinal))
        End Function
        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return CDec(_values(ordinal))
        End Function
        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return CDbl(_values(ordinal))
        End Function
        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return CSng(_values(ordinal))
        End Function
        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Dim v As Object = _values(ordinal)
            ' A Nothing slot, as in the buffer before the first Read, yields Guid.Empty.
            Return If(v Is Nothing, Guid.Empty, CType(v, Guid))
        End Function
        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return CShort(_values(ordinal))
        End Function
        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return CInt(_values(ordinal))
        End Function
        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return CLng(_values(ordinal))
        End Function
        Public Overrides Function GetString(ordinal As Integer) As String
            Return CStr(_values(ordinal))
        End Function
    End Class

End Class
