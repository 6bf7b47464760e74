' Builds the CSV rows for the PCST18 report from slip lines. Only type 2 lines with exchange code
' E751, input code J611 and item 9 code 1801 are kept, and their repeat key sorts them into 01
' rows buffered in g_strCsvD1 and 02 rows buffered in g_strCsvD2. Each 01 row opens a group; when
' the next 01 arrives, or the input ends, Change flushes the group through PCST18_F_D02. That step
' lays the group out as pages of a header, the 01 rows and up to 31 02 rows, then adds T1 rows and
' page numbers. All state lives in module fields, whose BG/NW pairs mark where the unflushed group
' starts and where the next row goes.
Imports VALDARIX.VALDARIX_COMFUNC
Imports VALDARIX.VALDARIX_LOG

Module PCST18
    ''' <summary>
    ''' The six key fields below hold the column values of the last 02 row checked by ChangePage;
    ''' all empty means none has been seen yet in the current group.
    ''' </summary>
    Dim g_strNyuRyoku As String                 '入力
    Dim g_strSabu As String                     '債務
    Dim g_strSi As String                        '費用
    Dim g_strSiye As String                '使用：細節
    Dim g_strSyou As String                '使用：小節
    Dim g_strNenGatu As String            '年月
    ''' <summary>
    ''' The H1 row, with report name and creation date, is repeated at the top of every page of a
    ''' group; PCST18_F_D02 appends page numbers to each copy.
    ''' </summary>
    Dim g_strHead As String                '該当帳票のHアレイ
    Dim g_strXmlNm As String                  'Xmlファイルのパス
    Dim g_lngPageCount As Integer    '社名ページ
    ''' <summary>
    ''' Output rows in write order; each write grows the array by one slot with ReDim Preserve when
    ''' the index passes its upper bound, so the initial size is only an estimate.
    ''' </summary>
    Dim g_strInputCsv() As String            'Csvデータを出力
    Dim g_strCsvD1() As String               'D1のデータは一時的にデータを置くアレイ
    Dim g_strCsvD2() As String               'D2のデータは一時的にデータを置くアレイ
    ''' <summary>
    ''' g_lngInpuNW is the next free output index; g_lngInpuBG is where the current group's rows
    ''' begin, so page numbering touches only that group.
    ''' </summary>
    Dim g_lngInpuNW As Integer                  'csvを設定カウント
    Dim g_lngInpuBG As Integer                 '該当データの始まり位置
    ''' <summary>
    ''' For D1 and D2, BG is the first buffered row not yet output and NW the next free slot; NW
    ''' greater than BG means rows are waiting to be flushed.
    ''' </summary>
    Dim g_lngD1BG As Integer
    Dim g_lngD2BG As Integer
    Dim g_lngD1NW As Integer
    Dim g_lngD2NW As Integer
    ''' <summary>
    ''' Counts groups: it is set to 1 at the start of FuncPCST18 and raised by each Change.
    ''' </summary>
    Dim lngTHCount As Integer

    ' 定数の定義
    Const E751 As String = "E751"
    Const J611 As String = "J611"
    Const C1801 As String = "1801"
    Dim g_strPCST18Nm As String

    '************************************************************************************************
    '関 数 名：FuncPCST18
    '機能説明：社名別ページ印刷ロジック。
    '戻 り 値：True    -   処理成功
    '　　　　　False   -　処理失敗
    '備    考：
    '詳    細：
    '************************************************************************************************
    Public Function FuncPCST18(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        'エラー時ジャンプ
        On Error GoTo ErrTrap

        ' strArrMax holds two comma-separated counts, for 01 and 02 rows, used only as initial
        ' sizes; e.g. "3,40" gives D1 slots 0..3, D2 slots 0..40 and output slots 0..86. A missing
        ' second value raises an index error and goes to ErrTrap.
        Dim strLine As String
        Dim strWk() As String
        Dim strXML_ID As String

        '初期化
        '変数の初期化
        Call Inizialinfo()
        '============支払依頼書の該当定位置を入力============
        strWk = Split(strArrMax, ",")
        ReDim g_strCsvD1(Val(strWk(0)))
        '債務一時的に置くアレイ
        ReDim g_strCsvD2(Val(strWk(1)))
        '費用一時的に置くアレイ
        ReDim g_strInputCsv((Val(strWk(0)) + Val(strWk(1))) * 2)
        'Csvに定義する
        lngTHCount = 1
        ' Start of the first output row; the quoted XML file name is added once GetHeadInfo has
        ' set g_strXmlNm.
        strXML_ID = "XML_ID=""PCST18"" XML_File="

        '----------------伝票データポイント----------------------------
        For i As Integer = 0 To UBound(arr)

            ' Only lines whose first non-blank character is 2 go on; the three codes checked next
            ' narrow them to this report.
            strLine = arr(i)

            '２以外のデータをスキップする
            If Left(LTrim(strLine), 1) <> "2" Then
                Continue For

            End If

            Dim strKokanSikibetu As String         ' 交換識別
            Dim strNyuryokuSikibetu As String      ' 入力識別
            Dim strTekiyoCd As String              '適用

            strKokanSikibetu = CCA_Split(strLine, 2)                            ' 交換識別
            '　経費データ判断
            If strKokanSikibetu <> E751 Then
                '経費識別コードE751以外のデータをスキップする
                Continue For
            End If


            strNyuryokuSikibetu = CCA_Split(strLine, 3)                            ' 入力識別
            '　経費データ判断
            If strNyuryokuSikibetu <> J611 Then
                '入力識別J611以外のデータをスキップする
                Continue For
            End If

            strTekiyoCd = CCA_GetItem(strLine, 9, True)                              '適用
            '　経費データ判断
            If strTekiyoCd <> C1801 Then
                '適用1801以外のデータをスキップする
                Continue For
            End If

            Dim MapKey As String     ' 繰り返しデータ
            ' Field 4 is the repeat key: 01 opens a group and is buffered as a D1 row, 02 is
            ' buffered as a D2 row, and InSertDataToArr drops any other value.
            MapKey = CCA_Split(strLine, 4)                      ' 繰り返しデータ

            '債務はデータがない場合、sw処理を行わないため、判断処理がないです。
            If ((g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And MapKey = "01") Then
                ' A new 01 with rows still buffered means the previous group is complete, so it is
                ' written out before this row is stored.
                Call Change()
            End If

            If MapKey = "01" Then
                Dim tekiyo As String     ' 適用
                tekiyo = CCA_Split(strLine, 5)

                ' This runs before the XML_ID row is built, because that row needs the g_strXmlNm
                ' set here.
                g_strHead = GetHeadInfo(strKokanSikibetu, strNyuryokuSikibetu, tekiyo)

                '============ＣＳＶデータを出力================
                If g_lngInpuNW = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If

                    ' Written only while nothing has been output yet, so it becomes row 0 of the
                    ' file.
                    g_strInputCsv(g_lngInpuNW) = strXML_ID & Chr(34) & g_strXmlNm & Chr(34)
                    g_lngInpuNW = g_lngInpuNW + 1
                End If

                ' A failed header lookup abandons the whole run: buffers are released and False is
                ' returned with nothing written.
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    g_strCsvD1 = Nothing
                    g_strCsvD2 = Nothing
                    g_strInputCsv = Nothing
                    Return False
                End If
            End If

            ' The converted line is what ChangePage and the T1 rows read later.
            Call InSertDataToArr(MapKey, CCA_ChangeLineFirst(MapKey, strLine))

        Next

        '債務はデータがない場合、sw処理を行わないため、判断処理がないです。
        If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) Then
            ' The last group has no following 01 to trigger a flush, so it is flushed here; with
            ' no matching lines nothing is written.
            Call Change()
        End If

        ' =========CSVは一旦記録レコードじゃない項目を変換するよう==========
        If CCA_RecordChanage(g_strInputCsv, 0, "PCST18") = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If

        '============g_strInputCsvの内容をCsvファイルに出力============
        'CSVファイル出力
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If

        ' g_lngPageCount is the page total of all groups in this call, because Inizialinfo zeroed
        ' it at the start.
        PrintLogPage("PCST18", g_strPCST18Nm, g_lngPageCount)

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing

        Return True

' Any runtime error above lands here: buffers are released, the error is shown and logged, and
' False is returned.
ErrTrap:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, vbCritical + vbOKOnly, "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False

    End Function

    ''' <summary>
    ''' Writes the buffered group, then moves each BG marker to its NW so those rows are never
    ''' output again. It clears the key fields so ChangePage seeds them from the next group's first
    ''' 02 row.
    ''' </summary>
    Private Sub Change()

        '今回処理の出力
        PCST18_F_D02()

        '今回のスタートnowのところを更新
        '上次再設置ポイントまだ
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW

        '次の処理のため
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        lngTHCount = lngTHCount + 1

    End Sub

    ''' <summary>
    ''' Returns Nothing when GetPageInfo finds nothing, which makes FuncPCST18 fail.
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strTitle As String         ' 該当タイトル変数
        Dim strHeadData As String
        Dim strSakuseiDate As String         ' ヘッドデータ

        ' The era year from CCA_GetWaNendo is followed by month and day, e.g. month 4, day 7 ends
        ' in 4月7日作成.
        strSakuseiDate = CCA_GetWaNendo(CStr(Year(Now))) & CStr(Month(Now)) & "月" & CStr(Day(Now)) & "日作成"
        '該当タイトル
        strTitle = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"

        strHeadData = GetPageInfo(strTitle, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C1801)
        If IsNothing(strHeadData) Or strHeadData = "" Then
            Return Nothing
        End If
        ' Field 1 of the lookup is the XML file name and field 0 the report name; both are kept in
        ' module fields for the XML_ID row and the log.
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strHeadData, 1))
        g_strPCST18Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strHeadData, 0))
        strHeadData = "H1" & "," & Chr(34) & g_strPCST18Nm & Chr(34) & "," & Chr(34) & CCA_EditMojiForCSV_Proc1(strSakuseiDate) & Chr(34)

        Return strHeadData

    End Function

    ''' <summary>
    ''' Adds a converted row to the D1 or D2 buffer chosen by key, growing that buffer by one slot
    ''' when it is full.
    ''' </summary>
    Private Sub InSertDataToArr(ByVal strPCST18_F_D01 As String, ByVal strText As String)

        '債務、費用データの出力で場所を分けて、一時的で置く処理
        Select Case strPCST18_F_D01
            Case "01"
                ' D1データ一時的に配列に記録する
                If UBound(g_strCsvD1) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If

                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1

            Case "02"
                ' D2データ一時的に配列に記録する
                If UBound(g_strCsvD2) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If

                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1

        End Select

    End Sub

    ''' <summary>
    ''' Each page is the H1 row, all D1 rows of the group, then D2 rows until 31 are placed or a key
    ''' column changes. Example: 70 D2 rows with one key give pages of 31, 31 and 8 rows, so lngHead
    ''' ends at 3.
    ''' </summary>
    Private Sub PCST18_F_D02()
        Dim i As Integer  'ループ用
        Dim lngD1_nw As Integer = 0
        Dim lngD2_nw As Integer = 0
        Dim lngHead As Integer '現在の社名の何ページ目
        ' Counts D2 rows on the current page; as a local it starts at 0 on each call.
        Dim lnghyousu As Integer '費用ページ数

        '債務のデータがある場合、料目を置く必要がある
        lngHead = 0

        ' Each pass writes one page; lngD2_nw counts the D2 rows placed so far, so the next page
        ' resumes at g_lngD2BG + lngD2_nw.
        Do
            'データが不足の行にメモします
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                '不足の行数
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If

            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngHead = lngHead + 1
            'D1のデータを記録する、次の行から

            For i = g_lngD1BG To g_lngD1NW - 1
                '不足の行数
                '明細書の一行目は料目がないため、表示しない
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If

                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)

                g_lngInpuNW = g_lngInpuNW + 1
            Next

            'D2のデータを記録する、前回のnwの後から、
            ' ※D1の場所は26の場所
            For i = (g_lngD2BG + lngD2_nw) To g_lngD2NW - 1
                '26の場所が前のページか判断する
                If ChangePage(g_strCsvD2(i)) = False And lnghyousu < 31 Then

                    '不足の行数
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If

                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD2_nw = lngD2_nw + 1
                    lnghyousu = lnghyousu + 1
                ElseIf ChangePage(g_strCsvD2(i)) = True And lnghyousu = 0 Then
                    '不足の行数
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If

                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD2_nw = lngD2_nw + 1
                    lnghyousu = lnghyousu + 1
                Else
                    ' Reached when the page is full or the key changed. The first ChangePage call
                    ' has already stored a changed key, so the repeated call returns False and
                    ' lands here. The same row is tried again on the next page, where it now
                    ' matches and is placed first.
                    lnghyousu = 0
                    Exit For
                End If
            Next
            'D2の最後、全部の賃料データをだすため、料目がない場合はT1で処理する
            If lngD2_nw = (g_lngD2NW - g_lngD2BG) Then
                ' All D2 rows are placed, including when there are none, so the last page gets no
                ' T1 separator.
                Exit Do
            Else
                '不足の行数
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If

                ' A bare T1 row closes a page that has more D2 rows after it.
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1
            End If
        Loop
        'D1がある場合、賃料分のT1にする必要がある
        For i = g_lngD1BG To g_lngD1NW - 1
            '不足の行数
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If

            ' Each D1 row is repeated as a T1 row by replacing only its first D1, e.g. D1,a,b
            ' becomes T1,a,b.
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        'ページ追加
        Dim lng_F_Page As Integer
        lng_F_Page = 1
        ' Adds the group's page total and a running page number to each H1 row of this group; e.g.
        ' three pages give ,3,1 then ,3,2 then ,3,3. The XML_ID row lies in this range only for
        ' the first group, where it restarts the numbering at 1.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                lng_F_Page = 1

            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & lngHead & "," & lng_F_Page
                lng_F_Page = lng_F_Page + 1

            End If
        Next
        g_lngPageCount = g_lngPageCount + lngHead
    End Sub
    ''' <summary>
    ''' Reports whether columns 2 and 4 to 8 of a D2 row differ from the stored key, storing the new
    ''' values when they do. When nothing is stored yet, the row's values are stored first, so the
    ''' first row of a group returns False.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strNyuRyoku As String                 '入力
        Dim strSabu As String                     '債務
        Dim strSi As String                       '費用
        Dim strSiye As String                     '使用：細節
        Dim strSyou As String                     '使用：小節
        Dim strNenGatu As String            '年月

        strNyuRyoku = CCA_Split(strText, 2)
        strSabu = CCA_Split(strText, 4)
        strSi = CCA_Split(strText, 5)
        strSiye = CCA_Split(strText, 6)
        strSyou = CCA_Split(strText, 7)
        strNenGatu = CCA_Split(strText, 8)
        '初期状態の比較はが空欄を入れる
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu

        End If

        '比較
        If strNyuRyoku <> g_strNyuRyoku Or strSabu <> g_strSabu Or strSi <> g_strSi Or strSiye <> g_strSiye Or strSyou <> g_strSyou Or strNenGatu <> g_strNenGatu Then
            ChangePage = True
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu
        Else
            ChangePage = False
        End If
    End Function
    ''' <summary>
    ''' Zeroes buffer positions and the page total at the start of each FuncPCST18 call; key fields,
    ''' header and names are not touched here.
    ''' </summary>
    Private Sub Inizialinfo()
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngPageCount = 0

    End Sub

    ''' <summary>
    ''' Resets every module field, including the key fields, header and names that Inizialinfo
    ''' leaves unchanged.
    ''' </summary>
    Public Sub PCST18InizialinfoP()
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strXmlNm = ""
        g_lngPageCount = 0
        g_strInputCsv = Nothing
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        lngTHCount = 0
        g_strPCST18Nm = ""
    End Sub
End Module
