' Converts the input lines of one report kind into print-program CSV rows and appends them to the
' CSV file. FuncPCST29 filters matching title lines, stores "01" rows in the D1 buffer and "02"
' rows in the D2 buffer, and calls Change whenever a new "01" row arrives while rows are pending,
' and once more at the end. Change has PCST29_F_D02 lay out each group as pages, using ChangePage
' to break pages on key changes, and then moves the group start markers forward. Buffers, counters
' and break keys are module-level state shared by these routines. FuncPCST29 resets the counters
' through Inizialinfo, and PCST29InizialinfoP clears everything, break keys included.
Option Strict Off
Option Explicit On

Module PCST29
    ''' <summary>
    ''' These six key strings hold the break keys of the last D2 row seen by ChangePage, and when
    ''' all six are blank the next row seeds them. g_strHead holds the current H1 row and g_strXmlNm
    ''' holds the XML file name from the page lookup.
    ''' </summary>
    Private g_strNyuRyoku As String, g_strSabu As String, g_strSi As String, g_strSiye As String _
                , g_strSyou As String, g_strYousikiSyuBetu As String, g_strHead As String, g_strXmlNm As String
    ''' <summary>
    ''' Total pages over all groups in this run, passed to PrintLogPage.
    ''' </summary>
    Private g_lngPageCount As Integer
    Private g_strInputCsv() As String    '印刷用CSVデータ
    Private g_strCsvD1() As String        'D1データ
    Private g_strCsvD2() As String        'D2データ
    ''' <summary>
    ''' Next free output slot; g_lngInpuBG marks where the current group's output begins, so page
    ''' numbering touches only that group.
    ''' </summary>
    Private g_lngInpuNW As Integer      '印刷プログラム入力インデックス
    Private g_lngInpuBG As Integer      '印刷プログラム入力ページ開始変数
    ''' <summary>
    ''' In the D1 and D2 buffers, BG marks the first row of the unflushed group and NW the next free
    ''' slot, so NW greater than BG means rows are pending.
    ''' </summary>
    Private g_lngD1BG As Integer        'D1データ処理ページ開始
    Private g_lngD2BG As Integer        'D2データ処理ページ開始
    Private g_intD1NW As Integer        'D1データ入力インデックス
    Private g_intD2NW As Integer        'D2データ入力インデックス
    ''' <summary>
    ''' Set to 1 at the start of each run and advanced once per flushed group.
    ''' </summary>
    Private lngTHCount As Integer    'THIインデックス
    Private Const B731 As String = "B731"
    Private Const K611 As String = "K611"
    Private Const C0701 As String = "0701"
    Private g_strPCST29Nm As String
    '----------------------------------------------------------------------------------------------------------------------------
    '機能：（PCST29）出張報告／報告書を作成するのＣＳＶファイルへインポート処理
    '返り：True・・・正常終了、False・・・異常終了
    '----------------------------------------------------------------------------------------------------------------------------
    Public Function FuncPCST29(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        ' Any runtime error jumps to L0, which releases the buffers, reports the error and returns
        ' False.
        On Error GoTo L0

        Dim strLine As String, strXMLID As String, strKOKANSIKIBETU As String, strNYURYOKUSIKIBETU As String _
            , strMOJIRETUID As String, strTEKIYO As String, strTMP As String _
            , strPCST29_F_D01 As String _
            , strArr() As String, lngIdx As Integer

        '初期化
        Inizialinfo()
        'CSVファイル格納用変数の初期化ヲ行う
        strArr = Split(strArrMax, ",")
        ' strArrMax holds the initial sizes as "n1,n2"; e.g. "10,20" sizes D1 to 0..10, D2 to
        ' 0..20 and the output to 0..60. Every write still grows its array one slot at a time when
        ' the index passes the bound.
        ReDim g_strCsvD1(Val(strArr(0)))
        ReDim g_strCsvD2(Val(strArr(1)))
        ReDim g_strInputCsv(Val(CStr(Val(strArr(0)) + Val(strArr(1)))) * 2)
        lngTHCount = 1
        strXMLID = "XML_ID=""PCST29"" XML_File="

        '1行ずつ処理する
        For lngIdx = 0 To UBound(arr)
            strLine = arr(lngIdx)
            '表題行の場合
            If Left(LTrim(strLine), 1) = "2" Then
                strKOKANSIKIBETU = CCA_Split(strLine, 2)
                If strKOKANSIKIBETU = B731 Then
                    strNYURYOKUSIKIBETU = CCA_Split(strLine, 3)
                    If strNYURYOKUSIKIBETU = K611 Then
                        strMOJIRETUID = CCA_GetItem(strLine, 9, True)    '文字列ＩＤが 0701の場合、処理を行う
                        If strMOJIRETUID = C0701 Then
                            ' Field 4 is the record kind: "01" goes to D1 and starts a new group,
                            ' "02" goes to D2, and InSertDataToArr drops any other value.
                            strPCST29_F_D01 = CCA_Split(strLine, 4)
                            ' A new "01" row with rows still pending closes the previous group
                            ' first, so each group is laid out under its own header.
                            If (g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG) And strPCST29_F_D01 = "01" Then
                                Call Change()
                            End If
                            If strPCST29_F_D01 = "01" Then
                                strTEKIYO = CCA_Split(strLine, 5)
                                ' The header is rebuilt for each "01" row, which also refreshes
                                ' the XML file name and report name.
                                g_strHead = GetHeadInfo(strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO)
                                ' The XML_ID line is written only once, at output slot 0, ahead of
                                ' every group.
                                If g_lngInpuNW = 0 Then
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    g_strInputCsv(g_lngInpuNW) = strXMLID & """" & g_strXmlNm & """"   'XML_ID行、XML_File行を追加
                                    g_lngInpuNW = g_lngInpuNW + 1
                                End If
                                ' An empty header aborts the run, releasing the buffers and
                                ' returning False.
                                If IsNothing(g_strHead) = True Or g_strHead = "" Then FuncPCST29 = False : g_strCsvD1 = Nothing : g_strCsvD2 = Nothing : g_strInputCsv = Nothing : Exit Function
                            End If
                            'データをテーブルに格納する
                            Call InSertDataToArr(strPCST29_F_D01, CCA_ChangeLineFirst(strPCST29_F_D01, strLine))
                        End If
                    End If
                End If
            End If
        Next

        ' Flushes the last group, which no later "01" row would close.
        If g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG Then
            Call Change()
        End If

        '---------------------------------------------------------------------------------------------------------------------------------
        '資料３．出張報告．docx ．Ver0.4.xls 「様式２」シートを参照
        '書式様式コード項目を変更する
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCST29") Then FuncPCST29 = False : g_strCsvD1 = Nothing : g_strCsvD2 = Nothing : g_strInputCsv = Nothing : Exit Function

        'ＣＳＶファイルへインポートを行う
        If Not CCA_AppendCSV(g_strInputCsv, 0) Then FuncPCST29 = False : g_strCsvD1 = Nothing : g_strCsvD2 = Nothing : g_strInputCsv = Nothing : Exit Function
        ' Reached only when both CSV steps succeed; logs the report name with the page total
        ' summed over all groups.
        Call PrintLogPage("PCST29", g_strPCST29Nm, g_lngPageCount)

        '解放
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing

        '正常終了
        FuncPCST29 = True

        Exit Function

' Error exit: releases the buffers, shows the error number and text, logs it and returns False.
L0:
        '解放
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing

        MsgBox("NEL10E9999:例外。" & vbNewLine & "Err.Number=" & Err.Number & vbNewLine & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)

        FuncPCST29 = False
    End Function
    ''' <summary>
    ''' Flushes the pending group to output, then moves both buffer start markers and the output
    ''' start to the current ends. It also blanks the break keys, so the next group's first D2 row
    ''' seeds them instead of forcing a page break.
    ''' </summary>
    Private Sub Change()

        PCST29_F_D02()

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
    ''' <summary>
    ''' Builds the group's H1 row from the report name and a creation date of era year, month and
    ''' day taken from the clock. PCST29_F_D02 appends the page total and page number later.
    ''' </summary>
    Private Function GetHeadInfo(strKOKANSIKIBETU As String, strNYURYOKUSIKIBETU As String, strTEKIYO As String) As String
        Dim strTMP As String, strHead() As String, strPageKey As String, strPageInfo As String
        ReDim strHead(4)
        strHead(0) = CCA_GetWaNendo(Year(Now()))
        strHead(1) = Month(Now())
        strHead(2) = "月"
        strHead(3) = Day(Now())
        strHead(4) = "日作成"
        strTMP = Join(strHead, "")
        strPageKey = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        ' The lookup returns the report name in field 0 and the XML file name in field 1, and both
        ' are kept in module fields.
        strPageInfo = GetPageInfo(strPageKey, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0701)
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInfo, 1))
        g_strPCST29Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInfo, 0))
        GetHeadInfo = "H1" & "," & """" & g_strPCST29Nm & """,""" & CCA_EditMojiForCSV_Proc1(strTMP) & """"
    End Function
    ''' <summary>
    ''' Adds a row to the D1 or D2 buffer by record kind, growing the array by one slot when it is
    ''' full; any other kind is ignored.
    ''' </summary>
    Private Sub InSertDataToArr(strPCST29_F_D01 As String, strText As String)
        Select Case strPCST29_F_D01
            Case "01"
                If UBound(g_strCsvD1) < g_intD1NW Then ReDim Preserve g_strCsvD1(g_intD1NW)
                g_strCsvD1(g_intD1NW) = strText
                g_intD1NW = g_intD1NW + 1
            Case "02"
                If UBound(g_strCsvD2) < g_intD2NW Then ReDim Preserve g_strCsvD2(g_intD2NW)
                g_strCsvD2(g_intD2NW) = strText
                g_intD2NW = g_intD2NW + 1
        End Select
    End Sub
    ''' <summary>
    ''' Lays out the pending group as pages, each with the H1 header, every D1 row of the group,
    ''' then D2 rows resuming after the L1 rows already placed. Pages are separated by a "T1" line.
    ''' Afterwards each D1 row is written again as a T1 row, and the group's H1 rows receive the
    ''' total pages and page number.
    ''' </summary>
    Private Sub PCST29_F_D02()
        Dim lngIdx As Integer, lngPageNo As Integer, strMOJIRETUID As String, strPMDCODEUMU As String
        Dim L1 As Integer, L2 As Integer, L4 As Integer
        Dim l3 As Integer, l5 As Integer

        ' L2 counts the pages of this group.
        L2 = 0

        'データ項目名="D1"までの項目を処理する
        '印刷プログラム入力の設定を行う
        L1 = 0
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            L2 = L2 + 1

            For lngIdx = g_lngD1BG To g_intD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngIdx)
                g_lngInpuNW = g_lngInpuNW + 1
            Next lngIdx

            ' A D2 row goes on the page while its keys match the previous row and fewer than 31
            ' rows are on it (l3). A key change or a 32nd row ends the page without consuming the
            ' row, so that row opens the next page. And does not short-circuit, so ChangePage runs
            ' in the first test even on a full page.
            For lngIdx = g_lngD2BG + L1 To g_intD2NW - 1
                '新赤１の判定による制御
                If ChangePage(g_strCsvD2(lngIdx)) = False And l3 < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngIdx)
                    g_lngInpuNW = g_lngInpuNW + 1
                    L1 = L1 + 1
                    l3 = l3 + 1
                ElseIf ChangePage(g_strCsvD2(lngIdx)) = True And l3 = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngIdx)
                    g_lngInpuNW = g_lngInpuNW + 1
                    L1 = L1 + 1
                    l3 = l3 + 1
                Else
                    l3 = 0
                    Exit For
                End If
            Next lngIdx
            ' Stops once all D2 rows of the group are placed; with no D2 rows this ends after a
            ' single page.
            If L1 = g_intD2NW - g_lngD2BG Then Exit Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop

        '【３】

        For lngIdx = g_lngD1BG To g_intD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            ' Only the first "D1" is replaced, so "D1,x" becomes "T1,x".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngIdx), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        '・D1～D2を処理する
        lngPageNo = 1
        ' Numbers only this group's H1 rows, and an XML_ID line restarts the count; e.g. three
        ' pages give ",3,1", ",3,2" and ",3,3".
        For lngIdx = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngIdx), 6) = "XML_ID" Then lngPageNo = 1
            If Left(g_strInputCsv(lngIdx), 2) = "H1" Then
                g_strInputCsv(lngIdx) = g_strInputCsv(lngIdx) & "," & L2 & "," & lngPageNo
                lngPageNo = lngPageNo + 1
            End If
        Next
        g_lngPageCount = g_lngPageCount + L2
    End Sub
    ''' <summary>
    ''' Compares fields 2, 4, 5, 6, 7 and 8 of a D2 row with the stored keys, and when any differ it
    ''' stores the row's values and returns True. When all stored keys are blank the row seeds them
    ''' first, so the first row after a flush returns False.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strNyuRyokuData As String _
               , strS1 As String _
               , strCCA01 As String, strCCA02 As String, strCCA03 As String _
               , strCCA04 As String, strCCA05 As String _
               , strSi As String _
               , strCCA06 As String _
               , strCCA07 As String _
               , strCCA08 As String _
               , strYousikiSyuBetu As String _
               , strSabu As String

        strNyuRyokuData = CCA_Split(strText, 2)
        strSabu = CCA_Split(strText, 4)
        strCCA03 = CCA_Split(strText, 5)

        strSi = CCA_Split(strText, 6)
        strCCA05 = CCA_Split(strText, 7)
        strCCA06 = CCA_Split(strText, 8)

        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strYousikiSyuBetu = "" Then
            g_strNyuRyoku = strNyuRyokuData
            g_strSabu = strSabu
            g_strSi = strCCA03

            g_strSiye = strSi
            g_strSyou = strCCA05
            g_strYousikiSyuBetu = strCCA06
        End If

        If strNyuRyokuData <> g_strNyuRyoku Or strSabu <> g_strSabu Or strCCA03 <> g_strSi _
            Or strSi <> g_strSiye Or strCCA05 <> g_strSyou _
            Or strCCA06 <> g_strYousikiSyuBetu Then
            ChangePage = True
            g_strNyuRyoku = strNyuRyokuData
            g_strSabu = strSabu
            g_strSi = strCCA03
            g_strSiye = strSi
            g_strSyou = strCCA05
            g_strYousikiSyuBetu = strCCA06
        Else
            ChangePage = False
        End If

    End Function
    ''' <summary>
    ''' Resets only the per-run counters and page total; break keys and header strings are not reset
    ''' here.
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
    ''' Public full reset of every module-level value, including break keys, header, file and report
    ''' names, and the buffers.
    ''' </summary>
    Public Sub PCST29InizialinfoP()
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
        g_strPCST29Nm = ""
    End Sub
End Module
