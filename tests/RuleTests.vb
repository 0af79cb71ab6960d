''' <summary>The rules, branches and error paths of the jobs, through the built program.</summary>
Public Class RuleTests
    ''' <summary>
    ''' Holds CONNECT.TXT's text after each Run.
    ''' </summary>
    Private flag As String

    <Fact>
    Public Sub Receive_ExactNameArrivesUnderThePcFileName()
        Lay(CenterDir, "A.DAT", "AAAA")
        ' Arguments are job, PC folder, PC name, center folder, center name, then two numbers;
        ' naming R1.DAT stores the center's A.DAT under that name.
        Assert.Equal(0, Run("受信 " & Pc & " R1.DAT in A.DAT 0 0", flag))
        Assert.Equal("R1.DAT", Names(PcDir))
        Assert.Equal("AAAA", File.ReadAllText(Path.Combine(PcDir, "R1.DAT")))
    End Sub

    <Fact>
    Public Sub Receive_SummaryJoinsTheFiles_AndSvKbnRenamesThemOnTheCenter()
        Lay(CenterDir, "A.DAT", "AAAA", CenterDir, "B.DAT", "BB")
        ' Both matches go into the one PC file, AAAA then BB giving AAAABB, and each center file
        ' is renamed with -SV.
        Assert.Equal(0, Run("受信 " & Pc & " ALL.TXT in ""*.DAT"" 1 1", flag))
        Assert.Equal("ALL.TXT", Names(PcDir))
        Assert.Equal("AAAABB", File.ReadAllText(Path.Combine(PcDir, "ALL.TXT")))
        Assert.Equal("A.DAT-SV,B.DAT-SV", Names(CenterDir))
    End Sub

    <Fact>
    Public Sub Receive_MissingExactName_EmptyWildcard_AndExistingPcFile()
        Lay(CenterDir, "B.DAT", "BB")
        ' A missing exact name is an error, while a wildcard matching nothing below still ends OK
        ' and writes nothing.
        Assert.NotEqual(0, Run("受信 " & Pc & " """" in A.DAT 0 0", flag))
        Assert.Contains("受信対象ファイルがありませんでした", flag)

        Assert.Equal(0, Run("受信 " & Pc & " """" in ""*.XYZ"" 0 0", flag))
        Assert.Equal("OK," & vbCrLf, flag)
        Assert.Equal("", Names(PcDir))

        File.WriteAllText(Path.Combine(PcDir, "B.DAT"), "old")
        ' Deleting FileSize.txt first lets the later check show that this run leaves none behind;
        ' the existing PC file keeps "old" and the run ends NG.
        File.Delete(Path.Combine(ExeDir, "sftp", "FileSize.txt"))
        Assert.NotEqual(0, Run("受信 " & Pc & " B.DAT in B.DAT 0 0", flag))
        Assert.StartsWith("NG,", flag)
        Assert.False(File.Exists(Path.Combine(ExeDir, "sftp", "FileSize.txt")))
        Assert.Equal("old", File.ReadAllText(Path.Combine(PcDir, "B.DAT")))
    End Sub

    <Fact>
    Public Sub Send_WildcardKeepsNamesButSkipsSvFiles_AndRefusesASizeThatIsNoWholeRecords()
        Lay(PcDir, "A-SV.TXT", "1234", PcDir, "S2.TXT", "abc")
        ' A-SV.TXT is skipped and S2.TXT keeps its name on the center, as the center name is
        ' empty.
        Assert.Equal(0, Run("送信 " & Pc & " ""*.TXT"" in """"", flag))
        Assert.Equal("OK," & vbCrLf, flag)
        Assert.Equal("S2.TXT", Names(CenterDir))

        File.WriteAllText(Path.Combine(PcDir, "S1.TXT"), "1234567")
        ' The same arguments split 16 characters into two 8-character records in JobTests, so
        ' seven characters are refused; the center and PC folders stay unchanged.
        Assert.NotEqual(0, Run("送信 " & Pc & " S1.TXT in OUT1.DAT 1 10", flag))
        Assert.StartsWith("NG,", flag)
        Assert.Equal("S2.TXT", Names(CenterDir))
        Assert.Equal("A-SV.TXT,S1.TXT", Names(PcDir))
    End Sub

    <Fact>
    Public Sub Delete_NothingMatching_EndsInNG()
        Lay(CenterDir, "OUT2.DAT", "y")
        ' With no matching server file the job ends NG and OUT2.DAT stays.
        Assert.NotEqual(0, Run("削除 """" """" in OUT1.DAT", flag))
        Assert.Contains("削除対象のファイルがサーバにありませんでした", flag)
        Assert.Equal("OUT2.DAT", Names(CenterDir))
    End Sub

    <Fact>
    Public Sub ArgChk_RefusesWithNo35()
        Lay(PcDir, "S1.TXT", "12345678")
        ' An unknown job, a PC folder that does not exist, a wildcard PC name with an exact center
        ' name, and a send missing its last number.
        For Each args In {"転送 " & Pc & " S1.TXT in A.DAT",
                          "受信 """ & PcDir & "/none"" """" in A.DAT 0 0",
                          "受信 " & Pc & " ""*.DAT"" in A.DAT 0 0",
                          "送信 " & Pc & " S1.TXT in OUT1.DAT 1"}
            Assert.NotEqual(0, Run(args, flag))
            Assert.StartsWith("NG,エラーNo.35:", flag)
        Next
    End Sub
End Class
