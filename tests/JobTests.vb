''' <summary>One test a job, each through the built program and the local SFTP center.</summary>
Public Class JobTests
    Private flag As String

    <Fact>
    Public Sub Start_TooFewArguments_EndsInNo35()
        Assert.NotEqual(0, Run("受信 " & Pc, flag))
        Assert.StartsWith("NG,エラーNo.35:", flag)

        ' A CONNECT.TXT that cannot be deleted, as one held open, still lets the run end.
        Dim connect = """" & Path.Combine(ExeDir, "CONNECT.TXT") & """"
        Process.Start("chattr", "+i " & connect).WaitForExit()
        Try
            Assert.NotEqual(0, Run("受信 " & Pc, flag))
        Finally
            Process.Start("chattr", "-i " & connect).WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub Receive_BringsEveryMatchingFileUnderItsOwnName()
        Lay(CenterDir, "A.DAT", "AAAA", CenterDir, "B.DAT", "BBBBBBBB")
        Assert.Equal(0, Run("受信 " & Pc & " """" in ""*.DAT"" 0 0", flag))
        Assert.Equal("OK," & vbCrLf, flag)
        Assert.Equal("A.DAT,B.DAT", Names(PcDir))
        Assert.Equal("AAAA", File.ReadAllText(Path.Combine(PcDir, "A.DAT")))
        Assert.Equal("BBBBBBBB", File.ReadAllText(Path.Combine(PcDir, "B.DAT")))
    End Sub

    <Fact>
    Public Sub Send_PutsEachRecordWithCrLf_AndRemovesThePcFile()
        Lay(PcDir, "S1.TXT", "12345678ABCDEFGH")
        Assert.Equal(0, Run("送信 " & Pc & " S1.TXT in OUT1.DAT 1 10", flag))
        Assert.Equal("OK," & vbCrLf, flag)
        Assert.Equal("OUT1.DAT", Names(CenterDir))
        Assert.Equal("12345678" & vbCrLf & "ABCDEFGH" & vbCrLf, File.ReadAllText(Path.Combine(CenterDir, "OUT1.DAT")))
        Assert.Equal("", Names(PcDir))
        ' The password, stubs/setup.sh's for the center's account, is on no command line.
        Assert.Contains("PSFTP.exe", File.ReadAllText(CmdLog))
        Assert.DoesNotContain("12345678001", File.ReadAllText(CmdLog))
    End Sub

    <Fact>
    Public Sub Delete_RemovesTheServerFile()
        Lay(CenterDir, "OUT1.DAT", "x", CenterDir, "OUT2.DAT", "y")
        Assert.Equal(0, Run("削除 """" """" in OUT1.DAT", flag))
        Assert.Equal("OK," & vbCrLf, flag)
        Assert.Equal("OUT2.DAT", Names(CenterDir))
    End Sub
End Class
