' Helpers for building print CSV records from comma-separated rows, with lookup tables and
' converters. CCA_SetSearchkey fills save_SearchKey and CCA_CodeChange_Information fills
' save_CodeChange. CCA_RecordChanage then rewrites each record in place: it reads key columns,
' queries VALDARIX_02_SETINFO, and passes every field through CCA_SetItem, CCA_FormatRecord and
' either CCA_RecordFormat or the CCA_GetValue period lookup, caching results in save_SameCode.
' CCA_KetasuChanage and CCA_KyuhuritsuChanage adjust specific columns of the same string arrays,
' and CCA_AppendCSV appends an array to a fixed work file. PCRK01InizialinfoP resets all shared
' state, so both tables must be loaded again before more records are converted.
Option Strict Off
Option Explicit On

Module VALDARIX_COMFUNC

	''' <summary>
	''' Maps a report name plus record type (for example "PCST01D1") to seven comma-separated column
	''' positions, which CCA_RecordChanage reads as vwork(0) to vwork(6). Filled only by
	''' CCA_SetSearchkey.
	''' </summary>
	Public save_SearchKey As New Dictionary(Of String, String)
	''' <summary>
	''' Maps code number concatenated with code value to one or more "content,startYYYYMM,endYYYYMM"
	''' periods joined by "|", in start order. Filled by CCA_CodeChange_Information and read by
	''' CCA_GetValue.
	''' </summary>
	Public save_CodeChange As New Dictionary(Of String, String)
	''' <summary>
	''' Memo of code conversions keyed by value &amp; format &amp; year-month, filled by
	''' CCA_FormatRecord. CCA_RecordChanage clears it at the end of a successful run.
	''' </summary>
	Public save_SameCode As New Dictionary(Of String, String)

    '２重引用符を2連続にする（VALDARIX_COMFUNCモジュールのNEL10_EditMojiForCSV_Proc1の複製）
	Public Function CCA_EditMojiForCSV_Proc1(ByVal strMoji As String) As String
		' Example: 'a"b becomes ''a""b. The quote doubling never changes whether the first
		' character is an apostrophe, so the remainder taken from strWrk lines up with the test on
		' strMoji. Empty input matches neither branch and comes back empty.
		Dim strWrk As String
		Dim iLen As Integer
		
		'2重引用符を2連続にする 
		strWrk = CCA_DoubleTwiceProc(strMoji)
		
		'先頭文字が”'”の場合
		iLen = Len(strWrk)
		' A leading half-width apostrophe is doubled by keeping all of strWrk except its first
		' character and prefixing two apostrophes.
		If Left(strMoji, 1) = "'" Then 
			strWrk = "''" & Right(strWrk, iLen - 1)
		ElseIf Left(strMoji, 1) = "’" Then 
			' A full-width apostrophe is handled the same way as the half-width one.
			strWrk = "’’" & Right(strWrk, iLen - 1)
		End If 
		
		CCA_EditMojiForCSV_Proc1 = strWrk
		
	End Function
	
	'２重引用符を2連続にする（VALDARIX_COMFUNCモジュールのNEL10_DoubleTwiceProcの複製）
	Public Function CCA_DoubleTwiceProc(ByVal strMoji As String) As String
		' Every quote is doubled wherever it appears, and no surrounding quotes are added. For
		' example, a"b becomes a""b.
		Dim strWrk As String
		
		'２重引用符を1つ見つけたら2連続にする
		strWrk = Replace(strMoji, """", """""")
		
		CCA_DoubleTwiceProc = strWrk
		
	End Function
	
	'和暦年度取得（VALDARIX_COMFUNCモジュールのNEL10_GetWaNendoの複製）
	Public Function CCA_GetWaNendo(ByRef strNendo As String) As String
		Dim iYear As Integer
		
		' The text is converted through Short, so a non-numeric year, or one above 32767, raises
		' an exception that this function does not catch.
		iYear = CType(strNendo, Short)
		'明治元年より前か？
		If iYear < 1868 Then
			' Years before 1868 are returned as a Western year with the 西暦 prefix.
			CCA_GetWaNendo = "西暦" & iYear & "年"
		ElseIf 1868 <= iYear And iYear <= 1911 Then 
			' Subtracting the year before the era's first year gives 1 for the era's first year:
			' 1868 - 1867 = 1, so 1868 yields 明治1年.
			iYear = iYear - 1867
			CCA_GetWaNendo = "明治" & iYear & "年"
			'明治元年以降～大正元年前か？
		ElseIf 1912 <= iYear And iYear <= 1925 Then 
			iYear = iYear - 1911
			CCA_GetWaNendo = "大正" & iYear & "年"
			'大正元年以降～昭和元年前か？
		ElseIf 1926 <= iYear And iYear <= 1988 Then 
			iYear = iYear - 1925
			CCA_GetWaNendo = "昭和" & iYear & "年"
			'昭和元年以降～平成元年前か？
		ElseIf 1989 <= iYear And iYear <= 2018 Then 
			' 1989 gives 平成1年 and 2018 gives 平成30年.
			iYear = iYear - 1988
			CCA_GetWaNendo = "平成" & iYear & "年"
		Else
			' Every year from 2019 on lands here: 2019 gives 令和1年 and 2024 gives 令和6年.
			iYear = iYear - 2018
			CCA_GetWaNendo = "令和" & iYear & "年"
		End If 
	End Function
	
	'文字列から指定した文字を取得（VALDARIX_COMFUNCモジュールのNEL10_GetItemの複製）
	Public Function CCA_GetItem(ByVal pRow As String, ByVal pCol As Integer, Optional ByVal pTrim As Boolean = True) As String
		Dim strWork1 As String
		Dim strWork2 As String
		Dim strWork3 As String
		Dim iItmCnt As Integer
		Dim bFlag As Boolean
		Dim bLeft As Boolean
		
		
		' Scans the row one character at a time and counts commas outside quotes, so iItmCnt is
		' the zero-based index of the current field. Characters are collected only while iItmCnt
		' equals pCol, and the loop stops once the count passes pCol. A missing column therefore
		' yields an empty result. Example: a row of D1,"x,y","z" with pCol 1 returns x,y.
		strWork1 = Nothing
		strWork3 = Nothing
		iItmCnt = 0
		bFlag = False
		bLeft = False
		
		' レコードからｶﾗﾑを取得する(Flag:")
		Do While (Len(pRow) > 0 And pCol >= iItmCnt)
			'文字をわける
			strWork2 = Mid(pRow, 1, 1)
			Select Case strWork2
				Case """"
					' bFlag marks that the field has started. Only a quote at the very start of a
					' field opens quoted mode (bLeft). A quote that appears after unquoted content
					' falls through and is kept as a literal character.
					If bFlag = False Then
						bFlag = True
						bLeft = True
						strWork2 = Nothing
					ElseIf bLeft = True Then 
						'前が""の場合、""以降データを継続する
						If Mid(pRow, 1, 2) = """""" Then
							pRow = Mid(pRow, 2, Len(pRow) - 1)
						Else
							' A single quote closes quoted mode and is not copied. Commas after
							' this point separate fields again.
							bLeft = False
							strWork2 = Nothing
						End If 
					End If
				' Commas inside quotes are data. Only unquoted commas advance the field count, and
				' the separator itself is never copied.
				Case ","
					If bLeft = False Then
						iItmCnt = iItmCnt + 1
						bFlag = False
						strWork2 = Nothing
					End If
				Case Else
					bFlag = True
			End Select
			
			' iItmCnt is updated before this test, so the comma that ends field pCol-1 is not
			' copied into field pCol.
			If iItmCnt = pCol Then
				strWork3 = strWork3 & strWork2
			End If
			
			pRow = Mid(pRow, 2, Len(pRow) - 1)
			' DoEvents runs once per character, so the UI stays responsive on long rows, but other
			' event handlers can run during the scan.
			System.Windows.Forms.Application.DoEvents()
		Loop 
		
		' pTrim defaults to True, so leading and trailing spaces of the field are removed unless
		' the caller passes False.
		If pTrim = True Then
			strWork1 = Trim(strWork3)
		Else
			strWork1 = strWork3
		End If
		CCA_GetItem = strWork1
		
	End Function
	
	'出力CSVファイルを作成（ファイルのAppendモード）
	Public Function CCA_AppendCSV(ByRef strText() As String, ByVal intStart As Integer) As Boolean
		Dim strPath As String
		Dim intFileNo As Integer
		Dim i As Integer
		Dim ChkFile As Scripting.IFileSystem3
        Dim FileChk As Scripting.FileSystemObject = New Scripting.FileSystemObjectClass
		
		' Any runtime error jumps to L0, which closes the file, shows and logs NEL10E0007, and
		' returns False.
		On Error GoTo L0
		
		'出力先パスの設定　起動フォルダ配下の作業フォルダ＋固定ファイル名(VALDARIX_C.csv)
		strPath = System.Windows.Forms.Application.StartupPath & "\FileS\Work" & "\VALDARIX_C.csv"
		
		ChkFile = FileChk
		' The folder must already exist. It is not created here, so a missing folder is reported
		' as NEL10E0006 and nothing is written.
		If ChkFile.FolderExists(System.Windows.Forms.Application.StartupPath & "\FileS\Work") = False Then
			MsgBox("NEL10E0006：印刷用中間ファイル出力フォルダ「" & System.Windows.Forms.Application.StartupPath & "\FileS\Work」は存在しません。" & vbCrLf, MsgBoxStyle.Critical, "明細書印刷システムエラー")
			VALDARIX_LOG.PrintLogEndErr("印刷用中間CSVファイルを出力処理", "NEL10E0006", "印刷用中間ファイル出力フォルダ「" & System.Windows.Forms.Application.StartupPath & "\FileS\Work" & "」は存在しません。")
			CCA_AppendCSV = False
			Exit Function
		End If
		
		'ファイルオープン　Appendモード
		'フリーファイルのオープンのため
		intFileNo = FreeFile
		' Append mode creates VALDARIX_C.csv if needed and keeps earlier content, so repeated
		' calls accumulate rows until something else removes the file.
		FileOpen(intFileNo, strPath, OpenMode.Append)
		
		'データ数分ループして、レコードを書き込む
		For i = intStart To UBound(strText)
			'データがある場合は、データ行を書き込み
			If Len(strText(i)) <> 0 Then
				' Rows are written from intStart through the last index. Empty strings are skipped
				' rather than written as blank lines, and each written row gets a line terminator.
				PrintLine(intFileNo, strText(i))
			End If
		Next 
		'ファイルクローズ
		FileClose(intFileNo)
		
		CCA_AppendCSV = True
		
		Exit Function
		
L0: 
		' Closes the channel that may have been opened before the error, so the fixed file is not
		' left locked.
		FileClose(intFileNo)
		
		'例外ハンドラ
		MsgBox("NEL10E0007：印刷用中間ファイルの出力に失敗しました" & vbCrLf, MsgBoxStyle.Critical, "明細書印刷システムエラー")
		VALDARIX_LOG.PrintLogEndErr("印刷用中間CSVファイルを出力処理", "NEL10E0007", "印刷用中間ファイルの出力に失敗しました。")
		CCA_AppendCSV = False
		
	End Function
	
	'レコードシステム区分を変更して返す
	Public Function CCA_ChangeLineFirst(ByRef strRecord As String, ByRef strData As String) As String
		' Replaces every "0" in strRecord with "D", not only the first, and removes the first two
		' fields of strData while keeping the comma that followed them. Example: strRecord "0" and
		' strData "A,1,x,y" give "D,x,y". strData needs at least one comma, or vwork(1) raises.
		Dim strNewRecord As String
		Dim strTemp As String
		Dim vwork() As String
		
		'〔機能説明〕
		'PA帳票で出力する場合
		'レコードシステム区分を「0」⇒「D」へ変換する
		'また、連番を除外する
		
		strNewRecord = Replace(strRecord, "0", "D")
		
		vwork = Split(strData, ",")
		strTemp = vwork(0) & "," & vwork(1)
		' Only the first occurrence of "field0,field1" is removed, starting at position 1, so a
		' later identical pair stays in place.
		strTemp = Replace(strData, strTemp, vbNullString, 1, 1)
		
		CCA_ChangeLineFirst = strNewRecord & strTemp
	End Function
	
	'項目情報取得(VALDARIX_DATABASEモジュールのNEL10_GetPageInfoの複製)
	Public Function GetPageInfo(ByVal strColumnNa As String, ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String, Optional ByRef strRecordSyuBetu As String = "01", Optional ByRef strYousikiSyuBetu As String = "") As String
		Dim colStatus As Short
		Dim strData As String
		Dim strSearchTemp As String
		Dim strData1 As String
		Dim j As Integer
		' On any error the function exits through L1 and returns Nothing, unless the result has
		' already been assigned.
		On Error GoTo L1
		
		'カラム名をアレーに直す
		Dim columnName() As String = Split(strColumnNa, ",")
		Dim sSQL As String
		'データセットクリア
		sSQL = Nothing
		' Only rows not flagged deleted are selected. Each filter value has its single quotes
		' doubled before being placed in the SQL literal.
		sSQL = sSQL & "Select * FROM VALDARIX_02_SETINFO WHERE VALDARIX_02_DELFLG = 0 AND "
		sSQL = sSQL & "VALDARIX_02_KOKANSIKIBETU = '"
		sSQL = sSQL & Replace(strKOKANSIKIBETU, "'", "''") & "' AND "
		sSQL = sSQL & "VALDARIX_02_NYURYOKUSIKIBETU = '"
		sSQL = sSQL & Replace(strNYURYOKUSIKIBETU, "'", "''") & "'"
		' The validity period is compared as text on the first six characters (YYYYMM) of the
		' start and end dates. A NULL end date means the row is still in effect.
		sSQL = sSQL & " AND LEFT(VALDARIX_02_TEKIYOSTRYMD, 6) <= '"
		sSQL = sSQL & Replace(strTEKIYO, "'", "''") & "'"
		sSQL = sSQL & " AND (LEFT(VALDARIX_02_TEKIYOENDYMD, 6) >= '"
		sSQL = sSQL & Replace(strTEKIYO, "'", "''") & "'"
		sSQL = sSQL & " OR VALDARIX_02_TEKIYOENDYMD IS NULL)"

		' strRecordSyuBetu defaults to "01". Passing an empty string removes the record-type
		' filter, and the same applies to strYousikiSyuBetu below.
		If IsNothing(strRecordSyuBetu) = False And strRecordSyuBetu <> "" Then
			sSQL = sSQL & " AND VALDARIX_02_RECODESYUBETU = '"
			sSQL = sSQL & Replace(strRecordSyuBetu, "'", "''") & "'"
		End If

		If IsNothing(strYousikiSyuBetu) = False And strYousikiSyuBetu <> "" Then
			sSQL = sSQL & " AND VALDARIX_02_YOUSIKISYUBETU = '"
			sSQL = sSQL & Replace(strYousikiSyuBetu, "'", "''") & "'"
		End If

		Dim dt As DataTable = New DataTable
	    If VALDARIX_DATABASE.RequestQuery(sSQL, dt) = False Then
			GetPageInfo = Nothing
			Exit Function
		End If

	    strData = ""
		strSearchTemp = "VALDARIX_02_KOKANSIKIBETU"
		' The first GetItemData call is a probe on a known column. A status of -1 exits and
		' returns Nothing, and 0 is reported as no matching data before returning Nothing.
		colStatus = VALDARIX_DATABASE.GetItemData(strSearchTemp, strData, dt)
		Select Case colStatus
			Case -1
				Exit Function
			Case 0
				GetPageInfo = Nothing
				MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number = NEL10E9999" & vbCrLf & "Err.Description = 条件に合至するデータは存在しません。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
				VALDARIX_LOG.PrintLogEndErr("DB実行処理", "NEL10E9999", "条件に合至するデータは存在しません。")
				Exit Function
		End Select
		strData1 = Nothing
		' Builds ",v0,v1,..." from the requested column names in order. The Replace with count 1
		' then drops only the leading comma, so "a,b" becomes "v0,v1" even when a value is empty.
		For j = 0 To UBound(columnName)
			strData = Nothing
			colStatus = VALDARIX_DATABASE.GetItemData(columnName(j), strData, dt)
			If colStatus = -1 Then
				GoTo L1
			End If
			strData1 = strData1 & "," & strData
		Next
		GetPageInfo = Replace(strData1, ",", Nothing, 1, 1)

        ' Stores the first result row's XML file name in the module-level strXmlId. This runs
        ' after the return value is set, so a failure here still leaves the joined values as the
        ' result.
        strXmlId = Nothing
        strXmlId = dt.Rows(0).Item("VALDARIX_02_XMLFILE").ToString()
		Exit Function
L1: 
		Exit Function
	End Function

	Public Function CCA_CodeChange_Information() As Boolean
		Dim strdata As String
		Dim strAr() As String
		Dim colStatus As Short

		Dim dt As DataTable = New DataTable
		' The ORDER BY on code number, code value and start date is what makes the "|"-joined
		' periods in save_CodeChange run oldest first. CCA_GetValue relies on that order.
		Dim sSQL As String = "SELECT VALDARIX_01_CODENO ,VALDARIX_01_CODEVAL, VALDARIX_01_NAIYO ,"
		sSQL &= "LEFT(VALDARIX_01_TEKIYOSTRYMD, 6) AS TEKIYOSTRYMD,"
		sSQL &= "LEFT(VALDARIX_01_TEKIYOENDYMD, 6) AS TEKIYOENDYMD FROM VALDARIX_01_CODECHANGE"
		sSQL &= " WHERE VALDARIX_01_DELFLG=0 ORDER BY VALDARIX_01_CODENO,VALDARIX_01_CODEVAL,VALDARIX_01_TEKIYOSTRYMD "
		If VALDARIX_DATABASE.RequestQuery(sSQL, dt) = False Then
			Return False
		End If

		strdata = ""
		colStatus = VALDARIX_DATABASE.GetItemData("VALDARIX_01_CODENO", strdata, dt)
		' A query failure, or a status of 0 or -1 from probing the code-number column, returns
		' False without changing save_CodeChange.
		If colStatus = 0 Or colStatus = -1 Then
			Return False
		End If

		On Error GoTo L0
		If colStatus > 0 Then
			Dim strPlace As String
			Dim strValue As String
			Dim strRecord As String
			' Entries are merged into whatever save_CodeChange already holds, because it is not
			' cleared here. A second load without PCRK01InizialinfoP appends the same periods
			' again under each key.
			For Each Data As DataRow In dt.Rows
				'キーの設定
				strPlace = Data("VALDARIX_01_CODENO").ToString & Data("VALDARIX_01_CODEVAL").ToString
				'データの設定（内容＆適用開始年月＆適用終了年月）
				strValue = Data("VALDARIX_01_NAIYO").ToString & ","
				' Example value: "X,201204,201803". An open-ended period leaves the third part
				' empty, giving "X,201204,".
				strValue = strValue & Data("TEKIYOSTRYMD").ToString & ","
				strValue = strValue & Data("TEKIYOENDYMD").ToString

				' A key that is already present has its existing value replaced by "old|new". With
				' three periods the value becomes "p1|p2|p3".
				If save_CodeChange.ContainsKey(strPlace) Then
					strRecord = save_CodeChange.Item(strPlace)
					save_CodeChange.Remove(strPlace)
					strValue = strRecord & "|" & strValue
				End If
				save_CodeChange.Add(strPlace, strValue)
			Next
		End If

        Return True

L0:
        '例外ハンドラ
        CCA_CodeChange_Information = False
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err().Number & vbCrLf & "Err.Description=" & Err().Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("コード変換処理", Err().Number, Err().Description)
        Exit Function
    End Function
	
	Public Function CCA_GetValue(ByVal strKey As String, ByVal strYm As String) As String
		' Returns Nothing unless strYm is exactly six characters after trimming and a period
		' matches. A key missing from save_CodeChange raises inside Item and is turned into
		' Nothing by L2.
		On Error GoTo L2
		
		Dim strdata As String
		Dim i As Integer

        Dim strAr(-1) As String
		Dim ywork(-1) As String
		Dim iKey, ikeyVal As Double
		Dim RowVal As String
		
		CCA_GetValue = Nothing
		
		'年月がない場合、処理しない
		If IsNothing(Trim(strYm)) Or Len(Trim(strYm)) <> 6 Then
		Else
			strdata = CStr(save_CodeChange.Item(strKey))
			'該当キーのデータがない場合、処理しない
			If IsNothing(strdata) Or strdata = "" Then
				GoTo L2
			End If
			
			i = InStr(strdata, "|")
			
			'レコードが複数件あるか（コードと年月が一致するもの）
			If i Then
				RowVal = ""
				strAr = Split(strdata, "|")
				'１レコード目を読む
				For i = 0 To UBound(strAr) 
					strdata = strAr(i)
					ywork = Split(strdata, ",")
					
					'終了年月がある場合、比較に入れる
					If IsNothing(ywork(2)) = False And ywork(2) <> "" Then
						' Val compares the parts numerically. Example: with
						' "A,201204,201803|B,201804," and strYm 201905, A fails and the open-ended
						' B is returned.
						If val(strYm) >= val(ywork(1)) And val(strYm) <= val(ywork(2)) Then
							CCA_GetValue = ywork(0)
							Exit For
						End If
					Else
						' An open-ended period always ends the search: it returns its content if
						' strYm >= start, or Nothing if not. With the example above, strYm 201101
						' returns Nothing.
						If val(strYm) >= val(ywork(1)) Then
							CCA_GetValue = ywork(0)
						Else
							CCA_GetValue = Nothing
						End If
						Exit For
					End If
					
				Next 
				
			Else
				'１レコードのみの場合（終了年月がnullのもの）
				ywork = Split(strdata, ",")
				'最後に適用された内容を返す
				'終了年月がある場合、比較に入れる
				If IsNothing(ywork(2)) = False And ywork(2) <> "" Then
					' A single bounded period returns its content only inside its range. Outside
					' the range the result stays Nothing.
					If val(strYm) >= val(ywork(1)) And val(strYm) <= val(ywork(2)) Then
						CCA_GetValue = ywork(0)
					End If
				Else
					If val(strYm) >= val(ywork(1)) Then
						CCA_GetValue = ywork(0)
					Else
						CCA_GetValue = Nothing
					End If
				End If
			End If
		End If
		ywork = Nothing
		strAr = Nothing
		
		Exit Function
L2: 
		ywork = Nothing
		strAr = Nothing
		CCA_GetValue = Nothing
		
	End Function

    Public Function CCA_RecordFormat(ByRef strRecord As String, ByRef strFormat As String) As String
		Dim strNewRecord As String
		Dim strKubun As String
		
		'〔引  数〕
		'strRecord   ：該当項目の値
		'strFormat   ：出力フォーマット（編集区分）
		
		strNewRecord = strRecord
		strKubun = strFormat
		
		Select Case strKubun
			Case 1
				'数量項目（0を数値に編集する対象を含む）以外の場合
				strNewRecord = strNewRecord
				
				'数値項目 or 数量項目以外(なし)
			Case 2
				'数値項目で、0を表示しない場合
				If Val(strNewRecord) = 0 Then
					strNewRecord = Nothing
				End If
				
				'時刻項目
			Case 3
				'入力がある場合
				If strNewRecord <> "" Then
					' A time is padded to four digits and split with a colon: "930" becomes "0930"
					' and then "09:30". Empty input is left as is.
					strNewRecord = Format(Val(strNewRecord), "0000")
					strNewRecord = Left(strNewRecord, 2) & ":" & Right(strNewRecord, 2)
				End If
				
				'小数３桁+１
			Case 4
				' Treats the value as thousandths: "12345" becomes "12.345" and "5" becomes
				' "0.005".
				strNewRecord = Format(Val(strNewRecord) / 1000, "#0.000")
				
				'小数１桁+１
			Case 5
				' Cases 5 and 8 divide by 10 and cases 6 and 7 divide by 100. The patterns differ
				' only in optional leading digits, so "5" gives "0.5" or "0.05".
				strNewRecord = Format(Val(strNewRecord) / 10, "#0.0")
				
				'小数２桁+１
			Case 6
				strNewRecord = Format(Val(strNewRecord) / 100, "#0.00")
				
				'小数2桁+2
			Case 7
				strNewRecord = Format(Val(strNewRecord) / 100, "##0.00")
				
				'小数1桁+2
			Case 8
				strNewRecord = Format(Val(strNewRecord) / 10, "##0.0")
				
				'数値に編集
			Case 9
				' Strips leading zeros and non-numeric tails through Val: "00120" becomes "120".
				strNewRecord = CStr(Val(strNewRecord))
				
				
				'数量項目で0を数値に編集する場合
			Case 91
				' The raw value is compared with 999 before dividing. Example: "1200" becomes
				' "999", while "25" becomes "2.5".
				If Val(strNewRecord) >= 999 Then
					strNewRecord = 999
				Else
					strNewRecord = Format(Val(strNewRecord) / 10, "0.0")
				End If
				
		End Select
		
		CCA_RecordFormat = strNewRecord
	End Function

	Public Function CCA_RecordChanage(ByRef strRecord() As String, ByVal iStart As Integer, ByVal strName As String) As Boolean
		Dim strKey As String
		Dim vwork() As String
		Dim i As Integer
		Dim strKanni As String
		Dim strServiceCodeIdx As String
		Dim ds1(-1) As String
		Dim strItem1 As String
        Dim strItem2 As String
        Dim strItem3 As String
        Dim strItem4 As String
        Dim strItem5 As String
        Dim strYm As String
        Dim strServiceTypeIdx As String
        Dim strOrgRecord As String
        Dim strF9 As String
        Dim setData As New Dictionary(Of String, DataTable)
		Dim storedData As New Dictionary(Of String, String)
		Dim k As Integer


        Dim ds As DataTable = New DataTable

        'データセットクリア


        On Error GoTo L1

		Dim strRecordTemp As String
		' Processes records from iStart and stops at the first empty string, so later records are
		' left unchanged. The service flags and indices are reset for each record so that values
		' from an earlier record are not appended.
		For i = iStart To UBound(strRecord)
            strItem1 = Nothing
            strItem2 = Nothing
            strItem3 = Nothing
            strItem4 = Nothing
            strYm = Nothing
            g_bServiceCode = False
			g_bServiceType = False
			strServiceCodeIdx = Nothing
			strServiceTypeIdx = Nothing
			If Len(strRecord(i)) = 0 Then
				Exit For
			End If
			strRecordTemp = Left(LTrim(strRecord(i)), 1)

			' Only D records, and T records longer than two characters, are converted. Other
			' record types pass through unchanged.
			If strRecordTemp = "D" Or (strRecordTemp = "T" And Len(strRecord(i)) > 2) Then
				' The lookup key is strName plus field 0, with "T1" mapped to "D1": strName
				' "PCST01" and field "T1" give "PCST01D1". A missing key raises, and the function
				' returns False through L1.
				strKey = save_SearchKey.Item(strName & Replace(CCA_GetItem(strRecord(i), 0), "T1", "D1"))
				vwork = Split(strKey, ",")
				' Positions 5 and 6 of the search-key entry are the service code and service type
				' column indices passed on to CCA_SetItem. A value of "0" disables that capture.
				strServiceCodeIdx = vwork(5)
				strServiceTypeIdx = vwork(6)
				g_ServiceCode = Nothing
				g_ServiceType = Nothing
				'レコードのキー情報を取得
				If Not IsNothing(strRecord(i)) Then
					' Positions 0 to 4 name the columns holding the filter values. A "0" skips
					' that value. Positions 0 to 2 are read with CCA_Split, which strips quotes,
					' and positions 3 and 4 with CCA_GetItem. Example: "1,2,3,8,4,0,0" reads
					' columns 1, 2, 3, 8 and 4.
					For j As Integer = 1 To 5
						Select Case j
							Case 1
								If vwork(0) <> "0" Then
									strItem1 = CCA_Split(strRecord(i), Val(vwork(0)))
								End If
							Case 2
								If vwork(1) <> "0" Then
									strItem2 = CCA_Split(strRecord(i), Val(vwork(1)))
								End If
							Case 3
								If vwork(2) <> "0" Then
									strItem3 = CCA_Split(strRecord(i), Val(vwork(2)))
								End If
							Case 4
								If vwork(3) <> "0" Then
									strItem4 = CCA_GetItem(strRecord(i), Val(vwork(3)))
								End If
							Case 5
								If vwork(4) <> "0" Then
									strYm = CCA_GetItem(strRecord(i), Val(vwork(4)))
								End If
						End Select
					Next
					' The plain concatenation of the five values is the cache key. Records with
					' the same filter values reuse the stored query result instead of querying
					' again.
					strKanni = strItem1 & strItem2 & strItem3 & strItem4 & strYm

					If Not setData.ContainsKey(strKanni) Then
						'データセットクリア
                        Dim sSQL As String
                        sSQL = Nothing
                        sSQL = sSQL & "SELECT * FROM VALDARIX_02_SETINFO WHERE VALDARIX_02_DELFLG = 0 AND VALDARIX_02_KOKANSIKIBETU = '"
                        sSQL = sSQL & Replace(strItem1, "'", "''") & "' AND "
                        sSQL = sSQL & "VALDARIX_02_NYURYOKUSIKIBETU = '"
                        sSQL = sSQL & Replace(strItem2, "'", "''") & "'"
						sSQL = sSQL & " AND LEFT(VALDARIX_02_TEKIYOSTRYMD, 6) <= '"
						sSQL = sSQL & Replace(strYm, "'", "''") & "'"
						sSQL = sSQL & " AND (LEFT(VALDARIX_02_TEKIYOENDYMD, 6) >= '"
						sSQL = sSQL & Replace(strYm, "'", "''") & "'"
						sSQL = sSQL & " OR VALDARIX_02_TEKIYOENDYMD IS NULL)"
						'レコード種別
						If IsNothing(strItem3) = False And strItem3 <> "" Then
                            sSQL = sSQL & " AND VALDARIX_02_RECODESYUBETU = '"
                            sSQL = sSQL & Replace(strItem3, "'", "''") & "'"
                        End If
						'様式種別
						If IsNothing(strItem4) = False And strItem4 <> "" Then
                            sSQL = sSQL & " AND VALDARIX_02_YOUSIKISYUBETU = '"
                            sSQL = sSQL & Replace(strItem4, "'", "''") & "'"
                        End If
                        ' A failed query jumps to L1, so the function reports an error and returns
                        ' False. Records converted before this point stay converted.
                        If VALDARIX_DATABASE.RequestQuery(sSQL, ds) = False Then
							GoTo L1
						End If

						setData.Add(strKanni, ds)
						' When no settings row matches, the record is left unchanged, because
						' CCA_SetItem reads ds.Rows(0) and needs at least one row.
						If ds.Rows.Count > 0 Then
							' storedData maps an original record's text to its converted text, so
							' an identical record is converted only once per call.
							If Not storedData.ContainsKey(strRecord(i)) Then
								strOrgRecord = strRecord(i)
								'編集項目を返す
								strRecord(i) = CCA_SetItem(strRecord(i), ds, strYm, strServiceCodeIdx, strServiceTypeIdx)
								If g_bServiceCode Then
									' When CCA_SetItem captured a service code or type, it is
									' appended as an extra quoted field after the converted
									' record.
									strRecord(i) = strRecord(i) & ",""" & g_ServiceCode & """"
								End If
								If g_bServiceType Then
									strRecord(i) = strRecord(i) & ",""" & g_ServiceType & """"
								End If
								storedData.Add(strOrgRecord, strRecord(i))
								strOrgRecord = Nothing
							Else
								strRecord(i) = storedData.Item(strRecord(i))
							End If
						End If
					Else
						'設定済み
						If setData(strKanni).Rows.Count > 0 Then
							If Not storedData.ContainsKey(strRecord(i)) Then
								strOrgRecord = strRecord(i)
								'編集項目を返す
                                strRecord(i) = CCA_SetItem(strRecord(i), setData(strKanni), strYm, strServiceCodeIdx, strServiceTypeIdx)
                                If g_bServiceCode Then
									strRecord(i) = strRecord(i) & ",""" & g_ServiceCode & """"
								End If
								If g_bServiceType Then
									strRecord(i) = strRecord(i) & ",""" & g_ServiceType & """"
								End If
								storedData.Add(strOrgRecord, strRecord(i))
								strOrgRecord = Nothing
							Else
								strRecord(i) = storedData.Item(strRecord(i))
							End If
						End If
					End If
				End If
			End If
		Next
		CCA_RecordChanage = True
		setData = Nothing
		storedData = Nothing
		' save_SameCode is cleared only on success. After an error the memo keeps its entries
		' until the next successful run or PCRK01InizialinfoP.
		save_SameCode.Clear()
		Exit Function
L1: 
        '例外ハンドラ
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err().Number & vbCrLf & "Err.Description=" & Err().Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("コード変換処理", "NEL10E9999", Err().Description)
        CCA_RecordChanage = False
    End Function

	'桁数変換
	Public Function CCA_KetasuChanage(ByRef strRecord() As String, ByVal strYosiki As String) As Boolean
		Dim strKokan As String
		Dim strNyuryoku As String
		Dim strRecSyubetu As String
		Dim strYosikiData As String
		Dim strYm As String
		Dim strKetasu(14) As String
		Dim strKetasuD2 As String
		Dim intItemCnt As Integer
		Dim strItems() As String
		Dim chrSep As Char = ","c
		Dim strRecType As String
		Dim strLine As String
		Dim dblValue As Double = 0
		Dim i As Integer = 0
		Dim j As Integer = 0

		On Error GoTo L3

		' Scans from index 0 and stops at the first empty record. Fields are read with CCA_Split,
		' which splits on every comma and strips quotes.
		For i = 0 To UBound(strRecord)
			strKokan = Nothing
			strNyuryoku = Nothing
			strRecSyubetu = Nothing
			strYosikiData = Nothing
			strYm = Nothing
			If Len(strRecord(i)) = 0 Then
				Exit For
			End If
			strRecType = Left(LTrim(strRecord(i)), 2)

			If strRecType = "D1" Or strRecType = "D2" Or strRecType = "T1" Then
				strKokan = CCA_Split(strRecord(i), 1)
				strNyuryoku = CCA_Split(strRecord(i), 2)
				strRecSyubetu = CCA_Split(strRecord(i), 3)
				strYosikiData = CCA_Split(strRecord(i), 8)
				'年月の取得
				Select Case strRecType
					' The year-month is read from column 145 for D1 and T1 records and from column
					' 89 for D2 records.
					Case "D1", "T1"
						strYm = CCA_Split(strRecord(i), 145)
					Case "D2"
						strYm = CCA_Split(strRecord(i), 89)
				End Select

				If strKokan = "E751" And strNyuryoku = "J611" And strYosikiData = strYosiki Then
					' This is a string comparison, so "201204" itself qualifies and an empty
					' year-month also compares as lower.
					If strYm <= "201204" Then
						strItems = strRecord(i).Split(chrSep)
						intItemCnt = strItems.Length
						For j = 0 To 14
							strKetasu(j) = Nothing
						Next
						strKetasuD2 = Nothing

						Select Case strRecType
							Case "D1", "T1"
								For j = 17 To 30
									' Columns 17 to 30 and 85 are multiplied by 10: "12.5" becomes
									' "125". An empty or non-numeric value makes CDbl raise, and
									' the function returns False through L3.
									dblValue = CDbl(CCA_Split(strRecord(i), j)) * 10
									strKetasu(j - 17) = CStr(dblValue)
								Next
								dblValue = CDbl(CCA_Split(strRecord(i), 85)) * 10
								strKetasu(14) = CStr(dblValue)

								strLine = String.Empty
								' Rebuilds the line with field 0 unquoted and every other field
								' quoted. This output shape is the same one CCA_SetItem produces.
								For j = 0 To intItemCnt - 1
									If j >= 17 And j <= 30 Then
										strLine = strLine & """" & strKetasu(j - 17) & """"
									ElseIf j = 85 Then
										strLine = strLine & """" & strKetasu(14) & """"
									ElseIf j = 0 Then
										strLine = strLine & CCA_Split(strRecord(i), j)
									Else
										strLine = strLine & """" & CCA_Split(strRecord(i), j) & """"
									End If
									If j <> intItemCnt - 1 Then
										strLine = strLine & ","
									End If
								Next
								strRecord(i) = strLine
							Case "D2"
								' D2 records scale only column 17, by 10, and rebuild the line the
								' same way.
								dblValue = CDbl(CCA_Split(strRecord(i), 17)) * 10
								strKetasuD2 = CStr(dblValue)

								strLine = String.Empty
								For j = 0 To intItemCnt - 1
									If j = 17 Then
										strLine = strLine & """" & strKetasuD2 & """"
									ElseIf j = 0 Then
										strLine = strLine & CCA_Split(strRecord(i), j)
									Else
										strLine = strLine & """" & CCA_Split(strRecord(i), j) & """"
									End If
									If j <> intItemCnt - 1 Then
										strLine = strLine & ","
									End If
								Next
								strRecord(i) = strLine
						End Select
					End If
				End If
			End If
		Next
		CCA_KetasuChanage = True
		Exit Function
L3:
        '例外ハンドラ
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err().Number & vbCrLf & "Err.Description=" & Err().Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("桁数変換処理", "NEL10E9999", Err().Description)
        CCA_KetasuChanage = False
	End Function

	'給付率変換
	Public Function CCA_KyuhuritsuChanage(ByRef strRecord() As String) As Boolean
		Dim strKokan As String
		Dim strNyuryoku As String
		Dim strYm As String
		Dim intItemCnt As Integer
		Dim strItems() As String
		Dim chrSep As Char = ","c
		Dim strRecType As String
		Dim strLine As String
		Dim strEmpty As String = String.Empty
		Dim i As Integer = 0
		Dim j As Integer = 0

		On Error GoTo L0

		' Scans from index 0 and stops at the first empty record. Only D4 records whose field 1,
		' field 2 and year-month (field 5, at or after "201204") match the listed codes are
		' rebuilt.
		For i = 0 To UBound(strRecord)
			strKokan = Nothing
			strNyuryoku = Nothing
			strYm = Nothing
			If Len(strRecord(i)) = 0 Then
				Exit For
			End If
			strRecType = Left(LTrim(strRecord(i)), 2)

			If strRecType = "D4" Then
				strKokan = CCA_Split(strRecord(i), 1)
				strNyuryoku = CCA_Split(strRecord(i), 2)
				strYm = CCA_Split(strRecord(i), 5)
				If strKokan = "E751" Or strKokan = "B731" Then
					If strNyuryoku = "L121" Or strNyuryoku = "K121" Or strNyuryoku = "J121" Or strNyuryoku = "J131" Or strNyuryoku = "J221" Or strNyuryoku = "J141" Or strNyuryoku = "K122" Or strNyuryoku = "K221" Then
						If strYm >= "201204" Then
							strItems = strRecord(i).Split(chrSep)
							intItemCnt = strItems.Length

							strLine = String.Empty
							For j = 0 To intItemCnt - 1
								If j = 0 Then
									strLine = strLine & CCA_Split(strRecord(i), j)
								ElseIf j = 14 Then
									'給付率が未設定または0の場合は空欄にする
									If CCA_Split(strRecord(i), j) = "" Then
										strLine = strLine & """" & strEmpty & """"
									ElseIf CInt(CCA_Split(strRecord(i), j)) = 0 Then
										strLine = strLine & """" & strEmpty & """"
									Else
										strLine = strLine & """" & CCA_Split(strRecord(i), j) & """"
									End If
								Else
									strLine = strLine & """" & CCA_Split(strRecord(i), j) & """"
								End If
								If j <> intItemCnt - 1 Then
									strLine = strLine & ","
								End If
							Next
							strRecord(i) = strLine
						End If
					End If
				End If
			End If
		Next
		CCA_KyuhuritsuChanage = True
		Exit Function
L0:
        '例外ハンドラ
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err().Number & vbCrLf & "Err.Description=" & Err().Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("給付率変換処理", "NEL10E9999", Err().Description)
        CCA_KyuhuritsuChanage = False
	End Function

    Public Structure SyoriKeyValue
        ''' <summary>
        ''' Groups the same five VALDARIX_02_SETINFO filter columns that GetPageInfo and
        ''' CCA_RecordChanage place in their WHERE clauses.
        ''' </summary>
        Public VALDARIX_02_KOKANSIKIBETU As String       '換算式別(VALDARIX_02_SETINFOの項目)
        Public VALDARIX_02_NYURYOKUSIKIBETU As String    '入力式別(VALDARIX_02_SETINFOの項目)
        Public VALDARIX_02_RECODESYUBETU As String       'レコード種別(VALDARIX_02_SETINFOの項目)
        Public VALDARIX_02_YOUSIKISYUBETU As String      '様式種別(VALDARIX_02_SETINFOの項目)
        Public VALDARIX_02_TEKIYOYMD As String           '適用開始年月 (VALDARIX_02_SETINFOの項目)
    End Structure

    Public Structure DataBaseData
        Public VALDARIX_02_REPORTID As String
        Public VALDARIX_02_XMLFILE As String
        Public D1COUNT As Integer
        Public D2COUNT As Integer
        Public D3COUNT As Integer
        Public D4COUNT As Integer
        Public D5COUNT As Integer
    End Structure

	'Xcom業務サポート汎用モジュール０１．検索キー設定
	Public Function CCA_SetSearchkey() As Boolean
		On Error GoTo L0
		
		' The table is cleared first because Dictionary.Add raises on a duplicate key. Without the
		' clear, a second call would fail through L0 and return False.
		If save_SearchKey.Count > 0 Then
			save_SearchKey.Clear()
		End If
		
		' Each value holds seven column positions in the order CCA_RecordChanage reads them: three
		' filter columns, a form-type column, a year-month column, a service code column and a
		' service type column. A 0 means the item is not used.
		save_SearchKey.Add("PCSM01D1", "1,2,3,0,7,0,0")
		save_SearchKey.Add("PCSM01D2", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM01D3", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM01D4", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM01D5", "1,2,3,0,5,9,0")
		
		save_SearchKey.Add("PCSM02D1", "1,2,3,0,7,0,0")
		save_SearchKey.Add("PCSM02D2", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM02D3", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM02D4", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM02D5", "1,2,3,0,5,9,0")
		
		save_SearchKey.Add("PCSM03D1", "1,2,3,0,7,0,0")
		save_SearchKey.Add("PCSM03D2", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM03D3", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM03D4", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM03D5", "1,2,3,0,5,9,0")
		
		save_SearchKey.Add("PCSM04D1", "1,2,3,0,7,0,0")
		save_SearchKey.Add("PCSM04D2", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM04D3", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM04D4", "1,2,3,0,5,9,0")
		save_SearchKey.Add("PCSM04D5", "1,2,3,0,5,9,0")
		
		
		save_SearchKey.Add("PCSR01D2", "1,2,3,0,4,12,0")
		save_SearchKey.Add("PCSR02D2", "1,2,3,0,4,12,0")
		save_SearchKey.Add("PCSR03D2", "1,2,3,0,4,12,0")
		save_SearchKey.Add("PCSR04D3", "1,2,3,0,4,8,0")
		save_SearchKey.Add("PCSR05D3", "1,2,3,0,4,8,0")
		
		save_SearchKey.Add("PCST01D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST01D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST02D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST02D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST03D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST03D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST04D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST04D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST05D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST05D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST06D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST06D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST07D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST07D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST08D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST08D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST09D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST09D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST10D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST10D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST11D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST11D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST12D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST12D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST13D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST13D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST14D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST14D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST15D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST15D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST16D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST16D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST17D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST17D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST20D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST20D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST18D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST18D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST27D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST27D2", "1,2,3,8,4,12,0")
		
		save_SearchKey.Add("PCST28D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST28D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST19D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST19D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST50D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST50D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST51D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST51D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST52D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST52D2", "1,2,3,8,4,12,0")
		save_SearchKey.Add("PCST53D1", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST53D2", "1,2,3,8,4,12,0")
		
		
	    save_SearchKey.Add("PCST21D1", "1,2,3,8,4,112,0")
		save_SearchKey.Add("PCST21D2", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST22D1", "1,2,3,8,4,112,0")
		save_SearchKey.Add("PCST22D2", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST23D1", "1,2,3,8,4,112,0")
		save_SearchKey.Add("PCST23D2", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST24D1", "1,2,3,8,4,112,0")
		save_SearchKey.Add("PCST24D2", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST25D1", "1,2,3,8,4,112,0")
		save_SearchKey.Add("PCST25D2", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST26D1", "1,2,3,8,4,112,0")
		save_SearchKey.Add("PCST26D2", "1,2,3,8,4,0,0")
		save_SearchKey.Add("PCST29D1", "1,2,3,8,4,112,0")
		save_SearchKey.Add("PCST29D2", "1,2,3,8,4,0,0")
		
		
		save_SearchKey.Add("PCRK01D1", "1,2,3,0,4,0,0")
		save_SearchKey.Add("PCRK01D2", "1,2,3,0,4,0,0")
		save_SearchKey.Add("PCRK02D1", "1,2,3,0,4,0,0")
		save_SearchKey.Add("PCRK02D2", "1,2,3,0,4,0,0")
		
		CCA_SetSearchkey = True
		
		Exit Function
L0: 
		CCA_SetSearchkey = False
		
	End Function
	
	Public Function CCA_Split(ByVal strSplit As String, ByVal iIndex As Short) As String
		Dim ywork() As String
		
		' A string without a comma is returned whole, with any quotes kept, whatever iIndex is.
		If InStr(strSplit, ",") = 0 Then
			CCA_Split = strSplit
		Else
			ywork = Split(strSplit, ",")
			' Splits on every comma, even inside quotes, and removes all quotes from the chosen
			' field. Example: D1,"A","B" with index 2 gives B. An index past the last field
			' raises.
			CCA_Split = Replace(ywork(iIndex), """", Nothing)
		End If
		
	End Function
	
	'**********************************
	' NAME  : CCA_SetItem
	'**********************************
	
	Private g_ServiceCode As String
	''' <summary>
	''' These four globals are shared state. CCA_SetItem sets the captured service code and type
	''' with their flags, and CCA_RecordChanage resets them per record and appends the values when
	''' the flags are set.
	''' </summary>
	Private g_ServiceType As String
    Private g_bServiceCode As Boolean
    Private g_bServiceType As Boolean

    Public Function CCA_SetItem(ByVal pRow As String, ByRef ds As DataTable, ByVal strSYM As String, ByVal ServiceCode As String, ByVal ServiceType As String, Optional ByVal pTrim As Boolean = True) As String
		Dim strWork1 As String
		Dim strWork2 As String
		Dim strWork3 As String
		Dim intItemCount As Integer
		Dim strYoshikiFutangaku As String
		Dim strHenshu As String
        Dim setData() As String
        Dim iIndex As Integer

        Dim lineresult As New System.Text.StringBuilder


        ' Rebuilds a record field by field. Field n uses the format spec in column 10+n of
        ' ds.Rows(0), so ds must hold at least one row. Field 0 is copied unquoted, and every
        ' later field is formatted and then written quoted.
        strWork1 = Nothing
        strWork3 = Nothing
        strHenshu = Nothing
        intItemCount = 0
        iIndex = 0

        'レコードの末尾に「,」を追加する
        pRow = pRow & ","

		' レコードの編集
		Dim bFlag As Boolean = False
		Dim bLeft As Boolean = False
		
		' レコードからカラムを取得する(Flag:")
		Do While Len(pRow) > 0
			'文字をわける
			strWork2 = Mid(pRow, 1, 1)
			Select Case strWork2
				Case """"
					If bFlag = False Then
						bFlag = True
						bLeft = True
						strWork2 = Nothing
					ElseIf bLeft = True Then 
						'前が""の場合、""以降データを継続する
						If Mid(pRow, 1, 2) = """""" Then
							pRow = Mid(pRow, 2, Len(pRow) - 1)
							' Unlike CCA_GetItem, a doubled quote inside quotes stays doubled in
							' the field text, so quoting the field again keeps valid CSV: "a""b"
							' is read as a""b and written back as "a""b".
							strWork2 = strWork2 & """"
						Else
							bLeft = False
						End If 
						' A closing quote followed by a comma is dropped from the field text.
						If Mid(pRow, 1, 2) = """," Then
							strWork2 = Nothing
						End If
					End If
				Case ","
					If bLeft = False Then
						iIndex = iIndex + 1
						
						bFlag = False
						strHenshu = Nothing
						' Field 0 reads column 10, field 1 reads column 11, and so on. A DBNull
						' spec becomes Nothing, which CCA_RecordFormat treats as no formatting.
						If IsDBNull(ds.Rows(0).Item(10 + intItemCount)) Then
							strHenshu = Nothing
						Else
							'項目の取得(行コード一致)
							strHenshu = ds.Rows(0).Item(10 + intItemCount)
						End If
						'[2017/10/18]PCSM01_対象者額欄対応
						strYoshikiFutangaku = strWork3
						If intItemCount > 0 Then
                            'フォーマット変換
                            strWork3 = CCA_FormatRecord(strWork3, strHenshu, strSYM)
                            ' When the field index equals ServiceCode or ServiceType, the
                            ' formatted value is stored in the matching global with its flag set,
                            ' and the output keeps the raw value. Indices of 0 disable both
                            ' checks.
                            If ServiceCode <> 0 Or ServiceType <> 0 Then
                                If intItemCount = ServiceCode Then
                                    g_ServiceCode = strWork3
                                    g_bServiceCode = True
                                    strWork3 = strYoshikiFutangaku
                                End If
                                If intItemCount = ServiceType Then
                                    g_ServiceType = strWork3
                                    g_bServiceType = True
                                    strWork3 = strYoshikiFutangaku
                                End If
                            End If
                            
                        End If
						
						intItemCount = intItemCount + 1

                        If intItemCount = 1 Then
                            lineresult.Append(strWork3).Append(",")
                        End If

                        ' For PCSM01 to PCSM04 with record type "01", field values are collected
                        ' into setData. At field 32 everything built so far is replaced by
                        ' PCSM01.KetteisyaFutangaku's result plus a comma, and field 32 itself is
                        ' not appended separately.
                        If ds.Rows(0).Item(4) = "PCSM01" Or ds.Rows(0).Item(4) = "PCSM02" Or ds.Rows(0).Item(4) = "PCSM03" Or ds.Rows(0).Item(4) = "PCSM04" Then
                            If ds.Rows(0).Item(2) = "01" Then
                                ReDim Preserve setData(iIndex - 1)
                                setData(iIndex - 1) = strWork3
                                If intItemCount = 32 Then
                                    lineresult = New Text.StringBuilder(PCSM01.KetteisyaFutangaku(setData, 31, 28, 29, 30) & ",")
                                ElseIf intItemCount <> 1 And intItemCount <> 32 Then
                                    lineresult.AppendFormat("""{0}"",", strWork3)
                                End If
                            ElseIf ds.Rows(0).Item(2) = "04" Then
                                ' With record type "04" the same replacement happens at field 24,
                                ' passing indices 23, 20, 21 and 22 instead of 31, 28, 29 and 30.
                                ReDim Preserve setData(iIndex - 1)
                                setData(iIndex - 1) = strWork3
                                If intItemCount = 24 Then
                                    lineresult = New Text.StringBuilder(PCSM01.KetteisyaFutangaku(setData, 23, 20, 21, 22) & ",")
                                ElseIf intItemCount <> 1 And intItemCount <> 24 Then
                                    lineresult.AppendFormat("""{0}"",", strWork3)
                                End If
                            ElseIf intItemCount <> 1 Then
                                lineresult.AppendFormat("""{0}"",", strWork3)
                            End If
                        ElseIf intItemCount <> 1 Then
                            lineresult.AppendFormat("""{0}"",", strWork3)
                        End If

                        strWork2 = Nothing

                        strWork3 = Nothing
                    End If
				Case Else
					bFlag = True
			End Select
			
			strWork3 = strWork3 & strWork2
			
			pRow = Mid(pRow, 2, Len(pRow) - 1)
			System.Windows.Forms.Application.DoEvents()
			
		Loop 

        setData = Nothing
        If pTrim = True Then
            ' Drops the trailing comma that the last field left behind. The extra comma added to
            ' pRow at the start ensures the last field is emitted at all.
            strWork1 = Trim(Left(lineresult.ToString(), lineresult.Length - 1))
        Else
            strWork1 = Left(lineresult.ToString(), lineresult.Length - 1)
        End If

        Return strWork1
	End Function
	
	Private Function CCA_FormatRecord(ByVal strRecord As String, ByVal strFormat As String, ByVal strSYM As String) As String
		Dim strNewRecord As String
		Dim keyVal As String
		
		strNewRecord = strRecord
		' The memo key joins value, spec and year-month, so the same code value under a different
		' month or spec is looked up again.
		keyVal = strRecord & strFormat & strSYM
		
		' A spec starting with "1," selects a code conversion. With "1," removed, the rest of the
		' spec is joined to the value to form the save_CodeChange key: spec "1,05" with value "3"
		' looks up "053" for month strSYM.
		If Left(LTrim(strFormat), 2) = "1," Then
			If Not save_SameCode.ContainsKey(keyVal) Then
				strNewRecord = CCA_GetValue(Replace(strFormat, "1,", Nothing) & strRecord, strSYM)
				save_SameCode.Add(keyVal, strNewRecord)
			Else
				strNewRecord = save_SameCode.Item(keyVal)
			End If
		Else
			' Any other spec is treated as a numeric edit kind and passed to CCA_RecordFormat.
			strNewRecord = CCA_RecordFormat(strNewRecord, strFormat)
		End If
		Return strNewRecord
	End Function

    '保存データをクリアする
    Public Sub PCRK01InizialinfoP()
        Dim strName As String
        ' Resets every piece of shared state, including the search keys and code table.
        ' CCA_SetSearchkey and CCA_CodeChange_Information must run again before CCA_RecordChanage
        ' can find any key.
        g_ServiceCode = ""
        g_ServiceType = ""
        g_bServiceCode = False
        g_bServiceType = False

        save_SearchKey.Clear()
        save_CodeChange.Clear()
        save_SameCode.Clear()

        strXmlId = ""

    End Sub

    ''' <summary>
    ''' XML file name from the first row of the last successful GetPageInfo query. It is cleared by
    ''' PCRK01InizialinfoP.
    ''' </summary>
    Public strXmlId As String


End Module
