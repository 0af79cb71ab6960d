' Runs one server file operation over SFTP: receive, send or delete, chosen by the global
' processing ID. Gf_SFTPNetconnect dispatches to Pf_RecvProc, Pf_SendProc or Pf_DelProc. Each of
' these first resolves the server folder through Pf_ChangeDirectory, then calls a shared worker
' (Pf_FileGetProc, Pf_FileSendProc or Pf_FileDelProc) that drives the xSFTP commands and checks
' their results against a fresh directory listing. Receiving can merge several downloaded files
' with Pf_FileSumProc, and sending can first append CR LF after every fixed-length record with
' Pf_FileCnvProc. Every routine reports through a Boolean return, the log and the global
' Gs_ErrMsg, and each error handler fills Gs_ErrMsg only while it is still empty, so the
' innermost, most specific message is kept.
Option Strict Off
Option Explicit On
Module mdl_sftp

    ''' <summary>
    ''' Holds the text of the latest runtime error and is shared by every handler in this module.
    ''' The three top-level procedures clear it at their start. A handler that finds it non-empty
    ''' uses it instead of its own step message when composing Gs_ErrMsg, so a value left by a
    ''' callee can also surface there.
    ''' </summary>
    Private Ps_Msg As String        '例外発生時のエラーメッセージ
    '--------------------------------------------------------------------------------
    '　機能：メイン処理
    '　引数：なし
    '　戻値：True-正常終了、False-エラー発生
    '　機能：
    '　備考：
    '--------------------------------------------------------------------------------
    Public Function Gf_SFTPNetconnect() As Boolean

        ' Returns True only when the selected procedure returns True; an unknown ID or a runtime
        ' error reaching CatchErr here yields False. The callees trap their own runtime errors and
        ' return False, so this handler sees only errors that escape to this function.
        Dim Ret As Boolean                              'メソッドの戻り値
        Dim Rtn As Boolean                              '当プロシージャの戻り値
        Dim ErrMsg As String
        Rtn = False

        On Error GoTo CatchErr             '例外トラップを設定

        Call Pf_LogOutput(PRGNAME, "処理ID<" & Arg_ProcID & "> 処理開始")

        'パスワードの作成
        Gs_Password = Gf_CreatePwd(Gs_UserID, Gs_INI_SubCD)

        ' Gs_Password is computed just above, before this dispatch, so it is set even when the ID
        ' turns out to be unknown. The ID must equal one of the three literals exactly; any other
        ' value sets error No.03 and returns False without running any transfer.
        Select Case Arg_ProcID
            Case "受信"     '受信処理
                Ret = Pf_RecvProc()
            Case "送信"     '送信処理
                Ret = Pf_SendProc()
            Case "削除"     '削除処理
                Ret = Pf_DelProc()
            Case Else
                Call Pf_LogOutput(PRGNAME, "規定外の処理ID<" & Arg_ProcID & ">")
                Gs_ErrMsg = "エラーNo.03:引数の処理ID[" & Arg_ProcID & "]が規定外です。"
                Ret = False
        End Select

        Call Pf_LogOutput(PRGNAME, "処理ID<" & Arg_ProcID & "> 処理結果<" & Ret & ">")

        '戻り値の設定
        Gf_SFTPNetconnect = Ret

        ' Turning the trap off and leaving here keeps the normal path from falling into CatchErr,
        ' which would overwrite the result with False.
        On Error GoTo 0
        Exit Function

CatchErr:
        'キャッチした例外の処理
        Call Pf_LogOutput(PRGNAME, "処理ID<" & Arg_ProcID & "> 処理結果<False>")
        ErrMsg = ""
        ' When a runtime error brought control here, its number and description are appended to
        ' the generic No.21 text, but only if no inner routine has already set Gs_ErrMsg.
        If Err.Number <> 0 Then ErrMsg = "異常終了<" & Err.Number & ">" & Err.Description
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:センタとの通信処理にてエラーが発生しました。" & ErrMsg
        End If
        Call Pf_LogOutput(PRGNAME, ErrMsg)
        '戻り値の設定
        Gf_SFTPNetconnect = Rtn

    End Function
    '--------------------------------------------------------------------------------
    '　機能：フォルダ設定処理
    '　引数：
    '　戻値：フォルダ名
    '　機能：
    '　備考：
    '--------------------------------------------------------------------------------
    Private Function Pf_ChangeDirectory() As String

        ' Builds the server folder as SVDIR_HOME & Gs_UserID & suffix. The suffix is "/" when
        ' Arg_SVDir is empty and Arg_SVDir verbatim otherwise, so Arg_SVDir must carry its own
        ' leading separator. For example, with user U01 and Arg_SVDir "/in/", the result is
        ' SVDIR_HOME & "U01/in/"; with Arg_SVDir empty it is SVDIR_HOME & "U01/". An unknown ID
        ' returns "".
        Dim Rtn As String
        Dim CdNm As String
        Dim ErrMsg As String
        Rtn = ""
        CdNm = SVDIR_HOME

        ' The three recognised IDs build the folder the same way; only the unknown-ID branch
        ' differs.
        Select Case Arg_ProcID
            Case "受信"     'FtpGet
                If Arg_SVDir = "" Then
                    CdNm = CdNm & Gs_UserID & "/"
                Else
                    CdNm = CdNm & Gs_UserID & Arg_SVDir
                End If
            Case "送信"     'FtpPut
                If Arg_SVDir = "" Then
                    CdNm = CdNm & Gs_UserID & "/"
                Else
                    CdNm = CdNm & Gs_UserID & Arg_SVDir
                End If
            Case "削除"     'FtpDel
                If Arg_SVDir = "" Then
                    CdNm = CdNm & Gs_UserID & "/"
                Else
                    CdNm = CdNm & Gs_UserID & Arg_SVDir
                End If
            Case Else
                Call Pf_LogOutput("フォルダ設定処理", "規定外の処理ID<" & Arg_ProcID & ">")
                Gs_ErrMsg = "エラーNo.04:センタフォルダの設定ができませんでした。処理ID[" & Arg_ProcID & "]が規定外です。"
                ' Rtn is still empty here, so the function returns "" and every caller treats that
                ' as a failure to set the folder.
                GoTo CatchErr    'キャッチ処理へ
        End Select

        '戻り値の設定
        Rtn = CdNm
        ' Success skips the handler; CatchEnd is shared by both paths and returns Rtn.
        GoTo CatchEnd    '正常終了へ

