<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The built program, started as README.md starts it, and the folders its jobs work on: a PC
''' folder, and the local SFTP center's /12345678/in/ (zaiko.ini's USERID) as stubs/setup.sh lays it.
''' </summary>
Friend Module Program
    Friend ReadOnly ExeDir As String = AppDomain.CurrentDomain.BaseDirectory.Replace("/tests/bin/", "/src/bin/")
    Friend ReadOnly PcDir As String = Path.Combine(Path.GetTempPath(), "vanpc")
    Friend Const CenterDir As String = "/srv/vancenter/12345678/in"

    ''' <summary>Empties the PC folder and the center's folder, then writes each (folder, name, text) given.</summary>
    Friend Sub Lay(ByVal ParamArray files() As String)
        If Directory.Exists(PcDir) Then Directory.Delete(PcDir, True)
        Directory.CreateDirectory(PcDir)
        For Each f In Directory.GetFiles(CenterDir)
            File.Delete(f)
        Next
        For i = 0 To files.Length - 1 Step 3
            File.WriteAllText(Path.Combine(files(i), files(i + 1)), files(i + 2))
        Next
    End Sub

    ''' <summary>Runs the program with these arguments; returns its exit code and CONNECT.TXT.</summary>
    Friend Function Run(ByVal args As String, ByRef flag As String) As Integer
        Dim p = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(ExeDir, "VANSFTPComm.exe") & """ " & args) With {.UseShellExecute = False})
        p.WaitForExit()
        flag = File.ReadAllText(Path.Combine(ExeDir, "CONNECT.TXT"), Encoding.GetEncoding("shift_jis"))
        Return p.ExitCode
    End Function

    Friend Function Names(ByVal dir As String) As String
        Return String.Join(",", Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n, StringComparer.Ordinal))
    End Function
End Module
