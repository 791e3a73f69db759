' Packs data into a zip archive one entry at a time and records each entry's SHA-256 and byte
' count. WriteEntry is the single path for this. It opens the entry, chains a hashing CryptoStream
' over a CountingStream over the entry stream, and hands the top of that chain to a
' caller-supplied writer. WriteEntryFromFile, WriteTextEntry and ExportTable are thin writers over
' it; ExportTable fills its entry from a SQL query through TableDataFile.Write. HashEntry rereads
' a finished entry, so its hash can be compared with the one recorded at write time.
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text

''' <summary>Writes table rows, files and small texts as entries of a zip
'''   archive. Each entry is streamed through Deflate while its stored bytes
'''   are counted and hashed (SHA-256).</summary>
Public Class TableExporter

    ''' <summary>One entry written: its zip path, streamed SHA-256 of the
    '''   stored bytes, and the stored byte count.</summary>
    Public Class WrittenEntry
        ''' <summary>
        ''' Zip path exactly as passed to CreateEntry.
        ''' </summary>
        Public Property Path As String
        ''' <summary>
        ''' Lowercase hex of the hash over the bytes the writer supplied, taken before compression,
        ''' so it is 64 characters long.
        ''' </summary>
        Public Property Sha256 As String
        ''' <summary>
        ''' Bytes the writer pushed into the entry stream, which is the uncompressed length, not the
        ''' compressed size inside the archive.
        ''' </summary>
        Public Property Bytes As Long
        ''' <summary>Rows exported into this entry (set by ExportTable).</summary>
        Public Property RowCount As Long
    End Class

    ''' <summary>Stream one entry: write callback's bytes are compressed,
    '''   counted, and hashed on their way into the entry.</summary>
    Public Shared Function WriteEntry(zip As ZipArchive, entryPath As String,
                                      level As CompressionLevel,
                                      writer As Action(Of Stream)) As WrittenEntry
        Dim entry = zip.CreateEntry(entryPath, level)
        ' Data flows from the writer into crypto, then counting, then the entry stream, so the
        ' hash and the count both see the uncompressed bytes while Deflate happens inside the
        ' entry stream.
        Using sha = SHA256.Create(), out = entry.Open(),
            counting As New CountingStream(out),
            crypto As New CryptoStream(counting, sha, CryptoStreamMode.Write)
            ' The writer may only write: CountingStream throws on Read, Seek, Length and setting
            ' Position.
            writer(crypto)
            ' Finalizes the hash so sha.Hash is set; without this call the result below would read
            ' an unfinished hash.
            crypto.FlushFinalBlock()
            ' The result is built inside the Using block, while counting and sha are still live;
            ' leaving the block then disposes crypto, counting, out and sha in reverse order.
            Return New WrittenEntry With {
                .Path = entryPath, .Sha256 = Hex(sha.Hash), .Bytes = counting.Count}
        End Using
    End Function

    ''' <summary>Add a file (e.g. an exported .bak) as ONE entry, read through
    '''   a 1 MB file buffer in chunks of about 512 KB; progress is reported
    '''   roughly every 64 MB.</summary>
    Public Shared Function WriteEntryFromFile(zip As ZipArchive, entryPath As String,
                                              filePath As String, level As CompressionLevel,
                                              Optional progress As Action(Of Long, Long) = Nothing) As WrittenEntry
        ' The size is read once, up front, and is used only as the total passed to progress.
        Dim total = New IO.FileInfo(filePath).Length
        Return WriteEntry(zip, entryPath, level, Sub(s As Stream)
                                                     Using fs As New IO.FileStream(
                                                         filePath, IO.FileMode.Open, IO.FileAccess.Read,
                                                         IO.FileShare.Read, 1 << 20)
                                                         ' VB sizes arrays by upper bound, so this buffer
                                                         ' holds 524,289 bytes.
                                                         Dim buf(1 << 19) As Byte
                                                         Dim written As Long = 0, lastReport As Long = 0
                                                         Do
                                                             ' Read returns 0 only at end of file; a short read
                                                             ' is simply written and the loop goes on.
                                                             Dim n = fs.Read(buf, 0, buf.Length)
                                                             If n <= 0 Then Exit Do
                                                             s.Write(buf, 0, n)
                                                             written += n
                                                             ' A report fires once more than 67,108,864 bytes
                                                             ' have passed since the last one. A file under that
                                                             ' size gets no progress call, and no final call is
                                                             ' made at the end.
                                                             If progress IsNot Nothing AndAlso
                                                                written - lastReport > 64L << 20 Then
                                                                 progress(written, total)
                                                                 lastReport = written
                                                             End If
                                                         Loop
                                                     End Using
                                                 End Sub)
    End Function

    ''' <summary>Small UTF-8 text entry.</summary>
    Public Shared Function WriteTextEntry(zip As ZipArchive, entryPath As String, text As String) As WrittenEntry
        Return WriteEntry(zip, entryPath, CompressionLevel.Optimal,
                          Sub(s As Stream)
                              ' Encoded as UTF-8; the bytes carry no byte-order mark.
                              Dim bytes = New UTF8Encoding(False).GetBytes(text)
                              s.Write(bytes, 0, bytes.Length)
                          End Sub)
    End Function

    ''' <summary>Export one table (streamed) into a single entry.</summary>
    Public Shared Function ExportTable(con As SqlClient.SqlConnection, table As String,
                                       whereClause As String, dateFrom As Date?, dateTo As Date?,
                                       zip As ZipArchive, entryPath As String,
                                       Optional progress As Action(Of Long) = Nothing) As WrittenEntry
        ' Captured by the writer lambda and set inside it, because WriteEntry returns only the
        ' entry data; the count is copied onto the result afterwards.
        Dim rows As Long = 0
        Dim we = WriteEntry(zip, entryPath, CompressionLevel.Optimal, Sub(s As Stream)
                                                                          Using cmd = con.CreateCommand()
                                                                              ' Zero means no command timeout, so long exports are
                                                                              ' not cut off.
                                                                              cmd.CommandTimeout = 0
                                                                              ' The optional filter text is appended as given. The
                                                                              ' date values are bound as @dateFrom and @dateTo,
                                                                              ' which take effect only when the filter refers to
                                                                              ' those names.
                                                                              cmd.CommandText = "SELECT * FROM " + SqlTarget.Bracket(table) +
                                                                              If(String.IsNullOrWhiteSpace(whereClause), "", " WHERE " & whereClause)
                                                                              If dateFrom.HasValue Then _
                                                                                  cmd.Parameters.Add("@dateFrom", SqlDbType.DateTime).Value = dateFrom.Value
                                                                              If dateTo.HasValue Then _
                                                                                  cmd.Parameters.Add("@dateTo", SqlDbType.DateTime).Value = dateTo.Value
                                                                              ' SequentialAccess streams each row's columns in
                                                                              ' order without buffering the whole row; KeyInfo
                                                                              ' adds key column metadata to the schema.
                                                                              Using rdr = cmd.ExecuteReader(CommandBehavior.KeyInfo Or
                                                                                                            CommandBehavior.SequentialAccess)
                                                                                  rows = TableDataFile.Write(rdr, table, s, progress, 5000)
                                                                              End Using
                                                                          End Using
                                                                      End Sub)
        ' RowCount is set only here; the other WriteEntry callers leave it at 0.
        we.RowCount = rows
        Return we
    End Function