CatchErr:
        'キャッチした例外の処理
        ErrMsg = ""
        If Err.Number <> 0 Then ErrMsg = "異常終了<" & Err.Number & ">" & Err.Description
        If Gs_ErrMsg = "" Then
            Gs_ErrMsg = "エラーNo.21:センタフォルダ設定ができませんでした。エラー内容：" & ErrMsg
        End If
        If ErrMsg = "" Then
            Call Pf_LogOutput("フォルダ設定処理", "異常終了")
        Else
            Call Pf_LogOutput("フォルダ設定処理", ErrMsg)
        End If
CatchEnd:
        '戻り値の設定
        Pf_ChangeDirectory = Rtn

    End Function
    '--------------------------------------------------------------------------------
    '　機能：受信処理
    '　引数：
    '　戻値：True-正常終了、False-エラー発生
    '　機能：
    '　備　　考：
    '--------------------------------------------------------------------------------
    Private Function Pf_RecvProc() As Boolean

        ' Resolves the server folder, derives a listing pattern from Arg_SVFile and hands both to
        ' Pf_FileGetProc; it returns True only if that worker does.
        Dim Rtn As Boolean                              '当プロシージャの戻り値
        Dim FolderNm As String                          'フォルダ名
        Dim FileNm As String                            'ファイル名
        Dim ErrMsg As String

        Rtn = False

        On Error GoTo CatchErr             '例外トラップを設定
        Call Pf_LogOutput("受信処理", "開始")

        'エラーメッセージクリア
        ErrMsg = ""
        ' Ps_Msg is cleared so that text left by an earlier call cannot leak into this call's
        ' Gs_ErrMsg.
        Ps_Msg = ""

        'フォルダ設定処理
        FolderNm = Pf_ChangeDirectory()
        If FolderNm = "" Then                                   'フォルダ設定
            ErrMsg = "FTP送受信対象フォルダが設定できませんでした"
            GoTo CatchErr
        End If

        ' Without a wildcard, the listing pattern places "*" between the name part and the
        ' extension taken from Arg_SVFile. The unmodified Arg_SVFile is still passed separately
        ' and is used to filter the file list. A name that already contains "*" is used as the
        ' pattern unchanged.
        If InStr(Arg_SVFile, "*") = 0 Then
            FileNm = xFILE.GetFileName(Arg_SVFile) & "*." & xFILE.GetExt(Arg_SVFile)
        Else
            FileNm = Arg_SVFile
        End If

        '受信共通処理呼出
        If Pf_FileGetProc(FolderNm, Arg_SVFile, FileNm) = False Then
            ErrMsg = "共通受信処理が異常終了しました。"
            GoTo CatchErr
        End If

        '終了ログメッセージ設定
        Call Pf_LogOutput("受信処理", "正常終了")

        '正常終了
        Pf_RecvProc = True

        On Error GoTo 0
        Exit Function

