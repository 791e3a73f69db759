''' <summary>
''' STAND-IN for Windows' explorer.exe, which this machine cannot have. NMDbTransfer's "Open log
''' folder" starts explorer.exe with a folder; put this program's output folder on PATH and it lists
''' that folder on the terminal, one entry a line, with the sizes of its files.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        Dim folder = String.Join(" ", args)
        If Not Directory.Exists(folder) Then
            Console.WriteLine("explorer stand-in: no such folder: " & folder)
            Return 1
        End If
        Console.WriteLine("explorer stand-in: " & Path.GetFullPath(folder))
        For Each d In Directory.GetDirectories(folder)
            Console.WriteLine("  [" & Path.GetFileName(d) & "]")
        Next
        For Each f In Directory.GetFiles(folder)
            Console.WriteLine("  " & Path.GetFileName(f) & "  " & New FileInfo(f).Length & " bytes")
        Next
        Return 0
    End Function
End Module
