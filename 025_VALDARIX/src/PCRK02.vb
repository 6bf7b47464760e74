' Converts fixed-record input lines into CSV rows for the multi-child user-charge cap management
' result sheet, keeping rows in module-level arrays that every routine here shares. FuncPCRK02
' filters the lines and sends kind "01" rows to the D1 table and kind "02" rows to the D2 table.
' When a group is finished, it passes the group through Change, and Change calls PCRK02_F_D02 to
' lay the group out as pages in the output table. A group ends when the next "01" row arrives or
' the input runs out. The header that GetHeadInfo builds for a group must still be in g_strHead
' when that group is flushed. The output table is then split, appended to CSV, and its page total
' is logged.
Option Strict Off
Option Explicit On
Module PCRK02
    '変数定義

    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSyou As String
    ''' <summary>
    ''' Header row of the current group, written at the top of every page of that group.
    ''' </summary>
    Private g_strHead As String

    'INPUTデータテーブル
    Private g_strInputCsv() As String
    'D1テーブル
    Private g_strCsvD1() As String
    'D2テーブル
    Private g_strCsvD2() As String

    ''' <summary>
    ''' The NW counters give the next free index in each table. The BG counters mark where the
    ''' unflushed group starts, so the range BG to NW-1 is the group still being built.
    ''' </summary>
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer

    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer

    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer


    ''' <summary>
    ''' XML file name taken from field 1 of the page info in GetHeadInfo. Only the value present at
    ''' the first header is written into the XML_ID row.
    ''' </summary>
    Private strXMLNM As String

    ''' <summary>
    ''' Set once the XML_ID row is written, so one call writes at most one such row.
    ''' </summary>
    Private boolFlg As Boolean

    ''' <summary>
    ''' Pages written in this call, summed over all groups and passed to PrintLogPage.
    ''' </summary>
    Private g_lngPageCount As Integer


    ''' <summary>
    ''' Accepted values of record field 2 (E751, B731) and field 3 (J421, K421). Lines with any
    ''' other values are skipped.
    ''' </summary>
    Private Const E751 = "E751" '334*****の様式番号
    Private Const B731 = "B731" '333*****の様式番号
    Private Const J421 = "J421" '33*********の様式番号
    Private Const K421 = "K421" '43*********の様式番号

    Private Const REPORTNM As String = "利用者負担額上限額管理結果票（複数児童）"
    Private Const SYSTEMNM As String = "明細書印刷システム"
    '*******************************************************************************
    ' 機能      : ＣＳＶファイルへインポート処理(利用者負担額上限額管理結果票（複数児童）)
    '
    ' 返り値    : True - 成功、False - 失敗
    '
    ' 機能説明  : 利用者負担額上限額管理結果票（複数児童）を生成する
    '
    ' 備考      : 
    '*******************************************************************************
    Private Const REPORTID = "PCRK02"
    ''' <summary>
    ''' Returns True only when both CCA_RecordChanage and CCA_AppendCSV succeed. Every exit sets the
    ''' three tables to Nothing. The comparison keys, g_strHead and strXMLNM are not cleared here;
    ''' PCRK02InizialinfoP clears them.
    ''' </summary>
    Public Function FuncPCRK02(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        ' Any runtime error jumps to err_exit, which clears the tables, shows the error number and
        ' text, logs the error and returns False.
        On Error GoTo err_exit
        Dim lngArrMax() As String
        Dim strText As String
        Dim i As Integer
        '様式種別
        Dim strKokanSikibetu As String
        Dim strNyuryokuSikibetu As String
        '項目種別
        Dim strPCRK02_F_D01 As String
        Dim strNW_XMLNM As String

        ' Resets counters, the XML flag and the page total, but not the key strings, the header or
        ' the XML name.
        Call Inizialinfo()

        'ＣＳＶファイルへインポート処理
        lngArrMax = Split(strArrMax, ",")
        ' strArrMax must hold at least two comma-separated counts; with fewer, lngArrMax(1) raises
        ' an error. For example, "10,30" gives D1 indexes 0..10, D2 indexes 0..30 and output
        ' indexes 0..80, which is twice their sum. All three tables grow one slot at a time once
        ' these bounds are passed.
        ReDim g_strCsvD1(CInt(Val(lngArrMax(0))))
        ReDim g_strCsvD2(CInt(Val(lngArrMax(1))))
        ReDim g_strInputCsv(CInt(Val(CStr(Val(lngArrMax(0)) + Val(lngArrMax(1)))) * 2))

        'ヘッダー
        strNW_XMLNM = "XML_ID=" & """" & REPORTID & """" & " " & _
                      "XML_File=" & """"

        For i = 0 To UBound(arr)

            strText = arr(i)
            ' Only lines whose first non-blank character is "2" are treated as data records.
            If Left(LTrim(strText), 1) <> "2" Then
                Continue For
            End If

            '[帳票制御情報]
            'データ区分・様式番号
            strKokanSikibetu = CCA_Split(strText, 2)
            If (strKokanSikibetu) <> E751 And (strKokanSikibetu) <> B731 Then
                Continue For
            End If

            'データ区分・様式番号
            strNyuryokuSikibetu = CCA_Split(strText, 3)
            ' 334 or 436 以外の時
            If (strNyuryokuSikibetu <> J421 And strNyuryokuSikibetu <> K421) Then
                Continue For
            End If

            '項目種別
            strPCRK02_F_D01 = CCA_Split(strText, 4)
            '項目種別
            If ((g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG)) And strPCRK02_F_D01 = "01" Then
                ' A new "01" row closes the previous group. Flushing here, before GetHeadInfo
                ' replaces g_strHead, gives the previous group's pages their own header. Since any
                ' pending row triggers this, a group holds at most one D1 row.
                Call Change()
            End If
            If (strPCRK02_F_D01 = "01") Then
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                Dim strSI As String
                ' Field 5 of the "01" row is passed through GetHeadInfo to GetPageInfo.
                strSI = CCA_Split(strText, 5)
                g_strHead = GetHeadInfo(strKokanSikibetu, strNyuryokuSikibetu, strSI)
                ' An empty header means the page-info lookup returned nothing. The whole call then
                ' fails with the tables cleared, and no CSV is appended.
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    FuncPCRK02 = False

                    g_strCsvD1 = Nothing
                    g_strCsvD2 = Nothing
                    g_strInputCsv = Nothing
                    Exit Function
                End If
                ' Writes the XML_ID row before the first page, in the form XML_ID="PCRK02"
                ' XML_File="name".
                If Not boolFlg Then
                    g_strInputCsv(g_lngInpuNW) = strNW_XMLNM & strXMLNM & """"
                    g_lngInpuNW += 1
                    boolFlg = True
                End If
            End If

            '年度と和暦の編集
            strText = CCA_ChangeLineFirst(strPCRK02_F_D01, strText)

            ' Rows of kinds other than "01" and "02" are edited but not stored.
            Call InSertDataToArr(strPCRK02_F_D01, strText)

        Next i

        ' Flushes the last group, since no later "01" row exists to close it.
        If ((g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG)) Then
            Call Change()
        End If

        'レコード分割
        If (CCA_RecordChanage(g_strInputCsv, 0, REPORTID)) = False Then
            FuncPCRK02 = False

            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If

        'CSV出力処理()
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            FuncPCRK02 = False

            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If
        ' The page total was summed by PCRK02_F_D02 over all flushed groups.
        Call PrintLogPage(REPORTID, REPORTNM, g_lngPageCount)

        FuncPCRK02 = True

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing

        Exit Function

        'エラー時の処理

err_exit:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing

        MsgBox("NEL10E9999:例外。" & Chr(13) & Chr(10) & "Err.Number=" & Err.Number & Chr(13) & Chr(10) & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, SYSTEMNM & "エラー")

        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)

        FuncPCRK02 = False

    End Function

    '*******************************************************************************
    ' 機能      : ビジネス処理
    '
    ' 補足説明  : None
    '
    ' 機能説明  : None
    '
    ' 備考      : None
    '*******************************************************************************
    Private Sub Change()

        ' PCRK02_F_D02 reads the BG..NW ranges, so the BG marks may only move forward after it
        ' runs; moving them first would make the group empty.
        Call PCRK02_F_D02()
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW

        ' Clearing the keys makes ChangePage take the next group's first D2 row as its starting
        ' keys rather than treating it as a change.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSyou = ""

    End Sub
    '*******************************************************************************
    ' 機能      : ヘッダー部の編集を行う
    '
    ' 補足説明  : None
    '
    ' 機能説明  : None
    '
    ' 備考      : None
    '*******************************************************************************
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strRet As String() = New String(4) {}
        Dim strTempCSV As String
        Dim strGENGO As String
        Dim strTKYKNO As String
        Dim strCreateTime As String

        Dim strTempCSVM As String

        ' The creation date text is the era year from CCA_GetWaNendo for the current year, then
        ' month, "月", day and "日作成", without padding.
        strCreateTime = CStr(Year(Now)) '作成日時の元号に変換
        strRet(0) = CCA_GetWaNendo(strCreateTime)
        strRet(1) = CStr(Month(Now))
        strRet(2) = "月"
        strRet(3) = CStr(Day(Now))
        strRet(4) = "日作成"

        strGENGO = String.Concat(strRet)
        strTempCSVM = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE,VALDARIX_02_ChangeField1"
        ' Looks up the report name, XML file and one more field for this form pair and field 5,
        ' with kind "01".
        strTempCSV = GetPageInfo(strTempCSVM, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", "")
        If IsNothing(strTempCSV) Or strTempCSV = "" Then
            Return Nothing
        End If

        ' Field 1 is stored in strXMLNM, which FuncPCRK02 reads afterwards for the XML_ID row.
        ' Field 3 becomes the last header column.
        strXMLNM = CCA_EditMojiForCSV_Proc1(CCA_Split(strTempCSV, 1))
        strTKYKNO = CCA_EditMojiForCSV_Proc1(CCA_Split(strTempCSV, 3))
        strTempCSV = CCA_EditMojiForCSV_Proc1(CCA_Split(strTempCSV, 0))

        ' The result has the shape H1,"report name","date","field 3". PCRK02_F_D02 later appends
        ' the page total and page number.
        GetHeadInfo = "H1," + """" + strTempCSV + """" + "," + """" + CCA_EditMojiForCSV_Proc1(strGENGO) + """" + ",""" + strTKYKNO + """"

    End Function

    '*******************************************************************************
    ' 機能      : データ追加処理
    '
    ' 返り値    : なし
    '
    ' 機能説明  : 各種テーブルへレコードを追加する。
    '
    ' 備考      : 
    '*******************************************************************************

    Private Sub InSertDataToArr(ByVal strPCRK02_F_D01 As String, ByVal strText As String)


        ' Kind "01" goes to D1 and kind "02" goes to D2; other kinds are ignored.
        Select Case strPCRK02_F_D01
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
        End Select
    End Sub

    ''' <summary>
    ''' Writes the current group as pages: header, the group's D1 rows, then up to 15 D2 rows. "T1"
    ''' separates pages, and after the last page the D1 rows are written again as "T1" rows. For
    ''' example, 20 D2 rows with equal keys give pages of 15 and 5, so lngPageCnt is 2.
    ''' </summary>
    Private Sub PCRK02_F_D02()
        Dim i As Integer
        Dim cnt As Integer
        ' lJCount counts the D2 rows written so far, so each page resumes at g_lngD2BG + lJCount.
        ' D2_NowID counts the rows on the current page and starts at the Integer default of 0.
        Dim D2_NowID As Integer
        Dim lJCount As Integer
        Dim lngPageCnt As Integer

        cnt = 0
        lngPageCnt = 0
        lJCount = 0

        'ヘッダー出力
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngPageCnt = lngPageCnt + 1

            For i = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            For i = g_lngD2BG + lJCount To g_lngD2NW - 1
                ' And evaluates both sides, so ChangePage runs, and may update the stored keys,
                ' for every row tested. A row is written while its keys match and fewer than 15
                ' rows are on the page. Otherwise the page closes with D2_NowID reset, and the
                ' same row is tried first on the next page, where its keys now match.
                If Not (ChangePage(g_strCsvD2(i))) And Not (D2_NowID >= 15) Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lJCount = lJCount + 1
                    D2_NowID = D2_NowID + 1
                Else
                    If (ChangePage(g_strCsvD2(i))) And (D2_NowID = 0) Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                        g_lngInpuNW = g_lngInpuNW + 1
                        lJCount = lJCount + 1
                        D2_NowID = D2_NowID + 1
                    Else
                        D2_NowID = 0
                        Exit For
                    End If
                End If
            Next

            ' The loop ends once every D2 row of the group is written, so a group with no D2 rows
            ' yields one page. Otherwise "T1" closes the page and another page begins.
            If lJCount = g_lngD2NW - g_lngD2BG Then
                Exit Do
            End If
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop

        For i = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' Only the first "D1" is removed, so "D1,x" becomes "T1,x".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        'ページ付

        Dim lngPage As Integer = 1
        ' Numbers pages only within this group, starting at g_lngInpuBG. Each H1 row gets
        ' ",total,number", for example ",2,1" and ",2,2" for two pages. An XML_ID row restarts the
        ' numbering at 1.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                lngPage = 1
            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & CStr(lngPageCnt) & "," & CStr(lngPage)
                lngPage = lngPage + 1
            End If
        Next
        ' lngPageCnt counts pages written for this group. The run total goes to the log.
        g_lngPageCount = g_lngPageCount + lngPageCnt
    End Sub


    '*******************************************************************************
    ' 機能      : 対象キーチェック
    '
    ' 返り値    : True - 改ページ、False - 継続
    '
    ' 機能説明  : None
    '
    ' 備考      : 
    '*******************************************************************************

    Private Function ChangePage(ByVal strText As String) As Boolean
        ' Returns True when any of fields 2, 4, 5 or 7 differs from the stored keys and then
        ' adopts the new values, so a second call on the same row returns False.
        Dim strNYURYOKU As String
        Dim strSABU As String
        Dim strSI As String
        Dim strSYOU As String

        strNYURYOKU = CCA_Split(strText, 2)
        strSABU = CCA_Split(strText, 4)
        strSI = CCA_Split(strText, 5)
        strSYOU = CCA_Split(strText, 7)


        '比較用変数の初期化
        If (g_strNyuRyoku = "") And (g_strSabu = "") And (g_strSi = "") And (g_strSyou = "") Then
            ' When all stored keys are empty, the row's keys are adopted first, so the first row
            ' after Change never counts as a change. A row whose four fields are all empty leaves
            ' the keys empty.
            g_strNyuRyoku = strNYURYOKU
            g_strSabu = strSABU
            g_strSi = strSI
            g_strSyou = strSYOU
        End If

        If ((strNYURYOKU <> g_strNyuRyoku) Or _
            (strSABU <> g_strSabu) Or _
            (strSI <> g_strSi) Or _
            (strSYOU <> g_strSyou)) Then
            ChangePage = True
            g_strNyuRyoku = strNYURYOKU
            g_strSabu = strSABU
            g_strSi = strSI
            g_strSyou = strSYOU
        Else
            ChangePage = False
        End If

    End Function
    '*******************************************************************************
    ' 機能      : グローバル変数の初期化
    '
    ' 返り値    : なし
    '
    ' 機能説明  : 
    '
    ' 備考      : 
    '*******************************************************************************
    Private Sub Inizialinfo()
        ' Resets counters only, because FuncPCRK02 re-dimensions the tables right after this call.
        g_lngD1BG = 0
        g_lngD2BG = 0

        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngInpuNW = 0
        g_lngInpuBG = 0

        boolFlg = False

        g_lngPageCount = 0
    End Sub

    ''' <summary>
    ''' Full reset: key strings, header, XML name and the tables, which Inizialinfo leaves as they
    ''' are.
    ''' </summary>
    Public Sub PCRK02InizialinfoP()

        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSyou = ""
        g_strHead = ""

        Erase g_strInputCsv
        Erase g_strCsvD1
        Erase g_strCsvD2

        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0

        strXMLNM = ""
        boolFlg = False

        g_lngPageCount = 0
    End Sub

End Module
