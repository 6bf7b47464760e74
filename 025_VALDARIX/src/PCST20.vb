' Builds the output lines for a second report from rows starting with "2" whose fields at index 2
' and 3 are E751 and J611 and whose CCA_GetItem value 9 is "1701". Matching rows are staged by the
' type in field 4: "01" into g_strCsvD1 and "02" into g_strCsvD2. A new "01" row closes the
' previous group, and Change has PCST20_F_D02 copy that group into g_strInputCsv as numbered
' pages. The BG and NW counters mark where the current group starts and ends in each buffer, and
' the finished buffer goes to CCA_RecordChanage and then CCA_AppendCSV.
Option Strict Off
Option Explicit On
Module PCST20
    ''' <summary>
    ''' These six fields hold the keys of the last D2 line ChangePage saw; a line differing in any
    ''' of them starts a new page, and Change clears them between groups.
    ''' </summary>
    Private g_strNyuRyoku As String                   '入力識別
    Private g_strSabu As String                       '作物
    Private g_strSi As String                         '施肥量
    Private g_strSiye As String                       '施用（予定）年月日
    Private g_strSyou As String                       '商品名
    Private g_strNenGatu As String                    '年月
    Private g_strHead As String                       'HEADレコード

    Private g_strXmlNm As String                      'XMLファイル名

    ''' <summary>
    ''' Running total of pages written in this call, reported in the log line.
    ''' </summary>
    Private g_lngPageCount As Integer                  'ページ番号用

    Dim g_strInputCsv() As String                 'ＣＳＶファイルへ吐き出すデータを格納するバッファ
    ''' <summary>
    ''' Staging buffers for type "01" and "02" lines. Lines stay in place; g_lngD1BG and g_lngD2BG
    ''' move past them once their group is written.
    ''' </summary>
    Dim g_strCsvD1() As String                    '******明細D1******
    Dim g_strCsvD2() As String                    '******明細D2******
    ''' <summary>
    ''' Write cursor and current-group start in g_strInputCsv; the start bounds the range whose
    ''' header lines get page numbers.
    ''' </summary>
    Dim g_lngInpuNW As Integer                        '(POST)
    Dim g_lngInpuBG As Integer                        '(POST)
    Dim g_lngD1BG As Integer                          '(POST)
    Dim g_lngD2BG As Integer                          '(POST)
    Dim g_lngD1NW As Integer                          '(POST)
    Dim g_lngD2NW As Integer                         '(POST)
    Dim lngTHCount As Integer                        'Hレコード件数
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C1701 As String = "1701" 'debug

    Private g_strPCST20Nm As String 'debug
    '--------------------------------------------------------------------------------
    '機能：データの１明細行全体を吟味して出力すべきかを調査する(PCST20)
    '引数：arr     ：IN 吟味する行
    '戻値：True   :成功   False:失敗
    '備考：
    '--------------------------------------------------------------------------------
    Public Function FuncPCST20(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        Dim strData As String                           '１レコードデータ（CSV）
        Dim strKOKANSIKIBETU As String                  'XMLファイル名の交換識別部品（固定値）
        Dim strColumn1 As String                        '1列目データ
        Dim strColumn2 As String
        Dim strColumn6 As String
        Dim lngI_AR As Integer
        Dim strSplt() As String
        Dim strColumn9 As String

        '--------------------------------------------------------------------------------
        On Error GoTo Err_Renamed
        ' Rewinds cursors and group starts so the staging buffers refill from index 0.
        Inizialinfo()
        strSplt = Split(strArrMax, ",")
        ' D1 and D2 are sized from the first and second comma-separated values of strArrMax, and
        ' the output from twice their sum; "3,40" gives output indices 0 to 86. Each write past
        ' the end grows a buffer with ReDim Preserve.
        ReDim g_strCsvD1(Val(strSplt(0)))
        ReDim g_strCsvD2(Val(strSplt(1)))
        ReDim g_strInputCsv((Val(CStr(Val(strSplt(0)) + Val(strSplt(1)))) * 2))

        lngTHCount = 1
        strKOKANSIKIBETU = "XML_ID=""PCST20"" XML_File="    'XMLファイルの交換識別部品を設定

        For lngI_AR = 0 To UBound(arr)
            strData = arr(lngI_AR)
            If Left(LTrim(strData), 1) = "2" Then
                strColumn1 = CCA_Split(strData, 2)
                If strColumn1 = E751 Then
                    strColumn2 = CCA_Split(strData, 3)
                    If strColumn2 = J611 Then
                        strColumn9 = CCA_GetItem(strData, 9, True)
                        If strColumn9 = C1701 Then
                            strColumn6 = CCA_Split(strData, 4)
                            ' A new "01" row closes the pending group before the header lookup
                            ' below, because PCST20_F_D02 writes that group under the current
                            ' g_strHead.
                            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strColumn6 = "01" Then Call Change()

                            If strColumn6 = "01" Then
                                Dim strColumn5 = CCA_Split(strData, 5)
                                ' Every "01" row repeats the header lookup; only the first output
                                ' line gets the XML identification line, using the name
                                ' GetHeadInfo has just stored.
                                g_strHead = GetHeadInfo(strColumn1, strColumn2, strColumn5)
                                If g_lngInpuNW = 0 Then
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)

                                    g_strInputCsv(g_lngInpuNW) = strKOKANSIKIBETU & """" & g_strXmlNm & """"
                                    g_lngInpuNW = g_lngInpuNW + 1

                                End If

                                ' A missing header aborts the batch: all three buffers are dropped
                                ' and False is returned.
                                If IsNothing(g_strHead) = True Or g_strHead = "" Then
                                    g_strCsvD1 = Nothing
                                    g_strCsvD2 = Nothing
                                    g_strInputCsv = Nothing
                                    FuncPCST20 = False                           '存在しないとき処理を抜ける
                                    Exit Function
                                End If
                            End If

                            ' Rows of type "02" skip the header block and are only staged.
                            Call InSertDataToArr(strColumn6, CCA_ChangeLineFirst(strColumn6, strData))
                        End If
                    End If
                End If

            End If

        Next
        ' Closes the last group, which no following "01" row closed.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then Call Change()

        If CCA_RecordChanage(g_strInputCsv, 0, "PCST20") = False Then    'CCA_RecordChanageを呼び出す処理はプロジェクトにより異なる
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            FuncPCST20 = False
            Exit Function
        End If
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            FuncPCST20 = False                             'メソッドが失敗したとき
            Exit Function
        End If
        PrintLogPage("PCST20", g_strPCST20Nm, CStr(g_lngPageCount))

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        FuncPCST20 = True                                  '取得成功終了
        Exit Function
' Same cleanup as the failure paths, plus a critical message box and an error log entry.
Err_Renamed:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & CStr(Err.Number) & vbCrLf & _
        "Err.Description=" & Err.Description, vbOKOnly + MsgBoxStyle.Critical, "明細書印刷システムエラー")

        '例外が発生した時の処理
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCST20 = False

    End Function
    ''' <summary>
    ''' Writes the pending group, then moves each group start to the current end so the next group
    ''' begins after it. It also clears the ChangePage keys so the next group's first D2 line sets
    ''' them afresh.
    ''' </summary>
    Private Sub Change()
        Call PCST20_F_D02()

        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW

        g_lngInpuBG = g_lngInpuNW
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        lngTHCount = lngTHCount + 1
    End Sub
    ''' <summary>
    ''' Same lookup as in PCSR02, but passes "01" and C1701 as the last GetPageInfo arguments. It
    ''' stores g_strXmlNm and g_strPCST20Nm as side effects and returns Nothing when nothing is
    ''' found.
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strResult As String                         'SQL呼出し結果を格納する
        Dim strHead As String                           'ヘッダ部格納
        Dim strWareki As String                         '１和暦
        Dim strSql As String
        Dim strArView As String
        Dim strArWhr As String

        strWareki = CCA_GetWaNendo(CStr(Year(Now))) & CStr(Month(Now)) & "月" & CStr(Microsoft.VisualBasic.DateAndTime.Day(Now)) & "日作成"
        '作成日を設定
        strSql = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        strArView = strKOKANSIKIBETU
        strArWhr = strNYURYOKUSIKIBETU
        strResult = GetPageInfo(strSql, strArView, strArWhr, strTEKIYO, "01", C1701)  'ユニークな情報に絞る

        If IsNothing(strResult) = True Or strResult = "" Then   'メソッドの戻り値がNothingまたは空白のとき（データ未登録のとき）
            GetHeadInfo = Nothing
            Exit Function
        End If
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strResult, 1)) 'debug
        g_strPCST20Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strResult, 0))
        strHead = "H1,""" & g_strPCST20Nm _
            & """,""" & CCA_EditMojiForCSV_Proc1(strWareki) & """" 'debug

        GetHeadInfo = strHead
    End Function

    ''' <summary>
    ''' Stages a line by type, "01" to D1 and "02" to D2, growing the buffer when needed; other
    ''' types are dropped.
    ''' </summary>
    Private Sub InSertDataToArr(ByVal strPCST20_F_D01 As String, ByVal strText As String)
        Select Case strPCST20_F_D01
            Case "01"

                If UBound(g_strCsvD1) < g_lngD1NW Then ReDim Preserve g_strCsvD1(g_lngD1NW)
                g_strCsvD1(g_lngD1NW) = strText

                g_lngD1NW = g_lngD1NW + 1
            Case "02"

                If UBound(g_strCsvD2) < g_lngD2NW Then ReDim Preserve g_strCsvD2(g_lngD2NW)
                g_strCsvD2(g_lngD2NW) = strText

                g_lngD2NW = g_lngD2NW + 1

        End Select
    End Sub

    ''' <summary>
    ''' Lays out the current group in g_strInputCsv as one or more pages, then numbers their header
    ''' lines.
    ''' </summary>
    Private Sub PCST20_F_D02()

        Dim lngI As Integer
        Dim lngTOutpuNW As Integer
        Dim LngD02NW As Integer
        Dim B As Integer

        ' lngTOutpuNW counts this group's pages, LngD02NW its D2 lines already placed, and B the
        ' D2 lines on the current page.
        lngTOutpuNW = 0
        LngD02NW = 0
        B = 0

        ' Each pass writes one page: the header, every D1 line of the group, then D2 lines
        ' resuming after those already placed.
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngTOutpuNW = lngTOutpuNW + 1
            For lngI = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngI)
                g_lngInpuNW = g_lngInpuNW + 1
            Next lngI

            For lngI = g_lngD2BG + LngD02NW To g_lngD2NW - 1
                ' A D2 line joins the page while its keys match and fewer than 31 are on it, so a
                ' page holds at most 31. ChangePage runs for every line and stores new keys when
                ' it reports a change. A line with new keys therefore ends the page, then compares
                ' equal on the next pass and opens the new page.
                If ChangePage(g_strCsvD2(lngI)) = False And B < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngI)
                    g_lngInpuNW = g_lngInpuNW + 1
                    LngD02NW = LngD02NW + 1
                    B = B + 1
                ElseIf ChangePage(g_strCsvD2(lngI)) = True And B = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngI)
                    g_lngInpuNW = g_lngInpuNW + 1
                    LngD02NW = LngD02NW + 1
                    B = B + 1
                Else
                    B = 0
                    Exit For
                End If
            Next lngI

            ' Stops once every D2 line is placed, so a group without D2 lines still gets one page;
            ' otherwise a "T1" line separates pages.
            If LngD02NW = g_lngD2NW - g_lngD2BG Then Exit Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop


        ' After the pages, each D1 line is repeated with its first "D1" removed and "T1" prefixed,
        ' so "D1,abc" becomes "T1,abc".
        For lngI = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngI), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next lngI

        ' Appends the page total and each page's index to the group's header lines. For example,
        ' 40 D2 lines with equal keys give pages of 31 and 9, with headers ending ",2,1" and
        ' ",2,2". An XML_ID line in the range resets the index.
        Dim iPage As Integer = 1
        For lngI = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngI), 6) = "XML_ID" Then iPage = 1
            If Left(g_strInputCsv(lngI), 2) = "H1" Then
                g_strInputCsv(lngI) = g_strInputCsv(lngI) & "," & lngTOutpuNW & "," & iPage
                iPage = iPage + 1
            End If
        Next lngI

        g_lngPageCount = g_lngPageCount + lngTOutpuNW

    End Sub

    ''' <summary>
    ''' Compares fields 2 and 4 to 8 of a D2 line with the stored keys. When all stored keys are
    ''' empty, as after Change or a reset, it first adopts the line's fields and returns False. On
    ''' any difference it stores the new fields and returns True.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strColumn1 As String
        Dim strColumn2 As String
        Dim strColumn3 As String
        Dim strColumn4 As String
        Dim strColumn5 As String
        Dim strColumn6 As String

        strColumn1 = CCA_Split(strText, 2)
        strColumn2 = CCA_Split(strText, 4)
        strColumn3 = CCA_Split(strText, 5)
        strColumn4 = CCA_Split(strText, 6)
        strColumn5 = CCA_Split(strText, 7)
        strColumn6 = CCA_Split(strText, 8)

        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strColumn1
            g_strSabu = strColumn2
            g_strSi = strColumn3
            g_strSiye = strColumn4
            g_strSyou = strColumn5
            g_strNenGatu = strColumn6
        End If

        If strColumn1 <> g_strNyuRyoku Or strColumn2 <> g_strSabu Or strColumn3 <> g_strSi Or strColumn4 <> g_strSiye Or _
            strColumn5 <> g_strSyou Or strColumn6 <> g_strNenGatu Then
            ChangePage = True : g_strNyuRyoku = strColumn1 : g_strSabu = strColumn2 : g_strSi = strColumn3 : g_strSiye = strColumn4 : g_strSyou = strColumn5 : g_strNenGatu = strColumn6
        Else
            ChangePage = False
        End If

    End Function

    ''' <summary>
    ''' Resets only cursors, group starts and the page total; the ChangePage keys and names keep
    ''' their values until Change or PCST20InizialinfoP clears them.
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
    ''' Resets all module state, including buffers, names, counters and the ChangePage keys.
    ''' </summary>
    Public Sub PCST20InizialinfoP()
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
        g_strPCST20Nm = ""
    End Sub
End Module