CatchErr:

        ' Each routine below uses the same handler pattern. It logs the runtime error if there is
        ' one, then logs the step message. It writes a No.21 message to Gs_ErrMsg only if no
        ' deeper routine set one, and it returns Rtn, which is still False.
        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("受信処理", Ps_Msg)
        End If

        If ErrMsg <> "" Then
            Call Pf_LogOutput("受信処理", ErrMsg)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:受信処理にてエラーが発生しました。エラー内容：" & ErrMsg
            End If
        End If

        Call Pf_LogOutput("受信処理", "異常終了")

        '戻り値の設定
        Pf_RecvProc = Rtn

    End Function
    '--------------------------------------------------------------------------------
    '　機能：ファイル受信処理
    '　引数：
    '　戻り：True - 正常終了 / False - 異常終了
    '　機能：
    '　備考：
    '--------------------------------------------------------------------------------
    Private Function Pf_FileGetProc(ByVal asFolder As String, ByVal asRecvNm As String, ByVal asDirNm As String) As Boolean

        ' Downloads the files matching asDirNm in asFolder. It lists the folder and builds
        ' vFileList filtered by asRecvNm, then fetches the files with GetCommand. For each entry
        ' it checks the local work file, optionally renames the server copy, and renames the work
        ' file to the server name. Afterwards a single file may be renamed to Arg_PCFile, or
        ' several files may be merged into it.
        Dim Rtn As Boolean         '当プロシージャの戻り値
        Dim ErrMsg As String
        Dim UBoundIdx As Integer
        Dim TgtFileNm As String     'ダウンロードファイル名
        ' The size is kept as the listing's text and converted with CInt only when compared.
        Dim TgtFileLen As String    'ファイル長
        Dim PcFileNm As String      'PCファイル名
        Dim PcFilePath As String    'PCファイルパス
        Dim vFileList As Object     'ファイルリスト

        Rtn = False
        ErrMsg = ""

        On Error GoTo CatchErr             '例外トラップを設定
        ' The final local file Arg_PCDir & Arg_PCFile must not exist yet; if it is present, the
        ' run stops before any server command.
        Call Pf_LogOutput("共通受信処理", "開始")

        'PC受信ファイル名が存在しているかを確認する
        If System.IO.File.Exists(Arg_PCDir & Arg_PCFile) = True Then
            ErrMsg = "受信後ファイルと同じ名前のファイルがあります。削除してください。ファイル名:" & Arg_PCDir & Arg_PCFile
            GoTo CatchErr    'キャッチ処理へ
        End If

        '送信共通処理内のフォルダ内ファイルリストの取得
        If xSFTP.DirCommand(asFolder, asDirNm) = False Then
            ErrMsg = "ファイルリスト取得通信に失敗しました"
            GoTo CatchErr    'キャッチ処理へ
        End If
        '   ファイル一覧作成
        If xSFTP.CreateFileList(vFileList, asRecvNm) = False Then       'ファイルリストが取得できたか？
            ErrMsg = "ファイルリスト生成処理に失敗しました"
            GoTo CatchErr    'キャッチ処理へ
        End If

        ' Entries are read from index 1, so an upper bound of 0 means nothing matched. With a
        ' fixed name that is an error; with "*" in Arg_SVFile it counts as a successful run that
        ' received nothing.
        If UBound(vFileList) = 0 Then      '対象ファイルなし
            If InStr(Arg_SVFile, "*") = 0 Then
                ErrMsg = "受信対象ファイルがありませんでした。"
                GoTo CatchErr    'キャッチ処理へ
            End If
            Call Pf_LogOutput("共通受信処理", "受信対象ファイルがありませんでした。")
            Call Pf_LogOutput("共通受信処理", "正常終了")
            '正常終了
            Rtn = True
            ' Rtn is True here, and the jump to CatchEnd returns it without passing through the
            ' handler.
            On Error GoTo 0
            GoTo CatchEnd    '終了処理へ
        End If

        '送信共通処理内のファイルリスト取得
        If xSFTP.GetCommand(asFolder, vFileList) = False Then
            ErrMsg = "ファイル受信通信に失敗しました"
            GoTo CatchErr    'キャッチ処理へ
        End If

        ' Each downloaded file is expected in Arg_PCDir as a work file named GetFileName(server
        ' name) & EXT_TMP. Entries are checked and renamed in list order, and a failure stops the
        ' loop with earlier files already renamed.
        For UBoundIdx = 1 To UBound(vFileList)            'ファイルリストを検索する
            TgtFileNm = vFileList(UBoundIdx)(enmFile.FileName)      'ファイル名設定
            TgtFileLen = vFileList(UBoundIdx)(enmFile.Size)         'ファイルサイズ設定

            PcFilePath = Arg_PCDir & xFILE.GetFileName(vFileList(UBoundIdx)(enmFile.FileName)) & EXT_TMP  '作業ファイルパス設定
            If System.IO.File.Exists(PcFilePath) = False Then    '作業ファイルが存在するか？
                ErrMsg = "ファイル受信に失敗しました(" & TgtFileNm & ")"
                Gs_ErrMsg = "エラーNo.17:センタからファイルが受信できませんでした。ファイル名：" & TgtFileNm
                GoTo CatchErr    'キャッチ処理へ
            End If

            ' FileLen returns a Long, while the listed size text goes through CInt, so a size
            ' beyond the Integer range raises a runtime error that lands in CatchErr. For example,
            ' a listed "2048" matches only a work file of 2048 bytes.
            If FileLen(PcFilePath) <> CInt(TgtFileLen) Then     '作業ファイルサイズに異常なし
                ErrMsg = "ファイルサイズが異なります(" & TgtFileNm & ")"
                Gs_ErrMsg = "エラーNo.18:受信したファイルのサイズが不正です。ファイル名：" & TgtFileNm
                GoTo CatchErr    'キャッチ処理へ
            End If
            Call Pf_LogOutput("共通受信処理", "受信ファイル名：" & PcFilePath & ",ファイルサイズ：" & TgtFileLen)

            ' With Arg_RenKbn "1", the server copy is renamed with mode 0 (to the name plus
            ' EXT_SV, according to the log) before the local rename. That is why a later
            ' local-rename failure reports No.23, which states the server name has already
            ' changed.
            If Arg_RenKbn = "1" Then                            'サーバファイル名の変更
                If xSFTP.RenCommand(asFolder, TgtFileNm, 0) = False Then
                    ErrMsg = "サーバファイル名変更に失敗しました"
                    GoTo CatchErr    'キャッチ処理へ
                End If
                '       ログ出力
                Call Pf_LogOutput("共通受信処理", "サーバファイル名の変更:" & TgtFileNm & " --> " & TgtFileNm & EXT_SV)
            End If

            'PCファイル名の変更
            PcFileNm = TgtFileNm            'PCファイル名設定
            ' The work file takes the full server name; any nonzero result from RenameFile is
            ' treated as failure.
            If xFILE.RenameFile(PcFilePath, PcFileNm) <> 0 Then
                'PCファイル名の変更ができませんでした
                If Arg_RenKbn = "1" Then                        'サーバファイル名の変更済みである
                    ErrMsg = "PCのファイル名の変更ができませんでした(" & PcFilePath & ")"
                    Gs_ErrMsg = "エラーNo.23:PCのファイル名の変更ができませんでした(" & PcFilePath & ")  ★★エグザンプル社へ連絡してください。センタのファイル名は変更済みです。★★"
                    GoTo CatchErr    'キャッチ処理へ
                Else                                            'サーバファイル名の変更前である
                    ErrMsg = "PCのファイル名の変更ができませんでした(" & PcFilePath & ")"
                    Gs_ErrMsg = "エラーNo.22:PCのファイル名の変更ができませんでした。ファイル名：" & PcFilePath
                    GoTo CatchErr    'キャッチ処理へ
                End If
            End If
            Call Pf_LogOutput("共通受信処理", "受信ファイル名変更 " & PcFilePath & " --> " & PcFileNm)
        Next

        ' A fixed name means one file was expected, so only vFileList(1) is considered. It is
        ' renamed to Arg_PCFile when that is set and differs from the server name.
        If InStr(Arg_SVFile, "*") = 0 Then
            '個別受信処理
            'SV取得ファイルと異なるPC受信ファイル名が設定されている場合
            If Arg_PCFile <> "" And Arg_PCFile <> vFileList(1)(enmFile.FileName) Then
                ' The path uses the server name because the loop above has already renamed the
                ' work file to it.
                PcFilePath = Arg_PCDir & vFileList(1)(enmFile.FileName)
                'ファイル変更
                If xFILE.RenameFile(PcFilePath, Arg_PCFile) <> 0 Then
                    ErrMsg = "受信したファイルを指定ファイル名へ変更できませんでした。" _
                                & "(" & vFileList(1)(enmFile.FileName) & " --> " & Arg_PCFile
                    Gs_ErrMsg = "エラーNo.22:PCファイル名の変更ができませんでした。ファイル名：" & vFileList(1)(enmFile.FileName)
                    GoTo CatchErr    'キャッチ処理へ
                End If
                Call Pf_LogOutput("共通受信処理", "受信後ファイル名変更 " & PcFilePath & " --> " & Arg_PCFile)
            End If
        Else
            '複数ファイル受信　加工あり
            '受信ファイルまとめ処理
            If Arg_SumKbn = "1" Then
                ' Merging happens only for wildcard receives with Arg_SumKbn "1", and every listed
                ' file is concatenated into Arg_PCDir & Arg_PCFile. On failure the jump goes to
                ' CatchEnd with Rtn still False, skipping this handler, because Pf_FileSumProc has
                ' already logged the error and set Gs_ErrMsg.
                If Pf_FileSumProc(Arg_PCDir, vFileList, Arg_PCDir & Arg_PCFile) = False Then
                    GoTo CatchEnd
                End If
            End If
        End If

        Call Pf_LogOutput("共通受信処理", "正常終了")

        '正常終了
        Pf_FileGetProc = True

        On Error GoTo 0
        Exit Function

