' Turns a batch of text records into the lines of a paged CSV report and appends them to the
' output file. FuncPCSM03 keeps only records that start with "2" and have E751 and J141 in fields
' 2 and 3. Field 4 ("01" to "05") sends each record into one of five buffers. Each time a new "01"
' record arrives while rows are still pending, Change calls PCSM03_F_D02 to lay the pending rows
' out as pages in g_strInputCsv and then moves the start counters forward. All of this state lives
' at module level, so Inizialinfo must run before each batch; FuncPCSM03 calls it first. After the
' loop the lines pass through record and rate conversion, are appended as CSV, and the page totals
' are logged.
Option Strict Off
Option Explicit On


Module PCSM03
	
	'============================================================================================================================
	' パラメータ
	Private g_strNyuRyoku As String '入力表示
	Private g_strSabu As String '査部
	Private g_strSi As String '査官
	Private g_strSiye As String '特許登録令
	Private g_strSyou As String '項
	Private g_strNenGatu As String '年月
	
	' 引数について
	Private g_strHead As String '見出し
	''' <summary>
	''' Set by GetHeadInfo, and the first value for each group key is also kept in DicPageHead for
	''' the page log.
	''' </summary>
	Private g_strReportNm As String 'レポート名
	''' <summary>
	''' The group key made of these two fields decides where page counts are banked in DicPageSum.
	''' Inizialinfo does not reset it; only PCSM03InizialinfoP does.
	''' </summary>
	Private g_strKokanSikiBetu As String '交換識別
	Private g_strNyuRyokuSikiBetu As String '入力識別
	''' <summary>
	''' Taken from the page data by GetHeadInfo and written into the single XML_ID line.
	''' </summary>
	Private g_strXmlNm As String 'XMLファイル名
	Private g_lngPageCount As Integer 'ページカウント
	
	''' <summary>
	''' Collects the finished output lines: the XML_ID line, H1 headers, section rows and T1
	''' separators.
	''' </summary>
	Private g_strInputCsv() As String 'CSV変換前配列
	''' <summary>
	''' Buffers D1 to D5 hold the rows coded "01" to "05". They are sized from strArrMax and grow
	''' one slot at a time when that size is exceeded.
	''' </summary>
	Private g_strCsvD1() As String 'CSV変換後I配列
	Private g_strCsvD2() As String 'CSV変換後II配列
	Private g_strCsvD3() As String 'CSV変換後III配列
	Private g_strCsvD4() As String 'CSV変換後聴取書配列
	Private g_strCsvD5() As String 'CSV変換後図面配列
	
	''' <summary>
	''' For each buffer, rows BG to NW-1 are pending. NW is the next free slot, and BG is the first
	''' row not yet written out by a flush.
	''' </summary>
	Private g_lngInpuNW As Integer '入力配列数（読込）
	Private g_lngInpuBG As Integer '入力配列数（開始）
	Private g_lngD1BG As Integer '請求項配列数（開始）
	Private g_lngD2BG As Integer '明細書配列数（開始）
	Private g_lngD3BG As Integer '要約書配列数（開始）
	Private g_lngD4BG As Integer '聴取書配列数（開始）
	Private g_lngD5BG As Integer '図面配列数（開始）
	Private g_lngD1NW As Integer '請求項配列数（現在）
	Private g_lngD2NW As Integer '明細書配列数（現在）
	Private g_lngD3NW As Integer '要約書配列数（現在）
	Private g_lngD4NW As Integer '聴取書配列数（現在）
	Private g_lngD5NW As Integer '図面配列数（現在）
	''' <summary>
	''' Starts at 1 for each batch and goes up by one with every flush.
	''' </summary>
	Private lngTHCount As Integer '見出しカウント
	
	Private Const E751 As String = "E751"      '特許登録令
	Private Const J141 As String = "J141"      '特許第2項
	Private Const PCSM03NM As String = "一次審査済明細書等情報" 'イベントシステム名
	
	''' <summary>
	''' Both dictionaries are keyed by exchange id plus input id. DicPageHead maps to the report
	''' name, and DicPageSum maps to the page total stored as text.
	''' </summary>
	Dim DicPageHead As New Dictionary(Of String, String)
	Dim DicPageSum As New Dictionary(Of String, String)
	
	'------------------------------------------------------------------------------------------
	' 　機能　　: PCSM03 一次審査済明細書等情報 CSV作成処理
	'
	' 　返り値　: True  - 成功、False - 失敗
	'------------------------------------------------------------------------------------------
	Public Function FuncPCSM03(ByVal arr() As String, strArrMax As String) As Boolean
		
		' Any runtime error jumps to the handler, which drops all buffers, shows a message, logs,
		' and returns False.
		On Error GoTo FuncPCSM03_ERR
		
		Dim strBuf As String
		Dim strSaredat As String
		Dim strEvent As String
		Dim strTermArr() As String
		Dim strKokanSikibetu As String
		Dim strNyuryokuSikibetu As String
		Dim strPCSM03_F_D01 As String
		Dim strDeleteBuf As String
		Dim strChangeText As String
        
		Dim i As Integer
		
		' 配列を初期化
		Inizialinfo()
        
		' strArrMax lists five sizes. For example, "3,4,5,2,1" gives D1 an upper bound of 3 and
		' the output array an upper bound of (3+4+5+2+1)*2 = 30. With fewer than five items the
		' index error goes to the handler.
		strTermArr = Split(strArrMax, ",")
		
		ReDim g_strCsvD1(Val(strTermArr(0)))
		ReDim g_strCsvD2(Val(strTermArr(1)))
		ReDim g_strCsvD3(Val(strTermArr(2)))
		ReDim g_strCsvD4(Val(strTermArr(3)))
		ReDim g_strCsvD5(Val(strTermArr(4)))
		
		ReDim g_strInputCsv((Val(strTermArr(0)) + Val(strTermArr(1)) + Val(strTermArr(2)) + Val(strTermArr(3)) + Val(strTermArr(4))) * 2)
		lngTHCount = 1
		strSaredat = "XML_ID=""PCSM03"" XML_File="
		
		For i = 0 To UBound(arr)
			strBuf = arr(i)
			
			' Only lines whose first non-blank character is "2" are processed.
			If Left(LTrim(strBuf), 1) <> "2" Then
				Continue For
			End If
			
			' 交換識別取り出し
			strKokanSikibetu = CCA_Split(strBuf, 2)
			
			If strKokanSikibetu <> E751 Then
				Continue For
			End If
			
			' 入力識別取り出し
			strNyuryokuSikibetu = CCA_Split(strBuf, 3)
			
			' Together with the E751 check above, only records with E751 in field 2 and J141 in
			' field 3 get this far.
			If strKokanSikibetu = E751 And strNyuryokuSikibetu <> J141 Then
				Continue For
			End If
			
			''''変換
			
			If (IsNothing(g_strKokanSikiBetu) Or g_strKokanSikiBetu = "") And (IsNothing(g_strNyuRyokuSikiBetu) Or g_strNyuRyokuSikiBetu = "") Then
				
				' The first record that gets through seeds the group key when no key is stored
				' yet.
				g_strKokanSikiBetu = strKokanSikibetu
				g_strNyuRyokuSikiBetu = strNyuryokuSikibetu
				
			End If
			
			' 抽出項目１取り出し文誘う言葉を判別
			strPCSM03_F_D01 = CCA_Split(strBuf, 4)
			
			'行を越えて行きてるかどうか判別する
			If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Or g_lngD3NW > g_lngD3BG Or g_lngD4NW > g_lngD4BG Or g_lngD5NW > g_lngD5BG) And strPCSM03_F_D01 = "01" Then
				' 現在の行まで出力
				Change()
				
			End If
			
			' If the stored group key differs from this record's, the page count gathered so far
			' is banked under the old key before switching and resetting the count.
			If g_strKokanSikiBetu <> strKokanSikibetu Or g_strNyuRyokuSikiBetu <> strNyuryokuSikibetu Then
				
				GetDicPageSum()
				g_strKokanSikiBetu = strKokanSikibetu
				g_strNyuRyokuSikiBetu = strNyuryokuSikibetu
				g_lngPageCount = 0
				
			End If
			
			' 配列へ取り込む
			If strPCSM03_F_D01 = "01" Then
				' Field 8 is passed to GetHeadInfo as the summary text when the page data is
				' looked up.
				strChangeText = CCA_Split(strBuf, 8)
				g_strHead = GetHeadInfo(strKokanSikibetu, strNyuryokuSikibetu, strChangeText)
				' The XML_ID line is written only while the output is still empty, so one batch
				' gets a single XML_ID line. It uses g_strXmlNm, which GetHeadInfo set just above.
				If g_lngInpuNW = 0 Then
					'XML_IDが作成済の場合、作成しない。（項が連続の場合）
					If UBound(g_strInputCsv) < g_lngInpuNW Then
						ReDim Preserve g_strInputCsv(g_lngInpuNW)
					End If
					' With g_strXmlNm = X this writes XML_ID="PCSM03" XML_File="X".
					g_strInputCsv(g_lngInpuNW) = strSaredat & """" & g_strXmlNm & """"
					g_lngInpuNW = g_lngInpuNW + 1
				End If
				
				' When no header can be built, every buffer is dropped and the batch fails before
				' anything is written.
				If IsNothing(g_strHead) Or g_strHead = "" Then
					Erase g_strCsvD1
					Erase g_strCsvD2
					Erase g_strCsvD3
					Erase g_strCsvD4
					Erase g_strCsvD5
					Erase g_strInputCsv
					FuncPCSM03 = False
					Exit Function
				End If
				
			End If
			
			'配列へ取込
			InSertDataToArr(strPCSM03_F_D01, CCA_ChangeLineFirst(strPCSM03_F_D01, strBuf))
			
		Next 

		' Rows still pending after the last record are flushed here. A batch with no pending rows
		' skips this.
		If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Or g_lngD3NW > g_lngD3BG Or g_lngD4NW > g_lngD4BG Or g_lngD5NW > g_lngD5BG Then
			' 現在の行まで出力
			Change()
		End If
		
		' Banks the pages of the last group, since no later key change will do it.
		GetDicPageSum()
		'明細番号の変換処理を行う
		If CCA_RecordChanage(g_strInputCsv, 0, "PCSM03") = False Then
			' Each post-processing step that fails drops the buffers and returns False before
			' CCA_AppendCSV runs, so this function writes nothing for the batch.
			Erase g_strCsvD1
			Erase g_strCsvD2
			Erase g_strCsvD3
			Erase g_strCsvD4
			Erase g_strCsvD5
			Erase g_strInputCsv
			FuncPCSM03 = False
			Exit Function
		End If
		
		'給付率置換する
		If CCA_KyuhuritsuChanage(g_strInputCsv) = False Then
			Erase g_strCsvD1
			Erase g_strCsvD2
			Erase g_strCsvD3
			Erase g_strCsvD4
			Erase g_strCsvD5
			Erase g_strInputCsv
			FuncPCSM03 = False
			Exit Function
		End If
		
		' ＣＳＶ出力
		If CCA_AppendCSV(g_strInputCsv, 0) = False Then
			Erase g_strCsvD1
			Erase g_strCsvD2
			Erase g_strCsvD3
			Erase g_strCsvD4
			Erase g_strCsvD5
			Erase g_strInputCsv
			FuncPCSM03 = False
			Exit Function
		End If
		
		'計数表印刷
		PrintLog()
		' PrintLog reads only the dictionaries, so the arrays can be released after it.
		Erase g_strCsvD1
		Erase g_strCsvD2
		Erase g_strCsvD3
		Erase g_strCsvD4
		Erase g_strCsvD5
		Erase g_strInputCsv
		FuncPCSM03 = True
		
		Exit Function
		
' Error path: drops the buffers, shows the error number and description, logs the failure and
' returns False.
FuncPCSM03_ERR: 
		
		Erase g_strCsvD1
		Erase g_strCsvD2
		Erase g_strCsvD3
		Erase g_strCsvD4
		Erase g_strCsvD5
		Erase g_strInputCsv
		
		MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
		
		PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
		FuncPCSM03 = False
		
	End Function
	
	'------------------------------------------------------------------------------------------
	'【過程】
	'　　　改行処理を行う
	'------------------------------------------------------------------------------------------
	Private Sub Change()
		
		'データをCSVへ変換する
		PCSM03_F_D02()
		
		'開始行と現在行をそろえる
		g_lngD1BG = g_lngD1NW
		' Moving every BG up to its NW marks the flushed rows as done, so the next flush starts
		' after them.
		g_lngD2BG = g_lngD2NW
		g_lngD3BG = g_lngD3NW
		g_lngD4BG = g_lngD4NW
		g_lngD5BG = g_lngD5NW
		' This limits the next H1 numbering pass in PCSM03_F_D02 to lines added after this flush.
		g_lngInpuBG = g_lngInpuNW
		
		'パラメータを初期化する
		g_strNyuRyoku = ""
		' Blanks the page key so the next flush seeds a new one from its first row.
		g_strSabu = ""
		g_strSi = ""
		g_strSiye = ""
		g_strSyou = ""
		g_strNenGatu = ""
		
		'見出し個数を足す
		lngTHCount = lngTHCount + 1
		
	End Sub
	
	'------------------------------------------------------------------------------------------
	'　機能　:見出し作成処理
	'
	'　返り値　:見出しCSV文字列、失敗時 Nothing
	'------------------------------------------------------------------------------------------
	Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
		
		Dim strHEADCSV As String
		Dim strHEADTMP As String
		Dim strPageData As String
		Dim strDateH() As String
		Dim strDate As String
		
		' Builds the creation-date text from CCA_GetWaNendo(year), month, "月", day and "日 作成". For
		' example, month 4 and day 9 give "…4月9日 作成".
		ReDim strDateH(4)
		strDateH(0) = CCA_GetWaNendo(Year(Now))
		strDateH(1) = Month(Now)
		strDateH(2) = "月"
		strDateH(3) = Day(Now)
		strDateH(4) = "日 作成"
		
		strDate = String.Concat(strDateH)
		
		' Field-name list handed to GetPageInfo to describe which page values to return.
		strHEADTMP = "VALDARIX_02_REPORTNAME,VALDARIX_02_ChangeField1,VALDARIX_02_ChangeField2,VALDARIX_02_ChangeField3,VALDARIX_02_XMLFILE"
		
		'ページ情報を取得する。
		strPageData = GetPageInfo(strHEADTMP, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", "")
		
		' Nothing tells FuncPCSM03 that the header failed, and it then ends the batch.
		If IsNothing(strPageData) Or strPageData = "" Then
			Return Nothing
		End If
		
		g_strReportNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageData, 0)) 'レポート名
		' Only the first report name for each group key is kept for the page log.
		If Not DicPageHead.ContainsKey(strKOKANSIKIBETU & strNYURYOKUSIKIBETU) Then
			DicPageHead.Add(strKOKANSIKIBETU & strNYURYOKUSIKIBETU, g_strReportNm)
		End If
		' Field 7 of the page data is the XML file name; fields 0, 2, 4 and 6 feed the header line
		' below.
		g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageData, 7)) 'XMLファイル名
		
		'ヘッダーを作成する
		strHEADCSV = "H1" & "," & """" & g_strReportNm & """" & "," & """" & CCA_EditMojiForCSV_Proc1(strDate) & """" & "," & """" & CCA_EditMojiForCSV_Proc1(CCA_Split(strPageData, 2)) & """" & "," & """" & CCA_EditMojiForCSV_Proc1(CCA_Split(strPageData, 4)) & """" & "," & """" & CCA_EditMojiForCSV_Proc1(CCA_Split(strPageData, 6)) & """"
		
		GetHeadInfo = strHEADCSV
		
	End Function
	
	'------------------------------------------------------------------------------------------
	'　機能　:CSV変更前配列へ新配列へ取込処理
	'　
	'　返り値　:無し
	'------------------------------------------------------------------------------------------
	Private Sub InSertDataToArr(ByVal strPCSM03_F_D01 As String, ByVal strText As String)
		
		' Codes "01" to "05" pick the buffer. A record with any other code is dropped without
		' error.
		Select Case strPCSM03_F_D01
			Case "01"
				' 配列へ取り込む
				If UBound(g_strCsvD1) < g_lngD1NW Then
					' Grows the buffer by exactly one slot when the size from strArrMax is used
					' up; the other sections grow the same way.
					ReDim Preserve g_strCsvD1(g_lngD1NW)
				End If
				g_strCsvD1(g_lngD1NW) = strText
				g_lngD1NW = g_lngD1NW + 1
				Exit Sub
			Case "02"
				If UBound(g_strCsvD2) < g_lngD2NW Then
					ReDim Preserve g_strCsvD2(g_lngD2NW)
				End If
				g_strCsvD2(g_lngD2NW) = strText
				g_lngD2NW = g_lngD2NW + 1
				Exit Sub
			Case "03"
				If UBound(g_strCsvD3) < g_lngD3NW Then
					ReDim Preserve g_strCsvD3(g_lngD3NW)
				End If
				g_strCsvD3(g_lngD3NW) = strText
				g_lngD3NW = g_lngD3NW + 1
				Exit Sub
			Case "04"
				If UBound(g_strCsvD4) < g_lngD4NW Then
					ReDim Preserve g_strCsvD4(g_lngD4NW)
				End If
				g_strCsvD4(g_lngD4NW) = strText
				g_lngD4NW = g_lngD4NW + 1
				Exit Sub
			Case "05"
				If UBound(g_strCsvD5) < g_lngD5NW Then
					ReDim Preserve g_strCsvD5(g_lngD5NW)
				End If
				g_strCsvD5(g_lngD5NW) = strText
				g_lngD5NW = g_lngD5NW + 1
		End Select
	End Sub
	
	'------------------------------------------------------------------------------------------
	'【過程】
	'　　　変換先配列へ配列を取り込む。
	'------------------------------------------------------------------------------------------
	Private Sub PCSM03_F_D02()
		
		' Lays out every pending row as one or more pages. lngCntD2 to lngCntD5 count rows written
		' per section across pages, and lngRowD2 to lngRowD5 count rows on the current page.
		Dim i As Integer
		
		Dim lngCntD1 As Integer
		Dim lngCntD2 As Integer
		Dim lngCntD3 As Integer
		Dim lngCntD4 As Integer
		Dim lngCntD5 As Integer
		Dim lngCntKaicho As Integer
		
		Dim lngRowD2 As Integer
		Dim lngRowD3 As Integer
		Dim lngRowD4 As Integer
		Dim lngRowD5 As Integer
		
		lngCntD2 = 0
		lngCntD3 = 0
		lngCntD4 = 0
		lngCntD5 = 0
		lngCntKaicho = 0
		
		' Each pass writes one page. The page key is blanked once per page, so the first row
		' written on the page sets the key that every later section on that page is compared with.
		Do While True
			
			' 各ページの先頭行で基準項目を取り直す
			g_strNyuRyoku = ""
			g_strSabu = ""
			g_strSi = ""
			g_strSiye = ""
			g_strSyou = ""
			g_strNenGatu = ""
			
			'見出カウント個数を増やす
			
			If UBound(g_strInputCsv) < g_lngInpuNW Then
				ReDim Preserve g_strInputCsv(g_lngInpuNW)
			End If
			' The header line is repeated at the top of every page.
			g_strInputCsv(g_lngInpuNW) = g_strHead
			g_lngInpuNW = g_lngInpuNW + 1
			
			lngCntKaicho = lngCntKaicho + 1
			
			' All pending D1 rows are repeated on every page.
			For i = g_lngD1BG To g_lngD1NW - 1
				If UBound(g_strInputCsv) < g_lngInpuNW Then
					ReDim Preserve g_strInputCsv(g_lngInpuNW)
				End If
				g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
				g_lngInpuNW = g_lngInpuNW + 1
			Next 
			
			' データを貼り付ける
			
			' 請求項
			For i = g_lngD2BG + lngCntD2 To g_lngD2NW - 1
				
				' A D2 row is taken while its key matches and fewer than 4 are on the page. A
				' rejected row resets the row count and is not counted as written, so the next
				' page starts with it.
				If ChangePage(g_strCsvD2(i)) = False And lngRowD2 < 4 Then
					
					If UBound(g_strInputCsv) < g_lngInpuNW Then
						ReDim Preserve g_strInputCsv(g_lngInpuNW)
					End If
					g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
					g_lngInpuNW = g_lngInpuNW + 1
					lngCntD2 = lngCntD2 + 1
					lngRowD2 = lngRowD2 + 1
				Else
					
					lngRowD2 = 0
					Exit For
				End If
				
			Next 
			
			'明細書
			For i = g_lngD3BG + lngCntD3 To g_lngD3NW - 1
				
				' Up to 12 rows per page. For example, 30 D3 rows with one key and no other rows
				' give pages of 12, 12 and 6.
				If ChangePage(g_strCsvD3(i)) = False And lngRowD3 < 12 Then
					
					If UBound(g_strInputCsv) < g_lngInpuNW Then
						ReDim Preserve g_strInputCsv(g_lngInpuNW)
					End If
					g_strInputCsv(g_lngInpuNW) = g_strCsvD3(i)
					g_lngInpuNW = g_lngInpuNW + 1
					lngCntD3 = lngCntD3 + 1
					lngRowD3 = lngRowD3 + 1
					
				Else
					
					lngRowD3 = 0
					Exit For
					
				End If
				
			Next 
			
			'要約書
			For i = g_lngD4BG + lngCntD4 To g_lngD4NW - 1
				
				' Stops the D4 pass if the index is past the buffer's bound; D5 below has the same
				' guard.
				If UBound(g_strCsvD4) < i Then
					Exit For
				End If
				
				If ChangePage(g_strCsvD4(i)) = False And lngRowD4 < 5 Then
					
					If UBound(g_strInputCsv) < g_lngInpuNW Then
						ReDim Preserve g_strInputCsv(g_lngInpuNW)
					End If
					g_strInputCsv(g_lngInpuNW) = g_strCsvD4(i)
					g_lngInpuNW = g_lngInpuNW + 1
					lngCntD4 = lngCntD4 + 1
					lngRowD4 = lngRowD4 + 1
					
				Else
					
					lngRowD4 = 0
					Exit For
					
				End If
				
			Next 
			
			'図面
			For i = g_lngD5BG + lngCntD5 To g_lngD5NW - 1
				
				If UBound(g_strCsvD5) < i Then
					Exit For
				End If
				
				If ChangePage(g_strCsvD5(i)) = False And lngRowD5 < 4 Then
					
					If UBound(g_strInputCsv) < g_lngInpuNW Then
						ReDim Preserve g_strInputCsv(g_lngInpuNW)
					End If
					g_strInputCsv(g_lngInpuNW) = g_strCsvD5(i)
					g_lngInpuNW = g_lngInpuNW + 1
					lngCntD5 = lngCntD5 + 1
					lngRowD5 = lngRowD5 + 1
					
				Else
					
					lngRowD5 = 0
					Exit For
					
				End If
				
			Next 
			
			' The loop ends once every section's written count equals its pending count. Otherwise
			' a "T1" separator is written and another page begins.
			If lngCntD2 = g_lngD2NW - g_lngD2BG And lngCntD3 = g_lngD3NW - g_lngD3BG And lngCntD4 = g_lngD4NW - g_lngD4BG And lngCntD5 = g_lngD5NW - g_lngD5BG Then
				
				Exit Do
				
			Else
				If UBound(g_strInputCsv) < g_lngInpuNW Then
					ReDim Preserve g_strInputCsv(g_lngInpuNW)
				End If
				g_strInputCsv(g_lngInpuNW) = "T1"
				g_lngInpuNW = g_lngInpuNW + 1
				
			End If
			
		Loop 
		
		'任意修正位置
		'***********************************************************************************************************************
		Dim intD As Integer
		' After the pages, each pending D1 row is added again with its first "D1" removed and "T1"
		' prepended. For example, "D1,abc" becomes "T1,abc".
		For i = g_lngD1BG To g_lngD1NW - 1
			If UBound(g_strInputCsv) < g_lngInpuNW Then
				ReDim Preserve g_strInputCsv(g_lngInpuNW)
			End If
			g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
			g_lngInpuNW = g_lngInpuNW + 1
		Next 
		'***********************************************************************************************************************
		
		Dim DInt2 As Integer
		
		DInt2 = 1
		
		' Adds the number of pages in this flush and a running sequence number to each H1 line
		' written since g_lngInpuBG; the XML_ID line restarts the sequence at 1. For example, 3
		' pages give H1 lines ending ",3,1", ",3,2" and ",3,3".
		For i = g_lngInpuBG To g_lngInpuNW - 1
			
			If Left(g_strInputCsv(i), 6) = "XML_ID" Then
				DInt2 = 1
			Else
				If Left(g_strInputCsv(i), 2) = "H1" Then
					g_strInputCsv(i) = g_strInputCsv(i) & "," & CStr(lngCntKaicho) & "," & CStr(DInt2)
					DInt2 = DInt2 + 1
				End If
			End If
			
		Next 
		
		'ページ加算
		g_lngPageCount = g_lngPageCount + lngCntKaicho
		
	End Sub
	
	''' <summary>
	''' Returns True when the row's fields 2, 5, 6, 7 or 8, or the item CCA_GetItem takes from the
	''' reversed text, differ from the page key. That last item is compared in reversed form on both
	''' sides, so only equality matters.
	''' </summary>
	Private Function ChangePage(ByVal strText As String) As Boolean
		
		Dim strNyuryoku As String '入力表示
		Dim strSabu As String '査部
		Dim strSi As String '査官
		Dim strSiye As String '特許登録令
		Dim strSyou As String '項
		Dim strNenGatu As String '年月
		
		strNyuryoku = CCA_Split(strText, 2)
		strSabu = CCA_Split(strText, 5)
		strSi = CCA_Split(strText, 6)
		strSiye = CCA_Split(strText, 7)
		strSyou = CCA_Split(strText, 8)
		strNenGatu = CCA_GetItem(StrReverse(strText), 1, True)
		
		' パラメータを初期化
		If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
			' Seeds the key from this row only while all six key fields are blank. If this row's
			' six values are themselves all blank, the next row seeds the key instead.
			g_strNyuRyoku = strNyuryoku
			g_strSabu = strSabu
			g_strSi = strSi
			g_strSiye = strSiye
			g_strSyou = strSyou
			g_strNenGatu = strNenGatu
		End If
		
		If strNyuryoku <> g_strNyuRyoku Or strSabu <> g_strSabu Or strSi <> g_strSi Or strSiye <> g_strSiye Or strSyou <> g_strSyou Or strNenGatu <> g_strNenGatu Then
			ChangePage = True
		Else
			ChangePage = False
		End If
	End Function
	
	'------------------------------------------------------------------------------------------
	'　機能　:関数用変数の初期化
	'------------------------------------------------------------------------------------------
	Private Sub Inizialinfo()
		
		' Fresh dictionaries mean page totals and report names never carry over from an earlier
		' batch.
		DicPageSum = New Dictionary(Of String, String)
		DicPageHead = New Dictionary(Of String, String)
		
		g_lngPageCount = 0
		g_lngInpuNW = 0
		g_lngInpuBG = 0
		g_lngD1BG = 0
		g_lngD2BG = 0
		g_lngD3BG = 0
		g_lngD4BG = 0
		g_lngD5BG = 0
		g_lngD1NW = 0
		g_lngD2NW = 0
		g_lngD3NW = 0
		g_lngD4NW = 0
		g_lngD5NW = 0
		g_strXmlNm = Nothing
		
	End Sub
	
	Private Sub GetDicPageSum()
		' The first banking for a key adds the count. Later bankings add only for E751 plus J141,
		' so banking 3 and then 2 gives a total of 5; other keys keep their first value.
		If Not DicPageSum.ContainsKey(g_strKokanSikiBetu & g_strNyuRyokuSikiBetu) Then
			DicPageSum.Add(g_strKokanSikiBetu & g_strNyuRyokuSikiBetu, g_lngPageCount)
		Else
			Select Case g_strKokanSikiBetu & g_strNyuRyokuSikiBetu
				Case E751 & J141
					DicPageSum(E751 & J141) = CInt(DicPageSum(E751 & J141)) + g_lngPageCount
				Case Else
			End Select
		End If
	End Sub
	
	Private Sub PrintLog()
		Dim strPageHead As String
		Dim iPageSum As Integer
		
		' Logs a page count only when a header was built for E751 plus J141. The logged sum stays
		' 0 unless the banked total is positive.
		If DicPageHead.ContainsKey(E751 & J141) Then
			strPageHead = DicPageHead(E751 & J141)
			If CInt(DicPageSum(E751 & J141)) > 0 Then
				iPageSum = CInt(DicPageSum(E751 & J141))
			End If
			PrintLogPage("PCSM03", PCSM03NM & strPageHead, iPageSum)
		End If
    End Sub

    ''' <summary>
    ''' Resets everything this module holds, including the group key, the page key and both
    ''' dictionaries. It sets lngTHCount to 0, whereas FuncPCSM03 starts it at 1.
    ''' </summary>
    Public Sub PCSM03InizialinfoP()

        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strReportNm = ""
        g_strKokanSikiBetu = ""
        g_strNyuRyokuSikiBetu = ""
        g_strXmlNm = ""
        g_lngPageCount = 0
        g_strInputCsv = Nothing
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strCsvD3 = Nothing
        g_strCsvD4 = Nothing
        g_strCsvD5 = Nothing
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD3BG = 0
        g_lngD4BG = 0
        g_lngD5BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngD3NW = 0
        g_lngD4NW = 0
        g_lngD5NW = 0
        lngTHCount = 0
        DicPageHead.Clear()
        DicPageSum.Clear()

    End Sub
End Module
