Imports CR.Bytes
Imports CodeEx.Reg
Imports CodeEx.Splitters
Imports CodeEx.STypes
Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CodeExTests

    ''' <summary>
    ''' Wraps the ASCII bytes of a string so it can be fed to a splitter, giving one byte per
    ''' character for the test text.
    ''' </summary>
    Private Shared Function Ba(s As String) As ByteAppender
        Return New ByteAppender(Encoding.ASCII.GetBytes(s))
    End Function

    ''' <summary>
    ''' Feeds one chunk into the splitter and returns every complete message it cuts, as strings.
    ''' Bytes after the last complete message stay in the splitter, so the next call on the same
    ''' instance continues them.
    ''' </summary>
    Private Shared Function Split(sp As Splitterbase, s As String) As String()
        sp.AddBa(Ba(s))
        Return sp.RemoveMessages().Select(Function(m) m.GetString()).ToArray()
    End Function

    <Fact>
    Public Sub Splitters_CutMessagesAndKeepPartialForNextCall()
        ' "ab;cd;ef" yields two messages and keeps "ef". The next chunk "g;" completes it as
        ' "efg;", so the end character stays part of each message.
        Dim ec As New EndCharSplitter(AscW(";"c))
        Assert.Equal({"ab;", "cd;"}, Split(ec, "ab;cd;ef"))
        Assert.Equal({"efg;"}, Split(ec, "g;"))

        ' Messages run from "<" to ">". The leading "xx" is dropped, and the partial "<d" is
        ' completed by the next chunk "e>" as "<de>".
        Dim se As New StartEndStringSplitter(">", "<")
        Assert.Equal({"<abc>"}, Split(se, "xx<abc><d"))
        Assert.Equal({"<de>"}, Split(se, "e>"))

        ' "tw" is carried over. After SetEndChars("o") the end marker is "o", so the next "o" cuts
        ' "two", and that message carries no "||".
        Dim es As New EndStringSplitter("||")
        Assert.Equal({"one||"}, Split(es, "one||tw"))
        es.SetEndChars("o")
        Assert.Equal({"two"}, Split(es, "o"))
    End Sub

    <Fact>
    Public Sub Splitters_DropMessagesUnderMinimumLength()
        ' With a minimum length of 3, ";" (1 byte) and "x;" (2 bytes) are cut but discarded,
        ' leaving only "abc;".
        Assert.Equal({"abc;"}, Split(New EndCharSplitter(AscW(";"c), 3), ";x;abc;"))
        ' An end marker with no start before it drops the bytes up to it.
        Assert.Equal({"<ok>"}, Split(New StartEndStringSplitter(">", "<"), "bad><ok>"))
    End Sub

    ''' <summary>
    ''' Plain class whose public properties are read, set and copied by name in the reflection test.
    ''' </summary>
    Public Class Thing
        Public Property Name As String
        Public Property Count As Integer
    End Class

    <Fact>
    Public Sub STypes_ReadSetCopyAndInspectByName()
        Dim a As New Thing With {.Name = "a", .Count = 2}
        Discover.SetValue(Of Thing)("Name", a, "b")
        Assert.Equal("b", Discover.GetValue(Of Thing)("Name", a))
        ' An unknown property name gives Nothing rather than an exception.
        Assert.Null(Discover.GetValue(Of Thing)("Missing", a))
        Assert.True(Discover.IsPropertyType(Of Thing, Integer)("Count"))
        Dim w = Discover.GetWrapper(Of Thing)()
        Dim b As New Thing
        ' Copies only the listed properties from a to b, so both the string and the integer
        ' arrive.
        w.Copy({"Name", "Count"}, a, b)
        Assert.Equal("b", b.Name)
        Assert.Equal(2, b.Count)
        Assert.False(w.IsPropertyType(Of String)("Missing"))
        Assert.Equal(GetType(Integer), Discover.GetPropertyType(Of Thing)("Count"))
        For Each type In {GetType(Short), GetType(Byte), GetType(Single), GetType(Double)}
            ' Each default must be boxed as exactly the requested numeric type, not as an Integer
            ' zero.
            Assert.IsType(type, Discover.GetDefaultValue(type))
        Next
    End Sub

    ''' <summary>
    ''' Registry-backed settings. The asserts find each property stored under its own name below
    ''' RegPath, and the secret is tied to SiteName.
    ''' </summary>
    Public Class SiteSettings
        Inherits ReglmwithSite
        Protected Overrides ReadOnly Property RegPath As String
            Get
                Return "SOFTWARE\CodeExTests"
            End Get
        End Property
        Public Property Station As String
            Get
                ' "none" is returned while nothing is stored, as the direct-mode test shows.
                Return GetString("none")
            End Get
            Set(value As String)
                Write(value)
            End Set
        End Property
        Public Property Secret As String
            Get
                ' Stored as a byte array and decrypted against the current SiteName.
                Return GetEncrypted()
            End Get
            Set(value As String)
                WriteEncrypted(value)
            End Set
        End Property
        Public Property Since As Date
            Get
                Return GetLongDate()
            End Get
            Set(value As Date)
                WriteLongDate(value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' The settings' key, opened afresh for each value and closed: under Mono a key left open stops
    ''' seeing the registry once another key on the same path is closed, as the settings close theirs.
    ''' </summary>
    Private Class TestKey
        Public Function GetValue(name As String) As Object
            Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\CodeExTests")
                Return k.GetValue(name)
            End Using
        End Function
        Public Sub SetValue(name As String, value As Object)
            Using k = Registry.LocalMachine.CreateSubKey("SOFTWARE\CodeExTests")
                k.SetValue(name, value)
            End Using
        End Sub
    End Class

    ''' <summary>
    ''' Deletes the whole test key, ignoring a missing one, so each test starts empty. Tests run one
    ''' at a time because they share this key.
    ''' </summary>
    Private Shared Function Key() As TestKey
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\CodeExTests", False)
        Return New TestKey
    End Function

    <Fact>
    Public Sub Reg_CachedSettingsSaveAllAndReadAllWithSite()
        Dim k = Key()
        ' With ShouldWrite False, writes are held until SaveAll, which is why Station is still
        ' absent before it.
        Dim s As New SiteSettings With {.ShouldWrite = False, .SiteName = "Site A"}
        s.Station = "North"
        s.Secret = "pw"
        ' A culture whose date separator is "." still writes the date as the getter parses it.
        Dim culture = Globalization.CultureInfo.CurrentCulture
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            s.Since = #3/4/2021 5:06:07 AM#
        Finally
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
        Assert.Null(k.GetValue("Station"))
        s.SaveAll()
        Assert.Equal("North", k.GetValue("Station"))
        ' 4 March 2021 05:06:07 is stored day-first and 24-hour, with slashes despite the de-DE
        ' "." separator.
        Assert.Equal("04/03/2021 05:06:07", k.GetValue("Since"))
        Assert.IsType(Of Byte())(k.GetValue("Secret"))
        ' SiteName is written directly so the reader below can decrypt Secret.
        k.SetValue("SiteName", "Site A")

        Dim r As New SiteSettings With {.ShouldWrite = False}
        r.ReadAll()
        ' Changing the registry after ReadAll leaves r.Station as "North", since ReadAll keeps the
        ' values it read.
        k.SetValue("Station", "changed")
        Assert.Equal("Site A", r.SiteName)
        Assert.Equal("North", r.Station)
        Assert.Equal("pw", r.Secret)
        Assert.Equal(#3/4/2021 5:06:07 AM#, r.Since)
    End Sub

    <Fact>
    Public Sub Reg_DirectSettingsGoStraightToRegistryAndWrongSiteFailsToDecrypt()
        Dim k = Key()
        Dim s As New SiteSettings With {.SiteName = "Site A"}
        Assert.Equal("none", s.Station)
        s.Station = "East"
        s.Secret = "pw"
        Assert.Equal("East", k.GetValue("Station"))
        ' Without ShouldWrite False, each getter reads the registry, so the outside change shows
        ' at once.
        k.SetValue("Station", "West")
        Assert.Equal("West", s.Station)
        Assert.Equal("pw", s.Secret)
        s.SiteName = "Site B"
        ' Under another site name the stored secret no longer decrypts: the getter returns "", and
        ' the direct decrypt call below reports a non-empty error.
        Assert.Equal("", s.Secret)
        Dim err As String = ""
        Assert.Equal("", ALTEVIA.SolvoTra.DecryptasString(CType(k.GetValue("Secret"), Byte()), err, "Site B"))
        Assert.NotEqual("", err)
    End Sub
End Class
