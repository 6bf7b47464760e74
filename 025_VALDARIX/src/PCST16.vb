''' <summary>
''' Converts the lines of a read-in statement XML into page-formatted CSV rows for report 1501 and
''' appends them to the CSV output. FuncPCST16 filters the input rows, starts a new group at each
''' record code 01 (building its H1 header through GetHeadInfo), and sorts 01 and 02 rows into the
''' module-level D1 and D2 buffers through InSertDataToArr. When a new group begins, and once more
''' after the last row, Change calls PCST16_F_D02 to lay the buffered rows out as pages in
''' g_strInputCsv, then moves the begin markers so the next group starts after them. ChangePage
''' decides D2 page breaks by comparing each row's key columns with the key held in module fields,
''' which Change clears between groups. All state lives in module fields, so calls must not overlap.
''' </summary>
Module PCST16
    '----------------------------------------------
    Private g_strNyuRyoku As String, g_strSabu As String, g_strSi As String 'キー項目
    ''' <summary>
    ''' Together with the three fields on the line above, these hold the six key columns of the last
    ''' D2 row checked; when all six are empty, ChangePage seeds them from the next row.
    ''' </summary>
    Private g_strSiye As String, g_strSyou As String, g_strNenGatu As String
    ''' <summary>
    ''' H1 line of the current group, written at the top of every page of that group by
    ''' PCST16_F_D02.
    ''' </summary>
    Private g_strHead As String
    ''' <summary>
    ''' Set by GetHeadInfo and used in the XML_ID line written before the first group.
    ''' </summary>
    Private g_strXmlNm As String
    Private g_lngPageCount As Integer  'ページ数のカウント
    Private g_strInputCsv() As String  'csvファイルにデータを入力する、格納用
    ''' <summary>
    ''' D1 rows of the whole run accumulate here; g_lngD1BG and g_lngD1NW mark the current group's
    ''' slice, and g_strCsvD2 works the same way.
    ''' </summary>
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    Private g_lngInpuNW As Integer '現在、csvファイルに格納した配列の位置
    Private g_lngInpuBG As Integer '改頁後に、csvファイルに格納した配列の開始位置
    Private g_lngD1BG As Integer   'D1xml配列の印刷開始位置（改頁後）
    Private g_lngD2BG As Integer   'D2xml配列の印刷開始位置（改頁後）
    Private g_lngD1NW As Integer   '現在、印刷されている可能性のある最後位置
    Private g_lngD2NW As Integer   '現在、印刷されている可能性のある最後位置
    ''' <summary>
    ''' Set to 1 at the start of FuncPCST16 and increased by one on each Change.
    ''' </summary>
    Private lngTHCount As Integer  'H1～Tのカウント
    ''' <summary>
    ''' Rows are kept only when column 2 equals E751, column 3 equals J611 and item 9 equals
    ''' g_str帳票ID.
    ''' </summary>
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const g_str帳票ID As String = "1501"
    ''' <summary>
    ''' Report name from GetHeadInfo, passed to the page log at the end of FuncPCST16.
    ''' </summary>
    Private g_strPCST16Nm As String
    '---------------------------------------------

    '機能：  H1、D1の範囲のデータをCSVファイルへ書き込み
    '　　　　D2形成
    'パラメータ：arr()：明細書XMLファイルを読み込んだ配列（String）
    '　　　　strArrMax：（C51）で取得した、D1とD2の最大値
    'アルゴリズム：1. DO WHILE 読込カウンタ < UBOUND(p_Arr)
    '　　　　　　 1.1. ヘッダーなら
    '                   1.1.1.MODULE1:ヘッダー情報取得を行い、印刷抽出対象とするか否かを判断する
    '                   1.1.2.抽出対象なら印刷し、非対象ならユウザに通知し後処理を行う
    '　　　　　　 1.2. IF A変更定義 THEN A情報を改頁する--->MODULE2:改頁処理を行う。
    '　　　　　　 1.3. IF D1データ THEN 8-2-1へ
    '　　　　　　 1.4. D2データ
    '          　　　1.4.1ABへの移送が１つ目のき合---> 定費ヘッダー２部を作成
    '　　　　　　 　　1.4.2.呼出し　MODULE3:D2定費行データを作成
    '                   1.4.2.1定費ヘッダーの部数を確認し　改頁する
    '　　　　　　 1.5. LOOP 読込カウンタ + 1
    '　　　　2. MODULE7:CSVファイルへの出力処理
    'エラーハンドラー:
    'リターン：成功:True   失敗:False 
    '----------------------------------------------
    Public Function FuncPCST16(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        ' Any runtime error jumps to ErrHandle, which releases the buffers, shows and logs the
        ' error and returns False.
        On Error GoTo ErrHandle
        '初期化
        Inizialinfo()
        Dim csvText As String               '一行分のdata
        Dim strKokan As String
        Dim strNyuryoku As String
        Dim strChohyoId As String
        Dim strRecCd As String
        Dim strTekiyo As String
        Dim lngCount As Integer
        Dim lngReadCount As Integer     '読込カウンタ
        'strArrMax=VALDARIX_05:XML部門別Ａ伝票３行税込_D1の数,VALDARIX_05:XML部門別Ａ伝票３行税込_D2の数
        'D1とD2の最大値のバッファを取得する
        Dim arrBetu() As String
        '
        arrBetu = Split(strArrMax, ",")
        '配列の初期化
        ReDim g_strCsvD1(CInt(Val(arrBetu(0))))
        ReDim g_strCsvD2(CInt(Val(arrBetu(1))))
        ' For example, strArrMax "5,40" gives D1 slots 0-5, D2 slots 0-40 and output slots 0-90;
        ' all three still grow one slot at a time when exceeded.
        ReDim g_strInputCsv((Val(arrBetu(0)) + Val(arrBetu(1))) * 2)
        'レコードのカウント
        lngTHCount = 1
        '
        lngCount = UBound(arr)

        ' A row that fails any filter below jumps to kari and is skipped.
        For lngReadCount = 0 To lngCount
            'バッファの取得開始インデックス
            csvText = arr(lngReadCount)
            '先頭が"2"以外の行は出力対象外
            If Left(LTrim(csvText), 1) <> "2" Then GoTo kari
            'ヘッダ情報判断
            strKokan = VALDARIX_COMFUNC.CCA_Split(csvText, 2)
            '固定の値の場合　2列目は"E751"以外　出力対象外
            If strKokan <> E751 Then GoTo kari
            'ヘッダ情報判断
            strNyuryoku = VALDARIX_COMFUNC.CCA_Split(csvText, 3)
            '固定の値の場合　3列目は"J611"以外　出力対象外
            If strNyuryoku <> J611 Then GoTo kari
            'ヘッダ情報判断
            strChohyoId = VALDARIX_COMFUNC.CCA_GetItem(csvText, 9, True)
            '帳票IDは "1501"以外　出力対象外
            If strChohyoId <> g_str帳票ID Then GoTo kari

            'Ａ変更定義１を判定するキー項目の取得
            strRecCd = VALDARIX_COMFUNC.CCA_Split(csvText, 4)
            ' The flush must happen before GetHeadInfo replaces g_strHead, because PCST16_F_D02
            ' stamps g_strHead on each page; the previous group is written under its own header.
            If ((g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG)) And strRecCd = "01" Then
                Change()
            End If
            'Ａ変更定義レコードコード１を判定
            If strRecCd = "01" Then
                'Head情報の最終レコード改ページ時作成用
                strTekiyo = VALDARIX_COMFUNC.CCA_Split(csvText, 5)
                'Head情報作成用
                g_strHead = GetHeadInfo(strKokan, strNyuryoku, strTekiyo)
                '全てHeadは追加
                If g_lngInpuNW = 0 Then
                    '追加数は現在ＣＳＶファイルが格納数を超えた場合、追加処理を行う
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    'PCST16情報、追記軸
                    g_strInputCsv(g_lngInpuNW) = "XML_ID=""PCST16"" XML_File=" & """" & g_strXmlNm & """"
                    'Head情報の最終レコード作成位置（改ページ時作成）
                    g_lngInpuNW = g_lngInpuNW + 1
                End If
                'Ｈ１項目なし場合、処理中断
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    'メモリ開放
                    g_strCsvD1 = Nothing
                    g_strCsvD2 = Nothing
                    g_strInputCsv = Nothing
                    Return False
                End If
            End If
            '分配処理
            InSertDataToArr(strRecCd, VALDARIX_COMFUNC.CCA_ChangeLineFirst(strRecCd, csvText))
kari:
        Next lngReadCount
        ' The last group has no following 01 row to trigger its flush, so it is written here; with
        ' no buffered rows nothing is added.
        If (g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG) Then
            '改ページ処理
            Call Change()
        End If
        'データをCSVに書き込
        '二重記録チェックを行う
        If VALDARIX_COMFUNC.CCA_RecordChanage(g_strInputCsv, 0, "PCST16") = False Then
            'メモリ開放
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If
        '
        'CSVファイルへの出力
        If VALDARIX_COMFUNC.CCA_AppendCSV(g_strInputCsv, 0) = False Then
            'メモリ開放
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If
        'Logファイル作成
        VALDARIX_LOG.PrintLogPage("PCST16", g_strPCST16Nm, g_lngPageCount)
        'メモリ開放
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        Return True
ErrHandle:
        'メモリ開放
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        ' The error message, its number and description are shown to the user and also written to
        ' the log before returning False.
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call VALDARIX_LOG.PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function
    '機能：ＣＳＶファイルへの初期化
    'パラメータ：な
    'アルゴリズム：1. 初期化を行う
    'エラーハンドラー:
    '------------------------------------------------------------
    Private Sub Inizialinfo()
        ' Only positions and the page count are reset; the key fields and g_strHead keep their
        ' values until Change or PCST16InizialinfoP clears them.
        g_lngInpuNW = 0             'csvファイルの現在位置
        g_lngInpuBG = 0             'csvファイルの開始位置
        g_lngD1BG = 0               'xml１の開始位置
        g_lngD2BG = 0               'xml2の開始位置
        g_lngD1NW = 0               'xml１の現在位置
        g_lngD2NW = 0               'xml２の現在位置
        g_lngPageCount = 0          'ページ数
    End Sub
    '機能：処理後の変数を開放にする
    'パラメータ： な
    'アルゴリズム：1. 後処理する
    'エラーハンドラー:
    '------------------------------------------------------------
    Public Sub PCST16InizialinfoP()
        ' Clears every module field, including keys, header and names, which Inizialinfo leaves
        ' untouched.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strXmlNm = ""
        g_lngPageCount = 0
        g_strInputCsv = Nothing      '出力のcsv保存
        g_strCsvD1 = Nothing          'ＣＳＶファイルでのDATA1保存
        g_strCsvD2 = Nothing          'ＣＳＶファイルでのDATA2保存
        g_lngInpuNW = 0             'csvファイルの現在位置
        g_lngInpuBG = 0             'csvファイルの開始位置
        g_lngD1BG = 0               'xml１の開始位置
        g_lngD2BG = 0               'xml2の開始位置
        g_lngD1NW = 0               'xml１の現在位置
        g_lngD2NW = 0               'xml２の現在位置
        lngTHCount = 0              'Ａ変更定義の頁数
        g_strPCST16Nm = ""
    End Sub
    '機能： Ａ変更定義に対する CSVファイルへの改ページ処理を行う
    'パラメータ：な
    'アルゴリズム：1. 印刷する（印刷カウントの加算）
    '　　　　　　 2. 最終行までのＤ１のデータを、印刷する
    'エラーハンドラー:
    '-----------------------------------------------------------
    Private Sub Change()
        'D1とD2の項目（ページ単位）をCSVにセットする
        Call PCST16_F_D02()
        'データを配列に書き込み完了後、次ページ処理へ
        g_lngD1BG = g_lngD1NW       'xml１の開始位置をパンチした現在位置にうつす。すなわち、ページ単位のCSVファイルに追記する時の開始位置。
        ' Moving each begin marker to the current end makes the next flush start right after this
        ' group's rows.
        g_lngD2BG = g_lngD2NW       'xml２の開始位置をパンチした現在位置にうつす。すなわち、ページ単位のCSVファイルに追記する時の開始位置。
        g_lngInpuBG = g_lngInpuNW   'csvファイルの開始位置をパンチした現在位置にうつす。
        'Ａ変更定義キー項目モジュール全体で使うので、取得
        g_strNyuRyoku = ""      '入力識別
        ' Clearing the key fields lets ChangePage seed them from the next group's first D2 row, so
        ' that row does not count as a key change.
        g_strSabu = ""           '作成日付
        g_strSi = ""             '営業所コード
        g_strSiye = ""           '編集区分
        g_strSyou = ""           '相手先コード
        g_strNenGatu = ""        '制約項目のコード
        lngTHCount = lngTHCount + 1 'ヘッーD1カウント更新
    End Sub
    '機能：Headの情報を編集する
    'パラメータ：１.kyoukanID
    '　　　　　　２．NyuRyokuID
    '　　　　　　３．Teki
    'アルゴリズム：
    '　　　　　　：１.HEAD情報の基本部分を編集する。
    '　　　　　　：２.Ａ変更定義レコードコード.キー項目の情報を基に　HEADに必要な項目をDBから取る　デ－タ連結する
    '　　　　　　：    EG:日付　　印刷作成日　
    '　　　　　　：３.HEAD情報（９列目）に編集する為、一つの文字列に結合する
    'エラーハンドラー:
    '----------------------------------------------------------------------------------------------------
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strGM(4) As String
        Dim strTitle As String
        Dim strHead As String
        Dim strItemNm As String

        ' The title is the year text from CCA_GetWaNendo followed by the month and day; CStr gives
        ' them without zero padding.
        strGM(0) = CCA_GetWaNendo(CStr(Year(Now)))
        '現在の月を取得
        strGM(1) = CStr(Month(Now))
        strGM(2) = "月"
        strGM(3) = CStr(Day(Now))
        strGM(4) = "日作成"
        'H1の次データ
        strTitle = Join(strGM, "")
        'DBから取ってきた項目シナリオに基づて配列に設定
        strItemNm = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        'PCST16がソースにあるので帳票IDを載せる、　
        strHead = GetPageInfo(strItemNm, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", g_str帳票ID)
        ' Empty page info returns Nothing, which FuncPCST16 treats as a missing H1 and ends with
        ' False.
        If IsNothing(strHead) Or strHead = "" Then
            Return Nothing
        End If
        ' Field 1 of the page info becomes the XML file name and field 0 the report name; both are
        ' set here, before FuncPCST16 writes the XML_ID line that uses g_strXmlNm.
        g_strXmlNm = VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strHead, 1))
        g_strPCST16Nm = VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strHead, 0))
        'H1データ行追記 HEADをDBから取ってきた項目と連結
        strHead = "H1,""" & g_strPCST16Nm & """,""" & CCA_EditMojiForCSV_Proc1(strTitle) & """"
        Return strHead
    End Function
    '機能：Ａ変更定義レコードデータを、CSVファイルに格納する。
    '      分配処理を行い、データをCSVファイルにパニックする
    'パラメータ：１．strPCST16_F_D01 　レコードコード
    '　　　　　　２．strText　　　格納するデータ
    'アルゴリズム：D1/D2の項目を格納する
    '　　　　　　：明細の最大値の取得
    '　　　　　　：格納は規定の箇所に行う
    'エラーハンドラー:
    '----------------------------------------------------------------
    Private Sub InSertDataToArr(ByVal strPCST16_F_D01 As String, ByVal strText As String)
        ' Record code 01 goes to D1 and 02 to D2. The NW positions are not reset between groups,
        ' so the buffers hold the whole run and the BG markers set by Change delimit the current
        ' group.
        Select Case strPCST16_F_D01
                'D1項目
            Case "01"
                'データの数が既存を超えたら、配列のサイズを変更する
                If UBound(g_strCsvD1) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
                'D２項目
            Case "02"
                'データの数が既存を超えたら、配列のサイズを変更する
                If UBound(g_strCsvD2) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
        End Select
    End Sub
    ''機能　 ：ＣＳＶファイルへのD1、D2の項目を書き込む
    ''パラメータ：な
    ''アルゴリズム：
    ''　　　　　１. headの書き込みを行う（配列のサイズの変更）
    ''　　　　　２. D1データ分の書き込み処理を行う
    ''　　　　　３．D2データ分の書き込み処理中でD2が30行まで出し終えたら
    ''                  3.1 IF NOT ChangePage（D2） AND Page_Count < 31 THEN
    ''　　　　　４.D1データがまだ印刷されていなら,D1データ分の書き込み処理を行う
    ''　　　　　５.ページに印刷されていないD2データ分の書き込みする
    ''　　　　　７.算出されたD2項目の最後レコードの位置と在纏まってるD２項目の総数を比較する
    ''　　　　　８.Headの取得
    ''エラーハンドラー:
    ''---------------------------------------------------------------
    Private Sub PCST16_F_D02()

        Dim intI As Integer
        Dim lngLast As Integer  '現在印刷されているページ数
        Dim intJ As Integer
        ' Number of this group's D2 rows already written; it is also the offset where the next
        ' page resumes.
        Dim lngD2Count As Integer
        '
        lngD2Count = 0
        intJ = 0
        lngLast = 0
        'D2データをCSVファイルに書き込くループ
        Do
            'Headの取得　現在のCSVファイルに書き込み
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            'csvファイル格納の現在の位置を加算し、その結果を更新する
            g_lngInpuNW = g_lngInpuNW + 1
            ' One header is written per page, so lngLast ends as the group's page count.
            lngLast = lngLast + 1

            'Ｄ１データがまだ印刷されていなら
            For intI = g_lngD1BG To (g_lngD1NW - 1)
                'データの数が既存を超えたら、配列のサイズを変更する
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(intI)
                g_lngInpuNW = g_lngInpuNW + 1
            Next intI

            'Ｄ2データを印刷する
            For intI = g_lngD2BG + lngD2Count To (g_lngD2NW - 1)
                ' A D2 row stays on the current page while its key matches the stored key and
                ' fewer than 31 rows (intJ 0 to 30) are on the page. ChangePage stores a new key
                ' as soon as it reports a change, so the row that ends a page is checked again at
                ' the top of the next page, matches, and becomes that page's first row.
                If ChangePage(g_strCsvD2(intI)) = False And intJ < 31 Then
                    'データの数が既存を超えたら、配列のサイズを変更する
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(intI)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD2Count = lngD2Count + 1
                    intJ = intJ + 1
                Else
                    If ChangePage(g_strCsvD2(intI)) = True And intJ = 0 Then
                        'データの数が既存を超えたら、配列のサイズを変更する
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(intI)
                        g_lngInpuNW = g_lngInpuNW + 1
                        lngD2Count = lngD2Count + 1
                        intJ = intJ + 1
                    Else
                        '変数の初期化
                        intJ = 0
                        Exit For
                    End If
                End If
            Next intI
            '全てD2データを印刷済み
            If lngD2Count = (g_lngD2NW - g_lngD2BG) Then
                Exit Do
            End If
            'CSVファイルに列を改ページ
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' T1 separates pages inside the group and is written only when D2 rows remain, so the
            ' last page gets none here.
            g_strInputCsv(g_lngInpuNW) = "T1"
            'csvファイル格納の現在の位置を加算し、その結果を更新する
            g_lngInpuNW = g_lngInpuNW + 1
        Loop
        'D1データをCSVファイルに書き込くループ  改ページタイトルから
        For intI = g_lngD1BG To (g_lngD1NW - 1)
            '改ページのタイトル改行
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' Removes only the first "D1" and puts "T1" in front, so a stored row "D1,x,y" becomes
            ' "T1,x,y"; these rows follow the group's last page.
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(intI), "D1", "", 1, 1)
            'csvファイル格納の現在の位置を加算し、その結果を更新する
            g_lngInpuNW = g_lngInpuNW + 1
        Next intI
        'ページ番号に追加
        Dim lngHCount As Integer
        lngHCount = 1
        ' Appends the group's page total and a running page index to each H1 line of this group;
        ' with three pages they end in ",3,1", ",3,2" and ",3,3". The scan starts at g_lngInpuBG,
        ' so earlier groups are left as they are, and an XML_ID line restarts the index.
        For intI = g_lngInpuBG To (g_lngInpuNW - 1)
            If Left(g_strInputCsv(intI), 6) = "XML_ID" Then
                lngHCount = 1
            End If
            If Left(g_strInputCsv(intI), 2) = "H1" Then
                'ページの更新追記
                g_strInputCsv(intI) = g_strInputCsv(intI) & "," & lngLast & "," & lngHCount
                lngHCount = lngHCount + 1
            End If
        Next intI
        g_lngPageCount = g_lngPageCount + lngLast

    End Sub
    '機能：Ａ変更定義のページ変更
    'パラメータ：な
    'アルゴリズム：1. DO WHILE arrData1(i,intWrite) = 0
    '　　　　　　 1.1. PCST16_Fに値をセットする
    '　　　　　　 1.2. 書込カウンタ + 1
    '　　　　　　    IF　書込カウンタ >= arrData1.MAX THEN
    '　　　　　　        ReDim Preserve 配列arrData1
    '　　　　　　    END IF
    '　　　　　　 1.3. 読込カウンタ + 1
    '　　　　　　　 IF 読込カウンタ = ChangePage THEN　抜ける
    '　　　　　　 2. LOOP
    'エラーハンドラー:
    '---------------------------------------------------------------------------
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strID As String 'キー項目
        Dim strJI As String
        Dim strSA As String
        Dim strSI As String
        Dim strSU As String
        Dim strNG As String

        ' These six columns of the D2 row form the page key; all six are compared below.
        strID = VALDARIX_COMFUNC.CCA_Split(strText, 2)
        strJI = VALDARIX_COMFUNC.CCA_Split(strText, 4)
        strSA = VALDARIX_COMFUNC.CCA_Split(strText, 5)
        strSI = VALDARIX_COMFUNC.CCA_Split(strText, 6)
        strSU = VALDARIX_COMFUNC.CCA_Split(strText, 7)
        strNG = VALDARIX_COMFUNC.CCA_Split(strText, 8)
        'キー項目を設定
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strID
            g_strSabu = strJI
            g_strSi = strSA
            g_strSiye = strSI
            g_strSyou = strSU
            g_strNenGatu = strNG
        End If
        'キー項目が同一のデータが出たら false  異なった場合 判定　true
        If strID <> g_strNyuRyoku Or strJI <> g_strSabu Or strSA <> g_strSi Or strSI <> g_strSiye Or strSU <> g_strSyou Or strNG <> g_strNenGatu Then
            ChangePage = True
            'キー項目の更新
            g_strNyuRyoku = strID
            g_strSabu = strJI
            g_strSi = strSA
            g_strSiye = strSI
            g_strSyou = strSU
            g_strNenGatu = strNG
        Else
            ChangePage = False
        End If
    End Function
End Module