CatchErr:

        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("共通受信処理", Ps_Msg)
        End If

        If ErrMsg <> "" Then
            Call Pf_LogOutput("共通受信処理", ErrMsg)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:共通受信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:共通受信処理にてエラーが発生しました。エラー内容：" & ErrMsg
            End If
        End If

        Call Pf_LogOutput("共通受信処理", "異常終了")

        'キャッチ時は終了処理をスキップする
        GoTo CatchEnd

' Control reaches here from the empty-wildcard success, from a failed merge and from the end of
' the handler; Rtn is True only in the first case.
CatchEnd:
        '戻り値の設定
        Pf_FileGetProc = Rtn

    End Function
    '--------------------------------------------------------------------------------
    '　機能：ファイルまとめ処理
    '　引数：
    '　戻り：True - 正常終了 / False - 異常終了
    '　機能：
    '　備考：
    '--------------------------------------------------------------------------------
    Private Function Pf_FileSumProc(ByVal asFileDir As String, ByVal avFileList As Object, ByVal asOutFile As String) As Boolean
        ' Concatenates the listed files from asFileDir into asOutFile in list order and deletes
        ' each input once it has been copied. asOutFile is opened with FileMode.Create, so an
        ' existing file of that name is truncated.
        Dim Rtn As Boolean         '当プロシージャの戻り値

        Dim FileIdx As Integer
        Dim InpFileNm As String
        Dim ErrMsg As String
        Dim byteSrc() As Byte
        Dim ProcCount As Integer
        Dim ioStream1 As System.IO.FileStream
        Dim ioStream2 As System.IO.FileStream
        Dim intLen As Integer

        Rtn = False

        On Error GoTo CatchErr             '例外トラップを設定

        Call Pf_LogOutput("共通受信処理", "受信ファイルまとめ処理　開始")
        ProcCount = 0

        ErrMsg = ""

        ioStream2 = New System.IO.FileStream(asOutFile, System.IO.FileMode.Create, System.IO.FileAccess.Write)

        ' If a read or a deletion fails partway, the inputs handled earlier are already gone and
        ' asOutFile holds only their data; the handler just closes both streams.
        For FileIdx = 1 To UBound(avFileList)
            InpFileNm = asFileDir & avFileList(FileIdx)(enmFile.FileName)
            Call Pf_LogOutput("共通受信処理", "受信ファイル[" & InpFileNm & "]")

            '入力ファイル
            ioStream1 = New System.IO.FileStream(InpFileNm, System.IO.FileMode.Open, System.IO.FileAccess.Read)

            Do
                '１行ずつ読み込み
                byteSrc = Nothing
                ' An upper bound of 1024 allocates 1025 bytes. Data is copied as raw byte chunks
                ' rather than lines, and only the intLen bytes actually read are written.
                ReDim byteSrc(1024)
                '１行の読込み
                intLen = ioStream1.Read(byteSrc, 0, byteSrc.Length)
                If intLen = 0 Then Exit Do

                '読み込んだデータの出力
                ioStream2.Write(byteSrc, 0, intLen)

            Loop
            '入力ファイルのクローズ
            ioStream1.Close()

            ' Counts the files fully copied; the count is reported in the closing log line.
            ProcCount = ProcCount + 1

            ' Here only a return of -1 from DelFile counts as a failed deletion.
            If xFILE.DelFile(InpFileNm) = -1 Then
                ErrMsg = "受信ファイルまとめ処理にて、ファイルの削除に失敗しました (" & InpFileNm & ")"
                GoTo CatchErr    'キャッチ処理へ
            End If
        Next

        '出力ファイルのクローズ
        ioStream2.Close()

        Call Pf_LogOutput("共通受信処理", "受信ファイルまとめ処理 終了 [" & asOutFile & " にまとめました。受信ﾌｧｲﾙ数：" & ProcCount & "]")

        '正常終了
        Pf_FileSumProc = True
        Exit Function

