' Turns a batch of report text lines into CSV rows for one report code. FuncPCST53 keeps only
' lines of one exchange, input kind and report code, and buffers "01" head rows and "02" detail
' rows in module arrays. When a new "01" row starts the next group, and once more at the end,
' Change calls PCST53_F_D02 to lay the buffered group out as pages in g_strInputCsv. The page
' layout uses ChangePage to find key breaks in the detail rows. All counters, buffers and keys are
' module state shared across these calls.
Option Strict Off
Option Explicit On

Module PCST53
    ''' <summary>
    ''' These six strings hold the key of the last 02 row that ChangePage saw; all empty means no
    ''' key yet, and Change clears them at each group end.
    ''' </summary>
    Dim g_strNyuRyoku As String
    Dim g_strSabu As String
    Dim g_strSi As String
    Dim g_strSiye As String
    Dim g_strSyou As String
    Dim g_strNenGatu As String
    Dim g_strHead As String
    Dim g_strXmlNm As String
    Dim g_lngPageCount As Integer
    Dim g_strInputCsv() As String
    Dim g_strCsvD1() As String
    Dim g_strCsvD2() As String
    ''' <summary>
    ''' Each NW is the next free index in its array and each BG is where the unflushed group starts,
    ''' so NW minus BG is the group's row count.
    ''' </summary>
    Dim g_lngInpuNW As Integer
    Dim g_lngInpuBG As Integer
    Dim g_lngD1BG As Integer
    Dim g_lngD2BG As Integer
    Dim g_lngD1NW As Integer
    Dim g_lngD2NW As Integer
    Dim lngTHCount As Integer
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C2301 As String = "2301"
    'ログ出力用
    Dim g_strPCST53Nm As String

    ''' <summary>
    ''' strArrMax carries two comma-separated counts used as starting array sizes; returns False
    ''' when a head cannot be built, when conversion or append fails, or on any error.
    ''' </summary>
    Public Function FuncPCST53(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        On Error GoTo ErrorHandler
        Call Inizialinfo()
        Dim strHOBETUTEXT As String
        Dim strTH As String
        Dim arrTH() As String
        arrTH = Split(strArrMax, ",")
        '98-07-22 ADD===========================================================
        '各項目毎の項目を保存する配列の実体の宣言
        ReDim g_strCsvD1(Val(arrTH(0)))
        ' The counts are only starting sizes, because every insert grows its array by one slot
        ' when the index passes the bound; for example "3,5" gives D1 indexes 0..3, D2 0..5 and 17
        ' output slots.
        ReDim g_strCsvD2(Val(arrTH(1)))
        '各項目を保存する配列の実体の作成
        ReDim g_strInputCsv((Val(arrTH(0)) + Val(arrTH(1))) * 2)
        '======================================================================
        lngTHCount = 1
        'XMLID取得
        strTH = "XML_ID=""PCST53"" XML_File="
        For i As Integer = 0 To UBound(arr, 1)
            strHOBETUTEXT = arr(i)
            ' A line is used only if it starts with "2" after leading spaces and its fields match
            ' E751, J611 and report code 2301; field 4 then says whether it is a 01 or 02 row.
            If Left(LTrim(strHOBETUTEXT), 1) = "2" Then
                Dim strKOKANSIKIBETU As String
                strKOKANSIKIBETU = CCA_Split(strHOBETUTEXT, 2)
                If strKOKANSIKIBETU <> E751 Then Continue For
                Dim strNYURYOKUSIKIBETU As String
                strNYURYOKUSIKIBETU = CCA_Split(strHOBETUTEXT, 3)
                If strNYURYOKUSIKIBETU <> J611 Then Continue For
                Dim strREPORTCODE As String
                strREPORTCODE = CCA_GetItem(strHOBETUTEXT, 9, True)
                If strREPORTCODE <> C2301 Then Continue For
                Dim strPCST53_F_D01 As String
                strPCST53_F_D01 = CCA_Split(strHOBETUTEXT, 4)
                ' A new 01 row closes the previous group, so it is flushed here while g_strHead
                ' still holds that group's head.
                If (((g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG)) And (strPCST53_F_D01 = "01")) Then
                    Call Change()
                End If
                If strPCST53_F_D01 = "01" Then
                    Dim strTEKIYO As String
                    strTEKIYO = CCA_Split(strHOBETUTEXT, 5)
                    g_strHead = GetHeadInfo(strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO)
                    ' The XML_ID line is written once per call, at index 0, and only after
                    ' GetHeadInfo has set g_strXmlNm.
                    If g_lngInpuNW = 0 Then
                        If UBound(g_strInputCsv, 1) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        g_strInputCsv(g_lngInpuNW) = strTH & """" & g_strXmlNm & """"
                        g_lngInpuNW = g_lngInpuNW + 1
                    End If
                    ' Without a head line no page can be built, so the whole call stops and drops
                    ' its buffers.
                    If (IsNothing(g_strHead) Or g_strHead = "") Then
                        Erase g_strCsvD1
                        Erase g_strCsvD2
                        Erase g_strInputCsv
                        Return False
                    End If
                End If
                '各項目毎に行ごとデータを格納
                InSertDataToArr(strPCST53_F_D01, CCA_ChangeLineFirst(strPCST53_F_D01, strHOBETUTEXT))
            End If
        Next i
        '今文書まで書き込む
        If (g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG) Then
            ' The last group has no following 01 row to trigger its flush, so it is flushed here.
            Call Change()
        End If
        ' The converted rows are appended from index 0; either step failing discards the buffers
        ' and returns False.
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCST53") Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If
        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If
        'ログ出力
        Call PrintLogPage("PCST53", g_strPCST53Nm, g_lngPageCount)
        ' Every exit path erases the three arrays, so nothing carries over to the next call.
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        Return True
ErrorHandler:
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function

    ''' <summary>
    ''' After writing the group's pages, the BG markers move up to NW so the next group starts at
    ''' empty ranges, and the cleared key lets ChangePage adopt the next group's first row.
    ''' </summary>
    Private Sub Change()
        Call PCST53_F_D02()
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
    ''' Returns Nothing when GetPageInfo finds no row for these codes; otherwise it sets the XML
    ''' file name and the log report name as side effects.
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strPageInfo As String
        Dim strDATE As String
        Dim strColumns As String
        ' The date text ends in month and day without padding, so the 5th of March gives "3月5日作成".
        strDATE = CCA_GetWaNendo(CStr(Year(Now))) & Month(Now) & "月" & Day(Now) & "日作成"
        strColumns = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        strPageInfo = GetPageInfo(strColumns, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C2301)
        If IsNothing(strPageInfo) Or strPageInfo = "" Then
            Return Nothing
        Else
            g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInfo, 1))
            'ログ出力用に帳票名
            g_strPCST53Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInfo, 0))
            ' For report name X this gives H1,"X","date"; PCST53_F_D02 later appends the page
            ' total and page number.
            GetHeadInfo = "H1,""" & g_strPCST53Nm & """,""" & CCA_EditMojiForCSV_Proc1(strDATE) & """"
        End If
    End Function

    ''' <summary>
    ''' Any kind other than 01 or 02 is dropped without error.
    ''' </summary>
    Private Sub InSertDataToArr(ByVal strPCST53_F_D01 As String, ByVal strText As String)
        Select Case strPCST53_F_D01
            Case "01"
                If UBound(g_strCsvD1) < g_lngD1NW Then ReDim Preserve g_strCsvD1(g_lngD1NW)
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
            Case "02"
                If UBound(g_strCsvD2) < g_lngD2NW Then ReDim Preserve g_strCsvD2(g_lngD2NW)
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Pages go out from the current group: each page repeats the head and all 01 rows, then takes
    ''' 02 rows until 31 are on it or the key changes, and a "T1" line separates pages.
    ''' </summary>
    Private Sub PCST53_F_D02()
        Dim lngD1Count As Integer
        Dim lngD2Count As Integer
        Dim lngLineCount As Integer
        Dim lngPageCount As Integer
        Dim lngLdCount As Integer
        lngD2Count = 0
        lngLdCount = 0
        lngPageCount = 0
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngPageCount = lngPageCount + 1
            For lngD1Count = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngD1Count)
                g_lngInpuNW = g_lngInpuNW + 1
            Next lngD1Count
            ' lngLdCount counts 02 rows already placed, so each new page resumes at the first
            ' unplaced row.
            For lngD2Count = g_lngD2BG + lngLdCount To g_lngD2NW - 1
                ' ChangePage stores the new key on its first call, so a row with a different key
                ' fails both tests, ends the page, and then goes first on the next page because
                ' the key already matches; lngLineCount below 31 allows 31 rows per page.
                If ChangePage(g_strCsvD2(lngD2Count)) = False And lngLineCount < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngD2Count)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngLdCount = lngLdCount + 1
                    lngLineCount = lngLineCount + 1
                ElseIf ChangePage(g_strCsvD2(lngD2Count)) = True And lngLineCount = 0 Then
                    'ページ区切を挿入
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngD2Count)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngLdCount = lngLdCount + 1
                    lngLineCount = lngLineCount + 1
                Else
                    lngLineCount = 0
                    Exit For
                End If
            Next lngD2Count
            ' A group with no 02 rows still gets one page, since 0 placed equals 0 rows.
            If lngLdCount = g_lngD2NW - g_lngD2BG Then Exit Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop
        ' The 01 rows are repeated as totals by dropping their first "D1" and prefixing "T1", so
        ' "D1,abc" becomes "T1,abc".
        For lngD1Count = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngD1Count), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next lngD1Count
        'H1が追加されています
        Dim lngCNt As Integer
        Dim lngHCount As Integer = 1
        ' Each H1 line of this group gets the group's page total and its own number; with 3 pages
        ' they end ",3,1", ",3,2" and ",3,3", and an XML_ID line restarts the count.
        For lngCNt = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngCNt), 6) = "XML_ID" Then lngHCount = 1
            If Left(g_strInputCsv(lngCNt), 2) = "H1" Then
                g_strInputCsv(lngCNt) = g_strInputCsv(lngCNt) & "," & lngPageCount & "," & lngHCount
                lngHCount = lngHCount + 1
            End If
        Next lngCNt
        ' The running page total is what FuncPCST53 logs at the end.
        g_lngPageCount = g_lngPageCount + lngPageCount
    End Sub

    ''' <summary>
    ''' Compares fields 2 and 4 to 8 of a row with the saved key and returns True on any difference,
    ''' storing the new key as a side effect.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strTHPage As String
        Dim strNYURYOKUSIKIBETU As String
        Dim strSABUSIKIBETU As String
        Dim strSIKIBETU As String
        Dim strSIYEKI As String
        Dim strSYOUHIN As String
        strTHPage = CCA_Split(strText, 2)
        strNYURYOKUSIKIBETU = CCA_Split(strText, 4)
        strSABUSIKIBETU = CCA_Split(strText, 5)
        strSIKIBETU = CCA_Split(strText, 6)
        strSIYEKI = CCA_Split(strText, 7)
        strSYOUHIN = CCA_Split(strText, 8)
        ' When there is no key yet, the row's own fields become the key, so the first row of a
        ' group never counts as a break.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strTHPage
            g_strSabu = strNYURYOKUSIKIBETU
            g_strSi = strSABUSIKIBETU
            g_strSiye = strSIKIBETU
            g_strSyou = strSIYEKI
            g_strNenGatu = strSYOUHIN
        End If
        If strTHPage <> g_strNyuRyoku Or strNYURYOKUSIKIBETU <> g_strSabu Or strSABUSIKIBETU <> g_strSi _
      Or strSIKIBETU <> g_strSiye Or strSIYEKI <> g_strSyou Or strSYOUHIN <> g_strNenGatu Then
            ChangePage = True
            g_strNyuRyoku = strTHPage
            g_strSabu = strNYURYOKUSIKIBETU
            g_strSi = strSABUSIKIBETU
            g_strSiye = strSIKIBETU
            g_strSyou = strSIYEKI
            g_strNenGatu = strSYOUHIN
        Else
            ChangePage = False
        End If
    End Function

    ''' <summary>
    ''' Resets only the indexes and page total; lngTHCount, the key strings and the names are left
    ''' as they are.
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
    ''' Fully resets the module, including the buffers, key strings, names and lngTHCount, for
    ''' callers that need a clean start.
    ''' </summary>
    Public Sub PCST53InizialinfoP()
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strXmlNm = ""
        g_lngPageCount = 0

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
        g_strPCST53Nm = ""
    End Sub
End Module
