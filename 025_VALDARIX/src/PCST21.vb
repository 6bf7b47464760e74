' Turns preview detail lines into a paginated CSV record list for report PCST21. FuncPCST21
' filters the lines by exchange, input and summary codes. It stages data-category 01 rows in a
' first table and 02 rows in a second table. Each 01 row that arrives after staged rows calls
' Change, which has PCST21_F_D02 write pages for the block just closed. The module fields hold
' these tables, their write and block-start positions, and the six grouping keys that ChangePage
' compares. The finished list goes through CCA_RecordChanage and CCA_AppendCSV, and the page total
' is logged.
Option Strict Off
Option Explicit On

Imports VALDARIX.VALDARIX_COMFUNC
Imports VALDARIX.VALDARIX_LOG

Module PCST21
    ''' <summary>
    ''' The six key values that ChangePage compares between consecutive second-table rows; all empty
    ''' means no key is held yet, and Change clears them at each block boundary.
    ''' </summary>
    Dim g_strNyuRyoku As String
    Dim g_strSabu As String
    Dim g_strSi As String
    Dim g_strSiye As String
    Dim g_strSyou As String
    Dim g_strYousikiSyuBetu As String
    ''' <summary>
    ''' Header line H1 of the current block, written at the top of every page of that block.
    ''' </summary>
    Dim g_strHead As String
    Dim g_strXmlNm As String
    ''' <summary>
    ''' Pages written so far in this run; PCST21_F_D02 adds to it and FuncPCST21 logs it at the end.
    ''' </summary>
    Dim g_lngPageCount As Integer

    ''' <summary>
    ''' Output lines in final order; first- and second-table rows wait in the next two arrays until
    ''' their block is paginated.
    ''' </summary>
    Dim g_strInputCsv() As String
    Dim g_strCsvD1() As String
    Dim g_strCsvD2() As String
    ''' <summary>
    ''' Each NW value is the next free index of its array and each BG value is where the block not
    ''' yet paginated starts, so NW minus BG is the pending row count.
    ''' </summary>
    Dim g_lngInpuNW As Integer
    Dim g_lngInpuBG As Integer
    Dim g_lngD1BG As Integer
    Dim g_lngD2BG As Integer
    Dim g_intD1NW As Integer
    Dim g_intD2NW As Integer
    ''' <summary>
    ''' Block counter, set to 1 by FuncPCST21 and raised by Change.
    ''' </summary>
    Dim lngTHCount As Integer
    ''' <summary>
    ''' Only lines whose exchange id, input id and summary category equal these values are
    ''' processed.
    ''' </summary>
    Private Const B731 As String = "B731"
    Private Const K611 As String = "K611"
    Private Const C0101 As String = "0101"

    Private g_strPcst21Nm As String

    ''' <summary>
    ''' 業務実行ロジックの中心的役割を担う関数
    ''' </summary>
    ''' <param name="arr">プレビューした明細行配列</param>
    ''' <returns>正常終了時:true</returns>
    Function FuncPCST21(ByVal arr As String(), ByVal strArrMax As String) As Boolean

        On Error GoTo DefaultErrorHandler

        '初期化処理
        Dim strBuff As String       'テンポラリ変数

        Dim lngLine As Integer
        Dim strWk As String         'ワークエリア文字列
        Inizialinfo()
        Dim strTempNo As String

        Dim KOKANSIKIBETU As String
        Dim NYURYOKUSIKIBETU As String
        Dim strBetu As String
        Dim strTekiyou As String



        ' strArrMax holds two row estimates separated by a comma; "10,40" gives 11 and 41 slots
        ' and an output array of 101 slots, and every write grows its array one slot at a time
        ' when an estimate is short.
        ReDim g_strCsvD1(CInt(Val(Split(strArrMax, ",", -1)(0))))
        ReDim g_strCsvD2(CInt(Val(Split(strArrMax, ",", -1)(1))))
        ReDim g_strInputCsv(CInt((Val(Split(strArrMax, ",", -1)(0)) + Val(Split(strArrMax, ",", -1)(1))) * 2))
        lngTHCount = 1
        strTempNo = "XML_ID=""PCST21"" XML_File="

        lngLine = 0
        For lngLine = 0 To UBound(arr)

            'lngLineの行を読み込む
            strWk = arr(lngLine)

            '----< 0.ヘッダ項目行 >--------------------------------------------------------------
            If Left(LTrim(strWk), 1) <> "2" Then
                Continue For
            End If


            '----< 1.種別情報 >-----------------------------------------------------------------
            '交換識別
            strBuff = CCA_Split(strWk, 2)
            If Not (strBuff = B731) Then
                Continue For
            Else
                KOKANSIKIBETU = strBuff
            End If
            'Ｗ入力識別
            strBuff = CCA_Split(strWk, 3)
            If Not (strBuff = K611) Then
                Continue For
            Else
                NYURYOKUSIKIBETU = strBuff
            End If

            'Ｗ摘要情報区分
            '^指定された摘要区分を取得選択
            strBuff = CCA_GetItem(strWk, 9, True)
            If Not (strBuff = C0101) Then
                Continue For
            Else
                strBetu = strBuff
            End If

            '-データ区分読み飛ばし
            strBuff = CCA_Split(strWk, 4)
            ' A category 01 row opens a new block, so rows pending from the previous block are
            ' paginated while the old header is still in g_strHead.
            If (g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG) And strBuff = "01" Then
                Call Change()
            End If

            '-データ区分（< 2 >データブロ－ク）が<01>
            If strBuff = "01" Then
                'データ区分<01>のときにはヘッダ項目行を作る
                strTekiyou = CCA_Split(strWk, 5)
                g_strHead = GetHeadInfo(KOKANSIKIBETU, NYURYOKUSIKIBETU, strTekiyou)

                ' The XML_ID line is written once, at index 0, and only after GetHeadInfo because
                ' that call sets g_strXmlNm.
                If g_lngInpuNW = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = strTempNo & """" & g_strXmlNm & """"
                    g_lngInpuNW = g_lngInpuNW + 1
                End If
                ' An empty header fails the whole run and drops all staged output.
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    FuncPCST21 = False
                    g_strCsvD1 = Nothing
                    g_strCsvD2 = Nothing
                    g_strInputCsv = Nothing
                    Exit Function
                End If

            End If

            '----< 1.情報データ区分 >--------------------------------------------------------
            '明細行をデータ区分ごとの配列に格納する
            Call InSertDataToArr(strBuff, CCA_ChangeLineFirst(strBuff, strWk))
        Next lngLine

        ' Paginates the last block, which no later 01 row closed.
        If (g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG) Then
            Call Change()
        End If

        ' If either step fails, the function returns False and no page count is logged.
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCST21") Then
            FuncPCST21 = False
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If

        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            FuncPCST21 = False
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If
        PrintLogPage("PCST21", g_strPcst21Nm, g_lngPageCount)
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        Return True

