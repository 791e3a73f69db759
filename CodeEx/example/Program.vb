Imports System.Text
Imports CR.Bytes
Imports CodeEx.Reg
Imports CodeEx.Splitters
Imports CodeEx.STypes

''' <summary>
''' The CodeEx example: splits a byte stream with each splitter, reads, sets and copies properties by
''' name, and saves a site-keyed settings class with an encrypted value to HKLM, then reads it back.
''' </summary>
Module Program

    ''' <summary>Settings kept in HKLM\SOFTWARE\CodeExExample.</summary>
    Public Class ExampleSettings
        Inherits ReglmwithSite
        ''' <summary>
        ''' Main writes SiteName to this same path with its own string literal, so the two must be
        ''' changed together.
        ''' </summary>
        Protected Overrides ReadOnly Property RegPath As String
            Get
                Return "SOFTWARE\CodeExExample"
            End Get
        End Property
        Public Property Station As String
            Get
                Return GetString("none")
            End Get
            Set(value As String)
                Write(value)
            End Set
        End Property
        Public Property Retries As Integer
            Get
                Return GetInt(3)
            End Get
            Set(value As Integer)
                Write(value)
            End Set
        End Property
        Public Property Password As String
            Get
                Return GetEncrypted()
            End Get
            Set(value As String)
                WriteEncrypted(value)
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Each chunk is added and then drained at once, so a message cut across chunks comes out only
    ''' after the chunk holding its end arrives; any partial tail stays in the splitter's buffer
    ''' when Split returns.
    ''' </summary>
    Private Sub Split(name As String, splitter As Splitterbase, ParamArray chunks As String())
        For Each c In chunks
            splitter.AddBa(New ByteAppender(Encoding.ASCII.GetBytes(c)))
            For Each m In splitter.RemoveMessages()
                Console.WriteLine($"{name}: message '{m.GetString()}'")
            Next
        Next
    End Sub

    Sub Main(args As String())
        ' Messages keep the end byte: "alpha;be" yields "alpha;" and leaves "be", then "ta;gamma;"
        ' yields "beta;" and "gamma;".
        Split("EndCharSplitter", New EndCharSplitter(AscW(";"c)), "alpha;be", "ta;gamma;")
        ' The end marker is ">" and the start marker is "<": "noise<abc>" drops "noise" and yields
        ' "<abc>", "<de" waits in the buffer, and "f>" completes "<def>".
        Split("StartEndStringSplitter", New StartEndStringSplitter(">", "<"), "noise<abc>", "<de", "f>")
        ' The CRLF stays in each message, so "line one" and "line two" print with a line break
        ' before the closing quote.
        Split("EndStringSplitter", New EndStringSplitter(vbCrLf), "line one" & vbCrLf & "line", " two" & vbCrLf)

        Dim wrapper = Discover.GetWrapper(GetType(ExampleSettings))
        Dim site = If(args.Length > 0, args(0), "Example Site")
        Dim cached As New ExampleSettings With {.ShouldWrite = False, .SiteName = site}
        ' Properties are named by string here and below, so renaming Station, Retries or Password
        ' breaks these calls only at run time.
        Discover.SetValue(Of ExampleSettings)("Station", cached, "North gate")
        wrapper.SetValue("Retries", cached, 5)
        cached.Password = "s3cret"
        Console.WriteLine($"Discover: Station is String = {Discover.IsPropertyType(Of ExampleSettings, String)("Station")}, Retries = {Discover.GetValue(Of ExampleSettings)("Retries", cached)}")
        cached.SaveAll()
        ' The site name is stored in clear beside the settings, where ReadAll looks for it first.
        Microsoft.Win32.Registry.LocalMachine.CreateSubKey("SOFTWARE\CodeExExample").SetValue("SiteName", site)

        ' No SiteName is given here, so the site printed below is the one ReadAll found.
        Dim loaded As New ExampleSettings With {.ShouldWrite = False}
        loaded.ReadAll()
        Console.WriteLine($"Read back from HKLM\SOFTWARE\CodeExExample for site '{loaded.SiteName}': Station={loaded.Station}, Retries={loaded.Retries}, Password={loaded.Password}")

        Dim copy As New ExampleSettings With {.ShouldWrite = False}
        ' Only the two named properties are copied; copy.Password is never set.
        wrapper.Copy({"Station", "Retries"}, loaded, copy)
        Console.WriteLine($"TDWrapper.Copy: Station={copy.Station}, Retries={copy.Retries}, has Password property = {wrapper.Containsproperty("Password")}")
    End Sub
End Module