#Region "Helpers"

    ''' <summary>Stream-hash an already-written entry.</summary>
    Public Shared Function HashEntry(entry As ZipArchiveEntry) As String
        ' Hashes the decompressed content as read back from the archive, the same bytes WriteEntry
        ' hashed on the way in.
        Using sha = SHA256.Create(), s = entry.Open()
            Return Hex(sha.ComputeHash(s))
        End Using
    End Function

    ''' <summary>Lowercase hex encoding.</summary>
    Public Shared Function Hex(bytes As Byte()) As String
        ' Two characters per byte, so {10, 255} gives "0aff" and an empty array gives an empty
        ' string.
        Dim sb As New StringBuilder(bytes.Length * 2)
        For Each b In bytes
            sb.Append(b.ToString("x2"))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>Write-only pass-through stream that counts the bytes
    '''   flowing through it.</summary>
    Public Class CountingStream
        Inherits Stream

        Private ReadOnly _inner As Stream
        Public Sub New(inner As Stream)
            _inner = inner
        End Sub

        ''' <summary>
        ''' Position reports this count, although seeking and setting it are unsupported.
        ''' </summary>
        Public Property Count As Long
        Public Overrides ReadOnly Property CanRead As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property CanSeek As Boolean
            Get
                Return False
            End Get
        End Property
        Public Overrides ReadOnly Property CanWrite As Boolean
            Get
                Return True
            End Get
        End Property
        Public Overrides Sub Flush()
            ' Forwarded so that flushes from the CryptoStream reach the entry stream.
            _inner.Flush()
        End Sub
        Public Overrides ReadOnly Property Length As Long
            Get
                Throw New NotSupportedException()
            End Get
        End Property
        Public Overrides Property Position As Long
            Get
                Return Count
            End Get
            Set(value As Long)
                Throw New NotSupportedException()
            End Set
        End Property
        Public Overrides Function Read(buffer() As Byte, offset As Integer, c As Integer) As Integer
            Throw New NotSupportedException()
        End Function
        Public Overrides Function Seek(offset As Long, origin As SeekOrigin) As Long
            Throw New NotSupportedException()
        End Function
        Public Overrides Sub SetLength(value As Long)
            Throw New NotSupportedException()
        End Sub
        Public Overrides Sub Write(buffer() As Byte, offset As Integer, c As Integer)
            ' Count grows only after the inner write returns, so a throwing write leaves it
            ' unchanged.
            _inner.Write(buffer, offset, c)
            Count += c
        End Sub
    End Class

#End Region

End Class
