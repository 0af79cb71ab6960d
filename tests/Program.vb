<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The built program, copied to a folder whose name has a space, as an install's may, and started
''' as README.md starts it; the folders its jobs work on: a PC folder, its name spaced too, and the
''' local SFTP center's /12345678/in/ (zaiko.ini's USERID) as stubs/setup.sh lays it.
''' </summary>
Friend Module Program
    ''' <summary>Each command line the program hands to cmd, kept by a cmd put in front of stubs/setup.sh's.</summary>
    Friend ReadOnly CmdLog As String = Path.Combine(Path.GetTempPath(), "vancmd", "log")
    Friend ReadOnly ExeDir As String = Install()
    Friend ReadOnly PcDir As String = Path.Combine(Path.GetTempPath(), "van pc")
    Friend ReadOnly Pc As String = """" & PcDir & """"
    Friend Const CenterDir As String = "/srv/vancenter/12345678/in"

    Private Function Install() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "van app")
        If Directory.Exists(dir) Then Directory.Delete(dir, True)
        Process.Start("cp", "-a """ & AppDomain.CurrentDomain.BaseDirectory.Replace("/tests/bin/", "/src/bin/") & """ """ & dir & """").WaitForExit()
        Dim cmd = Path.Combine(Path.GetDirectoryName(CmdLog), "cmd")
        Directory.CreateDirectory(Path.GetDirectoryName(CmdLog))
        File.Delete(CmdLog)
        File.WriteAllText(cmd, "#!/bin/sh" & vbLf & "printf '%s\n' ""$*"" >> " & CmdLog & vbLf & "exec /usr/local/bin/cmd ""$@""" & vbLf)
        Process.Start("chmod", "+x " & cmd).WaitForExit()
        Return dir
    End Function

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

    ''' <summary>Runs the program with these arguments; returns its exit code and CONNECT.TXT. Two minutes at most.</summary>
    Friend Function Run(ByVal args As String, ByRef flag As String) As Integer
        Dim start = New ProcessStartInfo("mono", """" & Path.Combine(ExeDir, "VANSFTPComm.exe") & """ " & args) With {.UseShellExecute = False}
        start.EnvironmentVariables("PATH") = Path.GetDirectoryName(CmdLog) & ":" & start.EnvironmentVariables("PATH")
        Dim p = Process.Start(start)
        If Not p.WaitForExit(120000) Then p.Kill() : Throw New TimeoutException(args)
        flag = File.ReadAllText(Path.Combine(ExeDir, "CONNECT.TXT"), Encoding.GetEncoding("shift_jis"))
        Return p.ExitCode
    End Function

    Friend Function Names(ByVal dir As String) As String
        Return String.Join(",", Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(n) n, StringComparer.Ordinal))
    End Function
End Module
