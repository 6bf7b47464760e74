''' <summary>
''' Filters an array of delimited records down to those marked E751 and J611 with item 9 equal to
''' 1801, groups them by detail kind "01" and "02", and lays each group out as paged lines that are
''' passed to CCA_RecordChanage and CCA_AppendCSV. FuncPCST28 drives the loop. Rows are buffered by
''' InSertDataToArr, and each new "01" row first closes the previous group through Change, which
''' calls PCST28_F_D02 to write header, D1 and D2 lines into g_strInputCsv and then moves the group
''' start markers. All state is held in module-level fields shared by these calls, so g_strHead must
''' still hold the previous group's header when Change runs. PCST28InizialinfoP is the public full
''' reset of that state.
''' </summary>
Module PCST28
    '-----------------------------------------------------------------------------
    '入力欄変数
    '-----------------------------------------------------------------------------
    Dim g_strNyuRyoku As String 'ダブルチェック用入力欄"XX"
    ''' <summary>
    ''' Together with g_strNyuRyoku above, these six strings hold the key fields of the last D2 row
    ''' seen by ChangePage. All of them empty means no row has been seen since the last reset, and
    ''' Change clears them so each group starts fresh.
    ''' </summary>
    Dim g_strSabu As String 'ダブルチェック用作物名"XXX"
    Dim g_strSi As String 'ダブルチェック用事業名'XXXXXXXX'
    Dim g_strSiye As String 'ダブルチェック用施設名'XXXXXXXXXXXXXXX'
    Dim g_strSyou As String 'ダブルチェック用商品名'XXXXXXXXXXXXXXXXXXXX'
    Dim g_strNenGatu As String 'ダブルチェック用出荷年月'XXXX年 XX月'
    '-----------------------------------------------------------------------------
    'ヘッド部用変数
    '-----------------------------------------------------------------------------
    Dim g_strHead As String 'ヘッド部情報
    ''' <summary>
    ''' Set by GetHeadInfo from field 1 of the page info, and written once into the XML_ID line at
    ''' index 0 of g_strInputCsv.
    ''' </summary>
    Dim g_strXmlNm As String 'XML用項目名
    '-----------------------------------------------------------------------------
    'その他変数
    '-----------------------------------------------------------------------------
    Dim g_lngPageCount As Integer '処理件数
    ''' <summary>
    ''' Output lines in order. The array grows by one slot whenever the next write index passes its
    ''' upper bound.
    ''' </summary>
    Dim g_strInputCsv() As String 'CSVファイルへインポート用配列
    ''' <summary>
    ''' Rows of kind 01 for all groups. The buffer is never cleared between groups, and the current
    ''' group is the slice from g_lngD1BG to g_lngD1NW-1.
    ''' </summary>
    Dim g_strCsvD1() As String 'D01用配列
    ''' <summary>
    ''' Rows of kind 02, sliced per group by g_lngD2BG and g_lngD2NW in the same way.
    ''' </summary>
    Dim g_strCsvD2() As String 'D02用配列
    ''' <summary>
    ''' Next free index in g_strInputCsv, which is also its line count.
    ''' </summary>
    Dim g_lngInpuNW As Integer 'CSVファイルへインポート用配列行数カウント
    ''' <summary>
    ''' Index in g_strInputCsv where the current group's output begins; PCST28_F_D02 numbers pages
    ''' only from here.
    ''' </summary>
    Dim g_lngInpuBG As Integer 'CSVファイルへインポート開始行
    ''' <summary>
    ''' Start indexes of the current group in the D1 and D2 buffers. Change moves them up to the NW
    ''' counters, so NW greater than BG means rows are waiting to be written.
    ''' </summary>
    Dim g_lngD1BG As Integer 'D01開始行数
    Dim g_lngD2BG As Integer 'D02開始行数
    Dim g_lngD1NW As Integer 'D01行数カウント
    Dim g_lngD2NW As Integer 'D02行数カウント
    Dim lngTHCount As Integer 'T1～用
    '-----------------------------------------------------------------------------
    '型番定数用変数
    '-----------------------------------------------------------------------------
    Const E751 As String = "E751" 'タグ名1

    Const J611 As String = "J611" 'タグ名2

    ''' <summary>
    ''' Compared with item 9 of each record, and passed to GetPageInfo as its last argument.
    ''' </summary>
    Const C1801 As String = "1801" 'タグ名COM_07

    ''' <summary>
    ''' Report name from field 0 of the page info, placed in every H1 line and passed to
    ''' PrintLogPage.
    ''' </summary>
    Dim g_strPCST28Nm As String 'XML<REPORTNAME>用変数
    '-----------------------------------------------------------------------------
    'Fucntion名:FuncPCST28
    'パラメータ：strArrMax
    '戻り値:正常終了　True.異常終了 False
    'CSVファイルへインポート
    '-----------------------------------------------------------------------------
    Public Function FuncPCST28(arr As String(), strArrMax As String) As Boolean
        ' Any runtime error jumps to Err_, which releases the buffers, shows a message and logs
        ' before returning False.
        On Error GoTo Err_

        '-----------------------------------------------------------------------------
        '変数定義
        '-----------------------------------------------------------------------------
        Dim strUSER_REC As String
        Dim strT As String
        Dim strTN As String
        Dim strSIKIBETU As String
        Dim strCOM07 As String
        Dim strPCST28_F_MEISAISYO_SYU As String
        Dim strMEISAISYO_SYU As String

        '-----------------------------------------------------------------------------
        '変数初期値
        '-----------------------------------------------------------------------------
        Call Inizialinfo() 'グローバル変数の初期化
        Dim strskn() As String = Split(strArrMax, ",") '配列用変数
        ' strArrMax holds two counts, "D1,D2". For "3,5", g_strCsvD1 gets indexes 0..3, g_strCsvD2
        ' gets 0..5 and g_strInputCsv gets 0..16 ((3+5)*2). These are only starting sizes, since
        ' every write grows the array when needed.
        ReDim g_strCsvD1(Val(strskn(0))) 'D01行用
        ReDim g_strCsvD2(Val(strskn(1))) 'D02行用
        ReDim g_strInputCsv(Val(CStr(Val(strskn(0)) + Val(strskn(1)))) * 2) '動的配列
        lngTHCount = 1
        ' Start of the XML_ID line, completed with the quoted XML file name once the first header
        ' is known.
        strT = "XML_ID=" & Chr(34) & "PCST28" & Chr(34) & " XML_File="

        '-----------------------------------------------------------------------------
        '配列の中身を一つずつ判断して、配列へインポート
        '-----------------------------------------------------------------------------
        For j = 0 To UBound(arr)
            strUSER_REC = arr(j)
            ' Only records whose first non-blank character is "2" are considered. Field 2, field 3
            ' and item 9 must then match E751, J611 and 1801.
            If Left(LTrim(strUSER_REC), 1) = "2" Then
                strTN = CCA_Split(strUSER_REC, 2)
                If strTN = E751 Then '型番１判断
                    strSIKIBETU = CCA_Split(strUSER_REC, 3)

                    If strSIKIBETU = J611 Then '型番2判断
                        strCOM07 = CCA_GetItem(strUSER_REC, 9, True)

                        If strCOM07 = C1801 Then 'C1801判断
                            strPCST28_F_MEISAISYO_SYU = CCA_Split(strUSER_REC, 4)

                            ' A new "01" row starts a new group, so rows still pending from the
                            ' previous group are flushed first. This must run before GetHeadInfo
                            ' below overwrites g_strHead, because PCST28_F_D02 writes whatever
                            ' header is held there.
                            If ((g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strPCST28_F_MEISAISYO_SYU = "01") Then
                                '入力欄チェック
                                Call Change()
                            End If

                            If strPCST28_F_MEISAISYO_SYU = "01" Then
                                ' 取得する
                                strMEISAISYO_SYU = CCA_Split(strUSER_REC, 5)

                                g_strHead = GetHeadInfo(strTN, strSIKIBETU, strMEISAISYO_SYU)

                                ' The XML_ID line is written only once, at index 0, using the file
                                ' name GetHeadInfo has just stored in g_strXmlNm.
                                If g_lngInpuNW = 0 Then '一回だけ実行
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    End If

                                    g_strInputCsv(g_lngInpuNW) = strT & Chr(34) & g_strXmlNm & Chr(34)
                                    g_lngInpuNW = g_lngInpuNW + 1
                                End If

                                ' If the header for a kind-01 row cannot be built, the whole run
                                ' is aborted and everything gathered is discarded.
                                If IsNothing(g_strHead) Or g_strHead = "" Then
                                    g_strCsvD1 = Nothing
                                    g_strCsvD2 = Nothing
                                    g_strInputCsv = Nothing
                                    Return False
                                End If
                            End If
                            ' Every matching row is buffered after CCA_ChangeLineFirst rewrites it
                            ' by kind. Kinds other than 01 and 02 are dropped inside
                            ' InSertDataToArr.
                            Call InSertDataToArr(strPCST28_F_MEISAISYO_SYU, CCA_ChangeLineFirst(strPCST28_F_MEISAISYO_SYU, strUSER_REC))
                        End If
                    End If
                End If
            End If
        Next
        ' Flushes the last group, since no later "01" row would close it.
        If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) Then
            Call Change()
        End If

        'レコードチェック
        If CCA_RecordChanage(g_strInputCsv, 0, "PCST28") = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If
        '生成する
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If

        ' CSVファイル出力処理
        Call PrintLogPage("PCST28", g_strPCST28Nm, g_lngPageCount)

        ' The buffers are set to Nothing on every exit path, success or failure, so the next call
        ' starts from the ReDim sizes rather than from stale rows.
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        Return True

