' Stand-in for OM.AutoUpdate.exe, the maker's updater: AutoUpdateClient.Update starts it from beside the program with the
' downloaded patch's URI (a zip) and exits. It waits until that program (the process that started it) has ended, lays the
' zip's files over its own folder (the program's) and starts the program again. Its own file, which can't be replaced
' while it runs, is unpacked into the "AutoUpdate" folder beside it, from where the program's next start
' (AutoUpdateClient.MoveAutoUpdate) copies it over.
Public Module Program
    Public Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: OM.AutoUpdate <URI of the patch zip>")
            Return 1
        End If
        ' The program that started it is its parent process (as /proc tells it under Mono on Linux).
        Dim parent = "/proc/" & File.ReadAllText("/proc/self/stat").Split(")"c)(1).Split(" "c)(2) & "/cmdline"
        Do While Running(parent)
            Threading.Thread.Sleep(200)
        Loop
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        Dim target = Path.Combine(here, "AutoUpdate")
        ' What an earlier run unpacked and no start took over is replaced.
        If Directory.Exists(target) Then Directory.Delete(target, True)
        Using zip = ZipFile.OpenRead(New Uri(args(0)).LocalPath)
            For Each entry In zip.Entries
                If entry.Name = "" Then Continue For ' a folder
                Dim dest = Path.Combine(If(entry.FullName = "OM.AutoUpdate.exe", target, here), entry.FullName)
                Directory.CreateDirectory(Path.GetDirectoryName(dest))
                entry.ExtractToFile(dest, True)
            Next
        End Using
        Console.WriteLine("laid {0} over {1}", args(0), here)
        Process.Start(New ProcessStartInfo(Path.Combine(here, "TortaTro.exe")) With {.UseShellExecute = False, .WorkingDirectory = here})
        Return 0
    End Function

    ' Whether the process of that command line file still runs the program.
    Private Function Running(cmdline As String) As Boolean
        Try
            Return File.ReadAllText(cmdline).Contains("TortaTro.exe")
        Catch ex As IOException
            Return False ' it has ended
        End Try
    End Function
End Module
