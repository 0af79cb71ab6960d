' Runs one SFTP job from the command line. Main first writes an NG flag file, then checks for the
' sftp work folder. It validates the arguments with Pf_ArgChk, loads connection settings with
' Gf_ReadIni, checks for the password DLL and calls Gf_SFTPNetconnect. A failing check in this
' module sets Gs_ErrMsg and sends Main to ABEND, which rewrites the flag as NG with that message
' and exits with -1; success rewrites it as OK and exits with 0. Arguments and INI values are kept
' in module-level globals, so they must be loaded before the connection step reads them.
' Gs_SysPath must be set before anything else, because the log, INI and work-folder paths are all
' built from it.
Option Explicit On

Imports 薬VAN通信_SFTPComm.clsFile
Imports 薬VAN通信_SFTPComm.clsObject
Imports 薬VAN通信_SFTPComm.clsSFTP
Imports SDNVANCom

Module mdl_common
	'=========================================================================================
	'   機能　：　ＳＦＴＰを利用した汎用通信
	'-----------------------------------------------------------------------------------------
	'   関数　：　
	'      Main             メイン処理
	'      Pf_ArgChk        引数チェック
	'      Gf_ReadIni       INIファイル読込
	'-----------------------------------------------------------------------------------------
	'   備  考：　
	'=========================================================================================

	'共通関数群モジュール
	'ファイル操作関数
	Public xFILE As New clsFile
	'アーカイブ（圧縮）関数
	Public xARC As New clsArchive
	Public xOBJ As New clsObject
	'SFTP操作関数
	Public xSFTP As New clsSftp


	'-----------------------------------------------------------------------------------------
	'   定数定義
	'-----------------------------------------------------------------------------------------
	' ファイル出力関連定数定義
	Public Const FILE_INI As String = "zaiko.ini"                 ' 設定ファイル名
	''' <summary>
	''' Pf_LogOutput appends one timestamped line per call to this file in the log folder; nothing
	''' is logged when that folder does not exist.
	''' </summary>
	Public Const FILE_LOG As String = "薬VAN通信_SFTPComm.log"   ' 処理ログファイル名
	''' <summary>
	''' Gf_FlgOutput writes this file beside the executable as status, comma, error message and
	''' CRLF, replacing any earlier copy.
	''' </summary>
	Public Const FILE_FLG_EXP As String = "CONNECT.TXT"            ' SDN通信起動可能フラグファイル名
	Public Const FILE_LIST As String = "FileSize.txt"             ' ファイルサイズリスト
	Public Const FILE_SFTP As String = "PSFTP.exe"                ' SDN接続実行ファイル名
	Public Const FILE_RET As String = "PSFTPRET.txt"              ' SDN接続結果返却ファイル名
	''' <summary>
	''' Main requires this file in the executable's folder before it attempts the connection, and
	''' fails with error No.34 otherwise.
	''' </summary>
	Public Const FILE_DLL As String = "SDNVANCom.dll"             ' SDNVANCom.dll読込ファイル名

	''' <summary>
	''' The folder constants carry a separator at both ends, so a file name can be appended
	''' directly, as Pf_LogOutput does with FILE_LOG and Gf_IniPathGet does with the INI name.
	''' </summary>
	Public Const DIR_LOG As String = "\log\"                      ' ログフォルダ名
	Public Const DIR_INI As String = "\ini\"                      ' INIフォルダ名
	Public Const DIR_SFTP As String = "\sftp\"                    ' sftpフォルダ名
	Public Const DIR_SYS As String = "\tanavan\"
	Public Const DIR_WORK As String = "\work\"
	Public Const EXT_TMP As String = ".tmp"
	Public Const EXT_DAT As String = ".dat"
	Public Const EXT_SV As String = "-SV"

	Public Const SVDIR_HOME As String = "/"
	Public Const DIRCMD_OK As String = "Listing directory"

	Public Const PRGNAME As String = "SFTP汎用通信"

	''' <summary>
	''' Gf_FlgCheck compares only the first two characters of the flag file with Gc_OK, so a flag
	''' written as OK followed by a comma reads as success.
	''' </summary>
	Public Const Gc_OK As String = "OK"
	Public Const Gc_NG As String = "NG"


	' 汎用
	'-------------------------------------------------------------------------------
	'   ＩＮＩファイル内容
	'-------------------------------------------------------------------------------
	Public Gs_INI_SFTPURL As String
	Public Gs_INI_USERID As String
	Public Gs_INI_SubCD As String
	Public Gs_INI_PortNo As String
	Public Gs_INI_Session As String
	''' <summary>
	''' Held in milliseconds: Gf_ReadIni multiplies the INI value in minutes by 60000, so the
	''' default of 10 becomes 600000.
	''' </summary>
	Public Gi_INI_TimeOut As Integer
	Public Gs_INI_KOUCD As String
	Public Gs_INI_TENCD As String

	'-------------------------------------------------------------------------------
	'   起動引数
	'-------------------------------------------------------------------------------
	Public Arg_ProcID As String
	''' <summary>
	''' Ends with a backslash when not empty, e.g. C:\data becomes C:\data\.
	''' </summary>
	Public Arg_PCDir As String
	Public Arg_PCFile As String
	Public Arg_SVDir As String
	Public Arg_SVFile As String
	Public Arg_SumKbn As String
	Public Arg_RenKbn As String
	Public Arg_CrLfKbn As String
	''' <summary>
	''' Set by Val, which reads leading digits only: "128" gives 128, "12x" gives 12 and "abc" gives
	''' 0. A value of 0 fails the send check when Arg_CrLfKbn is 1.
	''' </summary>
	Public Arg_RecLen As Integer


	'-------------------------------------------------------------------------------
	'   SDN接続用変数
	'-------------------------------------------------------------------------------
	'共有メモリに格納する文字列
	Public Gs_ComArg As String
	'SFTP接続ユーザーID
	Public Gs_UserID As String
	'SFTP接続パスワード
	Public Gs_Password As String
	'SFTP接続先URL
	Public Gs_ConnUrl As String
	'アプリケーションパス
	Public Gs_SysPath As String
	'フラグファイルパス
	Public Gs_FlgPath As String
	'エラーメッセージ
	Public Gs_ErrMsg As String

	''' <summary>
	''' Month, Day, Time and FileName take the values 5 to 8 by counting on from Size, and no member
	''' has the value 1.
	''' </summary>
	Public Enum enmFile
		Attr = 0 '         属性
		User1 = 2 '          所有者
		User2 = 3 '          所有者グループ
		Size = 4 '         ファイルサイズ
		Month 'month       月
		Day 'day         日
		Time 'time        時間
		FileName 'filename    ファイル名
	End Enum

    '-----------------------------------------------------------------------------------------
    '   内容　：　汎用通信_SFTPメイン処理
    '-----------------------------------------------------------------------------------------
    '   戻値  ：　終了コード
    '             0:正常終了 0以外：異常終了
    '-----------------------------------------------------------------------------------------
    '   備  考：　
    '-----------------------------------------------------------------------------------------
    Public Sub Main()
		Dim lsComPath As String
		Const lsModule As String = "通信処理"

		On Error GoTo ABEND	   'エラーGOTO

		' Must come before the first log write, since Pf_LogOutput, Gf_IniPathGet and the work
		' folder path all build on it; the trailing backslash is removed so that later code can
		' add its own.
		Gs_SysPath = My.Application.Info.DirectoryPath
		If Right(Gs_SysPath, 1) = "\" Then
			Gs_SysPath = Left(Gs_SysPath, Len(Gs_SysPath) - 1)
		End If

		'フラグパスを設定
		Gs_FlgPath = Gs_SysPath & "\" & FILE_FLG_EXP
		' Writing NG first means any exit before the final OK write, including a crash, leaves the
		' flag reporting failure.
		Call Gf_FlgOutput(Gs_FlgPath, Gc_NG)

		'変数初期化
		Gs_ErrMsg = ""

		Call Pf_LogOutput(lsModule, "開始")

		' The sftp folder is looked for under the directory that xFILE.GetParentDir returns for
		' the executable's folder; if it is absent, the run stops with error No.01.
		lsComPath = xFILE.GetParentDir(Gs_SysPath & "\", 0) & DIR_SFTP
		If System.IO.Directory.Exists(lsComPath) = False Then
			Call Pf_LogOutput(lsModule, "作業フォルダ[" & lsComPath & "]が見つかりません。")
			Gs_ErrMsg = "エラーNo.01:通信処理作業フォルダがありませんでした。フォルダ名：" & lsComPath
			GoTo ABEND
		End If

		'cmd.exeのカレントディレクトリ設定（UNC形式のＰＣフォルダ名の為）（異常終了GOTO記入）

		xSFTP.SetWorkDir(lsComPath)

		'引数チェック（異常終了GOTO記入）
		If Pf_ArgChk() = False Then GoTo ABEND

		'INIファイルを読込む（異常終了GOTO記入）
		If Gf_ReadIni() = False Then GoTo ABEND
		Call Pf_LogOutput(lsModule, "処理ID[" & Arg_ProcID & "]")

        'パスワード発行用dllファイル存在チェック
        If System.IO.File.Exists(Gs_SysPath & "\" & FILE_DLL) = False Then
            Call Pf_LogOutput(lsModule, "パスワード発行用ファイルが見つかりません。")
            Gs_ErrMsg = "エラーNo.34:パスワード発行用ファイルが見つかりません。ファイル名：" & Gs_SysPath & "\" & FILE_DLL
            GoTo ABEND
        End If

        '先方ネット接続（異常終了GOTO記入）
        If Gf_SFTPNetconnect() = False Then GoTo ABEND
		Call Pf_LogOutput(lsModule, "正常終了")
		'フラグ出力
		Call Gf_FlgOutput(Gs_FlgPath, Gc_OK)
		'プログラムを正常終了する
		On Error GoTo 0
		' Exit ends the process here, so the ABEND block below runs only through a GoTo or a
		' runtime error in Main.
		System.Environment.Exit(0)
		Return

        '-----------------------------------------------------------------------------------------
        '   異常終了処理
        '-----------------------------------------------------------------------------------------
        ABEND:
		' Gs_ErrMsg holds the message of the check that failed, or stays empty when a runtime
		' error in Main itself brought control here, and it is written into the NG flag.
		Call Pf_LogOutput(lsModule, "異常終了")
		'フラグ出力
		Call Gf_FlgOutput(Gs_FlgPath, Gc_NG, Gs_ErrMsg)
		'プログラムを異常終了する
		System.Environment.Exit(-1)

	End Sub

    '-----------------------------------------------------------------------------------------
    '   内容　：　起動時引数チェック処理
    '-----------------------------------------------------------------------------------------
    '   引数  ：　なし
    '
    '   戻値  ：　１: OK
    '             False: NG
    '-----------------------------------------------------------------------------------------
    '   備  考：　
    '-----------------------------------------------------------------------------------------
    Private Function Pf_ArgChk() As Boolean
		' Also read after the loop below: once the For finishes, i equals the number of arguments,
		' and the per-operation checks test that count.
		Dim i As Integer
		Dim liBuf As Short
		Dim lvArg As Object
		Dim lsMess As String
		Const lsModule As String = "通信処理"

		lsMess = ""

		On Error GoTo ARG_ERROR	   'エラーGOTO

		'初期化
		Pf_ArgChk = False

		'引数をVBAガイドラインに沿ってセット
		' Runs of spaces part the arguments, but not inside quotes, so a quoted folder keeps its spaces.
		lvArg = System.Text.RegularExpressions.Regex.Split(Trim(Command()), " +(?=(?:[^""]*""[^""]*"")*[^""]*$)")

		'引数が足りない場合、エラーとする
		If UBound(lvArg) < 4 Then
			' Five positional arguments are required: processing ID, PC folder, PC file, server
			' folder and server file. An empty one can be passed as a pair of quotes.
			lsMess = "引数が不足しています"
			GoTo ARG_ERROR
		End If

		' Strips one pair of surrounding double quotes, so a quoted path with spaces keeps its
		' text and a pair of quotes alone gives an empty value.
		For i = 0 To UBound(lvArg)
			If Left(lvArg(i), 1) = """" And Right(lvArg(i), 1) = """" Then
				lvArg(i) = Mid(lvArg(i), 2, Len(lvArg(i)) - 2)
			End If
		Next i
		Arg_ProcID = Trim(lvArg(0))
		If Trim(lvArg(1)) = "" Then
			Arg_PCDir = ""
		Else
			Arg_PCDir = lvArg(1) & IIf(Right(lvArg(1), 1) = "\", "", "\")
		End If
		Arg_PCFile = lvArg(2)
		If Trim(lvArg(3)) = "" Then
			Arg_SVDir = ""
		Else
			Arg_SVDir = Trim(lvArg(3))

			' Forces a leading and a trailing slash: data/in becomes /data/in/, and / stays /.
			Arg_SVDir = IIf(Left(Arg_SVDir, 1) = "/", Arg_SVDir, "/" & Arg_SVDir)
			Arg_SVDir = Arg_SVDir & IIf(Right(Arg_SVDir, 1) = "/", "", "/")
		End If
		Arg_SVFile = Trim(lvArg(4))
		
		If Arg_ProcID = "受信" Then
			' Receive needs seven arguments, with the summary flag at index 5 and the server
			' rename flag at index 6.
			If i < 7 Then
				lsMess = "引数が不足しています"
				GoTo ARG_ERROR
			Else
				Arg_SumKbn = Trim(lvArg(5))
				Arg_RenKbn = Trim(lvArg(6))
			End If
		Else
			Arg_SumKbn = ""
			Arg_RenKbn = ""
			' Send and delete clear the receive-only flags; the CRLF flag defaults to 0 and the
			' record length to 0 unless send supplies them.
			Arg_CrLfKbn = "0"
			Arg_RecLen = 0
			If Arg_ProcID = "送信" Then
				' Six arguments supply the CRLF flag at index 5, and seven also supply the record
				' length at index 6. With only five arguments, i is 5 and both defaults stay.
				If i > 5 Then
					Arg_CrLfKbn = Trim(lvArg(5))
					If i > 6 Then
						Arg_RecLen = Val(Trim(lvArg(6)))
					End If
				End If
			End If
		End If

		' 起動引数チェック
		If Arg_ProcID = "" Then
			' Neither this branch nor the unknown-ID branch uses GoTo: control falls past the End
			' If into ARG_ERROR with the result still False.
			lsMess = "通信処理ID[" & Arg_ProcID & "]"
		Else
			liBuf = Gf_ProcIDBalanse(Arg_ProcID)
			If liBuf = -1 Then
				lsMess = "処理ID[" & Arg_ProcID & "]"
			Else
				Select Case liBuf
					Case 1
						If Arg_PCDir = "" Then
							lsMess = "受信用のPCフォルダが未設定です。"
							GoTo ARG_ERROR
						End If
						If System.IO.Directory.Exists(Arg_PCDir) = False Then
							lsMess = "受信用のフォルダ[" & Arg_PCDir & "]がPCにありません。"
							GoTo ARG_ERROR
						End If
						If InStr(Arg_PCFile, "*") <> 0 Then
							lsMess = "受信後ファイル名にワイルドカードは指定できません。ファイル名：" & Arg_PCFile
							GoTo ARG_ERROR
						End If
						If Arg_SVFile = "" Then
							lsMess = "受信ファイル名が指定されていません。"
							GoTo ARG_ERROR
						End If
						' Only the exact pattern *.tmp is refused; other patterns such as *.dat
						' pass.
						If Arg_SVFile = "*" & EXT_TMP Then
							lsMess = "受信ファイル名に*.tmpは指定できません。"
							GoTo ARG_ERROR
						End If
						If Arg_SumKbn = "" Then
							lsMess = "受信ファイルのまとめ区分が未設定です。"
							GoTo ARG_ERROR
						End If
						If Arg_RenKbn = "" Then
							lsMess = "サーバファイル名変更区分が未設定です。"
							GoTo ARG_ERROR
						End If
						If Arg_SumKbn = "1" And Trim(Arg_PCFile) = "" Then
							'まとめる場合でファイル名が未設定
							lsMess = "まとめ区分：1の時は、受信ファイル名を指定してください。"
							GoTo ARG_ERROR
						End If
					Case 2
						If Arg_PCDir = "" Then
							lsMess = "送信用PCフォルダが未設定です。"
							GoTo ARG_ERROR
						End If
						If System.IO.Directory.Exists(Arg_PCDir) = False Then
							lsMess = "送信用のフォルダ[" & Arg_PCDir & "]がPCにありません。"
							GoTo ARG_ERROR
						End If
						If Arg_PCFile = "" Then
							lsMess = "送信対象ファイル名が未設定です。"
							GoTo ARG_ERROR
						End If
						'ファイル存在チェック
						If Dir(Arg_PCDir & Arg_PCFile) = "" Then
							' Dir accepts wildcards, so a PC file pattern passes the check above
							' when any file matches it.
							lsMess = "送信対象ファイルが存在しません。"
							GoTo ARG_ERROR
						End If
						If InStr(Arg_SVFile, "*") <> 0 Then
							lsMess = "送信後サーバファイル名にワイルドカードは使用できません。ファイル名：" & Arg_SVFile
							GoTo ARG_ERROR
						End If
						' An empty sixth argument resets the flag to 0. With flag 1, a record
						' length of 0 is refused, including a length that Val could not read.
						If Arg_CrLfKbn = "" Then Arg_CrLfKbn = "0"
						If Arg_CrLfKbn = "1" And Arg_RecLen = 0 Then
							'改行コードを付加する場合でレコード長が未設定
							lsMess = "改行コードを付加する場合はレコード長を指定してください。"
							GoTo ARG_ERROR
						End If
					' Delete needs only the server file name; the PC folder and PC file are not
					' checked.
					Case 3
						If Arg_SVFile = "" Then
							lsMess = "削除対象サーバファイル名が未設定です。"
							GoTo ARG_ERROR
						End If
				End Select

				'起動引数をログに出力
				Call Pf_LogOutput(lsModule, "<========= 起動引数リスト =========>")
				Call Pf_LogOutput(lsModule, "処理ID　　　：" & Arg_ProcID)
				Call Pf_LogOutput(lsModule, "PCフォルダ　：" & Arg_PCDir)
				Call Pf_LogOutput(lsModule, "PCファイル名：" & Arg_PCFile)
				Call Pf_LogOutput(lsModule, "SVフォルダ　：" & Arg_SVDir)
				Call Pf_LogOutput(lsModule, "SVファイル名：" & Arg_SVFile)
				If Arg_ProcID = "受信" Then
					Call Pf_LogOutput(lsModule, "まとめ区分　：" & Arg_SumKbn)
					Call Pf_LogOutput(lsModule, "SV付加区分　：" & Arg_RenKbn)
				End If
				If Arg_ProcID = "送信" Then
					Call Pf_LogOutput(lsModule, "改行付加区分：" & Arg_CrLfKbn)
					Call Pf_LogOutput(lsModule, "レコード長  ：" & Arg_RecLen)
				End If
				Call Pf_LogOutput(lsModule, "<==================================>")

				' The argument list is logged only after every check has passed.
				Pf_ArgChk = True

				On Error GoTo 0

				Exit Function
			End If
		End If
ARG_ERROR:

		' A runtime error reaching this label replaces the check's message with the error number
		' and description.
		If Err.Number <> 0 Then
			lsMess = "異常終了<" & Err.Number & ">" & Err.Description
		End If
		Call Pf_LogOutput(lsModule, "起動引数チェックにてエラー：" & lsMess)
		Gs_ErrMsg = "エラーNo.35:起動引数チェックエラー　[内容]" & lsMess
		Exit Function
	End Function

    '-----------------------------------------------------------------------------------------
    '   内容　：　INIファイルを読込む
    '-----------------------------------------------------------------------------------------
    '   引数  ：　なし
    '
    '   戻値  ：　１: OK
    '             False：NG
    '-----------------------------------------------------------------------------------------
    '   備  考：　
    '-----------------------------------------------------------------------------------------
    Public Function Gf_ReadIni() As Boolean

		Dim lsIniFile As String
		Dim lsBuf As String
		Dim lsMsg As String
		Dim lbRtn As Boolean

		'初期化
		lbRtn = False

		On Error GoTo INI_ABEND	 'エラーGOTO

		'INIファイルパス取得
		lsIniFile = Gf_IniPathGet(FILE_INI)

		' SFTPサーバURL(必須)
		Gs_ConnUrl = xFILE.ReadIni(lsIniFile, "CONNECT", "SFTPURL", "")
		' SDNポート番号 
		Gs_INI_PortNo = xFILE.ReadIni(lsIniFile, "CONNECT", "PORTNO", "")
		' SDNセッション番号 
		Gs_INI_Session = xFILE.ReadIni(lsIniFile, "CONNECT", "SESSION", "")
		' タイムアウト(分)
		lsBuf = xFILE.ReadIni(lsIniFile, "CONNECT", "TIMEOUT", "10")
		' A TIMEOUT that is not a number makes Double.Parse throw and lands in INI_ABEND. Above
		' 35791 minutes the product overflows Integer and fails the same way, while 1.5 gives
		' 90000.
		Gi_INI_TimeOut = Double.Parse(lsBuf) * 60000

		' ユーザーID 
		Gs_INI_USERID = xFILE.ReadIni(lsIniFile, "SDNCD", "USERID", "")
		' With no USERID, the ID is the first five characters of KOUCD followed by TENCD: ABCDEFG
		' and 123 give ABCDE123, which passes the eight-character check.
		If Gs_INI_USERID = "" Then
			'SDNIDがなければ

			Gs_INI_KOUCD = xFILE.ReadIni(lsIniFile, "SDNCD", "KOUCD", "")
			Gs_INI_TENCD = xFILE.ReadIni(lsIniFile, "SDNCD", "TENCD", "")

            '行コード、店コードがあればユーザーIDとする
            If (Gs_INI_KOUCD <> "" And Gs_INI_TENCD <> "") Then
				Gs_INI_USERID = Mid(Gs_INI_KOUCD, 1, 5) & Gs_INI_TENCD
			End If
		End If
		' サブコード 
		Gs_INI_SubCD = xFILE.ReadIni(lsIniFile, "SDNCD", "SUBCD", "")
		If Gs_INI_SubCD = "" Then Gs_INI_SubCD = "0"

        'FTPサーバURLチェック
        If Gs_ConnUrl = "" Then
            lsMsg = "SFTPサーバURL[" & Gs_ConnUrl & "]"
            GoTo INI_ABEND
        End If

        'ユーザーID(ＳＤＮＩＤ＝８桁)チェック
        If Len(Gs_INI_USERID) <> 8 Then
			' Any length other than eight fails, including when USERID is empty and KOUCD or TENCD
			' is missing; only an ID that passes is copied to Gs_UserID.
			lsMsg = "ユーザーID[" & Gs_INI_USERID & "]"
			GoTo INI_ABEND
		Else
			Gs_UserID = Gs_INI_USERID
		End If

        On Error GoTo 0
        Return True

INI_ABEND:
        ' A deliberate GoTo leaves Err.Number at 0, so lsMsg keeps the name of the failing
        ' setting. Either way, only the log gets the detail; Gs_ErrMsg gets the generic error
        ' No.02.
        If Err.Number <> 0 Then
			lsMsg = "異常終了<" & Err.Number & ">" & Err.Description
		End If
		Call Pf_LogOutput("INIファイル読込", lsMsg)
		Gs_ErrMsg = "エラーNo.02:INIファイルの設定に誤りがあります。通信処理が起動できませんでした。"
		Return lbRtn
	End Function

    '-----------------------------------------------------------------------------------------
    '   内容　： 引数で渡された処理名からSwitch処理用数値を取得する
    '-----------------------------------------------------------------------------------------
    '   引数  ：　byval asProcID as String   処理名
    '
    '   戻値  ：　Integer   数値
    '             
    '-----------------------------------------------------------------------------------------
    '   備  考：　
    '-----------------------------------------------------------------------------------------
    Private Function Gf_ProcIDBalanse(ByRef asProcID As String) As Short

		' Receive, send and delete map to 1, 2 and 3, which Pf_ArgChk uses to choose its checks.
		' Any other text, compared exactly, gives -1.
		Select Case asProcID 'ファストエラーは、メニュー送信時に処理(本処理ではエラーにならない筈)
			Case "受信"
				Gf_ProcIDBalanse = 1
			Case "送信"
				Gf_ProcIDBalanse = 2
			Case "削除"
				Gf_ProcIDBalanse = 3
			Case Else
				Gf_ProcIDBalanse = -1
		End Select

	End Function

    '-----------------------------------------------------------------------------------------
    '   内容　：　パスワード作成処理
    '-----------------------------------------------------------------------------------------
    '   引数  ：　ByVal  asUsrID　   As String    ユーザーＩＤ
    '             ByVal  asSubCD     As String    サブコード
    '
    '   戻値  ：　作成したパスワード
    '-----------------------------------------------------------------------------------------
    '   備  考：　
    '-----------------------------------------------------------------------------------------
    Public Function Gf_CreatePwd(ByRef asUsrID As String, ByRef asSubCD As String) As String
        ' Creates a new SDNVANCom object on each call and returns whatever its PWDGet gives for
        ' the user ID and sub code.
        Dim objSDNVANCom As New SDNVANCom.SDNVANCom

        Return objSDNVANCom.PWDGet(asUsrID, asSubCD)

    End Function

    '-----------------------------------------------------------------------------------------
    '   内容　：　フラグファイル存在チェック処理
    '-----------------------------------------------------------------------------------------
    '   引数  ：　ByRef  astrDirPath　 As String    チェックするフラグを出力するフォルダ
    '
    '   戻値  ：　True:OK False:NG
    '-----------------------------------------------------------------------------------------
    '   備  考：　
    '-----------------------------------------------------------------------------------------
    Public Function Gf_FlgCheck(ByRef asFilePath As String) As Boolean
		Dim lnFileNo As Short
		Dim lsRET As String
		'初期化
		Gf_FlgCheck = False

		' A missing flag file returns False without opening anything.
		If Dir(asFilePath, FileAttribute.Archive) = "" Then
			Exit Function
		End If

		lnFileNo = FreeFile()
		FileOpen(lnFileNo, asFilePath, OpenMode.Binary, OpenAccess.Read)
		Input(lnFileNo, lsRET)
		FileClose(lnFileNo)

		' A flag written by Gf_FlgOutput as OK followed by a comma gives True; an NG flag or an
		' empty file gives False.
		If Mid(lsRET, 1, 2) = Gc_OK Then
			Gf_FlgCheck = True
		End If

	End Function

    '-----------------------------------------------------------------------------------------
    '   内容　：　フラグファイル出力処理
    '-----------------------------------------------------------------------------------------
    '   引数  ：　ByRef  astrDirPath　 As String    フラグを出力するフォルダ
    '             ByVal  asText       As String    出力文字列
    '             ByVal  asErrMsg     As String    エラーメッセージ（無い時は""）
    '
    '   戻値  ：　なし
    '-----------------------------------------------------------------------------------------
    '   備  考：　
    '-----------------------------------------------------------------------------------------
    Public Sub Gf_FlgOutput(ByRef asFilePath As String, ByRef asText As String, Optional ByRef asErrMsg As String = "")
		Dim lnIndex As Integer
		Dim lsBuf As String
		Dim lnFileNo As Short

		'初期化
		On Error Resume Next
		' Repeats until the file is gone, at most 21 tries a second apart. Resume Next ignores
		' delete errors, so the loop keeps retrying.
		Do While System.IO.File.Exists(asFilePath) And lnIndex <= 20
			If lnIndex > 0 Then Call xFILE.ProcWait(1)
			Kill(asFilePath)
			System.Windows.Forms.Application.DoEvents()
			lnIndex += 1
		Loop

		'フラグファイルは起動中、ひとつでなければならないため以前のフラグファイルは削除
		lnFileNo = FreeFile()
		FileOpen(lnFileNo, asFilePath, OpenMode.Binary, OpenAccess.Write)
		' Writes one line of status, comma, error message and CRLF, for example OK followed by a
		' comma alone on success. Write errors here are ignored under Resume Next.
		FilePut(lnFileNo, asText & "," & asErrMsg & vbCrLf)
		FileClose(lnFileNo)
		' Cleared after closing so that the error label does not close the same number again.
		lnFileNo = 0
		On Error GoTo 0

		On Error GoTo lblError
		lnIndex = 0

		' Because write errors were ignored, this loop checks that the file exists, polling
		' through ProcWait(0). It gives up with a log entry once the file is still missing after
		' more than 20 polls, and the caller gets no result either way.
		Do
			Call xFILE.ProcWait(0)
			' フラグファイルの存在を確認する
			lsBuf = Dir(asFilePath, FileAttribute.Normal)
			If lnIndex > 20 And lsBuf = "" Then
				Call Pf_LogOutput("FLG出力", "フラグファイルが存在しない")
				GoTo lblError
			ElseIf lsBuf <> "" Then
				'ファイルが作成され、かつ開くことができる状態になったら抜ける
				Exit Do
			End If

			lnIndex += 1
		Loop
		On Error GoTo 0
		Exit Sub

lblError:
		If lnFileNo <> 0 Then
			FileClose(lnFileNo)
			lnFileNo = 0
		End If
	End Sub

    '-----------------------------------------------------------------------------------------
    '   内容　：　ログファイル出力処理
    '-----------------------------------------------------------------------------------------
    '   引数  ：　ByVal  asModule 　 As String    実行処理名
    '             ByVal  asMsg    　 As String    出力内容
    '
    '   戻値  ：　なし
    '-----------------------------------------------------------------------------------------
    '   備  考：　
    '-----------------------------------------------------------------------------------------
    Public Sub Pf_LogOutput(ByRef asModule As String, ByRef asMsg As String)
		Dim lnFileNo As Short
		Dim lsFile, lsDir As String

		On Error GoTo lblEnd

		lsDir = xFILE.GetParentDir(Gs_SysPath & "\", 0) & DIR_LOG
		' When the log folder is missing, logging is skipped; the folder is not created.
		If System.IO.Directory.Exists(lsDir) = False Then
			Exit Sub
		End If
		lnFileNo = FreeFile()
		lsFile = lsDir & FILE_LOG
		FileOpen(lnFileNo, lsFile, OpenMode.Append)
		' Each call opens the file, appends one line in the form yy/MM/dd HH:mm:ss:
		' [module]message and closes it, so a failed write loses only that line.
		PrintLine(lnFileNo, Format(Now, "yy/MM/dd HH:mm:ss") & ": [" & asModule & "]" & asMsg)
		FileClose(lnFileNo)
		Exit Sub

' Any file error ends the call quietly, so logging cannot stop the caller.
lblEnd:
		On Error GoTo 0
	End Sub

    '-----------------------------------------------------------------------------------------
    '   内容　：　INIファイルフルパス名称取得
    '-----------------------------------------------------------------------------------------
    '   引数  ：　asIniFile String  INIファイル名
    '
    '   戻り値：  ExePath：INIフルパス名
    '-----------------------------------------------------------------------------------------
    '   備  考：
    '-----------------------------------------------------------------------------------------
    Public Function Gf_IniPathGet(ByRef asIniFile As String) As String
		Dim lsIniFile As String

		On Error GoTo lblError
		Gf_IniPathGet = ""
		lsIniFile = xFILE.GetParentDir(Gs_SysPath & "\", 0) & DIR_INI & asIniFile
		' Falls back to the bare file name and leaves its resolution to xFILE.ReadIni.
		If System.IO.File.Exists(lsIniFile) = False Then
			lsIniFile = asIniFile
		End If

		Return lsIniFile
' On an error, the function returns the empty string it was initialized with.
lblError:
	End Function

End Module
