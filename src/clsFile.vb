Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Management
Friend Class clsFile
	
	'=============================================================================
	'プロセス終了監視用定数定義
	Private Const SYNCHRONIZE As Integer = &H100000
	Private Const INFINITE As Integer = &H927C0
	Private Const WAIT_TIMEOUT As Integer = &H102
	'=============================================================================
    Private Const LOOPCNT As Short = 10
    Private Const WAITCNT As Short = 1000

    Private Ps_LogFile As String
    Private Ps_LogFlg As String

    '=============================================================================
    '関数名 : ReadIni
    '機　能 : iniファイルから指定セクション、指定キーの値を読み込み
    '
    '引　数 : ARG1 - R - iniファイルパス
    '         ARG2 - R - セクション名
    '         ARG3 - R - キー名
    '         ARG4 - R - デフォルト値 OPTIONAL
    '
    '戻り値 : 読み込んだ値
    '
    '機能説明　-　
    '
    '備　考 : 
    '=============================================================================
    Public Function ReadIni(ByVal asFilePath As String, ByVal asSecName As String, ByVal asKeyName As String, Optional ByRef asDefault As String = "") As String

        Dim liRet As Integer
        Dim lsBuf As String = Space(256)

        ' nSize 255 leaves room for the terminating null in the 256-character buffer, so values
        ' longer than 254 characters come back cut short.
        liRet = GetPrivateProfileString(asSecName, asKeyName, asDefault, lsBuf, 255, asFilePath)
        ' A return of 0 means an empty value, or a missing key with an empty default, and
        ' asDefault is returned.
        If liRet > 0 Then
            If InStr(lsBuf, vbNullChar) > 0 Then
                ' The API also copies a non-empty default into the buffer for a missing key, so
                ' defaults are returned through this branch too.
                Return Left(lsBuf, InStr(lsBuf, vbNullChar) - 1)
            Else
                Return ""
            End If
        Else
            Return asDefault
        End If

    End Function

    '=============================================================================
    '関数名 : WriteIni
    '機　能 : iniファイルの指定セクション、指定キーに値の書き込み
    '
    '引　数 : ARG1 - R - iniファイルパス
    '         ARG2 - R - セクション名
    '         ARG3 - R - キー名
    '         ARG4 - R - 書き込む値
    '
    '戻り値 : True=正常 False=異常
    '
    '機能説明　-　
    '
    '備　考 : 
    '=============================================================================
    Public Function WriteIni(ByVal asFilePath As String, ByVal asSecName As String, ByVal asKeyName As String, ByRef asValue As String) As Boolean

        Dim liRet As Integer = WritePrivateProfileString(asSecName, asKeyName, asValue, asFilePath)
        ' A nonzero result from WritePrivateProfileString means the value was written.
        Return liRet <> 0

    End Function

    '=============================================================================
    '関数名 : WaitShell
    '機　能 : シェルコマンド実行(シェルの終了を待つ)
    '
    '引　数 : ARG1 - R - 実行コマンド
    '         ARG2 - R - ウィンドウ状態 OPTIONAL
    '
    '戻り値 : 0=正常 1=タイムアウト 2=異常
    '
    '機能説明　-　(1)
    '
    '備　考 : 
    '=============================================================================
    Public Function WaitShell(ByRef asCommand As String, Optional ByRef aiWindowStyle As VB.AppWinStyle = VB.AppWinStyle.MinimizedNoFocus) As Integer

        Dim liShell As Integer
        Dim liShellParent As Integer
        Dim liRet As Integer
        Dim liRetCd As Integer

        ' Stays 2 when Shell, OpenProcess or the wait throws, because the jump skips the checks
        ' below.
        liRetCd = 2
        Try
            'コマンド実行
            liShell = Shell(asCommand, aiWindowStyle, False, -1)
            'リターンコードチェック
            liShellParent = OpenProcess(SYNCHRONIZE, 0, liShell)
            ' Waits at most Gi_INI_TimeOut milliseconds. 0 means the process ended, WAIT_TIMEOUT
            ' means the limit passed, and any other value leaves return code 2.
            liRet = WaitForSingleObject(liShellParent, mdl_common.Gi_INI_TimeOut)

        Catch ex As Exception
            '例外
            GoTo WaitShell_Exit
        End Try
        '**** 201111追加 start
        If liRet <> 0 Then
            If liRet = WAIT_TIMEOUT Then
                liRetCd = 1
                ' ----- 正常にPSFTP.EXEの終了が確認できない場合は、強制終了 2011/3/1 -----
                Try
                    Dim objMO As ManagementObjectSearcher = _
                        New ManagementObjectSearcher("SELECT * FROM Win32_Process Where Name = 'PSFTP.EXE'")
                    Dim objMOC As ManagementObjectCollection = objMO.Get()
                    Dim objMObj As ManagementObject
                    Dim objP As Process

                    For Each objMObj In objMOC
                        ' Only a PSFTP.EXE whose parent is the process started above is ended, so
                        ' PSFTP.EXE instances started by other programs keep running. The started
                        ' process itself is not killed here.
                        If liShell = objMObj.Item("ParentProcessId") Then
                            objP = Process.GetProcessById(objMObj.Item("ProcessID"))
                            objP.Kill()
                            objP.Dispose()
                            ' Only the first matching child is ended.
                            Exit For
                        End If
                        objMObj.Dispose()
                    Next

                    objMOC.Dispose()
                    objMO.Dispose()
                Catch ex As Exception
                    ' A failed search or kill still returns 1, and the handle is closed below
                    ' either way.
                    Pf_LogOutput("WaitShell", "PSFTP.EXE 強制終了失敗")
                End Try

            End If
            ' The handle is closed on timeout as well, so each OpenProcess gets one CloseHandle in
            ' both outcomes.
            liRet = CloseHandle(liShellParent)
        Else
            liRet = CloseHandle(liShellParent) '**** 201111追加
            liRetCd = 0
        End If
