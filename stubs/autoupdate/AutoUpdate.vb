' Stand-in for OM.AutoUpdate.exe, the maker's updater: AutoUpdateClient.Update starts it from beside the program with the
' downloaded patch's URI (a zip) and exits. It unpacks the zip into the "AutoUpdate" folder beside itself, from where the
' program's next start (AutoUpdateClient.MoveAutoUpdate) copies the files over its own, and starts the program again.
Public Module Program
    Public Function Main(args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("usage: OM.AutoUpdate <URI of the patch zip>")
            Return 1
        End If
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        Dim target = Path.Combine(here, "AutoUpdate")
        ' What an earlier run unpacked and no start took over is replaced.
        If Directory.Exists(target) Then Directory.Delete(target, True)
        ZipFile.ExtractToDirectory(New Uri(args(0)).LocalPath, target)
        Console.WriteLine("unpacked {0} into {1}", args(0), target)
        Process.Start(New ProcessStartInfo(Path.Combine(here, "TortaTro.exe")) With {.UseShellExecute = False, .WorkingDirectory = here})
        Return 0
    End Function
End Module