CatchErr:

        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description

            Call Pf_LogOutput("共通受信処理", Ps_Msg)
        End If
        ' Calling Close on an already closed FileStream does nothing, so reclosing an input
        ' finished in an earlier iteration is harmless.
        If Not ioStream1 Is Nothing Then ioStream1.Close()
        If Not ioStream2 Is Nothing Then ioStream2.Close()

        If ErrMsg <> "" Then
            Call Pf_LogOutput("共通受信処理", ErrMsg)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:受信ファイルまとめ処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:受信ファイルまとめ処理にてエラーが発生しました。エラー内容：" & ErrMsg
            End If
        End If

        Call Pf_LogOutput("共通受信処理", "受信ファイルまとめ処理 異常")
        '戻り値の設定
        Pf_FileSumProc = Rtn
    End Function

    '--------------------------------------------------------------------------------
    '　機能：送信処理
    '　引数：
    '　戻り：True - 正常終了 / False - 異常終了
    '　機能：
    '　備考：
    '--------------------------------------------------------------------------------
    Private Function Pf_SendProc() As Boolean

        ' Sends each local file in Arg_PCDir that matches Arg_PCFile, one at a time, through
        ' Pf_FileSendProc. Each local file is deleted after it is confirmed on the server. The
        ' first failure stops the run, leaving earlier files already sent and removed.
        Dim FilePath As String      'ファイル名（フルパス)
        Dim TgtFileNm As String     '改行付加した送信ファイル名
        Dim RecvFile As String      '受信ファイル(SV上のファイル名）
        Dim FileSize As Long        'ファイルサイズ
        Dim Rtn As Boolean          '当プロシージャの戻り
        Dim FileNames() As String   'PCファイル一覧
        Dim FileName As String      'PCのファイル名
        Dim FolderNm As String      '送信先フォルダ名
        Dim ErrMsg As String
        Dim vFileList As Object

        Rtn = False
        '初期化
        ErrMsg = ""
        Ps_Msg = ""

        On Error GoTo CatchErr             '例外トラップを設定

        '送信ファイル書き込み
        Call Pf_LogOutput("送信処理", "開始")

        '送信先フォルダへ移動
        FolderNm = Pf_ChangeDirectory()
        If FolderNm = "" Then                       'フォルダ設定
            ErrMsg = "FTP送受信対象フォルダが設定できませんでした"
            GoTo CatchErr    'キャッチ処理へ
        End If

        '送信するフォルダからファイルリストの取得
        vFileList = New Object(1) {}
        ' vFileList was created just above with indexes 0 and 1. Slot 0 stays unused, and slot 1
        ' is overwritten with "local path,server name,size" for every file, so each
        ' Pf_FileSendProc call handles exactly one file. Arg_PCFile acts as the search pattern for
        ' Directory.GetFiles.
        FileNames = System.IO.Directory.GetFiles(Arg_PCDir, Arg_PCFile)

        If FileNames.Length = 0 Then    '送信対象データがない
            ErrMsg = "送信対象ファイルがありませんでした"
            GoTo CatchErr    'キャッチ処理へ
        End If

        For Each FilePath In FileNames
            ' Files whose name contains EXT_SV are skipped and are neither sent nor deleted.
            If InStr(xFILE.GetFile(FilePath), EXT_SV) <> 0 Then
                'SV名/PC名一致チェックにて移動した受信ファイルを含む場合
                '送信ファイルから除く
            Else
                ' The server name is the local file name for a wildcard pattern or an empty
                ' Arg_SVFile; otherwise it is Arg_SVFile.
                If InStr(Arg_PCFile, "*") <> 0 Then
                    'ワイルドカード指定の場合
                    TgtFileNm = System.IO.Path.GetFileName(FilePath)
                Else
                    '個別指定の場合
                    If Arg_SVFile = "" Then
                        TgtFileNm = System.IO.Path.GetFileName(FilePath)
                    Else
                        TgtFileNm = Arg_SVFile
                    End If
                End If

                ' With Arg_CrLfKbn "1", the converted copy returned in RecvFile is sent, and its
                ' size is what the server copy is checked against. The copy is removed after a
                ' successful send, and the original is deleted below in both branches.
                If Arg_CrLfKbn = "1" Then       'ファイル改行ありPCファイル作成の場合
                    '改行付加処理
                    If Pf_FileCnvProc(FilePath, RecvFile) = False Then
                        ErrMsg = "改行付加処理が異常終了しました。"
                        GoTo CatchErr    'キャッチ処理へ
                    End If

                    'ファイル名生成
                    FileName = xFILE.GetFileName(TgtFileNm) & "*" & EXT_TMP

                    'ファイルサイズの取得
                    FileSize = FileLen(RecvFile)

                    'ファイルリストに追加
                    vFileList(1) = RecvFile & "," & TgtFileNm & "," & CStr(FileSize)

                    '送信共通処理の呼出
                    If Pf_FileSendProc(FolderNm, vFileList, FileName) = False Then
                        ErrMsg = "共通送信処理が異常終了しました。"
                        GoTo CatchErr    'キャッチ処理へ
                    End If
                    '作業ファイルの削除
                    xFILE.DelFile(RecvFile)

                Else    '改行付加なしのファイルの場合
                    'ファイル名生成
                    FileName = xFILE.GetFileName(TgtFileNm) & "*" & EXT_TMP

                    'ファイルサイズの取得
                    FileSize = FileLen(FilePath)

                    'ファイルリストに追加
                    vFileList(1) = FilePath & "," & TgtFileNm & "," & CStr(FileSize)

                    '送信共通処理の呼出
                    If Pf_FileSendProc(FolderNm, vFileList, FileName) = False Then
                        ErrMsg = "共通送信処理が異常終了しました。"
                        GoTo CatchErr    'キャッチ処理へ
                    End If
                End If
                'PC上のファイル削除
                If xFILE.DelFile(FilePath) Then                 'PC上のファイル削除正常終了=0

                    ' Under Option Strict Off the DelFile result becomes a Boolean, so any nonzero
                    ' result takes this branch; 0 means the file was deleted.
                    ErrMsg = "送信済ファイルの削除が失敗しました。ファイル名：" & FilePath
                    Gs_ErrMsg = "エラーNo.25:PCのファイルが削除できませんでした。ファイル名：" & FilePath
                    GoTo CatchErr    'キャッチ処理へ

                End If

                Call Pf_LogOutput("送信処理", "PCの送信済みファイルの削除完了　ファイル名：" & FilePath)
            End If
        Next

        '終了ログメッセージ設定
        Call Pf_LogOutput("送信処理", "正常終了")

        '正常終了
        Pf_SendProc = True

        On Error GoTo 0
        Exit Function

