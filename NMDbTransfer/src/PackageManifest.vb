Imports System.Globalization
Imports System.IO
Imports System.Runtime.Serialization.Json
Imports System.Text

''' <summary>
''' manifest.json inside every package: where it came from, the databases it holds and how, and the
''' SHA-256 of every other entry.
''' </summary>
Public Class PackageManifest

    ''' <summary>
    ''' Mode stores a member's name and ModeEnum parses it back, so renaming a member stops ModeEnum
    ''' reading manifests written with the old name.
    ''' </summary>
    Public Enum PackageMode
        WholeDatabase
        ReportSubset
        AllTablesTableMode
        CustomTables
    End Enum

    Public Class DatabaseEntry
        Public Property Name As String = ""
        ''' <summary>"Live" or "Archive".</summary>
        Public Property Role As String = ""
        ''' <summary>"Native" (BackupEntry) or "Tables" (SchemaEntry and Tables).</summary>
        Public Property Kind As String = ""
        Public Property Collation As String = ""
        Public Property CompatibilityLevel As Integer
        Public Property IsTrustworthyOn As Boolean
        Public Property SizeMB As Double
        Public Property BackupEntry As String = ""
        Public Property SchemaEntry As String = ""
        Public Property LogicalFiles As New List(Of LogicalFile)
        Public Property Tables As New List(Of TableEntry)
        Public Property Triggers As New List(Of String)
    End Class

    Public Class LogicalFile
        Public Property LogicalName As String = ""
        Public Property Type As String = ""
        Public Property OriginalPath As String = ""
    End Class

    Public Class FileEntry
        Public Property Path As String = ""
        Public Property Sha256 As String = ""
        Public Property Bytes As Long
    End Class

    Public Class TableEntry
        Public Property Name As String = ""
        Public Property RowCount As Long
        Public Property HasIdentity As Boolean
        Public Property DateColumn As String = ""
        Public Property Entry As String = ""
        Public Property MachineSpecific As Boolean
        Public Property IsLookup As Boolean
    End Class

    ''' <summary>The archiving registry values of the source machine.</summary>
    Public Class ArchivingValues
        Public Property Present As Boolean
        Public Property ArchivingDatabase As String = ""
        Public Property ArchivePeriodMonths As Integer
        Public Property LastArchivedPK As Long
        Public Property LastArchivedDate As String = ""
    End Class

    Public Property ToolVersion As String = ""
    ''' <summary>
    ''' Date values in this class are text; IsoNow, IsoDate and ParseIso convert them to and from
    ''' IsoFormat, so the JSON holds readable dates rather than the serializer's own date form.
    ''' </summary>
    Public Property CreatedUtc As String = ""
    Public Property SiteName As String = ""
    Public Property SourceServerName As String = ""
    Public Property SourceMachineName As String = ""
    Public Property SourceProductVersion As String = ""
    Public Property SourceEdition As String = ""
    Public Property SourceEngineEdition As Integer
    ''' <summary>A PackageMode name.</summary>
    Public Property Mode As String = ""
    Public Property DateFrom As String = ""
    Public Property DateTo As String = ""
    Public Property Archiving As ArchivingValues
    Public Property Databases As New List(Of DatabaseEntry)
    Public Property Entries As New List(Of FileEntry)

    ''' <summary>
    ''' Case is ignored, so "reportsubset" parses, and a numeric string such as "1" gives
    ''' ReportSubset; an empty or unknown Mode throws instead of falling back to a default. Having
    ''' no setter, this property is left out of the JSON.
    ''' </summary>
    Public ReadOnly Property ModeEnum As PackageMode
        Get
            Return CType([Enum].Parse(GetType(PackageMode), Mode, True), PackageMode)
        End Get
    End Property

    ''' <summary>
    ''' No zone suffix is written, so the text does not itself say it is UTC, and fractions of a
    ''' second are dropped: a time of 13:05:09.7 is written as 13:05:09.
    ''' </summary>
    Private Const IsoFormat As String = "yyyy-MM-ddTHH:mm:ss"

    Public Shared Function IsoNow() As String
        ' The invariant culture keeps the Gregorian calendar and the ":" separator whatever the
        ' machine's culture is.
        Return Date.UtcNow.ToString(IsoFormat, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>"" when there is no date.</summary>
    Public Shared Function IsoDate(d As Date?) As String
        Return If(d.HasValue, d.Value.ToString(IsoFormat, CultureInfo.InvariantCulture), "")
    End Function

    ''' <summary>Nothing when the text is empty or not a date.</summary>
    Public Shared Function ParseIso(s As String) As Date?
        ' Only this exact format parses, so text without the time part gives Nothing, and a parsed
        ' value has Kind Unspecified even when it was written by IsoNow.
        Dim d As Date
        If Date.TryParseExact(s, IsoFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        Return Nothing
    End Function

    ''' <summary>
    ''' The serializer writes UTF-8 bytes, which are decoded with the same encoding that FromJson
    ''' uses to turn the text back into bytes.
    ''' </summary>
    Public Function ToJson() As String
        Using ms As New MemoryStream()
            Serializer().WriteObject(ms, Me)
            Return Encoding.UTF8.GetString(ms.ToArray())
        End Using
    End Function

    Public Shared Function FromJson(json As String) As PackageManifest
        Using ms As New MemoryStream(Encoding.UTF8.GetBytes(json))
            Return CType(Serializer().ReadObject(ms), PackageManifest)
        End Using
    End Function

    ''' <summary>
    ''' The classes carry no data-contract attributes, so every public read-write property is
    ''' serialized under its own name, nested lists and classes included; a new serializer is made
    ''' for each call.
    ''' </summary>
    Private Shared Function Serializer() As DataContractJsonSerializer
        Return New DataContractJsonSerializer(GetType(PackageManifest))
    End Function
End Class