Err_:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf &
               "Err.Number=" & Err.Number & vbCrLf &
               "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function
    '-----------------------------------------------------------------------------
    'Fucntion名:Change
    'ページ変更処理
    '-----------------------------------------------------------------------------
    Private Sub Change()

        ' Writes the group bounded by the BG markers before those markers are moved up to the NW
        ' counters; in the reverse order the group would be empty.
        Call PCST28_F_D02()

        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW

        ' Clearing the keys lets ChangePage take the first D2 row of the next group as its
        ' baseline rather than as a change.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""

        lngTHCount = lngTHCount + 1
    End Sub
    '-----------------------------------------------------------------------------
    'Fucntion名:GetHeadInfo
    'パラメータ：strKOKANSIKIBETU,strNYURYOKUSIKIBETU
    'ヘッド部分の作成
    '-----------------------------------------------------------------------------
    Private Function GetHeadInfo(strKOKANSIKIBETU As String _
                                , strNYURYOKUSIKIBETU As String _
                                , strTEKIYO As String) As String

        '-----------------------------------------------------------------------------
        '変数定義
        '-----------------------------------------------------------------------------
        Dim strDATE As String
        Dim strVal1() As String = New String(4) {}
        Dim strVal2 As String
        Dim strVal3 As String
        Dim strLine As String
        '-----------------------------------------------------------------------------
        '配列へインポート
        '-----------------------------------------------------------------------------
        strVal1(0) = CCA_GetWaNendo(Year(Now()))
        strVal1(1) = Month(Now())
        strVal1(2) = "月"
        strVal1(3) = Day(Now())
        strVal1(4) = "日作成"
        strDATE = strVal1(0) & strVal1(1) & strVal1(2) & strVal1(3) & strVal1(4)

        '-----------------------------------------------------------------------------
        '<REPORTNAME>取得
        '-----------------------------------------------------------------------------
        strVal3 = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        ' Fields 0 and 1 of the result are the report name and the XML file name. An empty result
        ' makes this function return Nothing, which FuncPCST28 treats as failure.
        strVal2 = GetPageInfo(strVal3, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO _
       , "01", C1801)
        If IsNothing(strVal2) Or strVal2 = "" Then
            GetHeadInfo = Nothing
            Exit Function
        End If

        '-----------------------------------------------------------------------------
        'ページごとに変わる部分
        '-----------------------------------------------------------------------------
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strVal2, 1))
        g_strPCST28Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strVal2, 0))
        ' For report name R the result is H1,"R","<date>". PCST28_F_D02 later appends
        ' ",total,page" to each copy of it.
        strLine = "H1,""" & g_strPCST28Nm & ""","""
        strLine = strLine & CCA_EditMojiForCSV_Proc1(strDATE) & """"
        GetHeadInfo = strLine
    End Function
    '-----------------------------------------------------------------------------
    'Fucntion名:InSertDataToArr
    'パラメータ：strPCST28_F_D01 データ区分,strText 明細行転送内容
    '-----------------------------------------------------------------------------
    Private Sub InSertDataToArr(strPCST28_F_D01 As String _
               , strText As String)
        ' Appends to the buffer for the kind, growing it by one slot when the next index passes
        ' its upper bound; the NW counter then points at the next free slot.
        Select Case strPCST28_F_D01
            Case "01"
                If UBound(g_strCsvD1) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If

                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1

            Case "02"
                If UBound(g_strCsvD2) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If

                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
            Case Else
        End Select
    End Sub
    '-----------------------------------------------------------------------------
    'Fucntion名:PCST28_F_D02
    '縦表部分の最大長31行　
    '31行をこえた時点でページを変える。。
    '-----------------------------------------------------------------------------
    Private Sub PCST28_F_D02()

        ' Each page gets the header and all of the group's D1 rows, then D2 rows until 31 are on
        ' the page or ChangePage reports a key change. Every page but the last ends with a bare T1
        ' line, and the last page is followed by T1 copies of the D1 rows.
        Dim k As Integer
        Dim lngd02cou As Integer
        Dim lngd2end As Integer
        Dim lngD1end As Integer
        Dim lngPag As Integer
        Dim lngR As Integer

        ' lngd02cou counts the group's D2 rows already placed, lngPag counts rows on the current
        ' page, and lngR counts pages written for the group.
        lngd02cou = 0
        lngPag = 0
        lngR = 0

        'D02 31行
        Do While True
            '一行目
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If

            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngR = lngR + 1

            'D01
            lngD1end = g_lngD1NW - 1
            ' The D1 rows repeat on every page of the group.
            For k = g_lngD1BG To lngD1end
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If

                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(k)

                g_lngInpuNW = g_lngInpuNW + 1
            Next
            'D02
            lngd2end = g_lngD2NW - 1

            ' Resumes at the first D2 row not yet placed.
            For k = g_lngD2BG + lngd02cou To lngd2end
                ' VB And does not short-circuit, so ChangePage runs for every row even when the
                ' page is full and updates the stored keys. The row that ends a page therefore
                ' compares equal on the next pass and is placed first on the new page. For
                ' example, 40 rows with one key give pages of 31 and 9.
                If (ChangePage(g_strCsvD2(k)) = False And lngPag < 31) Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If

                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(k)

                    g_lngInpuNW = g_lngInpuNW + 1
                    lngd02cou = lngd02cou + 1
                    lngPag = lngPag + 1
                Else
                    If (ChangePage(g_strCsvD2(k)) = True And lngPag = 0) Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(k)
                        g_lngInpuNW = g_lngInpuNW + 1
                        lngd02cou = lngd02cou + 1
                        lngPag = lngPag + 1
                    Else
                        lngPag = 0
                        Exit For
                    End If
                End If
            Next
            ' Stops once every D2 row of the group is placed. With no D2 rows this is true after
            ' the first page, giving one page of header and D1 rows.
            If lngd02cou = g_lngD2NW - g_lngD2BG Then
                Exit Do
            End If

            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' Closes a page that more pages will follow.
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop

        'T1
        lngD1end = g_lngD1NW - 1
        For k = g_lngD1BG To lngD1end
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If

            ' Only the first "D1" is removed, so "D1,a,b" becomes "T1,a,b".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(k), "D1", "", 1, 1)

            g_lngInpuNW = g_lngInpuNW + 1
        Next

        Dim lngPageCount As Integer
        lngPageCount = 1

        'ページ数
        For k = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(k), 6) = "XML_ID" Then
                lngPageCount = 1
            End If
            If Left(g_strInputCsv(k), 2) = "H1" Then
                g_strInputCsv(k) = (g_strInputCsv(k) & "," & lngR & "," & lngPageCount)
                lngPageCount = lngPageCount + 1
            End If
        Next k
        g_lngPageCount = g_lngPageCount + lngR
    End Sub
    '-----------------------------------------------------------------------------
    'Fucntion名:ChangePage
    'パラメータ：strText 定型印刷処理名
    '-----------------------------------------------------------------------------
    Private Function ChangePage(strText As String) As Boolean

        '-----------------------------------------------------------------------------
        '入力文字の分割
        '-----------------------------------------------------------------------------
        Dim strNyuRyoku As String
        Dim strSabu As String
        Dim strSi As String
        Dim strSiye As String
        Dim strSyou As String
        Dim strNenGatu As String

        ' Fields 2 and 4 to 8 form the key; field 3 is not compared.
        strNyuRyoku = CCA_Split(strText, 2) 'KEY情報	入力欄:1
        strSabu = CCA_Split(strText, 4) 'KEY情報	作物名:2
        strSi = CCA_Split(strText, 5) 'KEY情報	事業名:3
        strSiye = CCA_Split(strText, 6) 'KEY情報	施設名:4
        strSyou = CCA_Split(strText, 7) 'KEY情報	商品名:5
        strNenGatu = CCA_Split(strText, 8) 'KEY情報	出荷年月: 6

        '入力欄、作物名、事業名、施設名、商品名、出荷年月

        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" _
            And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then

            ' The first row after a reset becomes the baseline, so the function returns False for
            ' it.
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu
        End If
        '入力欄、作物名、事業名、施設名、商品名、出荷年月

        If (strNyuRyoku <> g_strNyuRyoku Or strSabu <> g_strSabu Or strSi <> g_strSi _
        Or strSiye <> g_strSiye Or strSyou <> g_strSyou Or strNenGatu <> g_strNenGatu) Then
            ' Any differing field returns True and the new key becomes the stored one, so a second
            ' call with the same row returns False.
            ChangePage = True
            '入力欄1
            g_strNyuRyoku = strNyuRyoku
            '作物名1
            g_strSabu = strSabu
            '事業名1
            g_strSi = strSi
            '施設名1
            g_strSiye = strSiye
            '商品名1
            g_strSyou = strSyou
            '出荷年月
            g_strNenGatu = strNenGatu
        Else
            ChangePage = False
        End If
    End Function
    '-----------------------------------------------------------------------------
    'Fucntion名:Inizialinfo
    '-----------------------------------------------------------------------------
    Private Sub Inizialinfo()
        ' Resets positions and the page total at the start of FuncPCST28; the key strings and the
        ' header are left as they are.
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngPageCount = 0
    End Sub
    Public Sub PCST28InizialinfoP()
        ' Full reset of keys, header names, buffers and counters. lngTHCount is set to 0 here,
        ' while FuncPCST28 sets it to 1.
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
        g_strPCST28Nm = ""
    End Sub
End Module