' On any runtime error the arrays are released, the error is shown and logged, and False is
' returned.
DefaultErrorHandler:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf _
               & "Err.Number=" & Err.Number & vbCrLf _
               & "Err.Description=" & Err.Description, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)

        Return False

    End Function
    '作成内容１番目の表と２番目の表ともに行数を超える場合
    Private Sub Change()
        ' PCST21_F_D02 must run before the BG values move, since it reads the block between BG and
        ' NW. The keys are cleared afterwards so the next block's first row starts a fresh group.
        Call PCST21_F_D02()
        g_lngD1BG = g_intD1NW
        g_lngD2BG = g_intD2NW
        g_lngInpuBG = g_lngInpuNW
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strYousikiSyuBetu = ""
        lngTHCount = lngTHCount + 1
    End Sub

    '----------------<機能>--------------------------------------------------------------------
    'XMLファイル名を取得して
    'ヘッダ項目行の文字列を作り、戻り値として返す。

    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, _
                                 ByVal strNYURYOKUSIKIBETU As String, _
                                 ByVal strTEKIYO As String) As String

        Dim strWk(4) As String        'ワークエリア文字列
        Dim strDay As String
        Dim strHeader As String

        Dim strDBXmlNm As String
        Dim strKFName As String

        'ヘッダ項目行を作成
        strWk(0) = VALDARIX_COMFUNC.CCA_GetWaNendo(Year(Now))      '和年
        strWk(1) = Month(Now)                                   '月
        strWk(2) = "月"
        strWk(3) = Day(Now)                                     '日
        strWk(4) = "日作成"

        strDay = String.Concat(strWk)                           '作成日付
        strDBXmlNm = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        ' Field 1 of the result becomes the XML file name and field 0 the report name; both are
        ' kept in module fields for FuncPCST21 and PrintLogPage.
        strKFName = GetPageInfo(strDBXmlNm, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0101)
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strKFName, 1))
        g_strPcst21Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strKFName, 0))

        ' PCST21_F_D02 later appends the page total and sequence number to this line.
        strHeader = "H1,""" & g_strPcst21Nm & """,""" & CCA_EditMojiForCSV_Proc1(strDay) & """"


        GetHeadInfo = strHeader

    End Function
    Private Sub InSertDataToArr(ByVal strPCST21_F_D01 As String, ByVal strText As String)
        ' Only categories 01 and 02 are stored; each NW value serves as both write index and row
        ' count.
        Select Case strPCST21_F_D01
            Case "01"
                If (UBound(g_strCsvD1) < g_intD1NW) Then
                    ReDim Preserve g_strCsvD1(g_intD1NW)
                End If
                g_strCsvD1(g_intD1NW) = strText
                g_intD1NW += 1
            Case "02"
                If (UBound(g_strCsvD2) < g_intD2NW) Then
                    ReDim Preserve g_strCsvD2(g_intD2NW)
                End If
                g_strCsvD2(g_intD2NW) = strText
                g_intD2NW += 1
        End Select
    End Sub
    Private Sub PCST21_F_D02()
        Dim lngIchi As Integer
        Dim lngD2Count As Integer
        Dim lngSyu As Integer
        Dim lngLine As Integer
        Dim intPage As Integer
        Dim lngPageLine As Integer
        Dim i As Integer
        ' Each pass of the Do loop writes one page: the header, every first-table row of the
        ' block, then as many second-table rows as fit.
        intPage = 0
        lngD2Count = 0
        Do
            If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW += 1
            intPage += 1

            For lngLine = g_lngD1BG To g_intD1NW - 1
                If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngLine)
                g_lngInpuNW += 1
            Next
            ' Resumes after the second-table rows already placed on earlier pages, counted in
            ' lngD2Count.
            For lngLine = g_lngD2BG + lngD2Count To g_intD2NW - 1
                ' And does not short-circuit, so ChangePage runs in each condition. When it
                ' reports a change it stores that row's keys. A row is written while its keys
                ' match and the page holds fewer than 31 second-table rows. A key change or the
                ' 31-row limit ends the page with the row unwritten, and the next page retries it,
                ' now matching.
                If (Not ChangePage(g_strCsvD2(lngLine)) And lngPageLine < 31) Then
                    If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngLine)
                    g_lngInpuNW += 1
                    lngD2Count += 1
                    lngPageLine += 1

                ElseIf (ChangePage(g_strCsvD2(lngLine)) And lngPageLine = 0) Then

                    If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngLine)
                    g_lngInpuNW += 1
                    lngD2Count += 1
                    lngPageLine += 1

                Else
                    ' Restarts the per-page row count; the unwritten row opens the next page.
                    lngPageLine = 0

                    Exit For


                End If
            Next
            ' Stops once every second-table row of the block is placed, so an empty second table
            ' yields one page; otherwise a "T1" line separates pages.
            If (lngD2Count = g_intD2NW - g_lngD2BG) Then
                Exit Do
            End If
            If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW += 1

        Loop

        ' Trailer: every first-table row again, with its first "D1" replaced, so "D1,abc" becomes
        ' "T1,abc".
        For lngIchi = g_lngD1BG To g_intD1NW - 1

            If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" + Replace(g_strCsvD1(lngIchi), "D1", "", 1, 1)
            g_lngInpuNW += 1

        Next
        lngSyu = 1
        ' Appends the block's page total and a running sequence to each header, so three pages
        ' give ",3,1", ",3,2" and ",3,3". The XML_ID line, inside the range only for the first
        ' block, restarts the sequence.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                lngSyu = 1
            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) + "," + CStr(intPage) + "," + CStr(lngSyu)
                lngSyu += 1
            End If
        Next
        g_lngPageCount += intPage
    End Sub
    ''' <summary>
    ''' Reports True when any of fields 2 and 4 through 8 differ from the stored keys, and then
    ''' stores the new values.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean

        Dim strNyuRyoku As String
        Dim strSabu As String
        Dim strSi As String
        Dim strSiyeu As String
        Dim strSyou As String
        Dim strYousikiSyuBetu As String

        strNyuRyoku = CCA_Split(strText, 2)
        strSabu = CCA_Split(strText, 4)
        strSi = CCA_Split(strText, 5)
        strSiyeu = CCA_Split(strText, 6)
        strSyou = CCA_Split(strText, 7)
        strYousikiSyuBetu = CCA_Split(strText, 8)
        ' With no key held, the row's values are adopted, so the first row of a group reports no
        ' change.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strYousikiSyuBetu = "" Then
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiyeu
            g_strSyou = strSyou
            g_strYousikiSyuBetu = strYousikiSyuBetu
        End If
        If strNyuRyoku <> g_strNyuRyoku Or strSabu <> g_strSabu Or strSi <> g_strSi Or strSiyeu <> g_strSiye Or strSyou <> g_strSyou Or strYousikiSyuBetu <> g_strYousikiSyuBetu Then
            ChangePage = True

            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiyeu
            g_strSyou = strSyou
            g_strYousikiSyuBetu = strYousikiSyuBetu
        Else
            ChangePage = False
        End If
    End Function
    ''' <summary>
    ''' Resets only positions and page count; arrays, keys and header are left as they are.
    ''' </summary>
    Private Sub Inizialinfo()

        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_intD1NW = 0
        g_intD2NW = 0
        g_lngPageCount = 0
    End Sub
    ''' <summary>
    ''' Publicな変数の初期化処理
    ''' </summary>
    Sub PCST21InizialinfoP()
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strYousikiSyuBetu = ""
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
        g_intD1NW = 0
        g_intD2NW = 0
        lngTHCount = 0
        g_strPcst21Nm = ""

    End Sub


End Module
