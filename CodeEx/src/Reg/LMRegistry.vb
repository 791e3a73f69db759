Imports System.Runtime.CompilerServices
Imports Microsoft.Win32
Imports CodeEx.Encryption
Imports ALTEVIA

Namespace Reg

''' <summary>
''' SiteName is kept unencrypted and passed to every SolvoTra encrypt and decrypt call made by this
''' class.
''' </summary>
Public MustInherit Class ReglmwithSite
    Inherits LMRegistry
    Implements Encryption.ISiteNameHolder
    ''' <summary>
    ''' This is metadata for DataAnnotations validators only; nothing in this class checks it before
    ''' SiteName is used.
    ''' </summary>
    <ComponentModel.DataAnnotations.Required(AllowEmptyStrings:=False, ErrorMessage:="Please enter the Site Name")>
    Public Property SiteName As String Implements ISiteNameHolder.SiteName

    ''' <summary>
    ''' The string passed as the second argument is not used afterwards; only the returned byte
    ''' array is stored.
    ''' </summary>
    Protected Overrides Function GetEncryptedBytes(value As String) As Byte()
        Dim sout As String = ""
        Return SolvoTra.EncryptAsByte(value, sout, SiteName)
    End Function
    ''' <summary>
    ''' Reads through ReadFromReg, so without write access it falls back to a read-only open instead
    ''' of returning "" as the base version does. A missing value returns "".
    ''' </summary>
    Protected Overrides Function DecryptFromReg(KeyName As String) As String
        Dim o = ReadFromReg(KeyName)
        If o IsNot Nothing Then
            Dim sout As String = ""
            ' WriteEncrypted and SaveAll store Byte arrays; any other stored type, such as the ""
            ' SaveAll writes when encryption yields Nothing, is decrypted from its string form.
            If o.GetType() Is GetType(Byte()) Then
                Return SolvoTra.DecryptasString(o, sout, SiteName)
            Else
                Return SolvoTra.DecryptasString(o.ToString, sout, SiteName)
            End If
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' SiteName has to be set before the other getters run, because encrypted getters decrypt with
    ''' it.
    ''' </summary>
    Public Overrides Sub ReadAll()
        Dim pdc = STypes.Discover.GetWrapper(Me.GetType)
        ' This is a raw read with no cache and no default, so SiteName becomes Nothing when the
        ' value is absent, whatever ShouldWrite is.
        SiteName = ReadFromReg("SiteName")

        pdc.ActionAllProperties(Me, Me, RW.Read)
    End Sub

    ''' <summary>
    ''' SiteName is skipped in the ReadAll pass because ReadAll has already loaded it directly.
    ''' </summary>
    Protected Overrides ReadOnly Property ShouldRead(sprop As String) As Boolean
        Get
            If sprop = "SiteName" Then Return False
            Return True
        End Get
    End Property


End Class

Public MustInherit Class LMRegistry
    Implements STypes.TDWrapper.IActionDoer

    ''' <summary>
    ''' This is the subkey under HKEY_LOCAL_MACHINE that every read, write and SaveAll opens.
    ''' </summary>
    Protected MustOverride ReadOnly Property RegPath As String

    Protected Sub New()


    End Sub
    ''' <summary>
    ''' The base encryption passes "" as the third argument; ReglmwithSite overrides this to pass
    ''' SiteName.
    ''' </summary>
    Protected Overridable Function GetEncryptedBytes(value As String) As Byte()
        Dim sout As String = ""
        Return SolvoTra.EncryptAsByte(value, sout, "")
    End Function
    ''' <summary>
    ''' CreateSubKey creates the subkey if it is missing. Any failure returns "" and is not
    ''' propagated: no write access, or a stored value that is not a Byte array (the CType throws).
    ''' </summary>
    Protected Overridable Function DecryptFromReg(KeyName As String) As String
        Try
            Using reg As RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegPath)
                Dim val As Byte() = CType(reg.GetValue(KeyName), Byte())
                If Not val Is Nothing Then
                    Return SolvoTra.DecryptasString(val, "", "")
                Else : Return ""
                End If
            End Using
        Catch ex As Exception
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' In direct mode this decrypts from the registry on every call. In cached mode it decrypts
    ''' once per property, and after that the cached plaintext is returned, which WriteEncrypted
    ''' updates through SetEncryptedObject.
    ''' </summary>
    Protected Function GetEncrypted(<CallerMemberName> Optional prop As String = Nothing) As String
        If ShouldWrite = True Then
            Return DecryptFromReg(prop)
        Else


            If Not (dictEcrypt.ContainsKey(prop)) Then
                dictEcrypt.Add(prop, DecryptFromReg(prop))
            End If
            Return dictEcrypt(prop)
        End If
    End Function


    Protected Overridable Function ReadFromReg(KeyName As String) As Object
        Dim reg As RegistryKey
        Try

            ' CreateSubKey needs write access to HKEY_LOCAL_MACHINE. If it throws, the key is
            ' opened read-only instead, and a key that does not exist then reads as no value.
            reg = Registry.LocalMachine.CreateSubKey(RegPath)
        Catch ex As Exception
            reg = Registry.LocalMachine.OpenSubKey(RegPath, False)
        End Try
        ' Using accepts a Nothing reference and skips Dispose, and the null-conditional read then
        ' gives Nothing.
        Using reg
            Return reg?.GetValue(KeyName)
        End Using
    End Function
    ''' <summary>
    ''' In direct mode the raw value is returned with no default applied, and the typed getters
    ''' supply the default. In cached mode the default is stored on the first read; for example, a
    ''' stored "" with defaultvalue 5 caches 5, and later reads return 5 without touching the
    ''' registry.
    ''' </summary>
    Protected Function Getvalue(prop As String, defaultvalue As Object) As Object

        If ShouldWrite = True Then
            Return ReadFromReg(prop)
        End If

        'if we shouldn't write then create a dictionary when needed.
        'the problem here is if the value is = = "" then we still need the default if it does not exist
        If Not dictObj.ContainsKey(prop) Then
            Dim tst = ReadFromReg(prop)
            If tst Is Nothing Then
                dictObj.Add(prop, defaultvalue)
            Else
                If tst.ToString = "" Then
                    dictObj.Add(prop, defaultvalue)
                Else
                    dictObj.Add(prop, tst)
                End If
            End If
        End If
        Return dictObj(prop)

    End Function
    ''' <summary>
    ''' Nothing converts to a Nothing string, and VB compares that equal to "", so a missing value
    ''' returns defaultval.
    ''' </summary>
    Protected Function GetString(Optional defaultval As String = "", <CallerMemberName> Optional prop As String = Nothing) As String
        Dim ss As String = Getvalue(prop, defaultval)
        If ss <> "" Then Return ss Else Return defaultval
    End Function
    ''' <summary>
    ''' Only text in the exact AusShortDate pattern, parsed in the invariant culture as
    ''' WriteShortDate writes it, becomes a date; anything else returns defaultval.
    ''' </summary>
    Protected Function GetShortDate(Optional defaultval As Date = #1/1/1900#, <CallerMemberName> Optional prop As String = Nothing) As Date

        Dim ss As String = Getvalue(prop, defaultval)
        If ss <> "" Then
            Dim dt As Date
            If Date.TryParseExact(ss, Dates.Standard.AusShortDate, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) = True Then
                Return dt
            Else
                Return defaultval
            End If
        Else
            Return defaultval
        End If

    End Function
    ''' <summary>
    ''' This mirrors GetShortDate, but with the AusLongDate pattern that WriteLongDate uses.
    ''' </summary>
    Protected Function GetLongDate(Optional defaultval As Date = #1/1/1900#, <CallerMemberName> Optional prop As String = Nothing) As Date
        Dim ss As String = Getvalue(prop, defaultval)
        If ss <> "" Then
            Dim dt As Date
            If Date.TryParseExact(ss, Dates.Standard.AusLongDate, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dt) = True Then
                Return dt
            Else
                Return defaultval
            End If
        Else
            Return defaultval
        End If
    End Function
    ''' <summary>
    ''' CBool accepts "True" and "False" in any case, or a numeric string, so "0" gives False and
    ''' "7" gives True. Any other text throws, and defaultval is returned.
    ''' </summary>
    Protected Overridable Function GetBool(Optional defaultval As Boolean = False, <CallerMemberName> Optional prop As String = Nothing) As Boolean
        Dim ss As String = Getvalue(prop, defaultval)
        If ss <> "" Then
            Try
                Return CBool(ss)
            Catch ex As Exception
                Return defaultval
            End Try
        Else : Return defaultval
        End If


    End Function
    ''' <summary>
    ''' CInt rounds numeric text to even, so "2.5" gives 2 and "3.5" gives 4. Text that is not
    ''' numeric, or that overflows Integer, returns defaultval.
    ''' </summary>
    Protected Function GetInt(Optional defaultval As Integer = 0, <CallerMemberName> Optional prop As String = Nothing) As Integer
        Dim ss As String = Getvalue(prop, defaultval)
        If ss <> "" Then
            Try
                Return CInt(ss)
            Catch ex As Exception
                Return defaultval
            End Try
        Else : Return defaultval
        End If

    End Function

    ''' <summary>
    ''' The default is an Integer and widens to Long when returned; text beyond the Long range
    ''' returns it.
    ''' </summary>
    Protected Function GetLong(Optional defaultval As Integer = 0, <CallerMemberName> Optional prop As String = Nothing) As Long
        Dim ss As String = Getvalue(prop, defaultval)
        If ss <> "" Then
            Try
                Return CLng(ss)
            Catch ex As Exception
                Return defaultval
            End Try
        Else : Return defaultval
        End If

    End Function
    ''' <summary>
    ''' Enum.Parse takes a member name or a number, case-sensitively, as WriteEnum writes it through
    ''' ToString. If t is not an enum type, or the text is unknown, it throws and defaultval is
    ''' returned.
    ''' </summary>
    Public Function GetEnum(Of t)(Optional defaultval As t = Nothing, <CallerMemberName> Optional prop As String = Nothing) As t
        Dim ss As String = Getvalue(prop, defaultval)
        If ss <> "" Then
            Try
                Dim o As t = CType([Enum].Parse(GetType(t), ss), t)
                If o Is Nothing Then
                    Return defaultval
                Else : Return o
                End If
            Catch ex As Exception
                Return defaultval
            End Try
        Else : Return defaultval
        End If

    End Function

    ''' <summary>
    ''' True writes through on every set. False keeps values in the two dictionaries until SaveAll,
    ''' and while True the getters ignore anything cached.
    ''' </summary>
    Public ShouldWrite As Boolean = True
    ''' <summary>
    ''' This holds plain values keyed by property name, filled by Getvalue and Write in cached mode.
    ''' </summary>
    Protected dictObj As New Dictionary(Of String, Object)
    ''' <summary>
    ''' In cached mode the plaintext is kept and encrypted later by SaveAll; in direct mode it is
    ''' encrypted now and stored as a binary value.
    ''' </summary>
    Protected Sub WriteEncrypted(Value As String, <CallerMemberName> Optional prop As String = Nothing)
        If ShouldWrite = False Then
            SetEncryptedObject(prop, Value)

            Exit Sub
        End If
        Dim b() As Byte = GetEncryptedBytes(Value)
        Using reg As RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegPath)

            reg.SetValue(prop, b)
        End Using

    End Sub
    ''' <summary>
    ''' This holds the plaintext of encrypted properties, keyed by property name, and is encrypted
    ''' only inside SaveAll.
    ''' </summary>
    Protected dictEcrypt As New Dictionary(Of String, String)
    Protected Sub WriteLongDate(Value As Date, <CallerMemberName> Optional prop As String = Nothing)

        ' Written in the invariant culture, as the getters parse it, so "/" stays "/".
        Write(Value.ToString(Dates.Standard.AusLongDate, Globalization.CultureInfo.InvariantCulture), prop)

    End Sub
    ''' <summary>
    ''' Writes with the same pattern and culture that GetShortDate parses.
    ''' </summary>
    Protected Sub WriteShortDate(Value As Date, <CallerMemberName> Optional prop As String = Nothing)

        Write(Value.ToString(Dates.Standard.AusShortDate, Globalization.CultureInfo.InvariantCulture), prop)

    End Sub

    ''' <summary>
    ''' RegistryKey.SetValue picks the value kind from the runtime type: Integer is stored as DWORD,
    ''' Byte() as binary, and most other types as their string text. This is why the getters convert
    ''' from strings.
    ''' </summary>
    Protected Sub Write(Value As Object, <CallerMemberName> Optional prop As String = Nothing)


        If ShouldWrite = True Then
            Using reg As RegistryKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(RegPath)
                reg.SetValue(prop, Value)
            End Using
        Else
            If dictObj.ContainsKey(prop) Then
                dictObj(prop) = Value
                Exit Sub

            End If
            dictObj.Add(prop, Value)
        End If

    End Sub
    ''' <summary>
    ''' ToString gives the member name, or the number for an undefined value, and GetEnum parses
    ''' either back.
    ''' </summary>
    Public Sub WriteEnum(Value As Object, <CallerMemberName> Optional prop As String = Nothing)

        Write(Value.ToString, prop)

    End Sub

    ''' <summary>
    ''' CStr turns non-string values into text before they are cached for later encryption.
    ''' </summary>
    Protected Sub SetEncryptedObject(keyName As String, Value As Object)
        If (dictEcrypt.ContainsKey(keyName)) Then
            dictEcrypt.Item(keyName) = CStr(Value)
        Else
            dictEcrypt.Add(keyName, CStr(Value))
        End If
    End Sub

    Public Overridable Sub SaveAll()
        Dim o As Object
        Dim pdc = STypes.Discover.GetWrapper(Me.GetType)
        ' One key, opened once for every entry and closed at the end.
        Using reg As RegistryKey = Registry.LocalMachine.CreateSubKey(RegPath)

            ' A Nothing entry falls back to the property's current value read through its
            ' descriptor, and then to "", because SetValue rejects Nothing.
            For Each ss In dictObj.Keys
                o = dictObj(ss)
                If o IsNot Nothing Then
                    reg.SetValue(ss, o)
                    Continue For
                End If
                o = pdc.GetValue(ss, Me)
                If o IsNot Nothing Then
                    reg.SetValue(ss, o)
                Else
                    reg.SetValue(ss, "")

                End If

            Next

            ' The values are encrypted here, so the SiteName in effect at save time is the one
            ' used.
            For Each ss In dictEcrypt.Keys

                Dim b() As Byte = GetEncryptedBytes(dictEcrypt(ss))
                If b IsNot Nothing Then
                    reg.SetValue(ss, b)
                Else
                    reg.SetValue(ss, "")
                End If

            Next
        End Using
    End Sub

    ''' <summary>
    ''' Reads every property that ShouldRead allows through its getter, so in cached mode all values
    ''' are loaded from the registry at once.
    ''' </summary>
    Public Overridable Sub ReadAll()
        STypes.Discover.GetWrapper(Me.GetType).ActionAllProperties(Me, Me, RW.Read)
    End Sub

    ''' <summary>
    ''' This lets derived classes leave properties out of the ReadAll pass.
    ''' </summary>
    Protected Overridable ReadOnly Property ShouldRead(sprop As String) As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' ActionAllProperties calls this for each descriptor. Reading pd.GetValue runs the property's
    ''' getter and throws the result away; what matters is that the getter fills the caches.
    ''' </summary>
    Public Sub ActionObject(pd As ComponentModel.PropertyDescriptor, obj As Object, actionType As Object) Implements STypes.TDWrapper.IActionDoer.ActionObject
        If actionType = RW.Read AndAlso ShouldRead(pd.Name) Then pd.GetValue(obj)
    End Sub
End Class

''' <summary>
''' ActionObject acts only on Read, so any other value does nothing.
''' </summary>
Public Enum RW
    Read
End Enum

End Namespace
