' Shared support for a batch job. It opens an ODBC connection to an Access database file, runs SQL
' text into DataTables, appends lines to a daily log file, and provides field checks and CSV
' helpers built on Shift_JIS byte positions. gstrAppPath must be set before gfncStartBat, because
' both the log folder and the database path are built from it. gfncStartBat opens the connection
' that gfncQuery and the two lookup functions use, and gsubEndBat closes it. Handled errors go to
' gsubErrProc, which raises gblnAbEndFlg, closes every open file and the connection, and usually
' logs the error.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc

Public Module modSELTETIA10
	'   ===============================================================================
	'   機能      : 医療費振療費明細書管理シテムの大域宣言エリア

	'   変数宣言
	'   定数
	Public Const GC_PROVIDER As String = "Microsoft.Jet.OLEDB.4.0" 'プロバイダ名
	Public Const GC_DATASOURCE As String = "ErrChkS.mdb" ' データソース名
    ''' <summary>
    ''' Log kind codes. gsubOutLog writes them as the third tab-separated column of each log line.
    ''' </summary>
    Public Const GC_LOG_INFO As String = "I" '情報
	Public Const GC_LOG_WARN As String = "W" '警告
	Public Const GC_LOG_ERROR As String = "E" 'エラー
	''' <summary>
	''' Declared as a zero-based column index. The CSV helpers below take their column or position
	''' numbers as arguments instead of reading this constant.
	''' </summary>
	Public Const COL_START_POS As Short = 0 ' カラムのスタート位置

	''' <summary>
	''' Record kind codes: M, H1 to H5, D1, T1 to T5 and E.
	''' </summary>
	Public Const GC_CSV_M As String = "M" ' マスタCSV
	Public Const GC_CSV_H1 As String = "H1" ' ヘッダーＣＳＶ１
	Public Const GC_CSV_H2 As String = "H2" ' ヘッダーＣＳＶ２
	Public Const GC_CSV_H3 As String = "H3" ' ヘッダーＣＳＶ３
	Public Const GC_CSV_H4 As String = "H4" ' ヘッダーＣＳＶ４
	Public Const GC_CSV_H5 As String = "H5" ' ヘッダーＣＳＶ５
	Public Const GC_CSV_D1 As String = "D1" ' データＣＳＶ１
	Public Const GC_CSV_T1 As String = "T1" ' トレーラーＣＳＶ１
	Public Const GC_CSV_T2 As String = "T2" ' トレーラーＣＳＶ２
	Public Const GC_CSV_T3 As String = "T3" ' トレーラーＣＳＶ３
	Public Const GC_CSV_T4 As String = "T4" ' トレーラーＣＳＶ４
	Public Const GC_CSV_T5 As String = "T5" ' トレーラーＣＳＶ５
	Public Const GC_CSV_E As String = "E" ' エンドＣＳＶ

	''' <summary>
	''' One adapter is shared by every gfncQuery call, and each call replaces its SelectCommand.
	''' Queries must therefore run one at a time.
	''' </summary>
	Private sys_Adapter As New OdbcDataAdapter
	'//②選択クエリー用のコマンドオブジェクトを生成
	Private s_Command As New OdbcCommand
    Public gstrProvider As String
    Public gstrDataSource As String

    '//Log路径
    Public gstrLogPath As String

    ''' <summary>
    ''' Base folder for the job. It must be assigned before gfncStartBat, which derives gstrLogPath
    ''' and gstrDataSource from it.
    ''' </summary>
    Public gstrAppPath As String

    '//DBコネクト
    Private gdbsConnection As OdbcConnection
    ''' <summary>
    ''' Set to False only by gfncStartBat and set to True by every gsubErrProc call. Once raised, it
    ''' stays True for the rest of the run.
    ''' </summary>
    Public gblnAbEndFlg As Boolean '//エラーフラグ

    ''' <summary>
    ''' Returns True once the database connection is open. On any failure it reports through
    ''' gsubErrProc and returns False, and the connection is then left closed.
    ''' </summary>
    Public Function gfncStartBat() As Boolean
		'   ===============================================================================
        '   機能      : “起動”処理（バッチ始め）

        On Error GoTo Err_P

        gblnAbEndFlg = False

        ' gsubOutLog writes its daily files into this folder. FileOpen can create the file but not
        ' the folder.
        gstrLogPath = gstrAppPath & "\System\Log"

        gstrProvider = GC_PROVIDER
        ' The database sits directly under the application folder. For example, gstrAppPath
        ' "C:\App" gives "C:\App\ErrChkS.mdb".
        gstrDataSource = gstrAppPath & "\ErrChkS.mdb"

        '//LogOut
        gsubOutLog(GC_LOG_INFO, "gfncStartBat", "開始しました。")

        ' DBQ gives the Access driver the full file path. Every later query goes through this
        ' single connection.
        gdbsConnection = New OdbcConnection("Driver={Microsoft Access Driver (*.mdb)};DBQ=" & gstrDataSource)
        gdbsConnection.Open()

        gfncStartBat = True
        Exit Function


        '// ** エラー処理 **
Err_P:
		gsubErrProc("gfncStartBat", Err.Description)
		gfncStartBat = False
	End Function

    ''' <summary>
    ''' Closes the connection first and only then logs the end line. If gfncStartBat never created
    ''' the connection, Close fails and control goes to gsubErrProc.
    ''' </summary>
    Public Sub gsubEndBat()
        '   ===============================================================================
        '   機能      : “終了”処理（バッチ終わり）

        On Error GoTo Err_P

        gdbsConnection.Close()

        '//LogOut
        gsubOutLog(GC_LOG_INFO, "gsubEndBat", "終了しました。")

        Exit Sub
        '// ** エラー処理 **
