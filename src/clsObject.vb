' Drives an external connection program, reads and writes small text files, turns blanks into
' database nulls, compacts a Jet database in place, and runs shell commands. Boolean functions
' return False unless they reach their success path. ConnectProc and MdbOptimization also hand a
' message back through rsMsg. ConnectProc writes its parameters to an INI file, runs the
' connection program and waits for it, then uses FlgFileCheck to read the result the program
' leaves in a flag file. Calls to the shared clsFile helpers are treated as failed when they
' return -1.
Option Strict Off
Option Explicit On

Imports System.Management

Class clsObject
    '********************************************************************************
    'クラス名称　：　clsObject
    'クラス機能　：　その他処理を行うユーティリティクラス
    'バージョン：　1.00
    '********************************************************************************

    Dim PxFLE As New clsFile
    ''' <summary>
    ''' This is the flag file content that FlgFileCheck accepts, compared without regard to case.
    ''' </summary>
    Const FLG_OK = "OK"
    Const FLG_NG = "NG"
    Const FLG_DISCON = "DISCONNECT"

    ''' <summary>
    ''' The INI keys PROC_ID, TARGET_DIR and TARGET_FILE are written under section FTP before the
    ''' program is launched, so the program can read them at startup. The optional targets default
    ''' to empty strings and are still written. The flag file is checked only after WaitShell
    ''' returns, so it must already exist by then.
    ''' </summary>
    Function ConnectProc(ByRef rsMsg As String, ByRef asExecCmd As String, ByRef asFlgPath As String, ByRef asIniPath As String, ByRef asProcID As String, Optional ByRef osTgtDir As String = "", Optional ByRef osTgtFile As String = "") As Boolean
        ConnectProc = False
        On Error GoTo PROC_ERR

        Dim sMsg As String

        If PxFLE.WriteIni(asIniPath, "FTP", "PROC_ID", asProcID) = False Then
            sMsg = "SSL-VPNへのパラメータ設定に失敗しました[PROC_ID] (" + asProcID + ")"
            GoTo PROC_ERR
        End If

        If PxFLE.WriteIni(asIniPath, "FTP", "TARGET_DIR", osTgtDir) = False Then
            sMsg = "SSL-VPNへのパラメータ設定に失敗しました[TARGET_DIR] (" + osTgtDir + ")"
            GoTo PROC_ERR
        End If

        If PxFLE.WriteIni(asIniPath, "FTP", "TARGET_FILE", osTgtFile) = False Then
            sMsg = "SSL-VPNへのパラメータ設定に失敗しました[TARGET_FILE] (" + osTgtFile + ")"
            GoTo PROC_ERR
        End If

        If Not PxFLE.WaitShell(asExecCmd, AppWinStyle.MinimizedFocus) Then
            sMsg = "接続プログラムの起動に失敗しました"
            GoTo PROC_ERR
        End If

        If FlgFileCheck(asFlgPath) = False Then
            sMsg = "SSL-VPNへの接続に失敗しました"
            GoTo PROC_ERR
        End If

        ConnectProc = True
        Exit Function

PROC_ERR:
        ' Step failures set sMsg without raising an error, so Err.Number is zero and the step
        ' message is kept. Only a runtime error replaces it with "number:description".
        If Err.Number Then sMsg = Err.Number & ":" & Err.Description
        rsMsg = sMsg
    End Function

    ''' <summary>
    ''' Succeeds only when the file exists and its first field, read with Input, equals OK ignoring
    ''' case. For example, "ok" or "Ok" returns True, while "NG" or "DISCONNECT" returns False.
    ''' </summary>
    Public Function FlgFileCheck(ByRef asFilePath As String) As Boolean
        FlgFileCheck = False
        On Error GoTo PROC_ERR

        Dim sMsg As String
        Dim sResult As String
        Dim nFileNo As Short

        If System.IO.File.Exists(asFilePath) = False Then
            sMsg = "フラグファイルが存在しません"
            GoTo PROC_ERR
        End If

        nFileNo = FreeFile()

        FileOpen(nFileNo, asFilePath, OpenMode.Input, OpenAccess.Read)
        Input(nFileNo, sResult)
        FileClose(nFileNo)

        If UCase(sResult) = UCase(FLG_OK) Then
            FlgFileCheck = True
        Else
            Exit Function
        End If
        Exit Function


PROC_ERR:
        ' nFileNo is still zero when the file was missing, so nothing is closed then. After a read
        ' error, the open handle is closed.
        If nFileNo Then FileClose(nFileNo)
    End Function


    '機能：汎用ファイルオープン関数
    Public Function Read1Line(ByRef asFilePath As String, ByRef rsLineData As String) As Boolean
        ' Returns the file's first line through rsLineData. A missing file returns False and
        ' leaves rsLineData unchanged.
        Read1Line = False
        On Error GoTo PROC_ERR

        Dim nFileNo As Short
        Dim sLineBuff As String

        If System.IO.File.Exists(asFilePath) = False Then
            GoTo PROC_ERR
        End If

        nFileNo = FreeFile()
        FileOpen(nFileNo, asFilePath, OpenMode.Binary, OpenAccess.Read)

        sLineBuff = LineInput(nFileNo)

        FileClose(nFileNo)

        rsLineData = sLineBuff

        Read1Line = True
        Exit Function
PROC_ERR:
        If nFileNo Then FileClose(nFileNo)

    End Function


    Public Function Write1Line(ByRef asFilePath As String, ByRef asLineData As String) As Boolean
        Write1Line = False
        On Error GoTo PROC_ERR

        Dim nFileNo As Short

        '同名ファイルがあればいったん削除し、新規作成する
        If PxFLE.DelFile(asFilePath) = -1 Then
            GoTo PROC_ERR
        End If

        ' Any earlier file of this name has already been deleted, so the binary write starts from
        ' an empty file and no old trailing bytes remain.
        nFileNo = FreeFile()
        FileOpen(nFileNo, asFilePath, OpenMode.Binary, OpenAccess.Write)
        FilePut(nFileNo, asLineData)
        FileClose(nFileNo)
        ' Zeroing the number stops the handler from closing a file that is already closed.
        nFileNo = 0

        Write1Line = True
        Exit Function
PROC_ERR:
        If nFileNo Then FileClose(nFileNo)
    End Function

    '機能：戻り値変換関数
    '         ブランクをＮｕｌｌに変換する
    '引数：avString(Variant): データ
    '戻値：avString(Variant): 変更後データ
    Public Function No2Null(ByRef avString) As Object
        ' A blank becomes DBNull.Value so a database field receives null. For example, "" gives
        ' DBNull, while "A" is returned as is.
        If avString = "" Then
            No2Null = DBNull.Value
        Else
            No2Null = avString
        End If
    End Function

    Public Function MdbOptimization(ByRef asFilePath As String, ByRef rsMsg As String, Optional ByRef osOption As String = "") As Boolean
        MdbOptimization = False
        On Error GoTo PROC_ERR

        Dim sMsg As String
        Dim strConnect As String
        Dim strDestpath As String
        Dim strOldPath As String
        Dim objComp As Object

        ' When osOption is given, it is put in front of the provider with a separating semicolon,
        ' and the same prefix serves both the source and the target.
        If osOption = "" Then
            strConnect = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source="
        Else
            strConnect = osOption & ";Provider=Microsoft.Jet.OLEDB.4.0;Data Source="
        End If

        ' Work names are formed by appending to the full path. For example, "C:\d\a.mdb" gives
        ' "C:\d\a.mdb.mdb" for the compacted copy and "C:\d\a.mdb.old" for the backup.
        strDestpath = asFilePath & ".mdb"
        strOldPath = asFilePath & ".old"
        objComp = CreateObject("JRO.JetEngine")

        '一時的なDBの事前削除'
        If PxFLE.DelFile(strDestpath) = -1 Then
            sMsg = "最適化用ワークファイルの削除に失敗しました(" & strDestpath & ")"
            GoTo PROC_ERR
        End If

        '一時的なDBに最適化した情報を格納
        objComp.CompactDatabase( _
         strConnect & asFilePath, _
         strConnect & strDestpath)
        objComp = Nothing

        '旧ファイルをBackup
        If PxFLE.RenameFile(asFilePath, PxFLE.GetFile(strOldPath)) = -1 Then
            sMsg = "ファイルのバックアップに失敗しました"
            GoTo PROC_ERR
        End If

        '一時的な最適化したFileを名前変更'
        If PxFLE.RenameFile(strDestpath, PxFLE.GetFile(asFilePath)) = -1 Then
            sMsg = "最適化後ファイルの適用に失敗しました(" & strDestpath & ")"
            GoTo PROC_ERR
        End If


        ' The backup is deleted only after the compacted file has taken the original name. A
        ' failure at either rename therefore still leaves the original data under one of the two
        ' names.
        If PxFLE.DelFile(strOldPath) = -1 Then
            sMsg = "バックアップファイルの削除に失敗しました(" & strOldPath & ")"
            GoTo PROC_ERR

        End If

        MdbOptimization = True
        Exit Function
PROC_ERR:
        ' A runtime error, such as a failed compaction, leaves rsMsg with sMsg as it stood, which
        ' is empty unless a step had set it.
        objComp = Nothing
        rsMsg = sMsg
    End Function

    ''' <summary>
    ''' There is no error handler, so a failure creating the shell or starting the command
    ''' propagates to the caller.
    ''' </summary>
    Function ExecCommand(ByRef sCommand As String, ByRef sResult As String) As Boolean
        ExecCommand = False
        Dim objShell As Object
        Dim objEx As Object
        Dim iRet As Boolean
        Dim sOut As String

        'オートメーションオブジェクトを取得
        objShell = CreateObject("WScript.Shell")

        'コマンドを実行
        objEx = objShell.Exec("%ComSpec% /c " & sCommand)

        ' Standard output is read to its end first, so a command that writes more than its pipe
        ' holds does not block while the loop below waits.
        sOut = objEx.StdOut.ReadAll

        'コマンドの応答を待つ
        Do While Not objEx.status
            ' Status stays zero while the command runs, and DoEvents keeps the application
            ' responsive during this polling.
            System.Windows.Forms.Application.DoEvents()
        Loop

        '標準エラーに文字列を出力されていれば報告
        iRet = Not objEx.StdErr.AtEndOfStream
        ' Error output takes priority: if the command wrote to standard error, that text is
        ' returned and standard output is dropped. Otherwise non-empty standard output is
        ' returned, and with neither, sResult keeps its previous value. Both paths return True.
        If iRet Then
            ExecCommand = True
            sResult = objEx.StdErr.ReadAll
        Else
            '標準出力に文字列が出力されていた場合は戻り値にセット
            iRet = sOut <> ""
            If iRet Then
                sResult = sOut
            End If
            ExecCommand = True
        End If

        objEx = Nothing
        objShell = Nothing
    End Function

End Class
