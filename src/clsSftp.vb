' Runs file operations against an SFTP server by writing a PSFTP batch script into the working
' directory and running PSFTP hidden through cmd, with one session per operation. Each public
' command writes a script that first makes a local result file say NG, then runs its put, get,
' dir, ren or del lines, and overwrites that file with OK just before bye. NetCommand is then
' called up to MAX_RETRY times until the result file exists, and the file's first line decides
' success. The dir, rename and delete commands also capture PSFTP's output in FILE_LIST, and
' CreateFileList parses that file after DirCommand into rows that GetCommand takes as its download
' list. SetWorkDir must run first, because every script, result and list path is built from
' Ps_WorkDir.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
''' <summary>
''' The only state kept between calls is Ps_WorkDir; host, port, session, user and password are read
''' from the Gs_ globals each time NetCommand builds a command line.
''' </summary>
Friend Class clsSftp

    '*****************************************************************************
    '関数名     : Sleep
    '機能       : Sleepさせることで他への処理を開放する()
    '*****************************************************************************
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)

    ''' <summary>
    ''' Script file names, each placed under Ps_WorkDir and reused by every call of the same
    ''' operation; RenCommand_DirRetry writes the same dir script as DirCommand.
    ''' </summary>
    Const FILE_NET_GET As String = "get.txt"       '受信バッチ
    Const FILE_NET_PUT As String = "put.txt"       '送信バッチ
    Const FILE_NET_DIR As String = "dir.txt"       'ファイル一覧バッチ
    Const FILE_NET_REN As String = "ren.txt"       'ファイル名変更バッチ
    Const FILE_NET_DEL As String = "del.txt"       'ファイル削除バッチ
    ''' <summary>
    ''' Limits both the connection attempts in each command, which are one second apart, and the
    ''' listing checks in RenCommand, so an unreachable server costs five PSFTP runs before error
    ''' No.06 is set.
    ''' </summary>
    Const MAX_RETRY As Integer = 5
    ''' <summary>
    ''' Ends in a backslash once SetWorkDir has run, so file names are appended to it directly
    ''' everywhere below.
    ''' </summary>
    Private Ps_WorkDir As String

''' <summary>
''' "C:\work" becomes "C:\work\", while "C:\work\" is kept as it is, so paths built from it never
''' get a doubled separator.
''' </summary>
Public Sub SetWorkDir(ByRef asWorkDir As String)
    Ps_WorkDir = asWorkDir & IIf(VB.Right(asWorkDir, 1) = "\", "", "\")
End Sub

Public Function GetWorkDir() As String
    GetWorkDir = Ps_WorkDir
End Function

''' <summary>
''' Runs PSFTP once on the batch script asCmdFile and returns True only when WaitShell reports exit
''' code 0; code 1 is handled as a timeout and any other code as a start failure, and each sets
''' Gs_ErrMsg. With obUseList True, PSFTP's standard output is redirected into FILE_LIST, which is
''' how the listing commands get dir output onto disk. Callers judge the success of the SFTP
''' commands from the result file, not from this return value.
''' </summary>
Private Function NetCommand(ByRef asCmdFile As String, Optional ByRef obUseList As Boolean = False) As Boolean

    Dim LI_Shell As Long
    Dim LS_ShellErr As String
    Dim LS_Msg As String
    Dim LS_Cmd As String
    Dim LS_FileSize As String
    Dim LS_PwFile As String

    On Error GoTo ERR_RTN

    NetCommand = False
    LS_ShellErr = ""

    '２）オープンコマンド作成

    'sftp起動
    ' Paths are quoted, as they may hold spaces. "call" comes first so that cmd /c does not
    ' strip the quotes around the program's path.
    LS_Cmd = "cmd /c call """ & Gs_SysPath & "\" & FILE_SFTP & """"
    ' Port and saved session are added only when the INI values are set; otherwise PSFTP uses its
    ' own defaults for them.
    If Gs_INI_PortNo <> "" Then
        LS_Cmd = LS_Cmd & " -P " & Gs_INI_PortNo
    End If
    If Gs_INI_Session <> "" Then
        LS_Cmd = LS_Cmd & " -load """ & Gs_INI_Session & """"
    End If
    LS_Cmd = LS_Cmd & " -l """ & Gs_UserID & """"
    ' The password goes to PSFTP in a file, not on the command line, where the process list
    ' shows it and cmd reads its quote and percent signs.
    LS_PwFile = Ps_WorkDir & "PSFTPPW.txt"
    ' The password file is written just before the run and deleted right after WaitShell returns,
    ' so on the normal path it exists only while PSFTP runs.
    System.IO.File.WriteAllText(LS_PwFile, Gs_Password)
    LS_Cmd = LS_Cmd & " -pwfile """ & LS_PwFile & """"
    ' -2 and -4 make PSFTP use SSH protocol 2 and IPv4.
    LS_Cmd = LS_Cmd & " -2"                 '必須
    LS_Cmd = LS_Cmd & " -4"                 '必須
    ' -b runs the script without interaction; in batch mode PSFTP stops at the first failing
    ' command, and this is what leaves the result file at NG when a transfer or rename fails.
    LS_Cmd = LS_Cmd & " -b """ & asCmdFile & """"
    LS_Cmd = LS_Cmd & " """ & Gs_ConnUrl & """"
    ' Standard input is read from No.txt in the system folder rather than from the hidden console,
    ' where nobody could answer a prompt.
    LS_Cmd = LS_Cmd & " < """ & Gs_SysPath & "\No.txt"""

    If obUseList Then
        '標準出力をファイルに出力
        LS_FileSize = Ps_WorkDir & FILE_LIST
        ' The > is applied by cmd, so the list file receives everything PSFTP prints to standard
        ' output during the session; this is why the parsers skip ahead to the DIRCMD_OK line.
        LS_Cmd = LS_Cmd & " > """ & LS_FileSize & """"
    End If
    ' Blocks until the hidden process ends or the helper reports a timeout, and the returned code
    ' is used in the Select below.
    LI_Shell = xFILE.WaitShell(LS_Cmd, VB.AppWinStyle.Hide)
    System.IO.File.Delete(LS_PwFile)

    Select Case LI_Shell
        '終了コード 0:正常終了
        Case 0
        '終了コード 1:ウィンドウ待機の戻り値がタイムアウト
        Case 1
            LS_ShellErr = "SFTP通信タイムアウト"
            Gs_ErrMsg = "エラーNo.39:通信プログラム(PSFTP.exe)がタイムアウトしました。★★ヒカリテックへ連絡してください。★★"
        '終了コード その他:異常終了
        Case Else
            LS_ShellErr = "SFTP起動エラー"
            Gs_ErrMsg = "エラーNo.05:通信プログラム(PSFTP.exe)の起動時にエラーが発生しました。★★ヒカリテックへ連絡してください。★★"
    End Select

    If LI_Shell = 0 Then
        NetCommand = True   '正常終了
    End If

    Exit Function

' Reached only through a runtime error, because the normal path leaves at Exit Function; if the
' error came after WaitShell, LS_ShellErr may already hold the timeout or start message.
ERR_RTN:    '     異常終了処理

    If Err.Number <> 0 Then
        LS_Msg = "NetCommand"
        Pf_LogOutput(LS_Msg, "異常終了<" & Err.Number & ">" & Err.Description)
    End If

    If LS_ShellErr <> "" Then
        LS_Msg = "NetCommand"
        Pf_LogOutput(LS_Msg, LS_ShellErr)
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:通信プログラム起動処理にてエラーが発生しました。エラー内容：" & LS_ShellErr
        End If
    Else
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:通信プログラム起動処理にてエラーが発生しました。"
        End If
    End If

End Function

''' <summary>
''' Uploads each entry of avSendFiles, from index 1 on, into the server folder asFolder in one PSFTP
''' session. Each entry is a string of the form local path, comma, remote name; with abTmpFlg the
''' remote name becomes GetFileName of the second part followed by EXT_TMP, which is the name
''' RenCommand with aiRenFlg 1 renames back. Returns True only when the result file's first line is
''' something other than NG.
''' </summary>
Public Function PutCommand(ByRef asFolder As String, ByRef avSendFiles As Object, ByRef abTmpFlg As Boolean) As Boolean
    Dim i As Integer
    Dim LI_Retry As Long
    Dim LS_ShellErr As String
    Dim LS_Msg As String
    Dim LS_ResultFile As String
    Dim LS_NetFile As String
    Dim LH_Cmd As Short
    Dim LS_DirBuff As String
    Dim LB_Ret As Boolean
    Dim LS_SendFile As String                   '送信ファイル名
    Dim files() As String
    Dim Frn As String
    Dim cmd As String

    PutCommand = False

    On Error GoTo ERR_RTN

    ' Lets the form repaint before the blocking Sleep calls and the wait on PSFTP below.
    System.Windows.Forms.Application.DoEvents()

    '処理済みファイルを削除
    LS_ResultFile = Ps_WorkDir & FILE_RET
    ' A result file left by an earlier command must be removed first; otherwise its presence after
    ' the run would be taken as a successful connection.
    If (System.IO.File.Exists(LS_ResultFile)) Then
        LB_Ret = xFILE.DelFile_Retry(LS_ResultFile)
        If Not LB_Ret Then
            LS_ShellErr = "PCのファイルが削除できませんでした。ファイル名:" & LS_ResultFile
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & LS_ResultFile
            GoTo ERR_RTN
        End If
    End If

    'put情報ファイルを生成
    LS_NetFile = Ps_WorkDir & FILE_NET_PUT

    ' Binary mode with FilePut writes the string bytes with no length prefix, so each script line
    ' carries its own vbCrLf.
    LH_Cmd = FreeFile()
    FileOpen(LH_Cmd, LS_NetFile, OpenMode.Binary, OpenAccess.Write)
    'デフォルトは失敗としておく
    LS_DirBuff = "!echo NG > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'サーバの対象ディレクトリへ移動
    LS_DirBuff = "cd " & asFolder & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'ファイルアップロード
    For i = 1 To UBound(avSendFiles)
        ' "C:\send\A01.dat,A01.dat" gives files(0) = "C:\send\A01.dat" and files(1) = "A01.dat",
        ' producing put "C:\send\A01.dat" A01.dat; an entry with no comma makes files(1) out of
        ' range, and that error is handled at ERR_RTN.
        files = Split(CStr(avSendFiles(i)), ",")
        LS_SendFile = files(0)      'kn287

        'kn364 From 2.2.5 BD9F 一時ファイル対応
        If abTmpFlg Then
            Frn = xFILE.GetFileName(files(1)) & EXT_TMP
        Else
            Frn = files(1)
        End If
        '送信コマンドを生成
        cmd = "put """ & LS_SendFile & """ " & Frn & vbCrLf
        FilePut(LH_Cmd, cmd)

    Next
    'アップロード成功確認ファイルを生成
    LS_DirBuff = "!echo OK > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    'sftp終了
    LS_DirBuff = "bye" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    FileClose(LH_Cmd)
    LH_Cmd = 0

    LB_Ret = False
    Call Sleep(1000)
    LI_Retry = 1
    ' If PSFTP fails to start or times out, the method gives up at once. Only a run that leaves no
    ' result file, meaning the session never reached its first command, is tried again, for up to
    ' MAX_RETRY runs one second apart.
    Do While (LI_Retry <= MAX_RETRY)
        'PCOMを起動する
        If Not NetCommand(LS_NetFile) Then
            LS_ShellErr = "SFTP通信起動に失敗しました"
            GoTo ERR_RTN
        End If

        If (System.IO.File.Exists(LS_ResultFile)) Then
            LB_Ret = True
            Exit Do
        Else
            LS_ShellErr = "SFTP接続に失敗しました( " & LI_Retry & "回目)"
            Pf_LogOutput("PutCommand", LS_ShellErr)
            Call Sleep(1000)
            LI_Retry = LI_Retry + 1
        End If

    Loop
    ' After MAX_RETRY misses, error No.06 is set and control falls into ERR_RTN, where the last
    ' attempt's message is logged once more.
    If LB_Ret = False Then
        Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
    Else
        ' The read below depends on FileOpen_Retry leaving the opened handle in LH_Cmd; only the
        ' first line is read, and anything but NG counts as success.
        If xFILE.FileOpen_Retry(LS_ResultFile, LH_Cmd, 1) = False Then
            LS_ShellErr = "ファイルがオープンできませんでした。ファイル名：" & LS_ResultFile
            Gs_ErrMsg = "エラーNo.37:ファイルのオープンができませんでした。ファイル名：" & LS_ResultFile
            LH_Cmd = 0
        Else
            '行読み込み
            LS_DirBuff = LineInput(LH_Cmd)
            ' Trim is needed because cmd's echo writes the space before > into the file, so the
            ' line reads "NG " rather than "NG".
            If Trim(LS_DirBuff) = "NG" Then
                LS_ShellErr = "SFTP通信の送信コマンドが失敗しました。"
                Gs_ErrMsg = "エラーNo.09:センタへのファイル送信処理が失敗しました。"
            Else
                ' The result file is closed here only; on the NG branch the handle stays open
                ' until ERR_RTN closes it.
                Call FileClose(LH_Cmd)

                ' The script is deleted only on success, and a failed delete is logged without
                ' failing the upload.
                If System.IO.File.Exists(LS_NetFile) Then
                    LB_Ret = xFILE.DelFile_Retry(LS_NetFile)
                    If Not LB_Ret Then
                        Pf_LogOutput("PutCommand", "コマンドファイルが削除できませんでした。ファイル名:" & LS_NetFile)
                    End If
                End If

                PutCommand = True
                On Error GoTo 0
                Exit Function

            End If

        End If
    End If

ERR_RTN:    '     異常終了処理

    ' LH_Cmd is reset to 0 each time a handle is closed, so this closes only a handle that is
    ' still open, such as the result file on the NG branch.
    If LH_Cmd <> 0 Then
        FileClose(LH_Cmd)
        LH_Cmd = 0
    End If

    If Err.Number <> 0 Then
        LS_Msg = "PutCommand"
        Pf_LogOutput(LS_Msg, Err.Number & ">" & Err.Description)
    End If

    If LS_ShellErr <> "" Then
        LS_Msg = "PutCommand"
        Pf_LogOutput(LS_Msg, LS_ShellErr)
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:送信コマンド発行処理にてエラーが発生しました。エラー内容：" & LS_ShellErr
        End If
    Else
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:送信コマンド発行処理にてエラーが発生しました。"
        End If
    End If

End Function

''' <summary>
''' Downloads each entry of avRecvFiles, from index 1 on, in one session. Each entry is itself an
''' array indexed by enmFile, as CreateFileList builds from a dir listing, and its FileName field
''' names the server file. The local copy goes to Arg_PCDir under GetFileName of that name followed
''' by EXT_TMP, so received files are stored under the temporary suffix. Success is checked the same
''' way as in PutCommand.
''' </summary>
Public Function GetCommand(ByRef asFolder As String, ByRef avRecvFiles As Object) As Boolean
    Dim i As Integer
    Dim LI_Retry As Long
    Dim LS_ShellErr As String
    Dim LS_Msg As String
    Dim LS_ResultFile As String
    Dim LS_NetFile As String
    Dim LH_Cmd As Short
    Dim LS_DirBuff As String
    Dim LS_SendFile As String                   'kn287 送信ファイル名
    Dim LB_Ret As Boolean

    GetCommand = False

    On Error GoTo ERR_RTN

    System.Windows.Forms.Application.DoEvents()

    '処理済みファイルを削除
    LS_ResultFile = Ps_WorkDir & FILE_RET
    If (System.IO.File.Exists(LS_ResultFile)) Then
        LB_Ret = xFILE.DelFile_Retry(LS_ResultFile)
        If Not LB_Ret Then
            LS_ShellErr = "PCのファイルが削除できませんでした。ファイル名:" & LS_ResultFile
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & LS_ResultFile
            GoTo ERR_RTN
        End If
    End If

    'get情報ファイルを生成
    LS_NetFile = Ps_WorkDir & FILE_NET_GET

    LH_Cmd = FreeFile()
    FileOpen(LH_Cmd, LS_NetFile, OpenMode.Binary, OpenAccess.Write)
    'デフォルトは失敗としておく
    LS_DirBuff = "!echo NG > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'サーバの対象ディレクトリへ移動
    LS_DirBuff = "cd " & asFolder & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    'ファイルダウンロード
    For i = 1 To UBound(avRecvFiles)
        ' The remote name is written unquoted and the local target quoted; with server file
        ' A01.dat and Arg_PCDir "C:\recv\", the line becomes get A01.dat followed by the quoted
        ' path C:\recv\, the GetFileName result and EXT_TMP.
        LS_SendFile = avRecvFiles(i)(enmFile.FileName) 'kn287
        LS_DirBuff = xFILE.GetFileName(avRecvFiles(i)(enmFile.FileName)) & EXT_TMP   'kn287
        LS_DirBuff = "get " & LS_SendFile & " """ & Arg_PCDir & LS_DirBuff & """" & vbCrLf   'kn287
        FilePut(LH_Cmd, LS_DirBuff)
    Next
    'ダウンロード成功確認ファイルを生成
    LS_DirBuff = "!echo OK > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    'sftp終了
    LS_DirBuff = "bye" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    FileClose(LH_Cmd)
    LH_Cmd = 0

    LB_Ret = False
    Call Sleep(1000)
    ' Same retry rule as PutCommand, counted with For instead of Do While.
    For LI_Retry = 1 To MAX_RETRY
        'PCOMを起動する
        If Not NetCommand(LS_NetFile) Then
            LS_ShellErr = "SFTP通信起動に失敗しました"
            GoTo ERR_RTN
        End If

        If (System.IO.File.Exists(LS_ResultFile)) Then
            LB_Ret = True
            Exit For
        Else
            LS_ShellErr = "SFTP接続に失敗しました( " & LI_Retry & "回目)"
            Pf_LogOutput("GetCommand", LS_ShellErr)
            Call Sleep(1000)
        End If

    Next LI_Retry

    If LB_Ret = False Then
        Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
    Else
        Pf_LogOutput("GetCommand", "SFTP状態ファイル確認")
        If xFILE.FileOpen_Retry(LS_ResultFile, LH_Cmd, 1) = False Then
            LS_ShellErr = "ファイルがオープンできませんでした。ファイル名：" & LS_ResultFile
            Gs_ErrMsg = "エラーNo.37:ファイルのオープンができませんでした。ファイル名：" & LS_ResultFile
            LH_Cmd = 0
        Else
            '行読み込み
            LS_DirBuff = LineInput(LH_Cmd)
            If Trim(LS_DirBuff) = "NG" Then
                LS_ShellErr = "SFTP通信の受信コマンドが失敗しました。"
                Gs_ErrMsg = "エラーNo.07:センタからのファイル受信処理が失敗しました。"
            Else
                Call FileClose(LH_Cmd)

                If System.IO.File.Exists(LS_NetFile) Then
                    LB_Ret = xFILE.DelFile_Retry(LS_NetFile)
                    If Not LB_Ret Then
                        Pf_LogOutput("GetCommand", "コマンドファイルが削除できませんでした。ファイル名:" & LS_NetFile)
                    End If
                End If

                GetCommand = True
                On Error GoTo 0
                Exit Function

            End If

        End If
    End If

ERR_RTN:    '     異常終了処理

    If LH_Cmd <> 0 Then
        FileClose(LH_Cmd)
        LH_Cmd = 0
    End If

    If Err.Number <> 0 Then
        LS_Msg = "GetCommand"
        Pf_LogOutput(LS_Msg, Err.Number & ">" & Err.Description)
    End If

    If LS_ShellErr <> "" Then
        LS_Msg = "GetCommand"
        Pf_LogOutput(LS_Msg, LS_ShellErr)
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:受信コマンド発行処理にてエラーが発生しました。エラー内容：" & LS_ShellErr
        End If
    Else
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:受信コマンド発行処理にてエラーが発生しました。"
        End If
    End If

End Function

''' <summary>
''' Lists the server folder asFolder filtered by asFindFiles and captures PSFTP's output in
''' FILE_LIST for CreateFileList to parse. FILE_LIST and the result file are both deleted first, so
''' neither can be left over from an earlier run. True means the session got through to the OK line;
''' it says nothing about how many entries matched.
''' </summary>
Public Function DirCommand(ByRef asFolder As String, ByRef asFindFiles As String) As Boolean
    Dim LI_Retry As Long
    Dim LS_ShellErr As String
    Dim LS_Msg As String
    Dim LS_FileSize As String
    Dim LS_ResultFile As String
    Dim LS_NetFile As String
    Dim LH_Cmd As Short
    Dim LS_DirBuff As String
    Dim LB_Ret As Boolean

    DirCommand = False

    On Error GoTo ERR_RTN

    System.Windows.Forms.Application.DoEvents()

    '処理済みファイルを削除
    LS_FileSize = Ps_WorkDir & FILE_LIST
    If (System.IO.File.Exists(LS_FileSize)) Then
        LB_Ret = xFILE.DelFile_Retry(LS_FileSize)
        If Not LB_Ret Then
            LS_ShellErr = "PCのファイルが削除できませんでした。ファイル名:" & LS_FileSize
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & LS_FileSize
            GoTo ERR_RTN
        End If
    End If

    LS_ResultFile = Ps_WorkDir & FILE_RET
    If (System.IO.File.Exists(LS_ResultFile)) Then
        LB_Ret = xFILE.DelFile_Retry(LS_ResultFile)
        If Not LB_Ret Then
            LS_ShellErr = "PCのファイルが削除できませんでした。ファイル名:" & LS_ResultFile
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & LS_ResultFile
            GoTo ERR_RTN
        End If
    End If

    '２）ファイル一覧表示情報ファイルを生成
    LS_NetFile = Ps_WorkDir & FILE_NET_DIR

    LH_Cmd = FreeFile()
    FileOpen(LH_Cmd, LS_NetFile, OpenMode.Binary, OpenAccess.Write)
    'デフォルトは失敗としておく
    LS_DirBuff = "!echo NG > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'サーバの対象ディレクトリへ移動
    LS_DirBuff = "cd " & asFolder & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'ファイル名を指定する場合は、ファイル名とワイルドカードで指定
    '※ワイルドカード"*"を指定しないどんな挙動をするのか不明
    LS_DirBuff = "dir " & asFindFiles & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'ダウンロード成功確認ファイルを生成
    LS_DirBuff = "!echo OK > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    'sftp終了
    LS_DirBuff = "bye" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    FileClose(LH_Cmd)
    LH_Cmd = 0

    LB_Ret = False
    Call Sleep(1000)
    For LI_Retry = 1 To MAX_RETRY

        'PCOMを起動する
        If Not NetCommand(LS_NetFile, True) Then
            LS_ShellErr = "SFTP通信起動に失敗しました"
            GoTo ERR_RTN
        End If

        If (System.IO.File.Exists(LS_ResultFile)) Then
            LB_Ret = True
            Exit For
        Else
            LS_ShellErr = "SFTP接続に失敗しました( " & LI_Retry & "回目)"
            Pf_LogOutput("DirCommand", LS_ShellErr)
            Call Sleep(1000)
        End If

    Next LI_Retry

    If LB_Ret = False Then
        Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
    Else
        Pf_LogOutput("DirCommand", "SFTP状態ファイル確認")
        If xFILE.FileOpen_Retry(LS_ResultFile, LH_Cmd, 1) = False Then
            LS_ShellErr = "ファイルがオープンできませんでした。ファイル名：" & LS_ResultFile
            Gs_ErrMsg = "エラーNo.37:ファイルのオープンができませんでした。ファイル名：" & LS_ResultFile
            LH_Cmd = 0
        Else
            '行読み込み
            LS_DirBuff = LineInput(LH_Cmd)
            If Trim(LS_DirBuff) = "NG" Then
                LS_ShellErr = "SFTPサーバリストコマンドに失敗しました。"
                Gs_ErrMsg = "エラーNo.08:センタのファイル一覧取得処理が失敗しました。"
            Else
                Call FileClose(LH_Cmd)

                If System.IO.File.Exists(LS_NetFile) Then
                    LB_Ret = xFILE.DelFile_Retry(LS_NetFile)
                    If Not LB_Ret Then
                        Pf_LogOutput("DirCommand", "コマンドファイルが削除できませんでした。ファイル名:" & LS_NetFile)
                    End If
                End If

                DirCommand = True
                On Error GoTo 0
                Exit Function

            End If

        End If
    End If

ERR_RTN:    '     異常終了処理
    If LH_Cmd <> 0 Then
        FileClose(LH_Cmd)
        LH_Cmd = 0
    End If

    If Err.Number <> 0 Then
        LS_Msg = "DirCommand"
        Pf_LogOutput(LS_Msg, "異常終了<" & Err.Number & ">" & Err.Description)
    End If

    If LS_ShellErr <> "" Then
        LS_Msg = "DirCommand"
        Pf_LogOutput(LS_Msg, LS_ShellErr)
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:ファイル一覧コマンド発行処理にてエラーが発生しました。エラー内容：" & LS_ShellErr
        End If
    Else
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:ファイル一覧コマンド発行処理にてエラーが発生しました。"
        End If
    End If

End Function

'ファイル名変更 kn364 - Rename動作 Start
'SFTP通信を用いてファイル名を変更する
'Rename -> Move/Renameに変更
'
' ファイル名変更方式(2.2.5) kn364 Upload処理不良修正(ファイルが消える不具合の修正)
'  1. 更新ファイル一覧ファイルのDL
'  2. ローカルファイル(更新ファイルDL用)を削除
'  3. SFTPコマンドセットの作成
'  4. Renameコマンドセットの作成
'  5. 処理済みチェックファイルの作成
'  6. FTP-Scriptの作成
'  7. クライアントプログラムの起動
'  8. メイン処理の存在チェック
'  9. FTP-Scriptの実行結果チェック
'
Public Function RenCommand(ByRef asFolder As String, ByRef asRenameFiles As String, ByRef aiRenFlg As Short) As Boolean
    ' Renames one server file in asFolder, then checks the rename with a dir listing. aiRenFlg 0
    ' renames the GetFile name of asRenameFiles to that name followed by EXT_SV; aiRenFlg 1
    ' renames GetFileName followed by EXT_TMP to the GetFile name, which undoes the temporary
    ' upload name PutCommand uses with abTmpFlg. The rename counts as done only when a listing
    ' holding the DIRCMD_OK line no longer shows the old name exactly.
    Dim LI_Retry As Long
    Dim LS_ShellErr As String
    Dim LS_Msg As String
    Dim LS_FileSize As String
    Dim LS_ResultFile As String
    Dim LS_NetFile As String
    Dim LH_Cmd As Short
    Dim LS_DirBuff As String
    Dim LS_NameStart As String
    ' LB_ConfirmOk says whether a listing is on disk to check in this pass, LB_ConfirmStartOK
    ' whether the DIRCMD_OK line was seen in it, and LB_RenameOk stays True unless the old name is
    ' still listed.
    Dim LB_ConfirmOk As Boolean
    Dim LB_RenameOk As Boolean
    Dim LB_ConfirmStartOK As Boolean
    Dim LS_SearchFile As String
    Dim LS_RenameFile As String
    Dim LB_Ret As Boolean

    Dim LI_RetryFile As Integer
    ' Holds the current listing row as split by split2, indexed by enmFile.
    Dim LV_FileSize As Object


    RenCommand = False

    On Error GoTo ERR_RTN

    System.Windows.Forms.Application.DoEvents()

    '処理済みファイルを削除
    LS_FileSize = Ps_WorkDir & FILE_LIST
    ' FILE_LIST is cleared first, so the check below never reads a listing from an earlier
    ' command.
    If (System.IO.File.Exists(LS_FileSize)) Then
        LB_Ret = xFILE.DelFile_Retry(LS_FileSize)
        If Not LB_Ret Then
            LS_ShellErr = "PCのファイルが削除できませんでした。ファイル名:" & LS_FileSize
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & LS_FileSize
            GoTo ERR_RTN
        End If
    End If

    '２）ファイル一覧表示情報ファイルを生成
    LS_ResultFile = Ps_WorkDir & FILE_RET
    If (System.IO.File.Exists(LS_ResultFile)) Then
        LB_Ret = xFILE.DelFile_Retry(LS_ResultFile)
        If Not LB_Ret Then
            LS_ShellErr = "PCのファイルが削除できませんでした。ファイル名:" & LS_ResultFile
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & LS_ResultFile
            GoTo ERR_RTN
        End If
    End If

    LS_NetFile = Ps_WorkDir & FILE_NET_REN

    LH_Cmd = FreeFile()
    FileOpen(LH_Cmd, LS_NetFile, OpenMode.Binary, OpenAccess.Write)
    'デフォルトは失敗としておく
    LS_DirBuff = "!echo NG > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'サーバの対象ディレクトリへ移動
    LS_DirBuff = "cd " & asFolder & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'ファイル名を指定する場合は、ファイル名とワイルドカードで指定
    '※ワイルドカード"*"を指定しないどんな挙動をするのか不明

    'kn364 From 2.2.5 BD9F Rename動作の修正
    If aiRenFlg = 0 Then
        'kn364 MCMファイルのリネーム
        LS_SearchFile = xFILE.GetFile(asRenameFiles)
        'kn364 ?-SVファイルのリネーム
        LS_RenameFile = xFILE.GetFile(asRenameFiles) & EXT_SV
        LS_DirBuff = "ren " & LS_SearchFile & " " & LS_RenameFile & vbCrLf
    ElseIf aiRenFlg = 1 Then
        'kn364 ?.tmpのリネーム
        LS_SearchFile = xFILE.GetFileName(asRenameFiles) & EXT_TMP   '2.2.4
        LS_RenameFile = xFILE.GetFile(asRenameFiles)
        LS_DirBuff = "ren " & LS_SearchFile & " " & LS_RenameFile & vbCrLf
    End If
    FilePut(LH_Cmd, LS_DirBuff)

    ' The trailing * makes one dir show the old name, if it is still there, together with longer
    ' names that begin with it; for flag 0 the new name is the old name followed by EXT_SV and so
    ' is listed too.
    LS_NameStart = LS_SearchFile & "*"
    LS_DirBuff = "dir " & LS_NameStart & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'ダウンロード成功確認ファイルを生成
    LS_DirBuff = "!echo OK > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    'sftp終了
    LS_DirBuff = "bye" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    FileClose(LH_Cmd)
    LH_Cmd = 0

    LB_Ret = False
    Call Sleep(1000)
    For LI_Retry = 1 To MAX_RETRY

        'PCOMを起動する
        If Not NetCommand(LS_NetFile, True) Then
            LS_ShellErr = "SFTP通信起動に失敗しました"
            GoTo ERR_RTN
        End If

        If (System.IO.File.Exists(LS_ResultFile)) Then
            LB_Ret = True
            Exit For
        Else
            LS_ShellErr = "SFTP接続に失敗しました( " & LI_Retry & "回目)"
            Pf_LogOutput("RenCommand", LS_ShellErr)
            Call Sleep(1000)
        End If

    Next LI_Retry

    ' Only the result file's existence is checked here, never its NG or OK content; whether the
    ' rename worked is judged solely from the listing.
    If LB_Ret = False Then
        Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
    Else
        'kn364 From 2.2.5 Rename確認処理修正(同一ファイル名、thread.sleep 1sec)
        '
        ' ファイル名変更検証(2.2.5) kn364 Upload処理不良修正(ファイルが消える不具合の修正)
        ' 1. 更新ファイル一覧ファイルのDL
        ' 2. ローカルファイル(更新ファイルDL用)を削除
        ' 3. ファイルリストが生成されるまでの待ち合わせ
        ' 4. ローカルファイル(更新ファイルDL用)を削除
        '
        LB_ConfirmOk = True
        ' Up to MAX_RETRY passes. Each pass parses the current FILE_LIST, and each pass but the
        ' last that has not confirmed a listing runs RenCommand_DirRetry to fetch a new one.
        ' Example: if ren fails, batch mode stops before dir, so the first FILE_LIST lacks the
        ' DIRCMD_OK line; the second pass reads a new listing that still shows the old name, and
        ' the call ends with error No.10.
        For LI_RetryFile = 1 To MAX_RETRY
            If LB_ConfirmOk Then
                '１）
                Pf_LogOutput("RenCommand", "ファイルリスト確認 開始(" & LI_RetryFile & " 回目)")

                '２）
                Pf_LogOutput("RenCommand", "ファイルリスト存在チェック")
                LS_DirBuff = Ps_WorkDir & FILE_LIST
                ' A missing list leaves LB_ConfirmOk True, so this pass still goes on to a retry
                ' listing; for flag 0 the No.36 text warns that the server name may already have
                ' changed.
                If Not System.IO.File.Exists(LS_DirBuff) Then
                    Pf_LogOutput("RenCommand", "ファイルリスト存在確認⇒ＮＧ")
                    If aiRenFlg = 0 Then
                        Gs_ErrMsg = "エラーNo.36:センタファイル名変更確認ができませんでした。(変更対象：" & LS_SearchFile & ")" & _
                                    "  ★★ヒカリテックへ連絡してください。センタのファイル名は変更されている可能性があります★★"
                        '※センタファイルをリネームできなかった場合の特例対応
                    Else
                        Gs_ErrMsg = "エラーNo.36:センタファイル名変更確認ができませんでした。もう一度送信してください。"
                    End If
                Else

                    'kn364 From 2.2.5 ファイルリストからのファイルリネーム確認処理
                    'Dir結果から対象ファイルを厳密チェック
                    '①ファイル名がヒットしていることを確認

                    'ファイルリストの確認
                    Pf_LogOutput("RenCommand", "ファイルリストのオープン")
                    If xFILE.FileOpen_Retry(LS_DirBuff, LH_Cmd, 1) = False Then
                        Pf_LogOutput("RenCommand", "ファイルがオープンできませんでした。ファイル名：" & LS_DirBuff)
                        If aiRenFlg = 0 Then
                            Gs_ErrMsg = "エラーNo.36:センタファイル名変更確認ができませんでした。(変更対象：" & LS_SearchFile & ")" & _
                                        "  ★★ヒカリテックへ連絡してください。センタのファイル名は変更されている可能性があります★★"
                            '※センタファイルをリネームできなかった場合の特例対応
                        Else
                            Gs_ErrMsg = "エラーNo.36:センタファイル名変更確認ができませんでした。もう一度送信してください。"
                        End If
                    Else
                        '基本的にローカルファイルのリネーム成功(正確を期す)
                        'ファイルリストのコマンド成功を確認
                        'Listing directory　→　ファイル一覧　終了までのループの判定一貫性が無い恐れあり
                        Pf_LogOutput("RenCommand", "ファイルリスト コマンド成功確認開始")
                        ' Both flags are reset for each listing parsed, so a verdict always comes
                        ' from the latest FILE_LIST.
                        LB_ConfirmStartOK = False
                        LB_RenameOk = True
                        Do While Not EOF(LH_Cmd)
                            LS_DirBuff = LineInput(LH_Cmd)
                            If LB_ConfirmStartOK = False Then
                                ' Lines before the first one that contains DIRCMD_OK are ignored;
                                ' that line and every line after it are checked.
                                If InStr(LS_DirBuff, DIRCMD_OK) <> 0 Then
                                    LB_ConfirmStartOK = True
                                End If
                            End If

                            If LB_ConfirmStartOK Then
                                '1レコードをスペースで分割して項目単位に!!!
                                LV_FileSize = split2(LS_DirBuff, " ")
                                '分割数（要素数）が最低ファイル情報数より多いかチェック
                                If UBound(LV_FileSize) >= enmFile.Size Then
                                    'ファイル名がサーチ対象ファイル名と合っていることをチェック
                                    If InStr(LV_FileSize(enmFile.FileName), LS_SearchFile) Then
                                        ' A substring of equal length is an exact match: with
                                        ' LS_SearchFile "A01.dat", a row named "A01.dat" marks
                                        ' failure, while a longer name that contains it, such as
                                        ' the renamed copy, does not.
                                        If Len(LV_FileSize(enmFile.FileName)) = Len(LS_SearchFile) Then
                                            LB_RenameOk = False
                                            Exit Do
                                        End If
                                    End If
                                End If
                            End If
                        Loop

                        Call FileClose(LH_Cmd)
                        LH_Cmd = 0

                        'ファイルリストの確認
                        If LB_ConfirmStartOK Then
                            Pf_LogOutput("RenCommand", "Dirコマンド成功確認")
                            Pf_LogOutput("RenCommand", "ファイルリスト確認 終了(" & LI_RetryFile & " 回目)")
                            Exit For
                        Else
                            Pf_LogOutput("RenCommand", "Dirコマンドが失敗しています。ファイルリストが取得できていません。")
                            Gs_ErrMsg = "エラーNo.36:センタファイル名変更確認ができませんでした。(変更対象：" & LS_SearchFile & ")" & _
                                        "  ★★ヒカリテックへ連絡してください。センタのファイルを確認してください。★★"
                            ' Waits one second before the next pass fetches a new listing.
                            Call Sleep(1000)
                        End If

                    End If
                End If
            End If

            ' On the last pass with no confirmed listing, control goes to ERR_RTN and keeps the
            ' No.36 message set above.
            If LI_RetryFile < MAX_RETRY Then
                'After確認用の検証処理
                'FTP-Script作成後、Script実行
                'ファイルリスト取得まで待ち合わせループ処理等
                Pf_LogOutput("RenCommand", "名前変更確認リトライします")
                ' A failed re-listing sets LB_ConfirmOk False, so the next pass skips parsing the
                ' old list but still tries to list again.
                If Not RenCommand_DirRetry(asFolder, LS_NameStart) Then
                    Pf_LogOutput("RenCommand", "名前変更確認リトライエラー。ファイルリスト確認不能")
                    LB_ConfirmOk = False
                Else
                    LB_ConfirmOk = True
                End If
            Else
                '検証リトライ5回で異常終了
                GoTo ERR_RTN
            End If
        Next LI_RetryFile

        Pf_LogOutput("RenCommand", "ファイル検索結果確認")
        ' LB_RenameOk is False only when a listing was parsed and still showed the old name.
        If LB_RenameOk = False Then
            LS_ShellErr = "サーバファイル名の変更処理が失敗しました(" & LS_SearchFile & ")"
            Gs_ErrMsg = "エラーNo.10:センタのファイル名が変更できませんでした。"
        Else
            Pf_LogOutput("RenCommand", "リネーム成功")


            If (System.IO.File.Exists(LS_NetFile)) Then
                LB_Ret = xFILE.DelFile_Retry(LS_NetFile)
                If Not LB_Ret Then
                    Pf_LogOutput("RenCommand", "コマンドファイルが削除できませんでした。ファイル名:" & LS_NetFile)
                End If
            End If

            ' LS_FileSize is FILE_LIST here; it is deleted on success along with the script.
            If (System.IO.File.Exists(LS_FileSize)) Then
                LB_Ret = xFILE.DelFile_Retry(LS_FileSize)
                If Not LB_Ret Then
                    Pf_LogOutput("RenCommand", "ファイルリストファイルが削除できませんでした。ファイル名:" & LS_FileSize)
                End If
            End If

            RenCommand = True
            On Error GoTo 0
            Exit Function

        End If

    End If

ERR_RTN:    '     異常終了処理
    If LH_Cmd <> 0 Then
        FileClose(LH_Cmd)
        LH_Cmd = 0
    End If

    If Err.Number <> 0 Then
        LS_Msg = "RenCommand"
        Pf_LogOutput(LS_Msg, "異常終了<" & Err.Number & ">" & Err.Description)
    End If

    If LS_ShellErr <> "" Then
        LS_Msg = "RenCommand"
        Pf_LogOutput(LS_Msg, LS_ShellErr)
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:ファイル名変更コマンド発行処理にてエラーが発生しました。エラー内容：" & LS_ShellErr
        End If
    Else
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:ファイル名変更コマンド発行処理にてエラーが発生しました。"
        End If
    End If

End Function
'kn364 - Rename動作 End

'ファイル名変更時Dirコマンドリトライ処理 kn364 - Rename動作 Start
'
' ファイル名変更検証(2.2.5) kn364 Upload処理不良修正(ファイルが消える不具合の修正)
' 1. 更新ファイル一覧ファイルのDL
' 2. ローカルファイル(更新ファイルDL用)を削除
' 3. SFTPコマンドセットの作成
' 4. Dirコマンドセット(Before tmpファイルDir)作成
' 5. 処理済みチェックファイルの作成
' 6. FTP-Scriptの作成
' 7. クライアントプログラムの起動
' 8. メイン処理の存在チェック
' 9. FTP-Scriptの実行結果チェック
'
Public Function RenCommand_DirRetry(ByRef asFolder As String, ByRef asDirFile As String) As Boolean
    ' Re-runs only the dir part of the rename check, cd asFolder and then dir asDirFile, with
    ' output captured in FILE_LIST, writing to the same script file as DirCommand. LB_FileListOK
    ' turns True only once the result file reads something other than NG, and the error path
    ' returns it still False. Unlike the other commands, there is no one-second pause before the
    ' first attempt, and the script file is left in place.
    Dim LI_Retry As Long
    Dim LS_ShellErr As String
    Dim LS_FileSize As String
    Dim LS_ResultFile As String
    Dim LS_NetFile As String
    Dim LH_Cmd As Short
    Dim LS_DirBuff As String
    Dim LB_Ret As Boolean
    Dim LB_FileListOK As Boolean

    RenCommand_DirRetry = False
    LB_FileListOK = False
    On Error GoTo ERR_RTN

    Pf_LogOutput("RenCommand_DirRetry", "処理開始")
    System.Windows.Forms.Application.DoEvents()

    '１）
    '処理済みファイルを削除
    LS_FileSize = Ps_WorkDir & FILE_LIST
    If (System.IO.File.Exists(LS_FileSize)) Then
        LB_Ret = xFILE.DelFile_Retry(LS_FileSize)
        If Not LB_Ret Then
            LS_ShellErr = "PCのファイルが削除できませんでした。ファイル名:" & LS_FileSize
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & LS_FileSize
            GoTo ERR_RTN
        End If
    End If

    '２）ファイル一覧表示情報ファイルを生成
    LS_ResultFile = Ps_WorkDir & FILE_RET
    If (System.IO.File.Exists(LS_ResultFile)) Then
        LB_Ret = xFILE.DelFile_Retry(LS_ResultFile)
        If Not LB_Ret Then
            LS_ShellErr = "PCのファイルが削除できませんでした。ファイル名:" & LS_ResultFile
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & LS_ResultFile
            GoTo ERR_RTN
        End If
    End If

    '3）SFTPコマンドセットの作成

    LS_NetFile = Ps_WorkDir & FILE_NET_DIR

    LH_Cmd = FreeFile()
    FileOpen(LH_Cmd, LS_NetFile, OpenMode.Binary, OpenAccess.Write)
    'デフォルトは失敗としておく
    LS_DirBuff = "!echo NG > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'サーバの対象ディレクトリへ移動
    LS_DirBuff = "cd " & asFolder & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'ファイル名を指定する場合は、ファイル名とワイルドカードで指定
    '※ワイルドカード"*"を指定しないどんな挙動をするのか不明
    LS_DirBuff = "dir " & asDirFile & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'ダウンロード成功確認ファイルを生成
    LS_DirBuff = "!echo OK > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    'sftp終了
    LS_DirBuff = "bye" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    FileClose(LH_Cmd)
    LH_Cmd = 0

    Pf_LogOutput("RenCommand_DirRetry", "コマンドファイルの作成終了")

    LB_Ret = False
    ' The retry rule is the same as in the other commands: a failed start ends the call, and a
    ' missing result file is retried after one second.
    For LI_Retry = 1 To MAX_RETRY

        'PCOMを起動する
        If Not NetCommand(LS_NetFile, True) Then
            LS_ShellErr = "SFTP通信起動に失敗しました"
            GoTo ERR_RTN
        End If

        If (System.IO.File.Exists(LS_ResultFile)) Then
            LB_Ret = True
            Exit For
        Else
            LS_ShellErr = "SFTP接続に失敗しました( " & LI_Retry & "回目)"
            Pf_LogOutput("RenCommand_DirRetry", LS_ShellErr)
            Call Sleep(1000)
        End If

    Next LI_Retry

    If LB_Ret = False Then
        Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
    Else
        Pf_LogOutput("RenCommand_DirRetry", "SFTP状態ファイル確認")
        If xFILE.FileOpen_Retry(LS_ResultFile, LH_Cmd, 1) = False Then
            LS_ShellErr = "ファイルがオープンできませんでした。ファイル名：" & LS_ResultFile
            Gs_ErrMsg = "エラーNo.37:ファイルのオープンができませんでした。ファイル名：" & LS_ResultFile
            LH_Cmd = 0
        Else
            '行読み込み
            LS_DirBuff = LineInput(LH_Cmd)
            If Trim(LS_DirBuff) = "NG" Then
                LS_ShellErr = "SFTPサーバリストコマンドに失敗しました。"
                Gs_ErrMsg = "エラーNo.08:センタのファイル一覧取得処理が失敗しました。"
            Else
                Call FileClose(LH_Cmd)
                ' The handle is zeroed after closing so that ERR_RTN cannot close it a second
                ' time.
                LH_Cmd = 0

                On Error GoTo 0
                LB_FileListOK = True
                Pf_LogOutput("RenCommand_DirRetry", "処理終了")
                RenCommand_DirRetry = LB_FileListOK
                Exit Function

            End If

        End If
    End If

ERR_RTN:    '     異常終了処理

    If LH_Cmd <> 0 Then
        FileClose(LH_Cmd)
        LH_Cmd = 0
    End If

    If Err.Number <> 0 Then
        Pf_LogOutput("RenCommand_DirRetry", "異常終了<" & Err.Number & ">" & Err.Description)
    End If

    If LS_ShellErr <> "" Then
        Pf_LogOutput("RenCommand_DirRetry", LS_ShellErr)
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:ファイル一覧コマンド発行処理にてエラーが発生しました。エラー内容：" & LS_ShellErr
        End If
    Else
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:ファイル一覧コマンド発行処理にてエラーが発生しました。"
        End If
    End If
    ' Every path through ERR_RTN returns False, because LB_FileListOK is set True only just before
    ' the normal exit.
    RenCommand_DirRetry = LB_FileListOK
End Function
'kn364 with Rename動作 End

Public Function DelCommand(ByRef asFolder As String, ByRef asDelFileNm As String) As Boolean
    ' Deletes asDelFileNm in asFolder with PSFTP's del command, with the session output also
    ' redirected into FILE_LIST. Success again means the result file's first line is not NG; if
    ' del fails, batch mode stops before the OK line and the call ends with error No.12.
    Dim LI_Retry As Long
    Dim LS_ShellErr As String
    Dim LS_Msg As String
    Dim LS_FileSize As String
    Dim LS_ResultFile As String
    Dim LS_NetFile As String
    Dim LH_Cmd As Short
    Dim LS_DirBuff As String
    Dim LB_Ret As Boolean

    DelCommand = False

    On Error GoTo ERR_RTN

    System.Windows.Forms.Application.DoEvents()

    '処理済みファイルを削除
    LS_FileSize = Ps_WorkDir & FILE_LIST
    ' Both FILE_LIST and the result file are cleared first, as in DirCommand.
    If (System.IO.File.Exists(LS_FileSize)) Then
        LB_Ret = xFILE.DelFile_Retry(LS_FileSize)
        If Not LB_Ret Then
            LS_ShellErr = "PCのファイルが削除できませんでした。ファイル名:" & LS_FileSize
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & LS_FileSize
            GoTo ERR_RTN
        End If
    End If

    LS_ResultFile = Ps_WorkDir & FILE_RET
    If (System.IO.File.Exists(LS_ResultFile)) Then
        LB_Ret = xFILE.DelFile_Retry(LS_ResultFile)
        If Not LB_Ret Then
            LS_ShellErr = "PCのファイルが削除できませんでした。ファイル名:" & LS_ResultFile
            Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & LS_ResultFile
            GoTo ERR_RTN
        End If
    End If

    '２）ファイル削除情報ファイルを生成
    LS_NetFile = Ps_WorkDir & FILE_NET_DEL

    LH_Cmd = FreeFile()
    FileOpen(LH_Cmd, LS_NetFile, OpenMode.Binary, OpenAccess.Write)
    'デフォルトは失敗としておく
    LS_DirBuff = "!echo NG > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    'サーバの対象ディレクトリへ移動
    LS_DirBuff = "cd " & asFolder & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    LS_DirBuff = "del " & asDelFileNm & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)
    '削除成功確認ファイルを生成
    LS_DirBuff = "!echo OK > """ & LS_ResultFile & """" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    'sftp終了
    LS_DirBuff = "bye" & vbCrLf
    FilePut(LH_Cmd, LS_DirBuff)

    FileClose(LH_Cmd)
    LH_Cmd = 0

    LB_Ret = False
    Call Sleep(1000)
    For LI_Retry = 1 To MAX_RETRY

        'PCOMを起動する
        If Not NetCommand(LS_NetFile, True) Then
            LS_ShellErr = "SFTP通信起動に失敗しました"
            GoTo ERR_RTN
        End If

        If (System.IO.File.Exists(LS_ResultFile)) Then
            LB_Ret = True
            Exit For
        Else
            LS_ShellErr = "SFTP接続に失敗しました( " & LI_Retry & "回目)"
            Pf_LogOutput("DelCommand", LS_ShellErr)
            Call Sleep(1000)
        End If

    Next LI_Retry

    If LB_Ret = False Then
        Gs_ErrMsg = "エラーNo.06:センタへ接続できませんでした。"
    Else
        Pf_LogOutput("DelCommand", "SFTP状態ファイル確認")
        ' The result file is opened directly rather than through FileOpen_Retry, so a file that
        ' cannot be opened raises an error that is handled at ERR_RTN.
        LH_Cmd = FreeFile()
        FileOpen(LH_Cmd, LS_ResultFile, OpenMode.Binary, OpenAccess.Read)
        '行読み込み
        LS_DirBuff = LineInput(LH_Cmd)
        If Trim(LS_DirBuff) = "NG" Then
            LS_ShellErr = "SFTPサーバファイル削除コマンドに失敗しました。"
            Gs_ErrMsg = "エラーNo.12:センタのファイル削除処理が失敗しました。"
        Else
            Call FileClose(LH_Cmd)

            If System.IO.File.Exists(LS_NetFile) Then
                LB_Ret = xFILE.DelFile_Retry(LS_NetFile)
                If Not LB_Ret Then
                    Pf_LogOutput("DelCommand", "コマンドファイルが削除できませんでした。ファイル名:" & LS_NetFile)
                End If
            End If
            DelCommand = True
            On Error GoTo 0
            Exit Function

        End If
    End If

ERR_RTN:    '     異常終了処理
    If LH_Cmd <> 0 Then
        FileClose(LH_Cmd)
        LH_Cmd = 0
    End If

    If Err.Number <> 0 Then
        LS_Msg = "DelCommand"
        Pf_LogOutput(LS_Msg, "異常終了<" & Err.Number & ">" & Err.Description)
    End If

    If LS_ShellErr <> "" Then
        LS_Msg = "DelCommand"
        Pf_LogOutput(LS_Msg, LS_ShellErr)
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:ファイル削除コマンド発行処理にてエラーが発生しました。エラー内容：" & LS_ShellErr
        End If
    Else
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:ファイル削除コマンド発行処理にてエラーが発生しました。"
        End If
    End If

End Function

'サーバのファイル一覧を取得し、指定されたサーチ文字列に該当するファイルの
'ファイル名とファイルサイズをリストにて返却する。
Public Function CreateFileList(ByRef rvFileList As Object, ByVal rSearchFile As String) As Boolean
    ' Parses the FILE_LIST left by DirCommand into rvFileList. Slot 0 stays empty and slots 1
    ' onward each hold one split2 row indexed by enmFile, which is the shape GetCommand reads from
    ' index 1. Parsing starts at the first line containing DIRCMD_OK, and each later row with
    ' enough fields must match rSearchFile and have a numeric size, or the whole call fails with
    ' No.14. A listing with no marker line fails with No.38, while a marker with no rows gives a
    ' list holding only slot 0.
    Dim LH_Cmd As Short
    Dim LI_Pos As Integer
    Dim LS_Buff As String
    Dim LS_FileSize As String
    Dim LS_ShellErr As String
    Dim LS_Msg As String
    Dim LV_FileSize As Object

    Dim vSplitSrcFiles As Object
    Dim strSrcFile As String
    Dim i As Integer
    Dim j As Integer

    Dim LB_DirInfoStart As Boolean  '2.2.3
    Dim LB_FlgConfirm As Boolean

    ' Element 0 is never filled; i counts the accepted rows, and each ReDim Preserve grows the
    ' array by one.
    Dim LV_FileInfoList(0) As Object

    CreateFileList = False

    On Error GoTo ERR_RTN

    'サーバより取得されたファイルリストをファイルをオープン
    LS_FileSize = Ps_WorkDir & FILE_LIST
    ' No listing file means DirCommand did not run or did not finish, so nothing here can be
    ' parsed.
    If Not (System.IO.File.Exists(LS_FileSize)) Then
        LS_ShellErr = "ファイルリストが存在しません"
        Gs_ErrMsg = "エラーNo.13:センタから取得したファイルリストが存在しません。ファイル名：" & LS_FileSize
        GoTo ERR_RTN
    End If

    ' "ABC*.dat" splits into "ABC" and ".dat", pieces that must appear in the file name in that
    ' order.
    vSplitSrcFiles = Split(rSearchFile, "*")        'サーチ文字列を"*"でばらし、ファイル名とのチェックを行う

    i = 0
    If Not xFILE.FileOpen_Retry(LS_FileSize, LH_Cmd, 1) Then
        LS_ShellErr = "ファイルがオープンできませんでした。ファイル名：" & LS_FileSize
        Gs_ErrMsg = "エラーNo.37:ファイルのオープンができませんでした。ファイル名：" & LS_FileSize
        LH_Cmd = 0
    Else

        LB_DirInfoStart = False                                     '2.2.3
        Do While Not EOF(LH_Cmd)
            'ファイル一覧ファイルを1行づつ読み込む
            LS_Buff = LineInput(LH_Cmd)
            If LB_DirInfoStart = False Then
                'kn364 "Dir Result start判定"ワード不一致(kn364 Data Species Ndef)
                If InStr(LS_Buff, DIRCMD_OK) <> 0 Then
                    LB_DirInfoStart = True
                End If
            End If

            If LB_DirInfoStart Then
                '1レコードをスペースで分割して項目単位に!!!
                LV_FileSize = split2(LS_Buff, " ")
                '分割数（要素数）が最低ファイル情報数より多いかチェック
                '2.2.4
                If UBound(LV_FileSize) >= enmFile.Size Then
                    'Linuxサーバの場合、ディレクトリ情報もファイル一覧に出力されるが
                    'ディレクトリ情報を除き、ファイルに関する情報のみを処理対象する。
                    'ディレクトリ情報の場合は、１つ目の文字列は「d」となる
                    'Linuxサーバではヒット可能性が有るのはファイルのみであるため
                    'ファイル情報でないと判断する為にディレクトリ情報チェック追加
                    If Mid(LS_Buff, 1, 1) = "d" Then
                        ' Directory rows begin with d in the long listing and are skipped rather
                        ' than rejected.
                        GoTo CONTINUE_NEXT
                    End If

                    'ファイルリストのファイルがサーチ文字列と合ってるかをチェック
                    '   例)サーチ対象文字列:"*.*"としてサーバよりサーチした場合に
                    '   "*"とは一致しない、"."を含まないファイルが無いなら比較終了
                    '   ファイルリスト内に"."を含まない ファイルが存在する場合、
                    '   先に全てのファイルが取得出来てしまう為、このような対応によりコントロール
                    '   する必要あり
                    'あとはファイル明示指定が可能な場合、ファイル名変更時に以下対応
                    'で新旧どちらかのファイルがサーチ可能である事が望まれる
                    '1.ファイル名変更前に、変更予定ファイル名でサーチする。
                    'サーバにファイルが存在している場合は復活
                    '2.ファイル名変更後に、変更後ファイル名でサーチする
                    '3.存在していれば正常終了

                    ' 以下の何れかの場合、対象ファイルとしてリストに保持
                    '* センタコマンド=削除 時はどのサーチ文字列時もリストに保持
                    '* 以下が含まれていない場合
                    ' -SV   : 退避ファイル対策
                    ' .tmp  : 一時ファイル対策

                    'サーバーファイル一覧用の情報テーブルを作成する
                    LB_FlgConfirm = True
                    ' With * or *.*, every name passes the pattern test; outside the delete
                    ' process, names containing EXT_SV or whose last four characters equal EXT_TMP
                    ' are left out of the list.
                    If rSearchFile = "*.*" Or rSearchFile = "*" Then
                        '2.2.6 ファイル名を変更して取得するケースの対応
                        If Arg_ProcID <> "削除" Then
                            If InStr(LV_FileSize(enmFile.FileName), EXT_SV) <> 0 Or Right(LV_FileSize(enmFile.FileName), 4) = EXT_TMP Then
                                GoTo CONTINUE_NEXT
                            End If
                        End If
                        LB_FlgConfirm = True
                    Else
                        ' Each piece must be found at or after the character following the
                        ' previous hit. For "ABC*.dat" and "ABC_01.dat", "ABC" is found at 1, then
                        ' ".dat" is found from position 2 at 7, so the row matches; for
                        ' "XABC.dat", the first piece is at 2 rather than 1, so the row fails.
                        j = 1
                        For Each strSrcFile In vSplitSrcFiles
                            LI_Pos = InStr(j, LV_FileSize(enmFile.FileName), strSrcFile)
                            If j = 1 And LI_Pos <> 1 Then
                                ' A first piece that starts with "." does not have to sit at
                                ' position 1.
                                If Mid(strSrcFile, 1, 1) <> "." Then
                                    LB_FlgConfirm = False
                                    Exit For        'kn364 Add ファイル名を比較する場合で違った場合にループを抜けるように修正
                                End If
                            Else
                                If LI_Pos = 0 Then
                                    LB_FlgConfirm = False
                                    Exit For        'kn364 Add ファイル名を比較する場合で違った場合にループを抜けるように修正
                                End If
                            End If
                            j = LI_Pos + 1
                        Next
                    End If

                    ' A single row that fails the pattern or has a non-numeric size rejects the
                    ' whole listing, not just that row.
                    If LB_FlgConfirm = False Or Not IsNumeric(LV_FileSize(enmFile.Size)) Then
                        LS_ShellErr = "ファイルリスト内容が不正です。ファイル名：" & LS_FileSize
                        Gs_ErrMsg = "エラーNo.14:センタから取得したファイルリスト内容が不正です。ファイル名：" & LS_FileSize
                        Call FileClose(LH_Cmd)
                        GoTo ERR_RTN
                    End If

                    i = i + 1
                    ReDim Preserve LV_FileInfoList(i)
                    LV_FileInfoList(i) = LV_FileSize
                End If
            End If
CONTINUE_NEXT:
        Loop

        Call FileClose(LH_Cmd)
        LH_Cmd = 0

        If LB_DirInfoStart = False Then
            LS_ShellErr = "Dirコマンドが失敗しています。ファイルリストが取得できていません。ファイル名：" & LS_FileSize
            Gs_ErrMsg = "エラーNo.38:Dirコマンドが失敗しています。ファイルリストが取得できていません。ファイル名：" & LS_FileSize
            GoTo ERR_RTN
        Else
            ' Clone copies only the outer array; the row arrays inside it are shared with the
            ' copy.
            rvFileList = LV_FileInfoList.Clone()
            System.Windows.Forms.Application.DoEvents()
            On Error GoTo 0

            CreateFileList = True
            Exit Function

        End If
    End If

ERR_RTN:    '     異常終了処理

    If LH_Cmd <> 0 Then
        FileClose(LH_Cmd)
        LH_Cmd = 0
    End If

    If Err.Number <> 0 Then
        LS_Msg = "CreateFileList"
        Pf_LogOutput(LS_Msg, "異常終了<" & Err.Number & ">" & Err.Description)
    End If

    If LS_ShellErr <> "" Then
        LS_Msg = "CreateFileList"
        Pf_LogOutput(LS_Msg, LS_ShellErr)
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:ファイルリスト生成処理にてエラーが発生しました。エラー内容：" & LS_ShellErr
        End If
    Else
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:ファイルリスト生成処理にてエラーが発生しました。"
        End If
    End If

End Function

    ''' <summary>
    ''' Splits on strDelimiter but treats a run of delimiters as one, which fits the space-padded
    ''' columns of a long listing: "a  b" gives "a" and "b". A trailing delimiter leaves an empty
    ''' last element ("a " gives "a" and ""), and a leading one leaves an empty first element. The
    ''' run is skipped one character at a time, so the collapsing holds for a one-character
    ''' delimiter such as the space both callers pass.
    ''' </summary>
    Private Function split2(ByVal strSrc As String, ByVal strDelimiter As String) As String()
        Dim result() As String
        Dim pos As Integer
        Dim s As Integer
        Dim startPos As Integer
        s = 0
        startPos = 1

        Do
            pos = InStr(startPos, strSrc, strDelimiter)
            ' The array is grown before each token is stored, so the input always yields at least
            ' one element, even when no delimiter is found.
            ReDim Preserve result(s)

            If pos = 0 Then
                result(s) = Mid(strSrc, startPos)
            Else
                result(s) = Mid(strSrc, startPos, pos - startPos)
                s = s + 1
                startPos = pos + 1
                ' Steps past any further delimiters right after a match, so the next token starts
                ' at the first character that is not a delimiter.
                Do While Mid(strSrc, startPos, 1) = strDelimiter
                    startPos = startPos + 1
                Loop
            End If
        Loop While pos <> 0

        split2 = result

    End Function

End Class