CatchErr:

        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("送信処理", Ps_Msg)
        End If

        If ErrMsg <> "" Then
            Call Pf_LogOutput("送信処理", ErrMsg)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:送信処理にてエラーが発生しました。エラー内容：" & ErrMsg
            End If
        End If

        Call Pf_LogOutput("送信処理", "異常終了")
        '戻り値の設定
        Pf_SendProc = Rtn

    End Function
    '--------------------------------------------------------------------------------
    '　機能：ファイル送信処理
    '　引数：
    '　戻り：True - 正常終了 / False - 異常終了
    '　機能：
    '　備考：
    '--------------------------------------------------------------------------------
    Public Function Pf_FileSendProc(ByVal asFolder As String, ByRef avFileList As Object, ByVal asDirNm As String, Optional ByVal abTmpFlg As Boolean = True) As Boolean

        ' Uploads the files described in avFileList and checks them against a fresh listing of
        ' asFolder filtered by asDirNm. With abTmpFlg True, each file is expected on the server as
        ' GetFileName(name) & EXT_TMP. It is renamed back to its server name with mode 1 only
        ' after its size matches, so it appears under its final name only once verified.
        Dim Rtn As Boolean         '当プロシージャの戻り値

        Dim UBoundIdx As Integer
        Dim TgtFileNm As String     'アップロードファイル名
        Dim TgtFileLen As Long      'ファイル長
        Dim SvFileNm As String      'サーバファイル名
        Dim rtnNum As Integer
        Dim ErrMsg As String
        Dim Files As Object
        Dim IsTgtFile As Boolean
        Dim tgtLen As String
        Dim vFileList As Object

        Rtn = False

        On Error GoTo CatchErr             '例外トラップを設定

        Call Pf_LogOutput("共通送信処理", "開始")
        ErrMsg = ""

        If xSFTP.PutCommand(asFolder, avFileList, abTmpFlg) = False Then
            ErrMsg = "ファイルが送信できませんでした。"
            GoTo CatchErr    'キャッチ処理へ
        End If

        If xSFTP.DirCommand(asFolder, asDirNm) = False Then       'ディレクトリ情報を取得
            ErrMsg = "ファイルリスト取得通信に失敗しました"
            GoTo CatchErr    'キャッチ処理へ
        End If

        ' The listing goes into a new array, which keeps avFileList holding the upload
        ' descriptions.
        vFileList = New Object(0) {}
        If xSFTP.CreateFileList(vFileList, asDirNm) = False Then       'ファイルリストが取得できたか？
            ErrMsg = "ファイルリスト生成処理に失敗しました"
            GoTo CatchErr    'キャッチ処理へ
        End If

        For UBoundIdx = 1 To UBound(avFileList)
            ' Each entry must hold exactly three comma-separated fields, so a comma inside the
            ' path or name would shift them. For example, "C:\w\A.DAT,A.DAT,1200" gives server
            ' name "A.DAT" and expected size 1200.
            Files = Split(avFileList(UBoundIdx), ",")

            TgtFileNm = Files(1)
            If abTmpFlg = True Then
                SvFileNm = xFILE.GetFileName(TgtFileNm) & EXT_TMP    'サーバファイル名
            Else
                SvFileNm = TgtFileNm
            End If
            ' The text is converted to Long implicitly; a non-numeric size raises a runtime error
            ' caught by CatchErr.
            TgtFileLen = Files(2)   'ファイルサイズ

            IsTgtFile = False
            ' tgtLen is a String, so this stores "0"; it stays that way only when no listing entry
            ' matches, and that case exits at the check below.
            tgtLen = 0
            ' A linear search that stops at the first exact name match in the listing.
            For rtnNum = 1 To UBound(vFileList)
                If SvFileNm = vFileList(rtnNum)(enmFile.FileName) Then
                    IsTgtFile = True
                    tgtLen = vFileList(rtnNum)(enmFile.Size)
                    Exit For
                End If
            Next rtnNum

            If IsTgtFile = False Then
                ErrMsg = "送信したファイル(" & SvFileNm & ")がセンタに見つかりませんでした。"
                Gs_ErrMsg = "エラーNo.16:送信したファイルがセンタに見つかりませんでした。ファイル名：" & SvFileNm
                GoTo CatchErr    'キャッチ処理へ
            End If

            ' The server size must equal the size recorded when the entry was built; a mismatch
            ' reports No.15.
            If CLng(tgtLen) <> TgtFileLen Then
                ErrMsg = "ファイルサイズが異なります(" & SvFileNm & ")"
                Gs_ErrMsg = "エラーNo.15:センタへ送信したファイルのサイズが不正です。ファイル名：" & SvFileNm
                GoTo CatchErr    'キャッチ処理へ
            End If

            Call Pf_LogOutput("共通送信処理", "ファイル送信 PCファイル名：" & Files(0) & " --> サーバファイル名：" & SvFileNm)

            If abTmpFlg = True Then
                ' Mode 1 restores the name TgtFileNm; if it fails, the verified file stays under
                ' its temporary name and the run stops.
                If xSFTP.RenCommand(asFolder, TgtFileNm, 1) = False Then   'ファイル名を元に戻す
                    ErrMsg = "サーバのファイル名変更が失敗しました。"
                    GoTo CatchErr
                End If

                'ログ出力
                Call Pf_LogOutput("共通送信処理", "サーバファイル名の変更:" & SvFileNm & " --> " & TgtFileNm)
            End If

            Call Pf_LogOutput("共通送信処理", "送信ファイル名：" & TgtFileNm & ",ファイルサイズ：" & tgtLen)

        Next
        Call Pf_LogOutput("共通送信処理", "正常終了")

        '正常終了
        Pf_FileSendProc = True

        On Error GoTo 0
        Exit Function