Err_P:
        gsubErrProc("gsubEndBat", Err.Description)
        Exit Sub
    End Sub

    ''' <summary>
    ''' Fills dt with the rows returned by pSql, which runs exactly as given, with no parameters.
    ''' Any literal in pSql must already be quoted, for example through gfncEditCol. Returns False
    ''' after gsubErrProc has logged the SQL text; gsubErrProc also closes the shared connection.
    ''' </summary>
    Public Function gfncQuery(ByVal pSql As String, ByRef dt As DataTable) As Boolean
		'   ===============================================================================
		'   機能      : SQL文でデータ取得処理
		'   引数      : pSql    SQL文

		On Error GoTo Err_P

		sys_Adapter.SelectCommand = New OdbcCommand
		
		sys_Adapter.SelectCommand.CommandType = CommandType.Text
		sys_Adapter.SelectCommand.CommandText = pSql
		sys_Adapter.SelectCommand.Connection = gdbsConnection

		s_Command.CommandType = CommandType.Text


		' dt is replaced by a new table before Fill, so rows are never appended to a table the
		' caller passed in.
		dt = New DataTable

		sys_Adapter.Fill(dt)
		sys_Adapter.SelectCommand.Parameters.Clear()

		gfncQuery = True
        Exit Function
		'// ** エラー処理 **
Err_P:
		gsubErrProc("gfncQuery", Err.Description & "＜pSql=" & pSql & "＞")
		gfncQuery = False
	End Function
	
    ''' <summary>
    ''' Appends one tab-separated line, "time, SELTETIA10, kind, procedure, message", to the file for
    ''' today's date, for example "20240401.log" under gstrLogPath. pDummy is not read.
    ''' </summary>
    Public Sub gsubOutLog(ByVal pKbn As String, ByVal pProcNm As String, ByVal pMsg As String, Optional ByVal pDummy As Boolean = False)
		'   ===============================================================================
		'   機能      : ログファイルに情報を出力する
		'   補足      : ⑶ログファイルの名称は、"YYYYMMDD.log" とする

		On Error GoTo Err_P

		Dim strLogDate As String ' ログの開始時刻
		Dim strLogTime As String
		Dim strOutLog As String ' 出力するログ情報
		Dim strLogFile As String ' テストログファイル
		Dim nFileNum As Short ' ファイルカウンタ

		strLogDate = System.DateTime.Now.ToString("yyyyMMdd")

		strLogTime = System.DateTime.Now.ToString("HH:mm:ss")

		' ログ情報の作成
		strOutLog = strLogTime & vbTab & "SELTETIA10" & vbTab & Trim(pKbn) & vbTab & Trim(pProcNm) & vbTab & Trim(pMsg)

		' ログファイルの作成
		strLogFile = gstrLogPath & "\" & strLogDate & ".log"

		' ログファイルのオープン
		nFileNum = FreeFile

		' ファイルが存在するか
		If (gfncExistFile(strLogFile)) Then
			' ログファイルへの書出(追加)
			FileOpen(nFileNum, strLogFile, OpenMode.Append)
		Else
			' ログファイルへの書出(新規)
			FileOpen(nFileNum, strLogFile, OpenMode.Output)
		End If

		' ログ情報の書出し
		PrintLine(nFileNum, strOutLog)

		' ログファイルのクローズ（Ｒ１・Ｒ２）
		FileClose(nFileNum)

        Exit Sub
        '// ** エラー処理 **
Err_P:
        ' The "1" switch stops gsubErrProc from calling gsubOutLog again, so a log file that
        ' cannot be written does not cause endless recursion.
        gsubErrProc("gsubOutLog", Err.Description & "＜pKbn=" & pKbn & ",pProcNm=" & pProcNm & ",pMsg=" & pMsg & "＞", "1")
    End Sub
	
    ''' <summary>
    ''' Errors are ignored throughout this routine so that cleanup always reaches the end. FileClose
    ''' with no arguments closes every file opened with FileOpen, including a log file left open by
    ''' a failed write.
    ''' </summary>
    Public Sub gsubErrProc(ByVal pProcNm As String, ByVal pMsg As String, Optional ByVal pLogSW As String = "")
		'   ===============================================================================
        '   引数      :
		' エラーハンドラの設定
		On Error Resume Next

		' エラーフラグをＯＮにする(中断処理を許可)
        gblnAbEndFlg = True
        ' 全ファイルクローズ
        FileClose()
        ' DBをクローズする
        gdbsConnection.Close()

        ' Any non-empty pLogSW suppresses the error log line. Only the value is tested, never its
        ' meaning.
        If pLogSW = "" Then
            gsubOutLog(GC_LOG_ERROR, pProcNm, "異常終了しました。（" & pMsg & "）")
        End If
    End Sub
	
	''' <summary>
	''' Accepts an empty string, yyyyMM, yyyyMMdd, or slashed text with fixed positions. For
	''' example, "202404" becomes "2024/04" and passes. "20240431" becomes "2024/04/31" and fails
	''' because April has 30 days. "2024/4/1" fails because the month slice "4/" cannot be
	''' converted.
	''' </summary>
	Public Function gfncChkDate(ByVal pItem As String) As Boolean
		'   ===============================================================================
		'   機能      : 入力データの妥当性チェック
		'   
		'   引数      : pItem 妥当性チェック対象データ
		'   
		'   流れ      : 日付チェック（ビジネスルール③）

		Dim strYM As String ' チェック用変数
		Dim lngLen As Integer ' 文字列の長さ
		
		On Error GoTo Err_P

		strYM = pItem
		
		lngLen = Len(strYM)
		
		' **********************************************************************
		' ブランクであれば、ＯＫ
		' **********************************************************************
		If lngLen = 0 Then
			gfncChkDate = True
			Exit Function
		End If
		
		' **********************************************************************
        ' パラメータに数値以外の文字列が入っていれば、Ｒ１・２を中断
		' **********************************************************************
        If gfncChkNum(Replace(strYM, "/", "")) = False Then
            ' Returns False without logging. The slash-free text must be digits only, with an
            ' optional leading minus that gfncChkNum then rejects because the value is negative.
            Exit Function
        End If

		' **********************************************************************
		' ６桁のパラメータの場合、「年」と「月」の間に'/'を入れる
		' **********************************************************************
		If InStr(1, strYM, "/") = 0 Then
			Select Case lngLen
				Case 6
					strYM = Mid(strYM, 1, 4) & "/" & Mid(strYM, 5, 2)
				Case 8
					strYM = Mid(strYM, 1, 4) & "/" & Mid(strYM, 5, 2) & "/" & Mid(strYM, 7, 2)
				Case Else
				' Slash-free input of any length other than 6 or 8 is rejected.
				Exit Function
			End Select
		End If
		
		' **********************************************************************
		' 月[1～12]の範囲内であるかチェック
		' **********************************************************************
		If IsDate(Mid(strYM, 1, 4), Mid(strYM, 6, 2), Mid(strYM, 9, 2)) = False Then
			' The month is always read from characters 6 and 7, and the day from characters 9 and
			' 10. The day is blank for the six-character form, so only the month is checked.
			Exit Function
		End If

        gfncChkDate = True
        Exit Function
        '// ** エラー処理 **
