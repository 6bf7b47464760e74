''' <summary>
''' Turns step lines whose fields match E751, J611 and data category 0301 into paged CSV records,
''' then runs the whole output through three CCA_ calls. FuncPCST03 filters each line, buffers 01
''' rows in the D1 array and 02 rows in the D2 array, and each new 01 row makes Change hand the
''' buffered group to PCST03_F_D02. PCST03_F_D02 writes the header, the D1 rows and the D2 rows page
''' by page into g_strInputCsv. The module-level begin/now index pairs mark which slice of each
''' array belongs to the current group, and ChangePage keeps the last six key fields across calls to
''' detect page breaks. Inizialinfo runs at the start of each pass, while PCST03InizialinfoP clears
''' every field.
''' </summary>
Module PCST03

#Region "アクセス用"

    Private g_strHead As String                 'ヘッドデータ
    Private g_strInputCsv() As String           'インプットcsv
    ''' <summary>
    ''' Next free index in g_strInputCsv; g_lngInpuBG holds its value from when the current group
    ''' started, so PCST03_F_D02 numbers headers only from there.
    ''' </summary>
    Private g_lngInpuNW As Integer              '書き込み変数
    Private g_lngInpuBG As Integer              '書き込み開始位置格納
    Private g_strCsvD1() As String              'D1データ
    Private g_strCsvD2() As String              'D2データ
    Private g_lngPageCount As Integer           '出力page数
    ''' <summary>
    ''' Each BG/NW pair bounds the current group: rows BG to NW-1 of the D1 or D2 array are pending
    ''' output, and BG = NW means nothing is buffered.
    ''' </summary>
    Private g_lngD1BG As Integer                'D1開始位置
    Private g_lngD2BG As Integer                'D2開始位置
    Private g_lngD1NW As Integer                'D1書き込み位置
    Private g_lngD2NW As Integer                'D2書き込み位置
    ''' <summary>
    ''' Group counter, set to 1 per run and incremented by Change after each flushed group.
    ''' </summary>
    Private lngTHCount As Integer               'TH数

    Private g_strNyuRyoku As String             '入力
    Private g_strSabu As String                 '作業
    Private g_strXmlNm As String                'XML名称
    Private g_strSi As String                   'シ
    Private g_strSiye As String                 'シエー
    Private g_strSyou As String                 'ショウ
    Private g_strNenGatu As String              '年月

    Private Const E751 As String = "E751"       '取り込み項目名
    Private Const J611 As String = "J611"       '帳票＿帳票No
    Private Const C0301 As String = "0301"          '取り込みデータ区分
    Private Const dblQuote As String = """"     '二重引用符

    Private g_strPageName As String             '帳票名称

#End Region


    ''' <summary>
    ''' 概要：　退去の明細データをＣＳＶファイルへ１レコード毎にインポートします
    ''' 日付：　2018/12/20
    ''' 機能：　D1、D2データー取得後、A4横でページを構成（表３で構成）。
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FuncPCST03(ByVal arr As String(), ByVal strArrMax As String) As Boolean

        On Error GoTo Err_Renamed

        Dim bolCsvRet As Boolean            '返り値
        Dim strLine As String               '入力行
        Dim strCsvMax As String()
        Dim strSITE02 As String

        Dim strID As String                 '項目名のＩＤ
        Dim strSyubetsu As String
        Dim strDATAKBN As String            'データ区分
        Dim strPageCode As String           'ページＣＯＤ
        Dim strYousiki As String            '様式番号

        Dim strText As String


        ' 初期化

        Call Inizialinfo()

        ' strArrMax must hold two comma-separated counts; a missing second value or a non-numeric
        ' first one raises an error that lands in Err_Renamed and returns False. For "10,20" the
        ' D1 and D2 arrays get upper bounds 10 and 20 and the output array (10+20)*2+3 = 63; each
        ' still grows one slot at a time with ReDim Preserve if exceeded.
        strCsvMax = Split(strArrMax, ",")
        ReDim g_strCsvD1(Val(strCsvMax(0)))
        ReDim g_strCsvD2(Val(strCsvMax(1)))
        ReDim g_strInputCsv(Val(CStr(CDbl(strCsvMax(0)) + Val(strCsvMax(1)))) * 2 + 3)

        lngTHCount = 1

        strSITE02 = "XML_ID=""PCST03"" XML_File="

        For LineCount As Integer = 0 To arr.Length - 1

            'ファイルから１行読み出し
            strLine = arr(LineCount)

            'STEP最終行か
            If Left(LTrim(strLine), 1) <> "2" Then
                Continue For
            End If

            '一行ずつ取り込み区分Ｒ３をチェックし、「Ｒ３＝E751」の場合は取り込み項目名列を調べる
            strID = CCA_Split(strLine, 2)
            ' Filters apply in order: field 2 must be E751, field 3 J611, and item 9 must equal
            ' 0301; any mismatch skips the line without touching the buffers.
            If strID <> E751 Then Continue For
            '次に帳票・帳票NOの値を調べ、「J611(帳票・帳票NO）」以外の値の場合次の行へ
            strSyubetsu = CCA_Split(strLine, 3)
            If strSyubetsu <> J611 Then Continue For

            'ページＮＯを取得
            strDATAKBN = CCA_Split(strLine, 4)
            ' Field 4 is the data kind: 01 lines feed D1 and 02 lines feed D2; other kinds pass
            ' the filters, but InSertDataToArr stores nothing for them.
            strYousiki = CCA_GetItem(strLine, 9, True)

            '取込データ区分が"0301"の場合、取込順序と取込項目列を読む
            '取り込みデータ区分
            If strYousiki <> C0301 Then Continue For


            ' Pending rows in either buffer plus a new 01 line mean the previous group is
            ' complete, so Change flushes it before this line is stored; a group therefore starts
            ' at a 01 line and collects the 02 lines after it.
            If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then

                If strDATAKBN = "01" Then

                    '行ポインターのリセットTH挿入
                    Call Change()

                End If
            End If

            '01ページの場合
            If strDATAKBN = "01" Then
                'ヘッドデータの取得
                strPageCode = CCA_Split(strLine, 5)
                ' The header is looked up again for every 01 line and also sets g_strXmlNm and
                ' g_strPageName as side effects.
                g_strHead = GetHeadInfo(strID, strSyubetsu, strPageCode)

                ' The XML_ID line is written only at output index 0, before any header;
                ' PCST03_F_D02 also uses it to restart page numbering.
                If g_lngInpuNW = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = strSITE02 & dblQuote & g_strXmlNm & dblQuote
                    g_lngInpuNW += 1
                End If

                ' A failed page lookup aborts the whole run: all buffers are dropped and False is
                ' returned, so nothing is appended.
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    g_strCsvD1 = Nothing
                    g_strCsvD2 = Nothing
                    g_strInputCsv = Nothing
                    Return False
                End If
            End If

            'STEP2行を項目読み取り　給与データ作成
            strText = CCA_ChangeLineFirst(strDATAKBN, strLine)
            '給与・賞与明細書データファイルへインポートする
            Call InSertDataToArr(strDATAKBN, strText)
        Next

        '給与データ作成
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            ' The last group has no following 01 line to trigger Change, so it is flushed here
            ' after the loop.
            Call Change()
        End If

        ' The three calls work on the whole output array in this order; if any returns False the
        ' buffers are released and the run reports failure.
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCST03") Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If

        If Not CCA_KetasuChanage(g_strInputCsv, C0301) Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If
        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing

        bolCsvRet = True

        ' Logs the page name from the last header lookup with the page total that PCST03_F_D02
        ' summed over all groups.
        Call PrintLogPage("PCST03", g_strPageName, CStr(g_lngPageCount))

        Return bolCsvRet

Err_Renamed:

        ' Any runtime error, including a malformed strArrMax, ends here: the buffers are released,
        ' a message box shows the error, and it is logged before returning False.
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing

        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False

    End Function


    ''' <summary>行アドレスの食い違いの場合</summary>
    ''' <remarks></remarks>
    Private Sub Change()

        'TH処理
        Call PCST03_F_D02()

        '行アドレス変更
        g_lngD1BG = g_lngD1NW
        ' Together with the D1 line above, moving each begin index to its write position marks the
        ' flushed rows as done, so the next group starts empty and PCST03_F_D02 does not write old
        ' rows again.
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW

        '項目をリセットする
        g_strNyuRyoku = ""
        ' Clearing the six stored keys makes the next ChangePage call seed them from the first 02
        ' row of the new group instead of reporting a page break.
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        '現TH
        lngTHCount += 1

    End Sub

    ''' <summary>ヘッド取得</summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String

        ' Looks up page info for the given ID, kind and page code with the fixed arguments 01 and
        ' 0301, and returns Nothing when the lookup yields nothing.
        Dim strDate As String
        Dim strHead As String
        Dim strArrPageInfo As String
        '日付処理
        strDate = CCA_GetWaNendo(CStr(Year(Date.Now))) & Month(Date.Now) & "月" & Day(Date.Now) & "日作成"
        ' Field 0 of the lookup result is read as the report name and field 1 as the XML file
        ' name, in the same order as these two keys.
        Dim strSeq As String = "VALDARIX_02_REPORTNAME" & "," & "VALDARIX_02_XMLFILE"
        strArrPageInfo = GetPageInfo(strSeq, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0301)
        If IsNothing(strArrPageInfo) Or strArrPageInfo = "" Then
            Return Nothing
        Else
            g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strArrPageInfo, 1))    'XML名称

            g_strPageName = CCA_EditMojiForCSV_Proc1(CCA_Split(strArrPageInfo, 0))
            ' The result looks like H1,"name","date"; PCST03_F_D02 later appends the group page
            ' total and the page number to each copy.
            strHead = "H1" & "," & dblQuote & g_strPageName & dblQuote & "," & dblQuote & CCA_EditMojiForCSV_Proc1(strDate) & dblQuote
            Return strHead
        End If

    End Function

    ''' <summary>arrDataに行データ挿入</summary>
    ''' <param name="strPCST03_F_D01">D1</param>
    ''' <param name="strText">データ</param>
    ''' <remarks></remarks>
    Private Sub InSertDataToArr(ByRef strPCST03_F_D01 As String, ByRef strText As String)

        ' Stores strText in D1 for kind 01 or in D2 for kind 02 at the write index, growing the
        ' array by one slot only when it is full; any other kind is ignored and no index moves.
        Select Case strPCST03_F_D01

            Case "01"
                'ＣＳＶファイルのレコードを配列に格納する　ｆｏｒ　Ｄ１
                If UBound(g_strCsvD1) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW += 1

            Case "02"
                'ＣＳＶファイルのレコードを配列に格納する　ｆｏｒ　Ｄ２
                If UBound(g_strCsvD2) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW += 1

        End Select

    End Sub

    ''' <summary>TH処理</summary>
    ''' <remarks></remarks>
    Private Sub PCST03_F_D02()
        '配列の内容をP2x62に読み込む
        Dim intRow As Integer
        ' intRow2 counts the group's D2 rows already written, so each pass of the While loop
        ' resumes D2 where the previous page stopped.
        Dim intRow2 As Integer = 0
        Dim Page_Row As Integer = 0
        ' Ro_br counts D2 rows on the current page; it starts at 0 and is reset when a page ends.
        Dim Ro_br As Integer
        Dim Page_flg As Integer

        ' Each pass writes one page: the header, every D1 row of the group again, then D2 rows
        ' until a page break or the end of the group.
        While 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If

            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW += 1
            Page_Row += 1

            'D1書き込み
            For intRow = g_lngD1BG To g_lngD1NW - 1 Step 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(intRow)
                g_lngInpuNW += 1
            Next

            'D2書き込み
            For intRow = g_lngD2BG + intRow2 To g_lngD2NW - 1 Step 1
                ' A row stays on the page while its keys match the previous row and fewer than 31
                ' rows are on it, so a page holds at most 31 D2 rows. VB And does not
                ' short-circuit, and the Else branch calls ChangePage again; the first call has
                ' already stored the new keys, so on a key change the second call returns False,
                ' the page ends, and the same row is written first on the next pass because it now
                ' matches.
                If ChangePage(g_strCsvD2(intRow)) = False And Ro_br < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(intRow)

                    g_lngInpuNW += 1
                    intRow2 += 1
                    Ro_br += 1
                Else
                    If ChangePage(g_strCsvD2(intRow)) = True And Ro_br = 0 Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(intRow)

                        g_lngInpuNW += 1
                        intRow2 += 1
                        Ro_br += 1
                    Else
                        Ro_br = 0
                        Exit For
                    End If
                End If
            Next

            ' Stops once every D2 row of the group is written; with no D2 rows this holds after
            ' the first page. Otherwise a T1 line separates the pages. For example, 40 D2 rows
            ' with identical keys give 31 rows on page 1 and 9 on page 2.
            If intRow2 = g_lngD2NW - g_lngD2BG Then
                Exit While
            End If

            'T1書き込み
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW += 1
        End While

        ' After the last page each D1 row is written again as a trailer by replacing its first D1
        ' with T1, so D1,abc becomes T1,abc.
        For intRow = g_lngD1BG To g_lngD1NW - 1 Step 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(intRow), "D1", "", 1, 1)
            g_lngInpuNW += 1
        Next

        'TH値代入
        Page_flg = 1
        ' Only headers written for this group are touched: each H1 gets the group page total and
        ' its running page number, so a three-page group yields ,3,1 then ,3,2 then ,3,3; an
        ' XML_ID line restarts the numbering at 1.
        For intRow = g_lngInpuBG To g_lngInpuNW - 1 Step 1
            If Left(g_strInputCsv(intRow), 6) = "XML_ID" Then
                Page_flg = 1
            End If
            If Left(g_strInputCsv(intRow), 2) = "H1" Then
                g_strInputCsv(intRow) = g_strInputCsv(intRow) & "," & CStr(Page_Row) & "," & CStr(Page_flg)
                Page_flg += 1
            End If
        Next
        ' Adds this group's pages to the run total logged by FuncPCST03.
        g_lngPageCount += Page_Row

    End Sub

    ''' <summary>項目をチェック</summary>
    ''' <param name="strText"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim bolPage As Boolean
        Dim strNyuRyoku As String
        Dim strSabu As String
        Dim strSi As String
        Dim strSiye As String
        Dim strSyou As String
        Dim strNENGATU As String
        ' Fields 2 and 4 to 8 of the D2 row form the page key; field 3 is not compared.
        strNyuRyoku = CCA_Split(strText, 2)
        strSabu = CCA_Split(strText, 4)
        strSi = CCA_Split(strText, 5)
        strSiye = CCA_Split(strText, 6)
        strSyou = CCA_Split(strText, 7)
        strNENGATU = CCA_Split(strText, 8)

        ' With no stored key (at the start of a group or after Change), the row's key is stored
        ' and False is returned, so the first row never breaks a page.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strNenGatu = strNENGATU
        Else
            ' Any differing field means a new page: the new key is stored and True is returned, so
            ' a second call with the same row returns False.
            If strNyuRyoku <> g_strNyuRyoku Or strSabu <> g_strSabu Or strSi <> g_strSi Or strSiye <> g_strSiye Or strSyou <> g_strSyou Or strNENGATU <> g_strNenGatu Then
                bolPage = True
                g_strNyuRyoku = strNyuRyoku
                g_strSabu = strSabu
                g_strSi = strSi
                g_strSiye = strSiye
                g_strSyou = strSyou
                g_strNenGatu = strNENGATU
            Else
                bolPage = False
            End If
        End If

        Return bolPage
    End Function

    ''' <summary>初期化</summary>
    ''' <remarks></remarks>
    Private Sub Inizialinfo()
        ' Resets only the indices and the page total; FuncPCST03 reallocates the arrays, and the
        ' stored keys, names and group counter keep their values.
        g_lngInpuNW = 0 '書き込み変数
        g_lngInpuBG = 0
        g_lngD1BG = 0   'D1開始位置
        g_lngD2BG = 0   'D2開始位置
        g_lngD1NW = 0   'D1書き込み位置
        g_lngD2NW = 0   'D2書き込み位置
        g_lngPageCount = 0 '出力Page数

    End Sub

    ''' <summary>
    ''' パラメータークリーア
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub PCST03InizialinfoP()
        ' Clears all module state, including the names and keys that Inizialinfo keeps, and
        ' releases the arrays; it sets the group counter to 0, whereas FuncPCST03 starts it at 1.
        g_strHead = ""                 'ヘッドデータ
        g_strInputCsv = Nothing           'インプットcsv
        g_lngInpuNW = 0              '書き込み変数
        g_lngInpuBG = 0              '書き込み開始位置格納
        g_strCsvD1 = Nothing          'D1データ
        g_strCsvD2 = Nothing          'D2データ
        g_lngPageCount = 0           '出力page数
        g_lngD1BG = 0                'D1開始位置
        g_lngD2BG = 0                'D2開始位置
        g_lngD1NW = 0                'D1書き込み位置
        g_lngD2NW = 0                'D2書き込み位置
        lngTHCount = 0               'TH数

        g_strNyuRyoku = ""             '入力
        g_strSabu = ""                 '作業
        g_strXmlNm = ""                'XML名称
        g_strSi = ""                   'シ
        g_strSiye = ""                 'シエー
        g_strSyou = ""                 'ショウ
        g_strNenGatu = ""              '年月
        g_strPageName = ""
    End Sub

End Module