WaitShell_Exit:
        WaitShell = liRetCd

    End Function

    '=============================================================================
    '関数名 : GetDir
    '機　能 : フルパスから親フォルダ-正式ファイル名取得
    '
    '引　数 : ARG1 - R - ファイルパス
    '         ARG2 - R - オプション（０：ディレクトリ名のみ １：最後に区切り文字付加） OPTIONAL
    '
    '戻り値 : 変換後文字列（値がない場合は="")
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function GetDir(ByRef asFilePath As String, Optional ByRef asOpt As Short = 0) As String

        ' The InStrRev result goes into a Short, so paths over 32767 characters raise an overflow.
        Dim liDel As Short
        '初期化
        GetDir = ""

        '引数チェック
        liDel = InStrRev(asFilePath, "\")
        ' Example: C:\a\b.txt gives C:\a, or C:\a\ with asOpt = 1. A path without a backslash is
        ' returned whole, as if it were the folder.
        If liDel = 0 Then
            GetDir = asFilePath
        Else
            GetDir = Mid(asFilePath, 1, liDel - 1)
        End If

        '最後に区切り文字付加
        If asOpt = 1 Then GetDir = GetDir & "\"

    End Function

    '=============================================================================
    '関数名 : GetParentDir
    '機　能 : フルパスから一つ上のディレクトリを取得
    '
    '引　数 : ARG1 - R - ファイルパス
    '         ARG2 - R - オプション（０：ディレクトリ名のみ １：最後に区切り文字付加） OPTIONAL
    '
    '戻り値 : 変換後文字列（値がない場合は="")
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function GetParentDir(ByRef asFilePath As String, Optional ByRef asOpt As Short = 0) As String

        Dim liDel As Short
        '初期化
        GetParentDir = GetDir(asFilePath, 0)

        '引数チェック
        liDel = InStrRev(GetParentDir, "\")
        If liDel = 0 Then
            GetParentDir = GetParentDir
        Else
            ' Example: C:\a\b\c.txt gives C:\a. For C:\a.txt only C: remains and is returned
            ' unchanged.
            GetParentDir = Mid(GetParentDir, 1, liDel - 1)
        End If

        '最後に区切り文字付加
        If asOpt = 1 Then GetParentDir = GetParentDir & "\"

    End Function

    '=============================================================================
    '関数名 : GetFile
    '機　能 : フルパスから正式ファイル名取得
    '
    '引　数 : ARG1 - R - フルパス
    '
    '戻り値 : 変換後文字列（値がない場合は="")
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function GetFile(ByRef asFilePath As String) As String

        Dim liDel As Short
        '初期化
        GetFile = ""

        '引数チェック
        liDel = InStrRev(asFilePath, "\")
        If liDel = 0 Then
            GetFile = asFilePath
        Else
            ' Example: C:\a\b.txt gives b.txt. A path without a backslash is returned whole.
            GetFile = Mid(asFilePath, liDel + 1)
        End If

    End Function

    '=============================================================================
    '関数名 : GetExt
    '機　能 : フルパスから拡張子取得
    '
    '引　数 : ARG1 - R - フルパス
    '
    '戻り値 : 変換後文字列（値がない場合は="")
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function GetExt(ByRef asFilePath As String) As String

        Dim liDel As Short
        Dim lsWork As String
        '初期化
        GetExt = ""

        '引数チェック
        liDel = InStrRev(asFilePath, "\")
        If liDel = 0 Then
            lsWork = asFilePath
        Else
            lsWork = Mid(asFilePath, liDel + 1)
        End If

        '拡張子取得
        liDel = InStrRev(lsWork, ".")
        ' Only the file part is searched, so dots in folder names are ignored. With no dot, ""
        ' is returned.
        If liDel = 0 Then
            GetExt = ""
        Else
            ' Example: C:\a\b.tar.gz gives gz.
            GetExt = Mid(lsWork, liDel + 1)
        End If

    End Function

    '=============================================================================
    '関数名 : GetFileName
    '機　能 : フルパスから正式ファイル名取得（拡張子を抜いた状態）
    '
    '引　数 : ARG1 - R - フルパス
    '
    '戻り値 : 変換後文字列（値がない場合は="")
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function GetFileName(ByRef asFilePath As String) As String

        Dim liDel As Short
        Dim lsWork As String
        '初期化
        GetFileName = ""

        '引数チェック
        liDel = InStrRev(asFilePath, "\")
        If liDel = 0 Then
            lsWork = asFilePath
        Else
            lsWork = Mid(asFilePath, liDel + 1)
        End If

        '拡張子取得
        liDel = InStrRev(lsWork, ".")
        If liDel = 0 Then
            GetFileName = lsWork
        Else
            ' Example: b.tar.gz gives b.tar. A name without a dot is returned whole.
            GetFileName = Mid(lsWork, 1, liDel - 1)
        End If

    End Function

    '=============================================================================
    '関数名 : CopyFile
    '機　能 : ファイルコピー
    '
    '引　数 : ARG1 - R - フルパス(コピー元)
    '         ARG2 - R - フルパス(コピー先)
    '
    '戻り値 : 0=正常 1=ファイルがない -1=コピーエラー
    '
    '機能説明　-　(1)
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function CopyFile(ByRef asFilePath As String, ByRef asCopyPath As String) As Short

        Dim liIndex As Short
        Dim liRet As Short

        liRet = -1

        'ファイル確認(コピー元)
        If File.Exists(asFilePath) = False Then CopyFile = 1 : Exit Function

        On Error GoTo CopyFile_ERR
        ' Errors from FileCopy jump to CopyFile_ERR and return -1. A missing source has already
        ' returned 1 before any copy.
        Do Until liIndex >= LOOPCNT

            'コピー
            FileCopy(asFilePath, asCopyPath)

            'ファイル確認(コピー先)
            For liIndex = 0 To WAITCNT
                ' The copy is confirmed by polling for the destination up to 1001 times. DoEvents
                ' keeps UI messages flowing meanwhile.
                System.Windows.Forms.Application.DoEvents()
                If File.Exists(asCopyPath) Then CopyFile = 0 : Exit Function
            Next

        Loop
CopyFile_ERR:
        On Error GoTo 0

        '正常にコピーできず
        CopyFile = liRet

    End Function

    '=============================================================================
    '関数名 : DelFile
    '機　能 : ファイル削除
    '
    '引　数 : ARG1 - R - フルパス
    '
    '戻り値 : 0=正常 1=ファイルがない -1=削除エラー
    '
    '機能説明　-　(1)
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function DelFile(ByRef asFilePath As String) As Short

        Dim liIndex As Short
        Dim liRet As Short

        ' A missing file returns 1, not 0, so callers that only test for -1 treat it as done.
        liRet = -1

        'ファイル確認
        If File.Exists(asFilePath) = False Then liRet = 1 : System.Windows.Forms.Application.DoEvents() : DelFile = liRet : Exit Function

        On Error GoTo DelFile_ERR
        Do Until liIndex >= LOOPCNT

            'ファイル削除
            Kill(asFilePath)

            '削除確認
            For liIndex = 0 To WAITCNT
                ' Deletion is confirmed by polling up to 1001 times with DoEvents between checks.
                System.Windows.Forms.Application.DoEvents()
                If File.Exists(asFilePath) = False Then
                    liRet = 0 : System.Windows.Forms.Application.DoEvents()
                    DelFile = liRet
                    Exit Function
                End If
            Next

        Loop
DelFile_ERR:
        On Error GoTo 0

        '正常に削除できず
        System.Windows.Forms.Application.DoEvents()
        DelFile = liRet

    End Function

    '=============================================================================
    '関数名 : DelFile_Retry
    '機　能 : ファイル削除(10回リトライ）
    '
    '引　数 : ARG1 - R - フルパス
    '
    '戻り値 : True=正常(ファイルがない場合も含む) False=削除エラー
    '
    '機能説明　-　(1)
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function DelFile_Retry(ByRef asFilePath As String) As Boolean

        Dim bRet As Boolean
        Dim bRtnFlg As Boolean

        bRtnFlg = False

        'ファイル確認
        If File.Exists(asFilePath) = False Then
            bRtnFlg = True
            System.Windows.Forms.Application.DoEvents()

        Else
            bRet = False

            ' Up to 10 tries, each failure followed by a 1 second Sleep that blocks the thread, so
            ' the worst case is about 10 seconds. A missing file counts as success.
            For liIndex As Short = 1 To 10
                'ファイル削除
                Try
                    ' An exception and a file still present after Delete both count as one failed
                    ' attempt and are logged with the attempt number.
                    System.IO.File.Delete(asFilePath)
                    System.Windows.Forms.Application.DoEvents()

                    '削除確認
                    If File.Exists(asFilePath) = False Then
                        bRet = True
                        Exit For
                    Else
                        'ファイル削除失敗(リトライ）ログ出力 
                        '-------------------------------
                        Pf_LogOutput("DelFile_Retry", asFilePath & "の削除失敗(" & liIndex & "回目)")
                        'Sleep 1秒ウェイト
                        '-------------------------------
                        Sleep(1000)

                    End If

                Catch expw As Exception
                    'ファイル削除失敗(リトライ）ログ出力
                    '-------------------------------
                    Pf_LogOutput("DelFile_Retry", asFilePath & "の削除失敗(" & liIndex & "回目)")
                    'Sleep 1秒ウェイト
                    '-------------------------------
                    Sleep(1000)
                End Try
            Next

            'ファイル削除されたか
            If bRet = True Then
                bRtnFlg = True
            End If
        End If

        DelFile_Retry = bRtnFlg


    End Function

    '=============================================================================
    '関数名 : MkeDir
    '機　能 : ディレクトリ作成
    '
    '引　数 : ARG1 - R - フルパス
    '
    '戻り値 : 0=正常 -1=ディレクトリなし
    '
    '機能説明　-　(1)
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function MkeDir(ByRef asDirPath As String) As Short

        Dim liIndex As Short
        Dim liRet As Short

        liRet = -1

        '「あるか」
        If Directory.Exists(asDirPath) = True Then MkeDir = 0 : Exit Function

        '「ないか」
        On Error GoTo MkeDir_ERR
        Do Until liIndex >= LOOPCNT

            'ディレクトリ作成
            MkDir(asDirPath)

            'チェック
            For liIndex = 0 To WAITCNT
                System.Windows.Forms.Application.DoEvents()
                ' An existing folder has already returned 0, and errors from MkDir return -1
                ' through MkeDir_ERR.
                If Directory.Exists(asDirPath) = True Then MkeDir = 0 : Exit Function
            Next

        Loop
MkeDir_ERR:
        On Error GoTo 0

        '正常に作成できず
        MkeDir = liRet

    End Function

    '=============================================================================
    '関数名 : DelDir
    '機　能 : ディレクトリとその中身を全消し
    '
    '引　数 : ARG1 - R - フルパス
    '
    '戻り値 : 0=正常 1=ディレクトリがない -1=削除できず
    '
    '機能説明　-　(1)
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function DelDir(ByRef asDirPath As String) As Short

        Dim liIndex As Short
        Dim lsFile As String
        Dim liRet As Short

        liRet = -1

        ' Any runtime error from here on returns -1 through DelDir_ERR.
        On Error GoTo DelDir_ERR
        '「ある」かチェック
        If Directory.Exists(asDirPath) = False Then DelDir = 1 : Exit Function

        'ファイル消し
        For Each lsFile In Directory.GetFiles(asDirPath)
            ' A file that cannot be deleted stops the removal with -1, and whatever has not been
            ' deleted yet stays in place.
            If DelFile(lsFile) = -1 Then GoTo DelDir_ERR
        Next

        'フォルダ消し
        Do While True
            ' With FileAttribute.Directory, Dir lists folders as well as ordinary files and the
            ' "." and ".." entries, which are skipped below.
            lsFile = Dir(asDirPath & "\*", FileAttribute.Directory)
            Do While lsFile <> ""
                If lsFile <> "." And lsFile <> ".." Then
                    If DelDir(asDirPath & "\" & lsFile) = -1 Then
                        GoTo DelDir_ERR
                    Else
                        ' Recursive DelDir calls Dir with its own pattern, which replaces the
                        ' single shared Dir enumeration, so after each subfolder is removed the
                        ' scan cannot go on with Dir(). Leaving the inner loop lets the outer loop
                        ' start a fresh listing of what remains.
                        Exit Do
                    End If
                Else
                    lsFile = Dir()
                End If
            Loop
            ' An empty result means the listing found nothing more to remove, so the folder itself
            ' can be removed.
            If lsFile = "" Then Exit Do
        Loop
        RmDir(asDirPath)
        For liIndex = 0 To WAITCNT
            System.Windows.Forms.Application.DoEvents()
            If Directory.Exists(asDirPath) = False Then DelDir = 0 : Exit Function
        Next

DelDir_ERR:
        On Error GoTo 0

        '正常に消せない
        DelDir = liRet

    End Function

    '=============================================================================
    '関数名 : RenameFile
    '機　能 : ファイルリネーム
    '
    '引　数 : ARG1 - R - フルパス(旧名称)
    '         ARG2 - R - 新名称
    '
    '戻り値 : 0=正常 1=ファイルなし -1=エラー
    '
    '機能説明　-　
    '
    '備　考 : 
    '=============================================================================
    Public Function RenameFile(ByRef asFilePath As String, ByRef asReName As String) As Short

        Dim liIndex As Short
        Dim lsFolder As String
        Dim liRet As Short

        ' The Dir calls here restart the shared Dir enumeration, so a caller in the middle of a
        ' Dir() listing loses its position.
        liRet = -1

        'ファイル存在チェック
        If Dir(asFilePath, FileAttribute.Directory) = "" Then liRet = 1 : System.Windows.Forms.Application.DoEvents() : RenameFile = liRet : Exit Function

        On Error GoTo RenameFile_ERR
        Do Until liIndex >= LOOPCNT

            lsFolder = GetDir(asFilePath, 1) & asReName
            Rename(asFilePath, lsFolder)

            '確認
            For liIndex = 0 To WAITCNT
                System.Windows.Forms.Application.DoEvents()
                ' Dir with FileAttribute.Directory matches files and folders alike, so both can be
                ' renamed and confirmed.
                If Dir(lsFolder, FileAttribute.Directory) <> "" Then
                    liRet = 0 : System.Windows.Forms.Application.DoEvents()
                    RenameFile = liRet
                    Exit Function
                End If
            Next

        Loop
RenameFile_ERR:
        On Error GoTo 0

        '失敗
        System.Windows.Forms.Application.DoEvents()
        RenameFile = liRet

    End Function

    '=============================================================================
    '関数名 : LongName
    '機　能 : 長い名前をプログラムで使用する際は""をつける
    '
    '引　数 : ARG1 - R - フルパス
    '
    '戻り値 : 変換後文字列（値がない場合は="")
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function LongName(ByRef asFilePath As String) As String

        Dim blLong1 As Boolean
        Dim blLong2 As Boolean

        '初期化
        LongName = ""

        '引数チェック
        If asFilePath = "" Then Exit Function

        'ディレクトリにスペース等があるか
        blLong1 = False
        If Mid(asFilePath, 1, 1) = Chr(34) Then blLong1 = True
        blLong2 = False
        If Mid(asFilePath, Len(asFilePath), 1) = Chr(34) Then blLong2 = True
        ' Each end is checked on its own, so a path quoted only at the start gets only the closing
        ' quote. A path that is a single quote character is returned unchanged.
        LongName = IIf(blLong1, "", Chr(34)) & asFilePath & IIf(blLong2, "", Chr(34))

    End Function

    '=============================================================================
    '関数名 : ProcWait
    '機　能 : 処理を指定秒待機する
    '
    '引　数 : ARG1 - R - 待機秒数
    '
    '戻り値 : なし
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Sub ProcWait(ByRef alSecond As Integer)
        Dim liS As Integer

        'SLEEP(mSec*1000)
        liS = alSecond * 1000
        ' Sleep blocks the thread, so the window is not repainted until the DoEvents after it.
        ' Values above 2147483 seconds overflow the multiplication.
        Sleep(liS)

        System.Windows.Forms.Application.DoEvents()

    End Sub

    '=============================================================================
    '関数名 : ReplaceFile
    '機　能 : ファイルの入れ替え処理
    '
    '引　数 : ARG1 - R - 入れ替え元ファイル（フルパス）
    '         ARG2 - R - 入れ替え先ファイル（フルパス）
    '
    '戻り値 : 0=正常 その他=エラー
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Function ReplaceFile(ByRef asFrFilePath As String, ByRef asToFilePath As String) As Short

        Dim liSeq As Short
        Dim lsBakFile As String
        Dim lsMsg As String
        Dim liRet As Short

        'バックアップファイル採番
        liSeq = 0
        Do While True

            ' At most 100 backup names, .old.0 to .old.99, are tried. If all exist, the replace
            ' fails before any file is touched.
            If liSeq > 99 Then GoTo ReplaceFile_ERR

            ' Example: C:\d\a.ini with a.ini.old.0 and a.ini.old.1 present gives C:\d\a.ini.old.2.
            lsBakFile = asToFilePath & ".old." & liSeq

            If File.Exists(lsBakFile) = False Then Exit Do
            liSeq = liSeq + 1
        Loop

        '既存ファイルがある
        If File.Exists(asFrFilePath) Then

            liRet = 0

            '既存ファイルのバックアップ
            If File.Exists(asToFilePath) Then
                ' RenameFile takes a bare new name in the same folder, hence GetFile. A result
                ' of 1 (target gone) is not treated as failure.
                If Me.RenameFile(asToFilePath, GetFile(lsBakFile)) = -1 Then
                    lsMsg = "既存ファイルのバックアップに失敗しました(" & asToFilePath & ")"
                    GoTo ReplaceFile_ERR
                End If
            End If

            ' Steps run in the order rename, copy, delete backup, delete source. If the copy
            ' fails, the previous target survives only under the backup name.
            If CopyFile(asFrFilePath, asToFilePath) = -1 Then
                lsMsg = "ファイルの入れ替え処理に失敗しました(" & asFrFilePath & ")"
                GoTo ReplaceFile_ERR
            End If

            ' The backup is removed only after the new copy is in place.
            If DelFile(lsBakFile) = -1 Then
                lsMsg = "既存ファイルのバックアップの削除に失敗しました(" & lsBakFile & ")"
                GoTo ReplaceFile_ERR
            End If

            '既存ファイルがない
        Else

            ' With no source file nothing is replaced, and the DelFile below returns 1 rather than
            ' -1, so the function returns 1.
            liRet = 1

        End If

        If DelFile(asFrFilePath) = -1 Then
            lsMsg = "入れ替え元ファイルの削除に失敗しました(" & asFrFilePath & ")"
            GoTo ReplaceFile_ERR
        End If

        ' 0 means replaced, 1 means no source file, and -1 means a step failed.
        ReplaceFile = liRet
        Exit Function

        'エラー
ReplaceFile_ERR:
        ReplaceFile = -1

    End Function

    '=============================================================================
    '関数名 : LogWrite
    '機　能 : ログファイルにログ書込み
    '
    '引　数 : ARG1 - R - 出力文字列
    '
    '戻り値 : なし
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Sub LogWrite(ByRef asString As String)
        Dim liFile As Short
        Dim lsLogFile As String
        ' Lines look like [yyyy/MM/dd HH:mm:ss] text followed by CRLF. The "/" in the format is
        ' replaced by the current culture's date separator.
        Dim lsString As String

        'ログファイル作成
        lsString = "[" & Format(Now, "yyyy/MM/dd HH:mm:ss") & "] " & asString & vbCrLf

        '追記
        liFile = FreeFile()
        ' This log always goes to LOG.log under Gs_SysPath, whatever SetLogFile was given.
        lsLogFile = Gs_SysPath & "\LOG.log"
        FileOpen(liFile, lsLogFile, OpenMode.Binary, OpenAccess.Write)
        FilePut(liFile, lsString, LOF(liFile) + 1)
        FileClose(liFile)

    End Sub

    '=============================================================================
    '関数名 : SetLogFile
    '機　能 : ログファイル
    '
    '引　数 : ARG1 - R - ログファイル
    '
    '戻り値 : なし
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Sub SetLogFile(ByRef asLogFile As String)
        Ps_LogFile = asLogFile
    End Sub

    '=============================================================================
    '関数名 : SetLogFlg
    '機　能 : ログフラグ
    '
    '引　数 : ARG1 - R - ログフラグ
    '
    '戻り値 : なし
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Sub SetLogFlg(ByRef asLogFlg As String)
        Ps_LogFlg = asLogFlg
    End Sub

    '=============================================================================
    '関数名 : LogOutput
    '機　能 : ログファイルにログ出力
    '
    '引　数 : ARG1 - R - モジュール名
    '         ARG2 - R - メッセージ
    '         ARG3 - R - ログファイル OPTIONAL
    '         ARG4 - R - ログフラグ参照 OPTIONAL
    '
    '戻り値 : なし
    '
    '機能説明　-　
    '
    '備　考 : 
    '	
    '=============================================================================
    Public Sub LogOutput(ByRef asModule As String, ByRef asMessage As String, Optional ByRef asFilePath As String = "", Optional ByRef oiOptLogFlg As Short = 0)

        Dim liFile As Short
        Dim lsLogFile As String
        Dim lsString As String

        ' Every error in this routine is swallowed, so a log line that cannot be written is lost
        ' without notice.
        On Error Resume Next

        ' With oiOptLogFlg = 1 the line is written only when SetLogFlg was given "1". With 0 it is
        ' always written.
        If oiOptLogFlg = 1 Then
            If Ps_LogFlg <> "1" Then
                Exit Sub
            End If
        End If

        'ログファイル作成
        lsString = Format(Now, "yyyy/MM/dd HH:mm:ss") & " [" & asModule & "]" & asMessage & vbCrLf
        If asFilePath = "" Then
            ' Ps_LogFile is set only by SetLogFile. If that was never called there is no path, and
            ' the write fails silently.
            lsLogFile = Ps_LogFile
        Else
            lsLogFile = asFilePath
        End If

        '追記
        liFile = FreeFile()
        ' Binary access with a write at LOF + 1 appends past the current end, and the file is
        ' created if it does not exist.
        FileOpen(liFile, lsLogFile, OpenMode.Binary, OpenAccess.Write)
        FilePut(liFile, lsString, LOF(liFile) + 1)
        FileClose(liFile)

        On Error GoTo 0
    End Sub

    '=============================================================================
    '関数名 : FileOpen_Retry
    '機　能 : FileOpen
    '         ※失敗時リトライ（最大１０回）
    '
    '引　数 : ARG1 - R - ファイル名
    '         ARG2 - R/W - ファイル番号
    '         ARG3 - R - アクセスモード
    '
    '戻り値 : Boolean
    '
    '機能説明　-　
    '
    '備　考 : 
    '
    '=============================================================================
    Public Function FileOpen_Retry(ByVal asFileName As String, _
                                   ByRef aiFileNo As Integer, _
                                   ByVal aiOpenMode As Integer) As Boolean

        Dim iRet As Integer
        Dim bRet As Boolean

        bRet = False

        FileOpen_Retry = False

        '例外処理
        For iRet = 1 To 10

            Try
                'ファイルハンドルを取得
                aiFileNo = FreeFile()
                'オープン処理
                FileOpen(aiFileNo, asFileName, OpenMode.Binary, aiOpenMode)

                ' On True the caller owns the open file number and has to close it with FileClose.
                bRet = True

                'openできたらぬける
                Exit For

            Catch ex As Exception
                'ファイルオープン失敗(リトライ）ログ出力 
                '-------------------------------
                Pf_LogOutput("FileOpen_Retry", asFileName & "のOPEN失敗(" & iRet & "回目)")
                'Sleep 1秒ウェイト
                '-------------------------------
                Sleep(1000)
            End Try
        Next

        'オープンされたか
        If bRet = True Then
            FileOpen_Retry = True
        End If

    End Function
    '=============================================================================
    'FUNCTION_NAME : OpenProcess
    '機　能 : プロセスの終了監視のために、プロセスのハンドルを取得します
    '機能説明 : OpenProcessは Win32 API （外部関数）です。
    'OpenProcess関数は、特定のプロセスのオブジェクトハンドルを返します。
    '指定できるアクセス権は次の通りです。
    '    SYNCHRONIZE  Win32(OpenProcess)
    '    Value:    1048576(&H100000)
    '    説明:    Use the object handle for any thread's wait functions.
    '=============================================================================
    Private Declare Function OpenProcess Lib "kernel32" (ByVal dwAccess As Integer, _
                                                         ByVal fInherit As Integer, _
                                                         ByVal IDProcess As Integer) As Integer
    '=============================================================================
    'FUNCTION_NAME : CloseHandle
    '機　能 : ハンドルを閉じることにより、プロセスを解放します。
    '機能説明 : CloseHandleは Win32 API （外部関数）です。
    'ＡＰＩについて関する文書中の記述で、戻り値が 0  ならエラーとあっても
    '事後確認してOpenProcessハンドルが残っていれば、その解放してみてください
    '=============================================================================
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer

    '=============================================================================
    'FUNCTION_NAME : WaitForSingleObject
    '機　能 : WaitForSingleObjectは Win32 API （外部関数）です。指定したシェル終了を待ちます
    '機能説明 : OpenProcessにて取得したハンドルを指定し,シェルの終了を待ちます。
    '
    '=============================================================================
    Private Declare Function WaitForSingleObject Lib "kernel32" (ByVal hHandle As Integer, _
                                                                 ByVal dwMilliseconds As Integer) As Integer
    'iniファイルアクセス用
    '指定セクション、指定キーの値を読み込み
    Private Declare Function GetPrivateProfileString Lib "kernel32" _
        Alias "GetPrivateProfileStringA" _
        (ByVal lpApplicationName As String, _
         ByVal lpKeyName As String, _
         ByVal lpDefault As String, _
         ByVal lpReturnedString As String, _
         ByVal nSize As Integer, _
         ByVal lpFileName As String) As Integer
    '指定セクション、指定キーに値の書き込み
    Private Declare Function WritePrivateProfileString Lib "kernel32" _
        Alias "WritePrivateProfileStringA" _
        (ByVal lpApplicationName As String, _
         ByVal lpKeyName As String, _
         ByVal lpString As String, _
         ByVal lpFileName As String) As Integer


    'プロセスが終了するときは、バックグラウンドで自動的にハンドルが閉じられます。
    '今回は、使用したときに、明示的にCloseHandleを使用しています
    'SLEEPステートメント
    Private Declare Sub Sleep Lib "kernel32" (ByVal dwMilliseconds As Integer)
    '-----------------------------------------------------------------------------------------------
    'シェルの結果をもらう必要がある場合は、処理が終了してからSLEEPで待つ方法もありますが
    '途中で処理が返ってくるシェルを待たせるにはSLEEPでは待ってくれません
    '    OpenProcessでプロセスのハンドルを取得し、WaitForSingleObjectでプロセス終了まで待ちます
    '    WaitForSingleObjectは待っている間、他の処理を実行しないため、待ち時間は最小であるべきです
    '-----------------------------------------------------------------------------------------------
End Class