Err_P:
        gsubErrProc("gfncChkDate", Err.Description & "＜pItem=" & pItem & "＞")
    End Function
	
    ''' <summary>
    ''' Private, and it hides the VB IsDate inside this module. The year must be 1 to 9999 and the
    ''' month 1 to 12. The day is checked only when given, from 1 up to DaysInMonth for that year
    ''' and month.
    ''' </summary>
    Private Function IsDate(ByVal iYear As String, ByVal iMonth As String, Optional ByVal iDay As String = "") As Boolean
		'   ===============================================================================
		'   機能      : 年月日チェック処理
		'   引数     　: iYear   - 年
		'               iMonth  - 月
		'               iDay    - 日
		Dim lngDays As Integer ' １ヶ月の日数
		
		On Error GoTo Err_P
		
		'１．年チェック
		If DateTime.MinValue.Year > CInt(iYear) OrElse CInt(iYear) > DateTime.MaxValue.Year Then
			IsDate = False
			Exit Function
		End If
		
		'２．月チェック
		If DateTime.MinValue.Month > CInt(iMonth) OrElse CInt(iMonth) > DateTime.MaxValue.Month Then
			IsDate = False
			Exit Function
		End If
		
		'３．日チェック
		If iDay <> "" Then
			lngDays = DateTime.DaysInMonth(CInt(iYear), CInt(iMonth))
			If DateTime.MinValue.Day > CInt(iDay) OrElse CInt(iDay) > lngDays Then
                IsDate = False
				Exit Function
			End If
		End If
		
		' チェックＯＫの場合
        IsDate = True
        Exit Function

' Any conversion failure, such as CInt("4/"), lands here. The function then returns its default
' False without logging.
Err_P:
		
	End Function

    ''' <summary>
    ''' Empty input passes. Otherwise only the digits 48 to 57 are allowed, plus a minus sign (code
    ''' 45) in the first position only. For example, "5-" fails in the loop. "-5" passes the loop
    ''' but fails the sign check unless pMinus is "1". A lone "-" passes, because Val gives 0 for
    ''' it. Decimal points are rejected.
    ''' </summary>
    Public Function gfncChkNum(ByVal pItem As String, Optional ByVal pMinus As String = "") As Boolean
		'   ===============================================================================
		'   機能      : 文字列に数値以外があればエラーとする
		'   
		'   引数      : pItem 数字チェック対象データ
		'   
		'   流れ      : 数字チェック（ビジネスルール⑤）

		Dim strNum As String ' チェック用変数
		Dim lngLen As Integer ' 文字列の長さ
		Dim lngPos As Integer ' チェック用ループ変数
        Dim intAsc As Integer ' チェック文字コード


        On Error GoTo Err_P

        strNum = pItem

        lngLen = Len(strNum)

        ' **********************************************************************
        ' ブランクであれば、ＯＫ
        ' **********************************************************************
        If lngLen = 0 Then
            gfncChkNum = True
            Exit Function
        End If

        ' **********************************************************************
        ' パラメータに数値だけの文字列が入っているかをチェック
        ' **********************************************************************
        For lngPos = 1 To lngLen

            intAsc = Asc(Mid(strNum, lngPos, 1))

            ' Digits fall through with no action. Every other character either exits the function
            ' with False or is the leading minus.
            If intAsc >= 48 And intAsc <= 57 Then
            ElseIf intAsc = 45 Then
                If lngPos <> 1 Then
                    Exit Function
                End If
            Else
                Exit Function
            End If
        Next lngPos

        ' **********************************************************************
		' マイナス値は認めない
		' **********************************************************************
		If pMinus <> "1" And Val(strNum) < 0 Then
			' Only the exact value "1" in pMinus allows negative numbers.
			Exit Function
		End If
		
        gfncChkNum = True
        Exit Function
        '// ** エラー処理 **
Err_P:
        gsubErrProc("gfncChkNum", Err.Description & "＜pItem=" & pItem & ",pMinus=" & pMinus & "＞")
    End Function
	
    ''' <summary>
    ''' Empty input passes. A character is rejected if it is the apostrophe (code 39) or a lowercase
    ''' letter a to z. It is accepted if it lies between space and "~" or in codes 161 to 223.
    ''' Anything else is rejected. For example, "AB 1" passes, while "ab" and "A'B" fail.
    ''' </summary>
    Public Function gfncChkAnk(ByVal pItem As String) As Boolean
		'   ===============================================================================
		'   機能      : 文字列に英数以外があればエラーとする
		'   
		'   引数      : pItem 英数字チェック対象データ
		'               0010  - 処理区分
		'               エラー発生時戻り値
		'               0010  - 処理区分

		Dim lngLen As Integer
		Dim lngPos As Integer
		Dim lngAsc As Integer ' チェック用変数
		
		On Error GoTo Err_P
		
		lngLen = Len(pItem)
		
		' **********************************************************************
		' ブランクであれば、ＯＫ
		' **********************************************************************
		If lngLen = 0 Then
			gfncChkAnk = True
			Exit Function
		End If
		
		' **********************************************************************
		' パラメータに英数だけの文字列が入っているかをチェック
		' **********************************************************************
        For lngPos = 1 To lngLen
            lngAsc = Asc(Mid(pItem, lngPos, 1))

            If lngAsc = 39 Then
                Exit Function
            ElseIf lngAsc >= Asc("a") And lngAsc <= Asc("z") Then
                ' Lowercase letters are tested before the printable range that contains them, so
                ' they are rejected even though they lie inside it.
                Exit Function
            ElseIf (lngAsc >= Asc(" ") And lngAsc <= Asc("~")) Or (lngAsc >= 161 And lngAsc <= 223) Then
            Else
                Exit Function
            End If
        Next lngPos

        gfncChkAnk = True
        Exit Function
        '// ** エラー処理 **