CatchErr:

        If Err.Number <> 0 Then
            'エラー発生時のエラーメッセージ（共通で表示する）
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("共通送信処理", Ps_Msg)
        End If

        If ErrMsg <> "" Then
            Call Pf_LogOutput("共通送信処理", ErrMsg)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:共通送信処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:共通送信処理にてエラーが発生しました。エラー内容：" & ErrMsg
            End If
        End If

        Call Pf_LogOutput("共通送信処理", "異常終了")

        '戻り値の設定
        Pf_FileSendProc = Rtn
    End Function


    '--------------------------------------------------------------------------------
    '　機能：削除処理
    '　引数：
    '　戻値：True-正常終了、False-エラー発生
    '　機能：
    '　備考：
    '--------------------------------------------------------------------------------
    Private Function Pf_DelProc() As Boolean

        ' Follows the same shape as Pf_RecvProc: it resolves the folder, derives a listing pattern
        ' from Arg_SVFile and hands both to Pf_FileDelProc.
        Dim Rtn As Boolean                              'メソッドの戻り値
        Dim FolderNm As String                          'フォルダ名
        Dim FileNm As String                            'ファイル名
        Dim ErrMsg As String

        Rtn = False

        On Error GoTo CatchErr             '例外トラップを設定
        Call Pf_LogOutput("削除処理", "開始")

        'エラーメッセージクリア
        ErrMsg = ""
        Ps_Msg = ""

        'フォルダ設定処理
        FolderNm = Pf_ChangeDirectory()
        If FolderNm = "" Then                                   'フォルダ設定
            ErrMsg = "FTP削除対象フォルダが設定できませんでした"
            GoTo CatchErr    'キャッチ処理へ
        End If

        If InStr(Arg_SVFile, "*") = 0 Then
            FileNm = xFILE.GetFileName(Arg_SVFile) & "*." & xFILE.GetExt(Arg_SVFile)
        Else
            FileNm = Arg_SVFile
        End If

        '削除共通処理呼出
        If Pf_FileDelProc(FolderNm, Arg_SVFile, FileNm) = False Then
            ErrMsg = "共通削除処理が異常終了しました。"
            GoTo CatchErr
        End If

        '終了ログメッセージ設定
        Call Pf_LogOutput("削除処理", "正常終了")

        '正常終了
        Pf_DelProc = True

        On Error GoTo 0
        Exit Function

CatchErr:

        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("削除処理", Ps_Msg)
        End If

        If ErrMsg <> "" Then
            Call Pf_LogOutput("削除処理", ErrMsg)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:削除処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:削除処理にてエラーが発生しました。エラー内容：" & ErrMsg
            End If
        End If

        Call Pf_LogOutput("削除処理", "異常終了")

        '戻り値の設定
        Pf_DelProc = Rtn
    End Function
    '--------------------------------------------------------------------------------
    '　機能：ファイル削除処理
    '　引数：
    '　戻り：True - 正常終了 / False - 異常終了
    '　機能：
    '　備　　考：
    '--------------------------------------------------------------------------------
    Public Function Pf_FileDelProc(ByVal asFolder As String, ByRef asDelFileNm As String, ByVal asDirNm As String) As Boolean

        ' Deletes asDelFileNm in asFolder only after a listing with asDirNm shows at least one
        ' match. Unlike receiving, an empty listing is an error even for a wildcard name. The
        ' delete request passes asDelFileNm as given, not the listed names.
        Dim Rtn As Boolean         '当プロシージャの戻り値
        Dim ErrMsg As String
        Dim vFileList As Object

        Rtn = False

        On Error GoTo CatchErr             '例外トラップを設定
        Call Pf_LogOutput("共通削除処理", "開始")
        ErrMsg = ""

        '送信共通処理内のフォルダ内ファイルリストの取得
        If xSFTP.DirCommand(asFolder, asDirNm) = False Then
            ErrMsg = "ファイルリスト取得通信に失敗しました"
            GoTo CatchErr    'キャッチ処理へ
        End If

        '送信共通処理内のファイルリスト取得
        vFileList = New Object(0) {}
        If xSFTP.CreateFileList(vFileList, asDirNm) = False Then       'ファイルリストが取得できたか？
            ErrMsg = "ファイルリスト生成処理に失敗しました"
            GoTo CatchErr    'キャッチ処理へ
        End If

        ' Index 0 is unused, so an upper bound of 0 means no matching file on the server.
        If UBound(vFileList) = 0 Then      '対象ファイルなし
            ErrMsg = "削除対象のファイルがサーバにありませんでした。対象ファイル名：" & asDelFileNm
            GoTo CatchErr    'キャッチ処理へ
        End If

        If xSFTP.DelCommand(asFolder, asDelFileNm) = False Then
            ErrMsg = "ファイル削除通信に失敗しました"
            GoTo CatchErr    'キャッチ処理へ
        End If
        '       ログ出力
        Call Pf_LogOutput(Arg_ProcID, "サーバファイル削除 対象ファイル名：" & asDelFileNm)
        '終了ログメッセージ設定
        Call Pf_LogOutput("共通削除処理", "正常終了")

        '正常終了
        Pf_FileDelProc = True

        On Error GoTo 0
        Exit Function

