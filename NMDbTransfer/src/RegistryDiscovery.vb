Imports System.Globalization
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports ALTEVIA

''' <summary>
''' The NotifyMe settings of this machine: HKLM\SOFTWARE\NotifyMe in the 64-bit view, then the
''' 32-bit view, with the archiving values in its Archiving subkey. The SQL password is binary,
''' encrypted by SolvoTra with the key's SiteName.
''' </summary>
Public Class RegistryDiscovery

    Public Const KeyPath As String = "SOFTWARE\NotifyMe"
    Public Const ArchivingSubKey As String = "Archiving"

    Public Class Settings
        Public Property Found As Boolean
        Public Property View As RegistryView
        Public Property ServerName As String = ""
        Public Property Database As String = ""
        ''' <summary>
        ''' Read keeps this default when there is no Archiving key or the key lacks an
        ''' ArchivingDatabase value.
        ''' </summary>
        Public Property ArchivingDatabase As String = "NotifyMeArchive"
        Public Property UserId As String = ""
        Public Property Password As String = ""
        ''' <summary>Why the password could not be decrypted; "" when it could.</summary>
        Public Property PasswordError As String = ""
        Public Property ArchivingKeyFound As Boolean
        ''' <summary>
        ''' Stays Date.MinValue when the stored text is missing or does not parse, because
        ''' TryParseExact sets its result to that on failure.
        ''' </summary>
        Public Property LastArchivedDate As Date
        Public Property LastArchivedPK As Long
        Public Property ArchivePeriodMonths As Integer
    End Class

    ''' <summary>Never throws: an unreadable registry gives Found = False.</summary>
    Public Shared Function Read() As Settings
        Dim s As New Settings()
        ' The 64-bit view is tried first and the first view holding the key is returned; an
        ' exception while reading one view moves on to the next.
        For Each view In {RegistryView.Registry64, RegistryView.Registry32}
            Try
                Using key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view).OpenSubKey(KeyPath)
                    If key Is Nothing Then Continue For
                    s.Found = True
                    s.View = view
                    s.ServerName = CStr(key.GetValue("ServerName", ""))
                    s.Database = CStr(key.GetValue("Database", ""))
                    s.UserId = CStr(key.GetValue("UserId", ""))
                    Dim pw = key.GetValue("Password")
                    If pw IsNot Nothing Then
                        Dim err As String = ""
                        ' TryCast gives Nothing for a non-binary value, which DecryptasString
                        ' rejects with its length message. SiteName comes from the same key, so
                        ' the password decrypts only with the site name it was encrypted under.
                        s.Password = SolvoTra.DecryptasString(TryCast(pw, Byte()), err, CStr(key.GetValue("SiteName", "")))
                        If s.Password = "" Then s.PasswordError = If(err = "", "the value is not binary", err)
                    End If
                    Using arc = key.OpenSubKey(ArchivingSubKey)
                        If arc IsNot Nothing Then
                            s.ArchivingKeyFound = True
                            s.ArchivingDatabase = CStr(arc.GetValue("ArchivingDatabase", s.ArchivingDatabase))
                            ' Missing values fall back to 0; a value that CInt or CLng cannot
                            ' convert throws, and the Catch moves on to the next view.
                            s.ArchivePeriodMonths = CInt(arc.GetValue("ArchivePeriodMonths", 0))
                            s.LastArchivedPK = CLng(arc.GetValue("LastArchivedPK", 0L))
                            ' The text is expected as day/month/year with a 24-hour time; the
                            ' Boolean result is discarded, leaving LastArchivedDate at its
                            ' fallback when parsing fails.
                            Date.TryParseExact(CStr(arc.GetValue("LastArchivedDate", "")), CodeEx.Dates.Standard.AusLongDate,
                                               CultureInfo.InvariantCulture, DateTimeStyles.None, s.LastArchivedDate)
                        End If
                    End Using
                    Return s
                End Using
            Catch
                Continue For
            End Try
        Next
        Return s
    End Function

    ''' <summary>A regular SQL Server identifier of at most 128 characters.</summary>
    Public Shared Function IsValidCatalogName(name As String) As Boolean
        ' The first character must be an ASCII letter, _, @ or #, and up to 127 more may add
        ' digits and $: "NotifyMe_2" passes while "2db" and "my-db" fail.
        Return name IsNot Nothing AndAlso Regex.IsMatch(name, "^[A-Za-z_@#][A-Za-z0-9_@#$]{0,127}$")
    End Function

    Public Shared Sub WriteArchiving(view As RegistryView, database As String, periodMonths As Integer, lastPK As Long, lastDate As Date, log As RunLog)
        ' CreateSubKey opens or creates NotifyMe\Archiving in the given view; any exception, such
        ' as no write access to HKLM, reaches the caller, and the log line below is written only
        ' once all four values are set.
        Using key = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, view).CreateSubKey(KeyPath & "\" & ArchivingSubKey)
            key.SetValue("ArchivingDatabase", database)
            ' Value kinds are set explicitly, the period as DWORD and the PK as QWORD, which Read
            ' turns back with CInt and CLng; the date is stored as text in the format Read parses.
            key.SetValue("ArchivePeriodMonths", periodMonths, RegistryValueKind.DWord)
            key.SetValue("LastArchivedPK", lastPK, RegistryValueKind.QWord)
            key.SetValue("LastArchivedDate", lastDate.ToString(CodeEx.Dates.Standard.AusLongDate, CultureInfo.InvariantCulture))
        End Using
        log.Ok($"Archiving registry written: {database}, LastArchivedDate={lastDate:yyyy-MM-dd} LastArchivedPK={lastPK} period={periodMonths} months")
    End Sub
End Class