Err_P:
        gsubErrProc("gfncChkAnk", Err.Description & "＜pItem=" & pItem & "＞")
    End Function

    ''' <summary>
    ''' Works as the inverse of the single-byte ranges in gfncChkAnk. Any character between space
    ''' and "~", or in codes 161 to 223, fails the check. Every other character passes, including
    ''' control characters such as tab. For example, "漢字" passes and "漢a" fails.
    ''' </summary>
    Public Function gfncChkKnj(ByVal pItem As String) As Boolean
		'   ===============================================================================
		'   機能      : 文字列に漢字以外があればエラーとする
		'   
		'   引数      : pItem 漢字チェック対象データ
		'               0010  - 処理区分
		'               エラー発生時戻り値
		'               0010  - 処理区分

		Dim lngLen As Integer
		Dim lngPos As Integer
		Dim lngAsc As Integer ' チェック用変数
		
		On Error GoTo Err_P
		
		lngLen = Len(pItem)
		
		' **********************************************************************
		' ブランクであれば、ＯＫ
		' **********************************************************************
		If lngLen = 0 Then
			gfncChkKnj = True
			Exit Function
		End If
		
		' **********************************************************************
		' パラメータに漢字だけの文字列が入っているかをチェック
		' **********************************************************************
        For lngPos = 1 To lngLen
            lngAsc = Asc(Mid(pItem, lngPos, 1))
            If (lngAsc >= Asc(" ") And lngAsc <= Asc("~")) Or (lngAsc >= 161 And lngAsc <= 223) Then
                Exit Function
            End If
        Next lngPos

        gfncChkKnj = True
        Exit Function

        '// ** エラー処理 **
Err_P:
        gsubErrProc("gfncChkKnj", Err.Description & "＜pItem=" & pItem & "＞")
    End Function
	
	''' <summary>
	''' Empty input passes. Otherwise the value must be two digits, then one digit from 1 to 8, then
	''' at least one more digit. For example, "0110" passes, while "011" (too short) and "0190" (9
	''' in the third place) fail.
	''' </summary>
	Public Function gfncChkKes(ByVal pItem As String) As Boolean
		'   ===============================================================================
		'   機能      : 文字列の継続／最終フラグが不正ならエラー
		'   
		'   引数      : pItem 継続／最終フラグ
		'   
		'   流れ      : EDI仕様確認

		Dim lngLen As Integer
		Dim objMatch As System.Text.RegularExpressions.Match
		
		On Error GoTo Err_P
		
		gfncChkKes = False
		lngLen = Len(pItem)
		
		' ブランクであれば、ＯＫ
		If lngLen = 0 Then
			gfncChkKes = True
		Else
			' 先頭２桁は発行単位坦当コードの数字２桁。以降は半角数字１～３行目連番
			objMatch = System.Text.RegularExpressions.Regex.Match(pItem, "^[0-9]{2}[1-8][0-9]+$")
			
			If objMatch.Success Then
				gfncChkKes = True
				Exit Function
			Else
				gfncChkKes = False
				Exit Function
			End If
		End If
		
		Exit Function
		'// ** エラー処理 **
Err_P: 
		gsubErrProc("gfncChkKes", Err.Description & "＜pItem=" & pItem & "＞")
	End Function
	
	Public Function gfncChkSes(ByVal pItem As String) As Boolean
		'   ===============================================================================
		'   機能      : 文字列に英大文字(除くI,O)と数字以外があればエラーとする
		'   
		'   引数      : pItem 英数字チェック対象データ
		'   
		'   流れ      : 一次審査番号妥当性チェック

		Dim lngLen As Integer
		Dim objMatch As System.Text.RegularExpressions.Match
        
		On Error GoTo Err_P
		
		gfncChkSes = False
		lngLen = Len(pItem)

        ' ブランクであれば、ＯＫ
        If lngLen = 0 Then
            gfncChkSes = True
        Else
            ' 英大文字(除く、I,O)と半角数字のみの文字列
            objMatch = System.Text.RegularExpressions.Regex.Match(pItem, "^[0-9A-HJ-NP-Z]+$")

            If objMatch.Success Then
                gfncChkSes = True
                Exit Function
            Else
                gfncChkSes = False
                Exit Function
            End If
        End If
        Exit Function
		'// ** エラー処理 **
Err_P: 
		gsubErrProc("gfncChkSes", Err.Description & "＜pItem=" & pItem & "＞")
	End Function

	
    ''' <summary>
    ''' Returns True only when the file exists. A False result or an exception both return the
    ''' default False, and neither is logged.
    ''' </summary>
    Public Function gfncExistFile(ByVal pFilePath As String) As Boolean
		'   ===============================================================================
		'   機能      : ファイルの存在チェックを行う
		'   引数      : pFilePath     - ファイルパス
		
		On Error GoTo Err_P
		
		If System.IO.File.Exists(pFilePath) = True Then
            gfncExistFile = True
        End If
        Exit Function
		'// ** エラー処理 **
Err_P: 
	End Function
	
    ''' <summary>
    ''' Wraps pCol in single quotes for use in SQL and doubles every quote inside it. For example,
    ''' O'Brien gives 'O''Brien'. An empty input gives the bare word NULL, so the lookups' "= NULL"
    ''' or "LIKE NULL" conditions match no rows.
    ''' </summary>
    Public Function gfncEditCol(ByVal pCol As String) As String
		'   ===============================================================================
		'   機能      : 入力文字列をSQL用のカラムに変換するための処理
		'               入力文字列'1,2'
		'               出力文字列'1'',''2'
		'   引数      : pCol         - 入力文字列
		'               gfncEditCol  - 出力文字列

		Dim strCol As String
		Dim lngCount As Short
		
		Dim strItemArray() As String
		Dim intUbound As Short
		
		On Error GoTo Err_P
		
        gfncEditCol = ""

		' '文字分割（リストに入る）
		strItemArray = Split(pCol, "'")
		
		' バッファのカラム数を取得
		intUbound = UBound(strItemArray)

        strCol = "'"

        For lngCount = 0 To intUbound
            ' Split removed the quotes. Putting "''" between the pieces restores each one as an
            ' escaped pair.
            strCol = strCol & strItemArray(lngCount)

            If lngCount <> intUbound Then
                strCol = strCol & "''"
            End If
        Next lngCount

        strCol = strCol & "'"

        ' The NULL test runs before Chr(0) is stripped, so an input made only of null characters
        ' still returns '' rather than NULL.
        If strCol = "''" Then
            strCol = "NULL"
        End If

        ' 最後にヌル文字を一括削除
        gfncEditCol = Replace(strCol, Chr(0), "")
        Exit Function
		'// ** エラー処理 **
Err_P:
		gsubErrProc("gfncEditCol", "pCol=" & pCol)
    End Function

    ''' <summary>
    ''' DBNull gives "" by default, or "0" when pblnIsString is False. Any other value is converted
    ''' to a string and trimmed. If that conversion fails, the "" set above is returned after
    ''' gsubErrProc.
    ''' </summary>
    Public Function gfncConvNull(ByVal pVal As Object, Optional ByVal pblnIsString As Boolean = True) As String
		'   ===============================================================================
		'   機能      : 入力値がDBNull値なら、空文字を返す
		'   
		'   引数      : pVal          - 入力文字列
		'               pblnIsString  - 文字列返却有無（省略時は文字列を返す）

		gfncConvNull = "" ' 関数名変数に空文字をセット

		On Error GoTo Err_P
        If IsDBNull(pVal) Then
			If pblnIsString = False Then
                Return "0"
			End If
		Else
			gfncConvNull = Trim(CStr(pVal))
		End If
		
		Exit Function
		'// ** エラー処理 **
Err_P: 
		gsubErrProc("gfncConvNull", Err.Description)
    End Function

    ''' <summary>
    ''' Reads pRow one character at a time and counts commas outside quotes to find column pCol,
    ''' which is zero-based. Only characters seen while the count equals pCol are kept. A negative
    ''' pCol, or one past the last column, gives "". Errors are skipped silently. For example,
    ''' a,"b,""c""",d with pCol 1 gives b,"c".
    ''' </summary>
    Public Function gfncGetItem(ByVal pRow As String, ByVal pCol As Integer, Optional ByVal pTrim As Boolean = False) As String
		'   ===============================================================================
		'   機能      : ＣＳＶの任意の列の値を取得
		'   引数      : pRow     -ＣＳＶ行文字列
		'               pCol     -列位置（0開始）
		'               pTrim    -[省略可]トリム要否（True-要 False-不要 省略時-Trim不要）
		'               gfncGetItem  -項目値
		'   補足      : ⑵ ',"で開始していない(開始位置が”の場合、要注目）
		'               ⑶ "で開始し、""が連続する場合は、"1個とする
		'               ⑷ "とないの間にスペースがある場合はトリムする。
		'                  "abc"←→"""abc"""など

        On Error Resume Next

        Dim strItem As String = ""
        Dim strTemp As String
        Dim intCol As Short = 0
        ' Set True once the current field has any character, so a quote met later in the field is
        ' kept as text rather than opening a quoted section.
        Dim blnTopFlg As Boolean = False ' "で開始するフラグ
        ' True while inside a quoted section. Commas seen in that state are kept as data instead
        ' of ending the column.
        Dim blnTopSts As Boolean = False

        Do While Len(pRow) > 0 And pCol >= intCol
            strTemp = Mid(pRow, 1, 1)

            Select Case strTemp
                Case ControlChars.Quote '"
                    If blnTopFlg = False Then
                        blnTopFlg = True
                        blnTopSts = True
                        strTemp = ""
                    Else
                        If blnTopSts = True Then
                            '"の2連続の場合、後続の"はスキップ
                            If Mid(pRow, 1, 2) = ControlChars.Quote & ControlChars.Quote Then
                                ' Inside quotes, a doubled quote drops its first character here.
                                ' strTemp still holds one quote, and the shared advance below
                                ' skips the second, so "" yields a single quote.
                                pRow = Mid(pRow, 2, Len(pRow) - 1)
                            Else
                                blnTopSts = False
                                strTemp = ""
                            End If
                        End If

                    End If
                Case ","
                    ' A comma ends the column only outside quotes. It also resets the field-start
                    ' flag, so the next field may open with a quote again.
                    If blnTopSts = False Then
                        intCol = intCol + 1
                        blnTopFlg = False
                        strTemp = ""
                    End If
                Case Else
                    blnTopFlg = True
            End Select

            If intCol = pCol Then
                strItem = strItem & strTemp
            End If

            ' Consumes the character just handled. The loop stops when the row is used up or the
            ' column count passes pCol.
            pRow = Mid(pRow, 2, Len(pRow) - 1)

            System.Windows.Forms.Application.DoEvents()
        Loop

        If pTrim = True Then
            gfncGetItem = Trim(strItem)
        Else
            gfncGetItem = strItem
        End If
    End Function
	
	' ===============================================================================
	' 機能      : ＣＳＶ行のカラム数を返す (データのカンマ記号を無視する)
	' 社内・社外: 共通
	'
	' 引数      : pstrBuff       -ＣＳＶバッファ（文字列）
	'
	' 返り値    :  -1：入力未完(一行のデータが一行に入っていない)
	'             フィールド数
	'             ０：入力エラー
	' 機能説明  :  ただしカンマの文字を含んだデータを処理する場合
	'             データが次のように、ダブル・クォーテーションで
	'             囲まれている時は、データ内の文字列であると判断し、
	'             カンマをデータの区切りの文字として無視する。
	'             例：　"ABC,DEF",...
	' ===============================================================================
    Public Function gfncGetCsvColCnt(ByVal pstrBuff As String) As Integer
        ' Scans the line by Shift_JIS byte position through gfncMid. Quoted runs are skipped
        ' whole, and commas outside them are counted. The result is commas plus one, for example 2
        ' for "A,B",C. A line with no commas, an empty line or an unclosed quote all return 0.
        ' Counting stops at 9999 commas, which gives 10000.
        Dim i As Integer
        Dim intCnt As Integer
        Dim intColCnt As Integer
        intColCnt = 0
        intCnt = 1
        i = gfncLenB(pstrBuff)

        If i = 0 Then
            gfncGetCsvColCnt = 0
            Exit Function
        End If
        Do
            '//'１次チェック
            Do While gfncMid(pstrBuff, intCnt, 1) = ControlChars.Quote
                ' Looks for the closing quote. A doubled quote is handled as a close followed at
                ' once by a new opening quote, because the enclosing Do While tests the next byte
                ' again.
                For intCnt = intCnt + 1 To i
                    If gfncMid(pstrBuff, intCnt, 1) = ControlChars.Quote Then Exit For
                Next intCnt
                ' When no closing quote exists, the For loop leaves intCnt at i + 1, and that is
                ' what marks the line as unterminated.
                If intCnt > i Then
                    gfncGetCsvColCnt = 0
                    Exit Function
                End If
                intCnt = intCnt + 1
            Loop

            '//',探し
            If gfncMid(pstrBuff, intCnt, 1) = "," Then
                intColCnt = intColCnt + 1
                If intColCnt >= 9999 Then Exit Do
            End If

            intCnt = intCnt + 1
        Loop While intCnt <= i
        '//戻り値（総列数：区切り記号数プラス１）
        If intColCnt > 0 Then
            gfncGetCsvColCnt = intColCnt + 1
        Else
            gfncGetCsvColCnt = 0
        End If
    End Function
	
	' ===============================================================================
	' 機能      : 項目値を"で囲み文字列を返す。
	' 社内・社外: 共通
	'
	' 引数      : pVal      変換前の文字列
	'
	' 返り値    :  "で囲まれた文字列
	'
	' 機能説明  :  ただしData中に、"が含まれている場合二重引用符に置き換える
	'             例：　"ABC"DEF"　　---→　"ABC""DEF"
	' ===============================================================================
    Public Function gfncEditItemStr(ByVal pVal As String) As String

        ' The test only skips Replace when there is no quote. The result would be the same without
        ' it.
        If InStr(1, pVal, """") > 0 Then
            pVal = Replace(pVal, """", """""")
        End If

        pVal = """" & pVal & """"

        gfncEditItemStr = pVal

    End Function

	' ===============================================================================
	' 機能      : 文字列が何バイトかを返す
	' 社内・社外: 共通
	'
	' 引数      :  pstrValue       -文字型
	' 返り値    : 引数pstrValueのバイト数
	' ===============================================================================
    Public Function gfncLenB(ByVal pstrValue As String) As Integer
        ' Counts Shift_JIS bytes, one for each half-width character and two for each full-width
        ' one, so "Aあ" gives 3. Nothing gives 0.
        If pstrValue Is Nothing Then
            gfncLenB = 0
        Else
            gfncLenB = System.Text.Encoding.GetEncoding("Shift_JIS").GetByteCount(pstrValue)
        End If

    End Function

	' ===============================================================================
	' 機能      : 文字列を指定したバイト数の位置から返す
	' 社内・社外: 共通
	'
	' 引数      :      strString  - 指定されたデータ（string）
	'                  intStart   - 開始バイト位置（Integer）
	'                  intLen     - 抽出バイト数（Integer）
	' 返り値      : intStart以降にくるintLenバイト分の文字列
	' 機能説明  : 指定された開始位置から指定されたバイト数をとる。
	'               空白等を含める。また全角で抽出する場合、開始位置が
	'               全角の後半バイトよりの場合は正確な位置から取得できない。
	'
	' 備考      : 文字列が全てShift_JIS(全角2バイト、半角1バイト)
	' ===============================================================================
    Public Function gfncMid(ByVal strString As String, ByVal intStart As Integer, ByVal intLen As Integer) As String

        ' Byte-based Mid over the Shift_JIS form of the string. intStart is one-based. A start of
        ' zero or less, a negative length, or a start beyond the byte count returns "". A length
        ' past the end is shortened to the remaining bytes, so "ABC" with start 2 and length 5
        ' gives "BC".
        Dim objSJIS As System.Text.Encoding
        Dim bytBuffer() As Byte
        Dim strWork As String

        gfncMid = ""

        objSJIS = System.Text.Encoding.GetEncoding("Shift_JIS")

        bytBuffer = objSJIS.GetBytes(strString)

        If intStart <= 0 Or intLen < 0 Then
            Exit Function
        End If

        ' 文字列のバイト数をカウント
        Dim pintStrLen As Integer = gfncLenB(strString)

        ' 残りのバイト数を指す変数
        Dim intZanLen As Integer

        ' 残りのバイト数をカウントする
        intZanLen = pintStrLen - (intStart) + 1

        If pintStrLen < intStart Then
            Exit Function
        End If

        ' 文字列切り取り
        If intZanLen < intLen Then
            intLen = intZanLen
        End If

        strWork = objSJIS.GetString(bytBuffer, intStart - 1, intLen)

        ' When the slice ends in the middle of a two-byte character, the decoded text can
        ' re-encode longer than intLen and end in "・". The slice is then decoded again one byte
        ' shorter, dropping the partial character.
        If gfncLenB(strWork) > intLen And strWork.EndsWith("・") Then
            strWork = objSJIS.GetString(bytBuffer, intStart - 1, intLen - 1)
        End If

        gfncMid = strWork

    End Function

	' ********************************************************************************
	' * 処理名称 : データ種別名称
	' * 機能概要 : データ種別（コード）を元にデータ種別（名称）を取得する
	' *
	' * 引数     : pstrDataSyubetu-データ種別（コード入り）格納変数
	' ********************************************************************************
    Public Function gfncGetDATASBTNM(ByVal pstrDataSyubetu As String) As String
        ' Looks up the display name for a data-kind code with LIKE and the quoted code, and
        ' returns DATASBTNM from the first row, trimmed. It returns "" when there is no row, when
        ' the code is empty (LIKE NULL), or on any failure.
        Dim adoRs As New DataTable '// レコードセットオブジェクト
        Dim strSQL As String '// SQL文格納変数

        On Error GoTo Err_P

        gfncGetDATASBTNM = ""

        '// ＳＱＬ文作成
        strSQL = "SELECT * FROM D0010_DATASBT"

        strSQL = strSQL & " WHERE DATASBT LIKE " & gfncEditCol(pstrDataSyubetu)

        '// ＳＱＬ実行
        If gfncQuery(strSQL, adoRs) = False Then
            '// RecordSetクローズ
            gsubCloseRs(adoRs)
            '// エラー処理へ
            gsubErrProc("gfncGetDATASBTNM", "ＤＢエラーが発生しました(pstrDataSyubetu=" & pstrDataSyubetu)
            ' gfncQuery has already called gsubErrProc, so a failed query is reported twice, once
            ' with the SQL and once with the code.
            Exit Function
        End If

        '// レコードの有無により処理分け
        If adoRs.Rows.Count = 0 Then
            '// レコードがない場合
            '// RecordSetクローズ
            gsubCloseRs(adoRs)
            '// 処理終了へ
            Exit Function
        Else
            gfncGetDATASBTNM = gfncConvNull(adoRs.Rows(0).Item("DATASBTNM"), True)
        End If

        '// RecordSetクローズ
        gsubCloseRs(adoRs)

' Both the normal path and the error path leave through this label.
Err_End:
        Exit Function

        '// ** エラー処理 **
Err_P:
        gsubErrProc("gfncGetDATASBTNM", Err.Description & ":pstrDataSyubetu=" & pstrDataSyubetu)
        GoTo Err_End
	End Function
	
	' ********************************************************************************
	' * 処理名称 : エラー内容取得
	' * 機能概要 : エラーコードを元にエラー内容を取得する
	' *
	' * 引数     : pstrErrCode-エラーコード入り格納変数
	' ********************************************************************************
    Public Function gfncGetERRNAIYO(ByVal pstrErrCode As String) As String
        ' Same flow as gfncGetDATASBTNM, but it matches ERRCD exactly and returns the trimmed
        ' ERRNAIYO of the first row, or "" when there is no row or on failure.
        Dim adoRs As New DataTable '// レコードセットオブジェクト
        Dim strSQL As String '// SQL文格納変数

        On Error GoTo Err_P

        gfncGetERRNAIYO = ""

        '// ＳＱＬ文作成
        strSQL = "SELECT * FROM D0040_ERROR"

        strSQL = strSQL & " WHERE ERRCD =" & gfncEditCol(pstrErrCode)

        '// ＳＱＬ実行
        If gfncQuery(strSQL, adoRs) = False Then
            '// RecordSetクローズ
            gsubCloseRs(adoRs)
            '// エラー処理へ
            gsubErrProc("gfncGetERRNAIYO", "ＤＢエラーが発生しました(pstrErrCode=" & pstrErrCode & ")")
            Exit Function
        End If

        '// レコードの有無により処理分け
        If adoRs.Rows.Count = 0 Then
            '// レコードがない場合
            '// RecordSetクローズ
            gsubCloseRs(adoRs)
            '// 処理終了へ
            Exit Function
        Else
            gfncGetERRNAIYO = gfncConvNull(adoRs.Rows(0).Item("ERRNAIYO"), True)
        End If

        '// RecordSetクローズ
        gsubCloseRs(adoRs)

Err_End:
        Exit Function

        '// ** エラー処理 **
Err_P:
        gsubErrProc("gfncGetERRNAIYO", Err.Description & ":pstrErrCode=" & pstrErrCode)
        GoTo Err_End
	End Function
	
    ''' <summary>
    ''' Clears only the caller's reference through ByRef. The table itself is not emptied or
    ''' disposed here.
    ''' </summary>
    Public Sub gsubCloseRs(ByRef pobjRs As DataTable)
		'   ===============================================================================
		'   機能      : レコードクローズ処理
		'   引数      : pobjRs    - レコードセット

		On Error Resume Next

        pobjRs = Nothing
	End Sub
	
	' ===============================================================================
	' 機能      : カンマ区切りのデータから指定項目（順番）を返す
	' 社内・社外: 共通
	'
	' 引数      :  pstrRec      -カンマ区切りデータ
	'             pintPos       -取得する項目
	'
	' 返り値    : 引数pintPosに応じたデータ
	' ===============================================================================
    Public Function gfncGetStr(ByVal pstrRec As String, ByVal pintPos As Integer) As String

        ' Returns the item at a one-based position after splitting on semicolons. For example,
        ' "a;b;c" with 2 gives "b". Position 4, or any position below 1, gives "".
        Dim strRecs() As String

        On Error GoTo Err_P

        gfncGetStr = ""
        If pintPos < 1 Then Exit Function

        strRecs = Split(pstrRec, ";")
        If UBound(strRecs) < (pintPos - 1) Then Exit Function

        gfncGetStr = strRecs(pintPos - 1)
        Exit Function '//処理終了
        '**************************************************
        'エラー処理
Err_P:
        gsubErrProc("gfncGetStr", Err.Description & "（pstrRec:" & pstrRec & ",pintPos=" & CStr(pintPos) & "）")
        Exit Function
	End Function
	
	''' <summary>
	''' The length limit depends on pUKetsukeYM read as a yyyyMM number. Up to 201804 the limit is
	''' 30 characters, and 201805 or later allows 67. Length counts characters, not Shift_JIS bytes.
	''' Non-numeric dates, or a Nothing pItem, go to gsubErrProc and return False.
	''' </summary>
	Public Function gfncChkKesKKC(ByVal pItem As String, ByVal pUKetsukeYM As String) As Boolean
		'   ===============================================================================
		'   機能      : 項目の文字数が契約番号より長ければエラー。
		'   
		'   引数      : pItem 契約番号タイプ
		'               pUKetsukeYM 受診年月
		'   
		'   流れ      : EDI仕様確認

		On Error GoTo Err_P
		
		gfncChkKesKKC = False

        ' 201805診療まで
        If CInt(pUKetsukeYM) <= 201804 Then
            ' 30桁以内の入力を許可
            If pItem.Length > 30 Then
                Exit Function
            End If

            ' 201806診療以降
        Else
            ' 67文字以内の入力を許可
            If pItem.Length > 67 Then
                Exit Function
            End If
        End If

        gfncChkKesKKC = True
        Exit Function
        '// ** エラー処理 **
Err_P: 
		gsubErrProc("gfncChkKesKKC", Err.Description & "＜pItem=" & pItem & "＞")
	End Function
End Module
