''' <summary>clsSftp.CreateFileList and Gf_ReadIni, called in this process as the jobs call them.</summary>
Public Class InternalTests
    ''' <summary>
    ''' Scratch folder that List points the SFTP work directory at, so each listing file lands where
    ''' CreateFileList reads it.
    ''' </summary>
    Private ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "vanwork")

    ''' <summary>CreateFileList over a listing of these lines; Nothing when it fails.</summary>
    Private Function List(ByVal pattern As String, ByVal ParamArray lines() As String) As Object
        Directory.CreateDirectory(Work)
        xSFTP.SetWorkDir(Work)
        ' The lines stand in for the listing the SFTP session would save as FileSize.txt.
        File.WriteAllLines(Path.Combine(Work, "FileSize.txt"), lines)
        ' Clearing the message first lets a test's StartsWith check see only what this call set.
        Gs_ErrMsg = ""
        Dim result As Object = Nothing
        Return If(xSFTP.CreateFileList(result, pattern), result, Nothing)
    End Function

    Private Function Listing(ByVal ParamArray names() As String) As String()
        ' The two header lines come first, since a listing without them fails with No.38; "sub"
        ' gets a directory mode and every other name a plain file mode.
        Return {"Remote directory is now /12345678/in", "Listing directory /12345678/in"}.Concat(
            names.Select(Function(n) If(n = "sub", "drwxr-xr-x", "-rw-r--r--") & "    1 root     root            4 Dec 15 15:21 " & n)).ToArray()
    End Function

    Private Function Found(ByVal list As Object) As String
        ' The first element is skipped as it holds no file entry; the rest give their FileName,
        ' joined by commas.
        Return String.Join(",", CType(list, Object()).Skip(1).Select(Function(f) f(enmFile.FileName)))
    End Function

    <Fact>
    Public Sub CreateFileList_FirstPieceMatchesAtTheStartUnlessItBeginsWithADot()
        ' The job name is set first because filtering differs by job, as 削除 shows below.
        Arg_ProcID = "受信"
        Assert.Equal("ABC1.DAT", Found(List("ABC*.DAT", Listing("ABC1.DAT"))))
        Assert.Equal("A.DAT", Found(List(".DAT", Listing("A.DAT"))))
        ' XABC.DAT does not start with ABC, so nothing matches and the call fails with No.14.
        Assert.Null(List("ABC*.DAT", Listing("XABC.DAT")))
        Assert.StartsWith("エラーNo.14:", Gs_ErrMsg)
    End Sub

    <Fact>
    Public Sub CreateFileList_AllLeavesOutSvAndTmpButNotFor削除_AndSkipsFolders()
        Arg_ProcID = "受信"
        Assert.Equal("A.DAT", Found(List("*.*", Listing("A.DAT", "A.DAT-SV", "B.tmp", "sub"))))
        Arg_ProcID = "削除"
        ' Under 削除 the -SV and .tmp files are listed too, while the folder "sub" is still left
        ' out.
        Assert.Equal("A.DAT,A.DAT-SV,B.tmp", Found(List("*", Listing("A.DAT", "A.DAT-SV", "B.tmp", "sub"))))
    End Sub

    <Fact>
    Public Sub CreateFileList_WithoutListingHeader_GivesNo38()
        Assert.Null(List("*", "-rw-r--r--    1 root     root            4 Dec 15 15:21 A.DAT"))
        Assert.StartsWith("エラーNo.38:", Gs_ErrMsg)
    End Sub

    <Fact>
    Public Sub GetExt_NameWithoutDot_GivesNoExtension()
        Assert.Equal("", xFILE.GetExt("C:\VAN.IN\DATA"))
    End Sub

    Private Function ReadIni(ByVal sdncd As String) As Boolean
        ' zaiko.ini is written under Gs_SysPath\ini, with lines joined by vbLf.
        Gs_SysPath = Path.Combine(Path.GetTempPath(), "vanini")
        Directory.CreateDirectory(Path.Combine(Gs_SysPath, "ini"))
        File.WriteAllText(Path.Combine(Gs_SysPath, "ini", "zaiko.ini"), "[CONNECT]" & vbLf & "SFTPURL=127.0.0.1" & vbLf & "[SDNCD]" & vbLf & sdncd)
        Gs_ErrMsg = ""
        Return Gf_ReadIni()
    End Function

    <Fact>
    Public Sub ReadIni_UserIdFromKoucdAndTencd_SubCodeDefault_EightCharacters()
        Assert.True(ReadIni("KOUCD=1234599" & vbLf & "TENCD=678"))
        ' 12345678 is the first five characters of KOUCD followed by TENCD; the sub code becomes
        ' "0" when none is given.
        Assert.Equal("12345678", Gs_UserID)
        Assert.Equal("0", Gs_INI_SubCD)
        ' A seven-character USERID fails with No.02.
        Assert.False(ReadIni("USERID=1234567" & vbLf & "SUBCD=1"))
        Assert.StartsWith("エラーNo.02:", Gs_ErrMsg)
    End Sub
End Class