CatchErr:

        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("共通削除処理", Ps_Msg)
        End If

        If ErrMsg <> "" Then
            Call Pf_LogOutput("共通削除処理", ErrMsg)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:共通削除処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:共通削除処理にてエラーが発生しました。エラー内容：" & ErrMsg
            End If
        End If

        Call Pf_LogOutput("共通削除処理", "異常終了")

        '戻り値の設定
        Pf_FileDelProc = Rtn
    End Function
    '--------------------------------------------------------------------------------
    '　機能：送信ファイルの改行付加処理
    '　引数：
    '　戻り：True - 正常終了 / False - 異常終了
    '　機能：
    '　備考：
    '--------------------------------------------------------------------------------
    Public Function Pf_FileCnvProc(ByVal asTgtFile As String, ByRef asCnvFile As String) As Boolean

        ' Copies asTgtFile to asTgtFile & ".cnv" with CR LF appended after every record, and
        ' returns that path through asCnvFile. Arg_RecLen counts the two line-end bytes, so each
        ' input record is Arg_RecLen - 2 bytes. For example, Arg_RecLen 130 and a 1280-byte file
        ' give ten 128-byte records and a 1300-byte output.
        Dim Rtn As Boolean         '当プロシージャの戻り値

        Dim ioStream1 As System.IO.FileStream
        Dim ioStream2 As System.IO.FileStream
        Dim intLen As Integer
        Dim byteSrc() As Byte
        Dim ErrMsg As String
        Dim FileSize As Long

        Rtn = False

        On Error GoTo CatchErr             '例外トラップを設定

        Call Pf_LogOutput("共通送信処理", "送信ファイル改行付加処理　開始")

        ErrMsg = ""

        ' The size must be a whole number of records, and an empty file passes and yields an empty
        ' output. With Arg_RecLen 2 the Mod divides by zero, which raises a runtime error caught
        ' by CatchErr.
        FileSize = FileLen(asTgtFile)
        'ファイルサイズがレコードの倍数でなかったらエラーとする
        If FileSize Mod (Arg_RecLen - 2) <> 0 Then
            ErrMsg = "送信ファイルサイズが不正です。（レコード長の倍数になっていません）"
            GoTo CatchErr
        End If
        Call Pf_LogOutput("共通送信処理", "送信ファイルサイズチェック完了 ファイルサイズ：" & FileSize)

        ' asCnvFile is set before the streams open, and FileMode.Create creates the .cnv file or
        ' truncates an existing one.
        asCnvFile = asTgtFile & ".cnv"
        '出力ファイル
        ioStream2 = New System.IO.FileStream(asCnvFile, System.IO.FileMode.Create, System.IO.FileAccess.Write)

        '入力ファイル
        ioStream1 = New System.IO.FileStream(asTgtFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)

        Do
            '１行ずつ読み込み
            byteSrc = Nothing
            ' An upper bound of Arg_RecLen - 3 gives exactly Arg_RecLen - 2 bytes, so each read
            ' covers one record.
            ReDim byteSrc(Arg_RecLen - 2 - 1)
            '１行の読込み
            intLen = ioStream1.Read(byteSrc, 0, byteSrc.Length)
            ' Read returns 0 at end of file; each pass writes the bytes read, followed by the two
            ' bytes that Shift_JIS produces for CR LF.
            If intLen = 0 Then Exit Do

            '読み込んだデータの出力
            ioStream2.Write(byteSrc, 0, intLen)
            '改行付加
            ioStream2.Write(System.Text.Encoding.GetEncoding("shift_jis").GetBytes(vbCrLf), 0, 2)

        Loop
        '入力ファイルのクローズ
        ioStream1.Close()
        '出力ファイルのクローズ
        ioStream2.Close()

        Call Pf_LogOutput("共通送信処理", "送信ファイル改行付加処理 終了 [" & asCnvFile & " に出力しました。")
        '正常終了
        Pf_FileCnvProc = True
        Exit Function

CatchErr:

        If Err.Number <> 0 Then
            Ps_Msg = "異常終了<" & Err.Number & ">" & Err.Description
            Call Pf_LogOutput("共通送信処理", Ps_Msg)
        End If
        ' Streams still open when a failure jumps here are closed, so the input and .cnv files are
        ' not left locked.
        If Not ioStream1 Is Nothing Then ioStream1.Close()
        If Not ioStream2 Is Nothing Then ioStream2.Close()

        If ErrMsg <> "" Then
            Call Pf_LogOutput("共通送信処理", ErrMsg)
        End If

        If Gs_ErrMsg = "" Then
            If Ps_Msg <> "" Then
                Gs_ErrMsg = "エラーNo.21:送信ファイル改行付加処理にてエラーが発生しました。エラー内容：" & Ps_Msg
            Else
                Gs_ErrMsg = "エラーNo.21:送信ファイル改行付加処理にてエラーが発生しました。エラー内容：" & ErrMsg
            End If
        End If

        Call Pf_LogOutput("共通送信処理", "送信ファイル改行付加処理 異常")
        '戻り値の設定
        Pf_FileCnvProc = Rtn
    End Function

End Module
