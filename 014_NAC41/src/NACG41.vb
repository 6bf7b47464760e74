' Shows the CSV files of a folder in a list, marks each as 対象 or 対象外 from the data type read out
' of the file and a name lookup, and prints the selected 対象 files. Load ends the process on any
' setup failure: a second instance, a printer lookup error, an INI switch other than "1", or a
' database error. Otherwise it opens two ODBC connections held in shared NACP41 fields and, when
' started with a command-line argument, fills the list from the work folder at once.
' cmdCsvFile_Click rebuilds the same list from a folder the user picks. cmdGoRun_Click checks the
' sort keys, then for each selected 対象 row can sort into TempSort.csv, converts the layout into
' NAC41.csv, prints through one of four classes and writes ○ or ×. FormClosed closes both
' connections opened at load.
Option Strict Off
Option Explicit On

Imports System.IO

Friend Class NACG41
	Inherits System.Windows.Forms.Form
	
	''' <summary>
	''' Subitem indexes into each ListViewItem. Index 0 is the item's own text, the running number
	''' shown in the zero-width first column, so these start at 1 and follow the order in which Load
	''' adds the columns.
	''' </summary>
	Const SID_結果 As Short = 1
	Const SID_印刷対象区分 As Short = 2
	Const SID_ファイル名 As Short = 3
	Const SID_データ種別 As Short = 4
	Const SID_データ種別名 As Short = 5
	Const SID_サイズ As Short = 6

	''' <summary>
	''' Written into the 結果 column after each print attempt; a row gets RESULT_NG only when the
	''' print step left -1 in intADOCode.
	''' </summary>
	Const RESULT_OK = "○"
	Const RESULT_NG = "×"
	Const NAC_LIST_FORM = "\System\ConvListForm\ListForm\"
	''' <summary>
	''' Appended to the application folder to form NACP41.g_strUsePrintFolder, the work folder used
	''' by the autorun list and as the folder dialog's fallback start.
	''' </summary>
	Const NAC_LIST_OUT = "\List\出力"

	''' <summary>
	''' Kept for the form's lifetime so a second click on the same column can flip its Order; it is
	''' attached to the ListView only while a column-click sort runs.
	''' </summary>
	Dim lvwColumnSorter As NACP41.ListViewColumnSorter
	
	''' <summary>
	''' Setup runs in a fixed order: sorter, instance check, INI switch, printer, window position,
	''' both connections, interface master, columns, then the optional autorun list; every failure
	''' path ends the process rather than showing the form.
	''' </summary>
	Private Sub NACG41_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
		Dim i As Integer
		Dim itmX As System.Windows.Forms.ListViewItem
		Dim strBuf As New System.Text.StringBuilder(512)
		Dim strIniFile As String
		Dim strUsePrintSWS As String
		Dim strFileName As String
		Dim strFolder As String
		Dim iCount As Integer
		Dim strDataSbt As String = ""
		Dim strDataSbtName As String = ""
		Dim strPrinterName As String = ""
		Dim strSiCyo As String = ""
        Dim strJigyosyoNo As String = ""
        Dim strNaiyo As String = ""
        Dim intResult As Integer
        Dim blnResult As Boolean
        Dim strMsg As String = ""
        Dim strToDo As String = ""

		'**********************
		'ソート関連
		'**********************
		lvwColumnSorter = New NACP41.ListViewColumnSorter
		Me.lstListView.ListViewItemSorter = Me.lvwColumnSorter

		' From here any runtime error, such as an ODBC DSN that fails to open, jumps to
		' Form_Load_Error, which reports Err.Number and Err.Description and stops the application.
		On Error GoTo Form_Load_Error

		'二重起動のチェック
		If UBound(System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName)) > 0 Then
			' GetProcessesByName also returns the current process, so an upper bound above 0 means
			' at least two processes share this name. With two instances the array length is 2 and
			' UBound is 1, so the newer instance ends here.
			Call MsgBox("二重に処理が起動されました。" & vbCrLf & vbCrLf & _
						"処理を終了します。", MsgBoxStyle.Critical, Me.Text)
			End
		End If

		'INIファイル
		strIniFile = My.Application.Info.DirectoryPath & "\N_Denso.ini"
		'印刷機能使用区分
		strBuf.Length = 0
		' The buffer is emptied first, then filled from key UsePrintSWS in section "Option
		' InformationS" of N_Denso.ini in the program folder; a missing key or file yields "0",
		' which the check below treats as disabled.
		Call NACP41.GetPrivateProfileString("Option InformationS", "UsePrintSWS", "0", strBuf, 512, strIniFile.Clone)
		strUsePrintSWS = NACP41.NullTrim(strBuf.ToString)
		'作業用フォルダ
		NACP41.g_strUsePrintFolder = My.Application.Info.DirectoryPath & NAC_LIST_OUT
		'デフォルトプリンタを取得する
		blnResult = NACP41.NACP01_GetPrinter(intResult, strMsg)
		' NACP01_GetPrinter reports success as its return value and fills intResult and strMsg by
		' reference; its failure ends the program before the INI switch is even tested.
		If blnResult = False Then
			Call MsgBox("プリンタの情報取得でエラーが発生しました。" & vbCrLf & vbCrLf & _
						" Code=" & intResult & vbCrLf & _
						" Reason=" & strMsg, MsgBoxStyle.Critical, Me.Text)
			End
		End If
		' Only the exact trimmed value "1" lets the program continue; "0", a blank or any other
		' text shows the message and ends.
		If strUsePrintSWS <> "1" Then
			strMsg = "帳票印刷機能の使用はできません。" & vbCrLf & vbCrLf & _
					 "伝送通信ソフトの[環境設定情報]画面を確認して下さい。"
			Call MsgBox(strMsg, MsgBoxStyle.Critical, Me.Text)
			End
		End If
		' Panels 1 and 2 hold the date and the time; Timer1_Tick keeps them current after this
		' first fill.
		sbStatusBar.Items.Item(1).Text = DateTime.Now.ToString("yyyy/MM/dd")
		sbStatusBar.Items.Item(2).Text = DateTime.Now.ToString("HH:mm")

		'中央より少し上へ
		Me.Left = (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width - Me.Width) / 2
		' Both axes use the full bounds of the primary screen, so the form is centred; "/" yields
		' a Double that Option Strict Off converts to Integer on assignment.
		Me.Top = (System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height - Me.Height) / 2

		'DB接続
		NACP41.g_objADOCn = New ADODB.Connection
		' The connection is kept in a shared NACP41 field instead of a local variable, so it
		' outlives Load and is closed only in NACP41_FormClosed.
		Call NACP41.g_objADOCn.Open("DSN=N_DensoDB")

		NACP41.g_objPrintCsvADOCn = New ADODB.Connection
		' A second, separate connection to the PrintCsv DSN, held and closed the same way as the
		' first.
		Call NACP41.g_objPrintCsvADOCn.Open("DSN=PrintCsv")

		'インタフェース項目数マスタから項目数、項目長を算出
		blnResult = NACP41.NACP01_GetInterfaceItemCnt(intResult, strMsg)
		' Runs only after both connections are open; a failed load of the interface item master
		' stops the program before any list is built.
		If blnResult = False Then
			strMsg = "インタフェース項目数マスタ情報取得でエラーが発生しました。（Code=" & intResult & " Reason=" & strMsg & "）"
			Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
			End
		End If
		'１列目は画面上非表示な列（Width は０）
		With lstListView
			' Column 0 is added with width 0 so the item text, the running number, stays hidden
			' and the SID_ constants 1 to 6 line up with the visible columns. The two Add
			' overloads differ: (text, width, alignment) and (key, text, width).
			.Columns.Clear()
			.Columns.Add("", "", 0)
			.Columns.Add("結果", 48, HorizontalAlignment.Center)
			.Columns.Add("対象区分", 72, HorizontalAlignment.Center)
			.Columns.Add("", "ファイル名", 128)
			.Columns.Add("", "データ種別", 96)
			.Columns.Add("", "データ種別名", 280)
			.Columns.Add("サイズ(Byte)", 112, HorizontalAlignment.Right)
		End With

		' A blank command line leaves an empty list for interactive use. Any non-blank argument
		' starts autorun, but its value is overwritten below by the work folder, so it acts only
		' as a switch.
		If Trim(Command()) = vbNullString Then
			'画面表示
		Else
			'オートランの起動
			txtCsvFolder.Text = Trim(Command())
			'作業用フォルダ取得
			strFolder = txtCsvFolder.Text
			'オートランの場合は障害者総合支援用（作業用）フォルダをセット
			txtCsvFolder.Text = NACP41.g_strUsePrintFolder
			'作業用フォルダ取得
			strFolder = txtCsvFolder.Text
			'印刷対象ファイル（csvファイル）を取得
			strFileName = Dir((strFolder & "\*.csv"))
			' Rows are numbered from 1 in the order Dir returns names; the number becomes the item
			' text in the hidden first column.
			iCount = 1
			' Dir with a pattern returns the first match, and each later Dir() with no argument
			' returns the next one, until an empty string ends the loop.
			Do While strFileName <> vbNullString
				'CSVファイルの読込
				blnResult = NACP41.NACP01_DataSbt_Get(strFolder & "\" & strFileName, strDataSbt, strToDo, strSiCyo, intResult, strMsg)

				'データ種別をキーとして、名称を取得（N1030）
				blnResult = NACP41.NACP01_N1030_Get(strDataSbt, strDataSbtName, strNaiyo, intResult, strMsg)

				'印刷対象ファイル一覧(listview)を作成
				itmX = Me.lstListView.Items.Add(CStr(iCount))

				With itmX
					' A new item has one subitem, its own text, so Count > 1 is false and Insert
					' at index 1 appends the column. Each pair below follows the same pattern,
					' with the threshold equal to the column's index, so the item is built left to
					' right.
					If itmX.SubItems.Count > 1 Then
						itmX.SubItems.Item(SID_結果).Text = ""
					Else
						itmX.SubItems.Insert(SID_結果, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, ""))
					End If
					' blnResult here is the return of the later call, the N1030 name lookup.
					' Decision table: lookup fails → 対象外; strNaiyo not "2" → 対象外; strNaiyo "2"
					' with a type other than E72/E73 → 対象; E72/E73 with strToDo set → 対象; E72/E73
					' with strToDo blank, "0" or "00" → depends on strSiCyo.
					If blnResult = False Then
						'ファイル指定に該当しない場合
						If itmX.SubItems.Count > 2 Then
                            itmX.SubItems.Item(SID_印刷対象区分).Text = "対象外"
						Else
							itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象外"))
						End If
						' The selected state doubles as the print choice: cmdGoRun_Click prints
						' only rows that are both selected and marked 対象, so 対象外 rows start
						' unselected.
						itmX.Selected = False
					Else
                        '国保連合会は除く
                        If strNaiyo = "2" Then
                            ' For example, E72 with strToDo "1" is 対象 whatever strSiCyo holds;
                            ' only a blank, "0" or "00" strToDo brings in the strSiCyo test.
                            If strDataSbt = "E72" Or strDataSbt = "E73" Then
                                If strToDo = "00" Or strToDo = "0" Or strToDo = "" Then
                                    ' For E72/E73 with no strToDo, a row is a target only if
                                    ' strSiCyo is exactly 6 characters and
                                    ' characters 3 to 5 are "000". For example, "130001" is a
                                    ' target and "131234" is not. The length check comes first so
                                    ' Substring never runs on a shorter string.
                                    If strSiCyo.Length = 6 AndAlso strSiCyo.Substring(2, 3) = "000" Then
                                        If itmX.SubItems.Count > 2 Then
                                            itmX.SubItems.Item(SID_印刷対象区分).Text = "対象"
                                        Else
                                            itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象"))
                                        End If
                                        itmX.Selected = True
                                    Else
                                        If itmX.SubItems.Count > 2 Then
                                            itmX.SubItems.Item(SID_印刷対象区分).Text = "対象外"
                                        Else
                                            itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象外"))
                                        End If
                                        itmX.Selected = False
                                    End If
                                Else
                                    If itmX.SubItems.Count > 2 Then
                                        itmX.SubItems.Item(SID_印刷対象区分).Text = "対象"
                                    Else
                                        itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象"))
                                    End If
                                    itmX.Selected = True
                                End If
                            Else
                                If itmX.SubItems.Count > 2 Then
                                    itmX.SubItems.Item(SID_印刷対象区分).Text = "対象"
                                Else
                                    itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象"))
                                End If
                                itmX.Selected = True
                            End If
                        Else
                            If itmX.SubItems.Count > 2 Then
                                itmX.SubItems.Item(SID_印刷対象区分).Text = "対象外"
                            Else
                                itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象外"))
                            End If
                            itmX.Selected = False
                        End If
					End If
					If itmX.SubItems.Count > 3 Then
						' Only the bare file name is stored; cmdGoRun_Click joins it to
						' txtCsvFolder.Text, so the text box must still name this folder when
						' printing.
						itmX.SubItems.Item(SID_ファイル名).Text = strFileName
					Else
						itmX.SubItems.Insert(SID_ファイル名, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, strFileName))
					End If
					If itmX.SubItems.Count > 4 Then
						itmX.SubItems.Item(SID_データ種別).Text = strDataSbt
					Else
						itmX.SubItems.Insert(SID_データ種別, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, strDataSbt))
					End If
					If itmX.SubItems.Count > 5 Then
                        itmX.SubItems.Item(SID_データ種別名).Text = strDataSbtName
					Else
                        itmX.SubItems.Insert(SID_データ種別名, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, strDataSbtName))
                    End If
					If itmX.SubItems.Count > 6 Then
						'カンマ編集をして
                        itmX.SubItems.Item(SID_サイズ).Text = Format(FileLen(strFolder & "\" & strFileName), "###,###,###,###,##0")
					Else
                        itmX.SubItems.Insert(SID_サイズ, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, Format(FileLen(strFolder & "\" & strFileName), "###,###,###,###,##0")))
                    End If
				End With
				iCount = iCount + 1
                ' Continues the search that Dir started above.
                strFileName = Dir()
			Loop
		End If
		' Without this exit, normal completion would fall through into the error handler.
		Exit Sub
		'=================================================================================================================
Form_Load_Error: 
		' End stops the application at once, so a failed load never shows the form.
		Call MsgBox("NACG41(Form_Load)でエラーが発生しました。" & vbCrLf & vbCrLf & _
					" Code=" & Err.Number & vbCrLf & _
					" Reason=" & Err.Description, MsgBoxStyle.Critical, Me.Text)
		End 'Form_Load_Error
	End Sub
	
	Private Sub cmdExitEnd_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdExitEnd.Click
		' Close raises FormClosed, which releases both database connections.
		Me.Close()
	End Sub
	
	''' <summary>
	''' Every Load path that fails before both connections are set ends the process, so any form
	''' that can be closed holds two open connections here.
	''' </summary>
	Private Sub NACG41_FormClosed(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
		'データベースをクローズする
		NACP41.g_objADOCn.Close()
		NACP41.g_objADOCn = Nothing

		NACP41.g_objPrintCsvADOCn.Close()
		NACP41.g_objPrintCsvADOCn = Nothing
	End Sub
	
	''' <summary>
	''' Validates sort settings, then runs each selected 対象 row through optional sort, existence
	''' check, layout conversion and printing, and writes the result column. A failed step sets
	''' blnProcResult to False; it is set True only at declaration, so every later selected row
	''' skips all steps and gets ×.
	''' </summary>
	Private Sub cmdGoRun_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdGoRun.Click
		Dim iCount As Integer
		Dim lngByte_BK As Integer
		Dim strPrinterName As String
		' Four printing classes, all created up front; for each file only the one matching the
		' data type below is used.
		Dim nac01 As New VALDARIX.VALDARIX_CLASS
		Dim nac02 As New NEL20.NEL20_CLASS
		Dim nac03 As New NEL30.NEL30_CLASS
        Dim nac04 As New NEL40.NEL40_CLASS
		Dim iReturn As Short
		Dim strWorkFile As String
		Dim strMsg As String = ""
		Dim intADOCode As Integer
		Dim intPrintMode As Integer
        Dim hstKey As System.Collections.Hashtable
        Dim blnResult As Boolean
		Dim strEndMessage As String
		Dim blnProcResult As Boolean = True
		Dim strSortKey As String = ""
		Dim strSort As String = ""
		Dim strType_desc As String = ""

		On Error GoTo cmdGoRun_Click_Error
        ''''''''''''''''''''''''''''''''''''''''''''''''
        '印刷対象フォルダ未入力
        ''''''''''''''''''''''''''''''''''''''''''''''''
        If txtCsvFolder.Text = "" Then
			strMsg = "印刷対象フォルダが指定されていません 。" & vbCrLf & vbCrLf & _
					 "フォルダを指定して下さい。"
			Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
			Exit Sub
		End If

		' All sort checks read the data type of the first selected row. In the combo boxes, index
		' 0 or -1 means no key, and 1 to 4 select a column through hstKey.
		If _optSort_1.Checked = True Then
			If lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "E75" Or lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "B73" Then
				'E75,B73の場合
				'第１キー項目に指定がない場合
                If cmbKey1.SelectedIndex <= 0 And cmbKey2.SelectedIndex <= 0 And cmbKey3.SelectedIndex <= 0 Then
                    strMsg = "ソート項目を設定してください。"
                    Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                    Exit Sub
                End If
				' Keys must be filled from the first: key 1 is required, and key 3 without key 2
				' is rejected. For example, key1=1, key2=0, key3=2 fails here.
				If cmbKey1.SelectedIndex <= 0 Then
                    strMsg = "ソート項目は第１キーから順番に設定してください。"
                    Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                    Exit Sub
                End If
				If cmbKey2.SelectedIndex <= 0 And cmbKey3.SelectedIndex > 0 Then
                    strMsg = "ソート項目は第１キーから順番に設定してください。"
                    Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                    Exit Sub
                End If
				' Duplicates are found by comparing display texts. The key2/key3 pair is compared
				' only when both are set, so two blank combos are not a clash.
				If (cmbKey1.Text = cmbKey2.Text) Or (cmbKey2.Text = cmbKey3.Text And cmbKey2.SelectedIndex > 0 And cmbKey3.SelectedIndex > 0) Or cmbKey1.Text = cmbKey3.Text Then
                    strMsg = "ソート項目が重複しています。" & vbCrLf & vbCrLf & _
                             "ソート項目を設定しなおして下さい。"
                    Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                    Exit Sub
                End If
				'ソート項目
                hstKey = New Hashtable
                ' Maps the combo index to the column name in the sort expression passed to
                ' NACP01_SortCsv. For example, key1=2 descending and key2=1 ascending give "JIGNO
                ' desc,SERVICEYM", and ",GRPSTART" is then appended as the last key.
                hstKey.Add(1, "SERVICEYM")
                hstKey.Add(2, "JIGNO")
                hstKey.Add(3, "JIKYUNO")
                hstKey.Add(4, "YOWUSIKI")
				' Hashtable.Item returns Object; Option Strict Off lets it convert to String on
				' assignment.
				strSort = hstKey.Item(cmbKey1.SelectedIndex)
				If rdoDown1.Checked = True Then
                    strSort &= " desc"
                End If
				If cmbKey2.SelectedIndex > 0 Then
                    strSort &= "," & hstKey.Item(cmbKey2.SelectedIndex)
                    If rdoDown2.Checked = True Then
                        strSort &= " desc"
                    End If
                End If
				If cmbKey3.SelectedIndex > 0 Then
                    strSort &= "," & hstKey.Item(cmbKey3.SelectedIndex)
                    If rdoDown3.Checked = True Then
                        strSort &= " desc"
                    End If
                End If
                '要配慮対象者情報（B73）はグループ分けする
                strSort &= ",GRPSTART"
			Else
				' A8A and BHA reject the sort option outright. Any other data type not named below
				' leaves strSort empty.
				If lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "A8A" Or lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "BHA" Then
                    ' For A8A and BHA, choosing to sort is itself an error; the message uses the
                    ' row's data type name.
                    strMsg = lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別名).Text & "は、ソート条件を指定できません。" & vbCrLf & vbCrLf & _
                             "［ソートしない］を選択してください。"
                    Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                    Exit Sub
                End If
				' B72, E72 and E73 accept only SERVICEYM and JIGNO, combo indexes 1 and 2. Index 3
				' or 4 in any key is rejected; for example key1=2 with key2=3 stops at the key 2
				' check.
				If lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "B72" Or lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "E72" Or lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "E73" Then
					'第１キー項目に指定がない場合
                    If cmbKey1.SelectedIndex <= 0 And cmbKey2.SelectedIndex <= 0 And cmbKey3.SelectedIndex <= 0 Then
                        strMsg = "ソート項目を設定してください。"
                        Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    End If
                    If cmbKey1.SelectedIndex <= 0 Then
                        strMsg = "ソート項目は第１キーから順番に設定してください。"
                        Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    End If
                    If cmbKey2.SelectedIndex <= 0 And cmbKey3.SelectedIndex > 0 Then
                        strMsg = "ソート項目は第１キーから順番に設定してください。"
                        Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    End If
                    If (cmbKey1.Text = cmbKey2.Text) Or (cmbKey2.Text = cmbKey3.Text And cmbKey2.SelectedIndex > 0 And cmbKey3.SelectedIndex > 0) Or cmbKey1.Text = cmbKey3.Text Then
                        strMsg = "ソート項目が重複しています。" & vbCrLf & vbCrLf & _
                                 "ソート項目を設定しなおして下さい。"
                        Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    End If
                    'ソート項目
                    hstKey = New Hashtable
                    hstKey.Add(1, "SERVICEYM")
                    hstKey.Add(2, "JIGNO")
                    hstKey.Add(3, "JIKYUNO")
                    hstKey.Add(4, "YOWUSIKI")
                    If cmbKey1.SelectedIndex = 3 Or cmbKey1.SelectedIndex = 4 Then
                        strMsg = "ソートキー項目に「受給者証番号」、「様式」の指定はできません。" & vbCrLf & vbCrLf & _
                                 "正しいソートキー項目を選択してください。"
                        Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    End If
                    strSort = hstKey.Item(cmbKey1.SelectedIndex)
                    If rdoDown1.Checked = True Then
                        strSort &= " desc"
                    End If
                    ' A key 2 of 1 or 2 is appended with its direction, a key 2 of 0 is skipped,
                    ' and anything above 2 ends with the message.
                    If cmbKey2.SelectedIndex > 0 And cmbKey2.SelectedIndex < 3 Then
                        strSort &= "," & hstKey.Item(cmbKey2.SelectedIndex)
                        If rdoDown2.Checked = True Then
                            strSort &= " desc"
                        End If
                    Else
                        If cmbKey2.SelectedIndex > 2 Then
                            strMsg = "ソートキー項目に「受給者証番号」、「様式」の指定はできません。" & vbCrLf & vbCrLf & _
                                     "正しいソートキー項目を選択してください。"
                            Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                            Exit Sub
                        End If

                    End If
                    ' Key 3 above 2 is rejected the same way as keys 1 and 2.
                    If cmbKey3.SelectedIndex > 2 Then
                        strMsg = "ソートキー項目に「受給者証番号」、「様式」の指定はできません。" & vbCrLf & vbCrLf & _
                                 "正しいソートキー項目を選択してください。"
                        Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
                        Exit Sub
                    End If
                    '要配慮対象者情報（B72）はグループ分けする
                    strSort &= ",GRPSTART"
                Else
                    'それ以外はソートしない選択とする
                End If
			End If
		End If

		' The form stays disabled under a wait cursor until the loop ends. The no-selection exit,
		' the normal end and the error handler each re-enable it.
		Me.Enabled = False
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

		'デフォルトプリンタ取得
		strPrinterName = cmbPrinter.Text

		' iCount acts only as a flag: it stays -1 until a row that is both selected and 対象 is
		' found.
		iCount = -1
		lngByte_BK = 0
		'プリントスルー時のCSVファイル
		For iReturn = 0 To lstListView.Items.Count - 1
			If lstListView.Items.Item(iReturn).Selected = True Then
				If lstListView.Items.Item(iReturn).SubItems.Item(SID_印刷対象区分).Text = "対象" Then
					lngByte_BK = lngByte_BK + lstListView.Items.Item(iReturn).SubItems.Item(SID_サイズ).Text
					iCount = 1
				End If
			Else
			End If
		Next iReturn

		'選択されていない時はメッセージを表示
		If iCount < 0 Then
			Me.Enabled = True
			System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default

			strMsg = "印刷対象のファイルが指定されていません。" & vbCrLf & vbCrLf & _
					 "対象を指定し実行して下さい。"
			Call MsgBox(strMsg, MsgBoxStyle.Exclamation, Me.Text)
			Exit Sub
		End If

		'印刷区分（印刷プレビュー、プリンタ出力）の判定
		If _optPrint_0.Checked = True Then
			' The print mode passed to PrintCsv: 1 for preview, 0 for printer output.
			intPrintMode = 1		'印刷プレビュー
		Else
			intPrintMode = 0		'プリンタ出力
		End If
		'処理中の表示
		sbStatusBar.Items.Item(0).Text = "印刷処理を実行中 ･･････ "
		'チェックされたCSVファイルの読込、設定
		For iReturn = 0 To lstListView.Items.Count - 1
	
			If lstListView.Items.Item(iReturn).Selected = True Then
				
				If lstListView.Items.Item(iReturn).SubItems.Item(SID_印刷対象区分).Text = "対象" Then
                    ' Rebuilds the source path from the text box and the row's file name column.
                    strWorkFile = txtCsvFolder.Text & "\" & lstListView.Items.Item(iReturn).SubItems.Item(SID_ファイル名).Text

                    ' Only the option button is checked here, so a data type without sort rules
                    ' still goes through CreateTable and SortCsv, with an empty strSort.
                    If _optSort_1.Checked = True Then
                        'ソートする場合
                        'TABLEに格納しソート後csvファイル保存
                        blnResult = NACP41.NACP01_CreateTable(strWorkFile, intADOCode, strMsg)
                        ' The error message says printing has ended; because blnProcResult stays
                        ' False, the remaining rows are marked × without being processed.
                        If blnResult = False Then
                            blnProcResult = False
                            strEndMessage = "レコードをDataTableへ格納する時、エラーが発生しました。" & vbCrLf & vbCrLf & _
                                            "帳票印刷処理は終了しました。（Code=" & intADOCode & "　Reason=" & strMsg & "）"
                            Call MsgBox(strEndMessage, MsgBoxStyle.Exclamation, Me.Text)
                        End If
                        If blnProcResult = True Then
                            blnResult = NACP41.NACP01_SortCsv(strWorkFile, strSort, intADOCode, strMsg)
                            If blnResult = False Then
                                blnProcResult = False
                                strEndMessage = "CSVファイル書込む時、エラーが発生しました。" & vbCrLf & vbCrLf & _
                                                "帳票印刷処理は終了しました。（Code=" & intADOCode & "　Reason=" & strMsg & "）"
                                Call MsgBox(strEndMessage, MsgBoxStyle.Exclamation, Me.Text)
                            Else
                                ' From here the later steps read the sorted copy in Files\Work
                                ' instead of the source CSV.
                                strWorkFile = My.Application.Info.DirectoryPath & "\Files\Work\TempSort.csv"
                            End If
                        End If
                    End If
                    NACP41.g_dtSort = Nothing
                    NACP41.g_strHead = Nothing
                    NACP41.g_strEnd = Nothing

                    'ファイル存在チェック
                    If blnProcResult = True Then
                        ' Checks whichever file is current: the source CSV when no sort ran,
                        ' otherwise TempSort.csv.
                        If (File.Exists(strWorkFile) = False) Then
                            intADOCode = -1
                            blnProcResult = False
                            strEndMessage = strWorkFile & "が存在しません。" & vbCrLf & vbCrLf & _
                                            "帳票印刷処理は終了しました。（Code=" & intADOCode & " Reason=" & strMsg & "）"
                            Call MsgBox(strEndMessage, MsgBoxStyle.Exclamation, Me.Text)
                        End If
                    End If

                    'レコード変換　各種CSV情報を読込み、格納
                    If blnProcResult = True Then
                        ' After a successful conversion the result is read from the fixed path
                        ' Files\Work\NAC41.csv; the routine only reports success, and the path is
                        ' set here.
                        blnResult = NACP41.NACP01_InterfaceLayoutEdit(strWorkFile, intADOCode, strMsg)
                        If blnResult = False Then
                            blnProcResult = False
                            strEndMessage = "レコード変換処理時、エラーが発生しました。" & vbCrLf & vbCrLf & _
                                            "帳票印刷処理は終了しました。（Code=" & intADOCode & " Reason=" & strMsg & "）"
                            Call MsgBox(strEndMessage, MsgBoxStyle.Exclamation, Me.Text)
                        Else
                            strWorkFile = My.Application.Info.DirectoryPath & "\Files\Work\NAC41.csv"
                        End If
                    End If

                    'ファイル指定（設定）
                    If blnProcResult = True Then
                        ' As in the sort checks, the data type comes from the first selected row.
                        ' Dispatch: E75/B73 → nac01, A8A/BHA → nac02, B72 → nac03, E72/E73 →
                        ' nac04.
                        If (lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "E75" Or lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "B73") Then
                            intADOCode = nac01.PrintCsv(strWorkFile, intPrintMode, strPrinterName)
                        Else
                            If (lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "A8A" Or lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "BHA") Then
                                intADOCode = nac02.PrintCsv(strWorkFile, intPrintMode, strPrinterName)
                            Else
                                If (lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "B72") Then
                                    intADOCode = nac03.PrintCsv(strWorkFile, intPrintMode, strPrinterName)
                                Else
                                    If (lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "E72" Or lstListView.SelectedItems.Item(0).SubItems.Item(SID_データ種別).Text = "E73") Then
                                        intADOCode = nac04.PrintCsv(strWorkFile, intPrintMode, strPrinterName)
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' A failed earlier step is given -1 so the row is marked × below.
                        intADOCode = -1
                    End If
                    ' Only -1 counts as failure; any other return value from PrintCsv marks the
                    ' row ○.
                    If intADOCode = -1 Then
                        If lstListView.Items.Item(iReturn).SubItems.Count > 1 Then
                            lstListView.Items.Item(iReturn).SubItems.Item(SID_結果).Text = RESULT_NG
                        Else
                            lstListView.Items.Item(iReturn).SubItems.Insert(SID_結果, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, RESULT_NG))
                        End If
                    Else
                        If lstListView.Items.Item(iReturn).SubItems.Count > 1 Then
                            lstListView.Items.Item(iReturn).SubItems.Item(SID_結果).Text = RESULT_OK
                        Else
                            lstListView.Items.Item(iReturn).SubItems.Insert(SID_結果, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, RESULT_OK))
                        End If
                    End If
                    '作業用ファイルの削除（取込元のＣＳＶファイルは削除しない）
                    If File.Exists(strWorkFile) And strWorkFile <> txtCsvFolder.Text & "\" & lstListView.Items.Item(iReturn).SubItems.Item(SID_ファイル名).Text Then
                        File.Delete(strWorkFile)
                    End If
                End If

			Else
			End If
		Next iReturn

		' Activate brings the form back to the front after the print or preview windows.
		Me.Enabled = True
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		Me.Activate()
		'処理終了のメッセージ表示
		Call MsgBox("帳票印刷処理は終了しました。" & vbCrLf, MsgBoxStyle.Information, Me.Text)
		'終了に伴い、インフォメーションメッセージを削除
		sbStatusBar.Items.Item(0).Text = ""
		Exit Sub

' Unlike the Load and folder handlers, this one re-enables the form and returns without ending the
' application; the status bar text is left as it was.
cmdGoRun_Click_Error: 
		Me.Enabled = True
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		Call MsgBox("NACG41(cmdGoRun_Click)でエラーが発生しました。" & vbCrLf & vbCrLf & _
					" Code=" & Err.Number & vbCrLf & _
					" Reason=" & Err.Description, MsgBoxStyle.Critical, Me.Text)
	End Sub
	
	''' <summary>
	''' Lets the user pick a folder, then rebuilds the list from it with the same target rules as
	''' Load's autorun branch, so changes to those rules belong in both places.
	''' </summary>
	Private Sub cmdCsvFile_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles cmdCsvFile.Click
		Dim itmX As System.Windows.Forms.ListViewItem
		Dim cDlg As New FolderBrowserDialog
		Dim iRet As Integer
		Dim strCsvFolder As String
		Dim strFolder As String
		Dim strTitle As String
		Dim strFolderName As String
		Dim strFileName As String
        Dim strDataSbt As String = ""
		Dim strFolderCommon As String
		Dim iCount As Integer
		Dim strDataSbtName As String = ""
        Dim strSiCyo As String = ""
        Dim strJigyosyoNo As String = ""
        Dim strNaiyo As String = ""
        Dim intResult As Integer
        Dim blnResult As Boolean
        Dim strMsg As String = ""
        Dim strToDo As String = ""

		On Error GoTo cmdCsvFile_Click_Error

		' Comparing a String to Nothing with = treats Nothing as an empty string, so an empty text
		' box falls back to the work folder.
		If txtCsvFolder.Text = Nothing Then
			strCsvFolder = NACP41.g_strUsePrintFolder
		Else
			strCsvFolder = txtCsvFolder.Text
		End If
		strTitle = "フォルダ指定（印刷元)"
		cDlg.Description = strTitle & Chr(13) & "フォルダ参照ダイアログ"
		cDlg.ShowNewFolderButton = False
		cDlg.SelectedPath = NACP41.NACP01_GetExsitFolder(strCsvFolder)

		iRet = cDlg.ShowDialog

		' On Cancel the text box keeps its value, but SelectedPath still holds the starting
		' folder. The method therefore goes on and rebuilds the list from the text box.
		strFolder = cDlg.SelectedPath

		If iRet = System.Windows.Forms.DialogResult.OK Then
			If Len(strFolder) > 0 Then
				txtCsvFolder.Text = strFolder
			End If
		End If

		' Only an empty path from the dialog ends the method here.
		If Len(Trim(strFolder)) = 0 Then
			Exit Sub
		End If

		'デフォルト
		strFolderCommon = NACP41.g_strUsePrintFolder

		'作業用フォルダ取得
		strFolder = txtCsvFolder.Text

		'ワーキングカーソル表示開始
		Me.Enabled = False
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

		'csvファイルを取得
		strFileName = Dir((strFolder & "\*.csv"))
		'選択リストをクリアする
		lstListView.Items.Clear()
		' Items were cleared just before, so numbering and the ○/× marks start again each time a
		' folder is chosen.
		iCount = 1
		Do While strFileName <> vbNullString
			'CSVファイルの読込
			blnResult = NACP41.NACP01_DataSbt_Get(strFolder & "\" & strFileName, strDataSbt, strToDo, strSiCyo, intResult, strMsg)

			'データ種別をキーとして、名称を取得（N1030）
			blnResult = NACP41.NACP01_N1030_Get(strDataSbt, strDataSbtName, strNaiyo, intResult, strMsg)

			'印刷対象ファイル一覧(listview)を作成
			itmX = Me.lstListView.Items.Add(CStr(iCount))

			'メモ:選択状態にしてあります。
			With itmX
				' Same column-building pattern as in Load: a new item has one subitem, so each
				' Insert appends the next column in index order.
				If itmX.SubItems.Count > 1 Then
					itmX.SubItems.Item(SID_結果).Text = ""
				Else
					itmX.SubItems.Insert(SID_結果, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, ""))
				End If
				'取得したデータ種別と初期状態の選択（対象、対象外）
				'対象区分の表示
				If blnResult = False Then
					'ファイル指定に該当しない場合
					If itmX.SubItems.Count > 2 Then
                        itmX.SubItems.Item(SID_印刷対象区分).Text = "対象外"
					Else
						itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象外"))
					End If
					itmX.Selected = False
				Else
                    '国保連合会は除く
                    If strNaiyo = "2" Then
                        If strDataSbt = "E72" Or strDataSbt = "E73" Then
                            If strToDo = "00" Or strToDo = "0" Or strToDo = "" Then
                                ' Same E72/E73 rule as in Load: exactly 6 characters with "000" at
                                ' positions 3 to 5, the length test first so Substring never sees
                                ' a shorter string.
                                If strSiCyo.Length = 6 AndAlso strSiCyo.Substring(2, 3) = "000" Then
                                    If itmX.SubItems.Count > 2 Then
                                        itmX.SubItems.Item(SID_印刷対象区分).Text = "対象"
                                    Else
                                        itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象"))
                                    End If
                                    itmX.Selected = True
                                Else
                                    If itmX.SubItems.Count > 2 Then
                                        itmX.SubItems.Item(SID_印刷対象区分).Text = "対象外"
                                    Else
                                        itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象外"))
                                    End If
                                    itmX.Selected = False
                                End If
                            Else
                                If itmX.SubItems.Count > 2 Then
                                    itmX.SubItems.Item(SID_印刷対象区分).Text = "対象"
                                Else
                                    itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象"))
                                End If
                                itmX.Selected = True
                            End If
                        Else
                            If itmX.SubItems.Count > 2 Then
                                itmX.SubItems.Item(SID_印刷対象区分).Text = "対象"
                            Else
                                itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象"))
                            End If
                            itmX.Selected = True
                        End If
                    Else
                        If itmX.SubItems.Count > 2 Then
                            itmX.SubItems.Item(SID_印刷対象区分).Text = "対象外"
                        Else
                            itmX.SubItems.Insert(SID_印刷対象区分, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, "対象外"))
                        End If
                        itmX.Selected = False
                    End If
                End If
                If itmX.SubItems.Count > 3 Then
                    '結果\ファイル名\データ種別\データ種別名\サイズ(Byte)
                    itmX.SubItems.Item(SID_ファイル名).Text = strFileName
                Else
                    itmX.SubItems.Insert(SID_ファイル名, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, strFileName))
                End If
                If itmX.SubItems.Count > 4 Then
                    itmX.SubItems.Item(SID_データ種別).Text = strDataSbt
                Else
                    itmX.SubItems.Insert(SID_データ種別, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, strDataSbt))
                End If
                If itmX.SubItems.Count > 5 Then
                    itmX.SubItems.Item(SID_データ種別名).Text = strDataSbtName
                Else
                    itmX.SubItems.Insert(SID_データ種別名, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, strDataSbtName))
                End If
                If itmX.SubItems.Count > 6 Then
                    ' Same byte-size formatting as in Load, with "0" shown for an empty file.
                    itmX.SubItems.Item(SID_サイズ).Text = Format(FileLen(strFolder & "\" & strFileName), "###,###,###,###,##0")
                Else
                    itmX.SubItems.Insert(SID_サイズ, New System.Windows.Forms.ListViewItem.ListViewSubItem(Nothing, Format(FileLen(strFolder & "\" & strFileName), "###,###,###,###,##0")))
                End If
            End With
            iCount = iCount + 1
            ' Advances the Dir search started before the loop.
            strFileName = Dir()

        Loop

		'ワーキングカーソル表示終了
		Me.Enabled = True
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		Exit Sub
		'=================================================================================================================
cmdCsvFile_Click_Error: 
		'ワーキングカーソル表示終了
		Me.Enabled = True
		System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.Default
		' After re-enabling the form, the handler ends the application.
		Call MsgBox("NACG41(cmdCsvFile_Click)でエラーが発生しました。" & vbCrLf & vbCrLf & _
					" Code=" & Err.Number & vbCrLf & _
					" Reason=" & Err.Description, MsgBoxStyle.Critical, Me.Text)
		End 'Err_Handler
		
	End Sub
	
	''' <summary>
	''' A click on the current sort column flips between ascending and descending; a click on any
	''' other column makes it the new column and sorts ascending. The comparer is attached only
	''' while Sort runs and cleared afterwards.
	''' </summary>
	Private Sub lstListView_ColumnClick(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.ColumnClickEventArgs) Handles lstListView.ColumnClick

		'**************************************************************
		'* ListViewのソート方法決定
		'**************************************************************
		Me.lstListView.ListViewItemSorter = Me.lvwColumnSorter

		' クリックされた列が現在並べ変えの列なのか調べる
		If eventArgs.Column = lvwColumnSorter.SortColumn Then
			' 同じ列なら並び順を逆にする
			If lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending Then
				lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Descending
			Else
				lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending
			End If
		Else
			' 違う列なら新しい列、昇順でソート
			lvwColumnSorter.SortColumn = eventArgs.Column
			lvwColumnSorter.Order = System.Windows.Forms.SortOrder.Ascending
		End If

		' ソートする
		Me.lstListView.Sort()

        '再表示
        lstListView.Refresh()

		'ソートを解除
		Me.lstListView.ListViewItemSorter = Nothing

	End Sub
	
	Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' The date panel is rewritten only when the day changes; the time panel is set on every
        ' tick.
        If sbStatusBar.Items.Item(1).Text <> DateTime.Now.ToString("yyyy/MM/dd") Then
            sbStatusBar.Items.Item(1).Text = DateTime.Now.ToString("yyyy/MM/dd")
        End If

        sbStatusBar.Items.Item(2).Text = DateTime.Now.ToString("HH:mm")
    End Sub

    ''' <summary>
    ''' Greys out every sort control; cmdGoRun_Click decides whether to sort from
    ''' _optSort_1.Checked, not from these Enabled states.
    ''' </summary>
    Private Sub _optSort_0_Click(sender As Object, e As EventArgs) Handles _optSort_0.Click
        labKey1.Enabled = False
        labKey2.Enabled = False
        labKey3.Enabled = False
        cmbKey1.Enabled = False
        cmbKey2.Enabled = False
        cmbKey3.Enabled = False
        rdoUp1.Enabled = False
        rdoUp2.Enabled = False
        rdoUp3.Enabled = False
        rdoDown1.Enabled = False
        rdoDown2.Enabled = False
        rdoDown3.Enabled = False
    End Sub

    ''' <summary>
    ''' Enables the three key combos and their direction buttons so they can be set before
    ''' cmdGoRun_Click checks them.
    ''' </summary>
    Private Sub _optSort_1_Click(sender As Object, e As EventArgs) Handles _optSort_1.Click
        labKey1.Enabled = True
        labKey2.Enabled = True
        labKey3.Enabled = True
        cmbKey1.Enabled = True
        cmbKey2.Enabled = True
        cmbKey3.Enabled = True
        rdoUp1.Enabled = True
        rdoUp2.Enabled = True
        rdoUp3.Enabled = True
        rdoDown1.Enabled = True
        rdoDown2.Enabled = True
        rdoDown3.Enabled = True
    End Sub
End Class
