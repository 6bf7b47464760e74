''' <summary>
''' Turns one batch of input records into the CSV lines for the PCST27 report. FuncPCST27 keeps only
''' matching records and buffers "01" rows in g_strCsvD1 and "02" rows in g_strCsvD2. Each new "01"
''' after buffered rows makes Change call PCST27_F_D02, which lays the buffered group out as pages
''' in g_strInputCsv. The BG/NW counter pairs and the stored key fields are module state shared by
''' these calls. After the last group, the lines pass through the CCA conversion and append calls,
''' and the page total is logged.
''' </summary>
Module PCST27
    'クラス名:PCST27
    '機能    :個別清算書(純金積立)のＣＳＶファイル編集
    '作成日  :2005/02/28
    '更新日  :2008/06/12 ＣＳＶフォーマット対応
    '
    Private g_strNyuRyoku, g_strSabu, g_strSi, g_strSiye, g_strSyou, g_strNenGatu As String
    Private g_strHead, g_strXmlNm As String
    ''' <summary>
    ''' Pages written in this run, summed from each group's page count in PCST27_F_D02.
    ''' </summary>
    Private g_lngPageCount As Integer

    Private g_strInputCsv() As String
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String

    ''' <summary>
    ''' Each NW counter is the next free index of its array. Each BG counter is the first index of
    ''' the group not yet laid out, so NW &gt; BG means buffered rows still await output.
    ''' </summary>
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    Private lngTHCount As Integer

    Const E751 As String = "E751"
    Const J611 As String = "J611"
    Const C1802 As String = "1802"
    'ログ用様式名
    Private g_strPCST27Nm As String

    '''''
    '関数名:FuncPCST27()
    '機能  :個別清算書(純金積立)のＣＳＶファイル編集
    '引数  :arr() --> 純シラー情報ARRAY
    '       strArrMax--> 情報Arrayインデックス
    '復帰値:True ---> 編集成功
    '       False --> 編集失敗
    '作成日:2005/02/27
    '''''
    Public Function FuncPCST27(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        Dim strKey, strRecode, strKOKANSIKIBETU, strHeadKey, strNYURYOKUSIKIBETU, strTEKIYO As String
        Dim i As Integer

        On Error GoTo err_proc

        '枠の初期化
        Inizialinfo()

        ' strArrMax holds two comma-separated counts: for "3,10", D1 gets upper bound 3, D2 gets
        ' 10 and the output array gets (3+10)*2 = 26. These are only starting sizes, since every
        ' write grows its array with ReDim Preserve when full.
        Dim strNum() As String = Split(strArrMax, ",")
        ReDim g_strCsvD1(CInt(Val(strNum(0))))
        ReDim g_strCsvD2(CInt(Val(strNum(1))))
        ReDim g_strInputCsv(CInt((Val(CStr(CDbl(strNum(0)) + Val(strNum(1)))) * 2)))
        lngTHCount = 1

        strKey = "XML_ID=""PCST27"" XML_File="
        For i = 0 To UBound(arr)

            '処理対象のCSV見出し情報を読み込む
            strRecode = arr(i)

            '１レコードデータ編集
            '頭１の場合
            If (Left(LTrim(strRecode), 1) <> "2") Then Continue For

            ' A record passes only when its first non-blank character is 2, CCA_Split fields 2 and
            ' 3 are E751 and J611, and item 9 is 1802. Any mismatch skips the record.
            strKOKANSIKIBETU = CCA_Split(strRecode, 2)
            If strKOKANSIKIBETU <> E751 Then Continue For
            strNYURYOKUSIKIBETU = CCA_Split(strRecode, 3)
            If strNYURYOKUSIKIBETU <> J611 Then Continue For

            '1802以外のレコードの場合、処理せず
            strTEKIYO = CCA_GetItem(strRecode, 9, True)
            If (strTEKIYO <> C1802) Then Continue For

            '項目IDで、D1/D2判別を取得
            strHeadKey = CCA_Split(strRecode, 4)
            '次の始まるデータ行に出力するCSVファイルに書きます
            '現在処理中のページ＝最下行の情報で、次のページは現在と異なる場合
            If ((g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strHeadKey = "01") Then Call Change()

            If strHeadKey = "01" Then
                ' Field 5 of the "01" row goes to GetHeadInfo in its strTEKIYO slot for the page
                ' lookup.
                strKey = CCA_Split(strRecode, 5)
                '見出し情報を編集
                g_strHead = GetHeadInfo(strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strKey)

                '先頭行を追加する
                If g_lngInpuNW = 0 Then
                    ' The XML_ID line is written once, at index 0, and uses g_strXmlNm, which
                    ' GetHeadInfo has just set, so it must follow that call.
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = "XML_ID=""PCST27"" XML_File=" & """" & g_strXmlNm & """"
                    g_lngInpuNW = g_lngInpuNW + 1
                End If

                'ログ明細書名をログに印刷する
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    ' An empty or missing head means the page lookup failed, so the run stops with
                    ' the buffers cleared and nothing appended.
                    Erase g_strCsvD1
                    Erase g_strCsvD2
                    Erase g_strInputCsv
                    Return False
                End If
            End If
            '項目ID:01/02で、対象CSVファイルの行列に情報を詰める
            Call InSertDataToArr(strHeadKey, CCA_ChangeLineFirst(strHeadKey, strRecode))
            '次の処理対象レコードを読み込む
        Next

        'データ処理終了後、まだ途中の場合、まだ保存されていない行は出力します
        If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) Then Call Change()

        '系数を変更
        If (CCA_RecordChanage(g_strInputCsv, 0, "PCST27") = False) Then
            ' Each of these steps works on g_strInputCsv, and any False result clears all three
            ' buffers and ends the run as a failure.
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If

        '桁数置き換え。
        If CCA_KetasuChanage(g_strInputCsv, C1802) = False Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If

        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If

        'ログをログに印刷する
        PrintLogPage("PCST27", g_strPCST27Nm, g_lngPageCount)

        '枠を抹消する
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        Return True

err_proc:
        '枠を抹消する
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        ' On a runtime error, the error number and text are shown in a critical message box and
        ' written to the error log, and False is returned.
        MsgBox("NEL10E9999:" + _
               "例外。" + vbCrLf + _
               "Err.Number=" + CStr(Err.Number) + vbCrLf + _
               "Err.Description=" + Err.Description, MsgBoxStyle.Critical, _
               "明細書印刷システムエラー")
        'ログをログに印刷する
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function

    '''''
    '関数名:Change()
    '機能  :ページを変える、新しいページは前のに印刷した情報を持つ
    '引数  :
    '復帰値:
    '作成日:2005/02/25
    '''''
    Private Sub Change()
        'ページ最初のタイトル情報CSVに書き込み
        Call PCST27_F_D02()

        '本頁印刷の開始行数をリセット
        g_lngD1BG = g_lngD1NW
        ' Moving BG up to NW marks every buffered row as written, so the flush test NW > BG stays
        ' False until new rows arrive.
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW


        ' Blank keys make ChangePage seed from the next group's first D2 row instead of comparing
        ' it with the last group's rows.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""

        lngTHCount = lngTHCount + 1
    End Sub

    '''''
    '関数名:GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, _
    '                   ByVal strTEKIYO As String) As String
    '機能  :個別清算書(純金積立)の表題情報を作る
    '引数  :strKOKANSIKIBETU -- 交換情報識別上目
    '       strNYURYOKUSIKIBETU --　入力情報識別項目
    '       strTEKIYO -- 摘要項目
    '復帰値:見出し情報
    '作成日:2005/02/28
    '''''
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, _
                                 ByVal strTEKIYO As String) As String
        Dim strDATA, strKakushu, strHead, strPageInfo As String
        Dim strDateParts As String() = New String(4) {}

        ' Builds the creation date from the era year from CCA_GetWaNendo, then month and day, so
        ' on 12 June the text ends in 6月12日作成.
        strDateParts(0) = CCA_GetWaNendo(CStr(Year(Now())))
        strDateParts(1) = Month(Now())
        strDateParts(2) = "月"
        strDateParts(3) = Day(Now())
        strDateParts(4) = "日作成"
        strDATA = String.Concat(strDateParts)

        'XMLファイル名を取得する
        strKakushu = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        'ページ情報取得
        strPageInfo = GetPageInfo(strKakushu, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C1802)

        ' The lookup result is read as two fields, with index 0 the report name and index 1 the
        ' XML file name. An empty result returns Nothing, which makes FuncPCST27 stop.
        If IsNothing(strPageInfo) Or strPageInfo = "" Then Return Nothing

        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInfo, 1))
        g_strPCST27Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInfo, 0))

        ' The head has the form H1,"name","date"; PCST27_F_D02 later appends the page total and
        ' the page number.
        strHead = "H1,""" + g_strPCST27Nm + """,""" + CCA_EditMojiForCSV_Proc1(strDATA) + """"

        Return strHead
    End Function
    '''''
    '関数名:InSertDataToArr(ByVal strPCST27_F_D01 As String, ByVal strText As String)
    '機能  :レポートデータをCSV出力用Arrayにセットする
    '引数  : strPCST27_F_D01 -- 帳票タイプ
    '       strText -- データ文字列
    '復帰値:
    '作成日:2005/02/25
    '''''
    Private Sub InSertDataToArr(ByVal strPCST27_F_D01 As String, ByVal strText As String)
        ' Appends the row at the next free slot of D1 or D2, growing the array by one when full;
        ' keys other than 01 and 02 are dropped.
        Select Case strPCST27_F_D01
            Case "01" 'D1データの場合、
                If UBound(g_strCsvD1) < g_lngD1NW Then ReDim Preserve g_strCsvD1(g_lngD1NW)
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
            Case "02"
                If UBound(g_strCsvD2) < g_lngD2NW Then ReDim Preserve g_strCsvD2(g_lngD2NW)
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
        End Select
    End Sub

    '''''
    '関数名:PCST27_F_D02
    '機能  :CSV出力用ファイル内容を作る、
    '引数  :なし
    '復帰値:なし
    '作成日:2005/02/28
    '''''
    Private Sub PCST27_F_D02()
        ' Lays out one group as pages. Each pass writes the head line, every D1 row of the group,
        ' then D2 rows from where the last page stopped. iB counts D2 rows written in this call,
        ' iA counts rows on the current page, and lngJ counts pages.
        Dim lngI, lngK, lngJ As Integer
        Dim iA, iB As Integer
        iA = 0
        iB = 0

        lngJ = 0
        Do

            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1

            lngJ = lngJ + 1


            For lngI = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngI)
                g_lngInpuNW = g_lngInpuNW + 1
            Next lngI

            For lngI = g_lngD2BG + iB To g_lngD2NW - 1
                ' A D2 row stays on the page while its key fields match the previous row and fewer
                ' than 31 D2 rows are on it, so a page holds at most 31. Otherwise the page ends,
                ' and because ChangePage has already stored the new keys, the same row compares
                ' equal and opens the next page.
                If ChangePage(g_strCsvD2(lngI)) = False And iA < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngI)
                    g_lngInpuNW = g_lngInpuNW + 1
                    iB = iB + 1
                    iA = iA + 1
                ElseIf ChangePage(g_strCsvD2(lngI)) = True And iA = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngI)
                    g_lngInpuNW = g_lngInpuNW + 1
                    iB = iB + 1
                    iA = iA + 1
                Else
                    iA = 0
                    Exit For
                End If
            Next lngI

            ' The group ends once all its D2 rows are written, which with no D2 rows happens after
            ' the first page. Otherwise a T1 line separates the pages and another pass starts.
            If iB = g_lngD2NW - g_lngD2BG Then Exit Do

            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1

        Loop

        ' After the pages, each D1 row is written again as a trailer with its first D1 replaced,
        ' so D1,abc becomes T1,abc.
        For lngI = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngI), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next lngI

        ' Numbers this group's head lines from g_lngInpuBG, so with three pages they get ,3,1 then
        ' ,3,2 then ,3,3. lngK restarts at the XML_ID line, which only the first group's range
        ' contains.
        lngK = 1
        For lngI = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngI), 6) = "XML_ID" Then
                lngK = 1
            End If
            If Left(g_strInputCsv(lngI), 2) = "H1" Then
                g_strInputCsv(lngI) = g_strInputCsv(lngI) & "," & lngJ & "," & lngK
                lngK = lngK + 1
            End If
        Next lngI

        g_lngPageCount = g_lngPageCount + lngJ
    End Sub

    '''''
    '関数名:ChangePage(ByVal strText As String) As Boolean
    '機能  :ハッシュ値は前のページに変るか否か
    '引数  : strText -- データ文字列
    '復帰値:True --   ハッシュ値変わった（前回のページと異なる）
    '       False --  ハッシュ値は変らない
    '作成日:2005/02/25
    '''''
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strNyuRyokuNw, strSabuNw, strSiNw, strSiyeNw, strSyouNw, strNenGatuNw As String
        ' Takes CCA_Split fields 2 and 4 through 8 of the row for comparison with the stored
        ' values.
        strNyuRyokuNw = CCA_Split(strText, 2)
        strSabuNw = CCA_Split(strText, 4)
        strSiNw = CCA_Split(strText, 5)
        strSiyeNw = CCA_Split(strText, 6)
        strSyouNw = CCA_Split(strText, 7)
        strNenGatuNw = CCA_Split(strText, 8)

        ' When all stored keys are blank, as after Change or a reset, the row seeds them and the
        ' result is False, so a group's first row never counts as a change.
        If g_strNyuRyoku = "" And g_strSabu = "" And _
           g_strSi = "" And g_strSiye = "" And _
           g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNyuRyokuNw
            g_strSabu = strSabuNw
            g_strSi = strSiNw
            g_strSiye = strSiyeNw
            g_strSyou = strSyouNw
            g_strNenGatu = strNenGatuNw
        End If

        If strNyuRyokuNw <> g_strNyuRyoku Or _
           strSabuNw <> g_strSabu Or _
           strSiNw <> g_strSi Or _
           strSiyeNw <> g_strSiye Or _
           strSyouNw <> g_strSyou Or _
           strNenGatuNw <> g_strNenGatu Then

            ' On a change the new keys are stored, so a second call with the same row returns
            ' False.
            ChangePage = True
            g_strNyuRyoku = strNyuRyokuNw
            g_strSabu = strSabuNw
            g_strSi = strSiNw
            g_strSiye = strSiyeNw
            g_strSyou = strSyouNw
            g_strNenGatu = strNenGatuNw
        Else
            ChangePage = False
        End If
    End Function

    '''''
    '関数名:Inizialinfo()
    '機能  :初期化
    '引数  :
    '復帰値:
    '作成日:2005/02/25
    '''''
    Private Sub Inizialinfo()
        ' Resets only the counters and the page count for a FuncPCST27 run; the stored keys and
        ' head stay as they are, and the caller resizes the arrays right after.
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0

        g_lngPageCount = 0
    End Sub

    '''''
    '関数名:PCST27InizialinfoP()
    '機能  :ページ毎開始時初期化(PCST27)
    '引数  :
    '復帰値:
    '作成日:2005/02/27
    '更新日:2009/11/04
    '''''
    Public Sub PCST27InizialinfoP()
        ' Full reset, callable from outside: it clears the keys, head, XML name, page count,
        ' buffers and counters, and sets lngTHCount to 0, while FuncPCST27 starts it at 1.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""

        g_strHead = ""
        g_strXmlNm = ""

        ''''''2009/11/04標準化対応 -------------------<><><><><><><><><><>
        'ページカウンタを初期化
        g_lngPageCount = 0
        ''''''2009/11/04標準化対応 ------------------- ここまで <><><><><><><>

        Erase g_strInputCsv
        Erase g_strCsvD1
        Erase g_strCsvD2

        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0


        lngTHCount = 0
        g_strPCST27Nm = ""
    End Sub

End Module
