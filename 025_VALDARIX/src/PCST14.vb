' Turns input records into a paged CSV print stream for the PCST14 report. FuncPCST14 filters the
' records and stores each kept line in one of two module-level buffers according to its kind field
' (01 or 02). When a new 01 line starts a group, Change calls PCST14_F_D02 to split the buffered
' group into pages in g_strInputCsv. Each page repeats every 01 line of the group, and the 02
' lines are split by a 31-line limit and by key breaks that ChangePage detects. The counters and
' break keys are shared module state, and FuncPCST14 releases the arrays on every exit.
Option Explicit On

Module PCST14
    ''' <summary>
    ''' Break keys of the last 02 line checked by ChangePage. When all six are empty, the next line
    ''' seeds them. Change clears them when each group ends.
    ''' </summary>
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String
    ''' <summary>
    ''' Header line built by GetHeadInfo. PCST14_F_D02 writes it at the top of every page and later
    ''' appends the page total and the page number.
    ''' </summary>
    Private g_strHead As String
    ''' <summary>
    ''' Set as a side effect of GetHeadInfo and read when the XML_ID line is written.
    ''' </summary>
    Private g_strXmlNm As String
    Private g_lngPageCount As Integer

    Private g_strInputCsv() As String
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    ''' <summary>
    ''' Each BG value marks where the current group starts in its array, and each NW value is the
    ''' next free slot. The range BG to NW-1 is the group not yet paginated.
    ''' </summary>
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer

    Const E751 As String = "E751"
    Const J611 As String = "J611"
    Const C1301 As String = "1301"
    Private g_strPCST14Nm As String


    ''' <summary>
    ''' Incremented once per flushed group. FuncPCST14 starts it at 1 and PCST14InizialinfoP starts
    ''' it at 0.
    ''' </summary>
    Private lngTHCount As Integer

    ''' <summary>
    ''' Returns True only when the whole stream was built, converted and appended. strArrMax holds
    ''' two comma-separated sizes for the 01 and 02 buffers.
    ''' </summary>
    Public Function FuncPCST14(ByVal arr() As String, ByVal strArrMax As String) As Boolean

        On Error GoTo Err_Renamed

        Dim strRecordData As String
        Dim strA2NewLine As String
        Dim strKokanSikiBetu As String
        Dim strNyuRyokuSikiBetu As String
        Dim strNyuKokanInfo As String
        Dim strTextTmp As String
        Dim lngCount As Integer
        Dim arryMaxD As String()
        Dim strHeader As String
        Dim strKijyungaku As String

        ' Only counters are reset here. The break keys and the header keep their values from the
        ' last Change or PCST14InizialinfoP.
        Call Inizialinfo()
        'csv に出力する配列を初期化
        arryMaxD = Split(strArrMax, ",")
        ReDim g_strCsvD1(Val(arryMaxD(0)))
        ReDim g_strCsvD2(Val(arryMaxD(1)))
        ' For example, "10,40" gives D1 an upper bound of 10, D2 an upper bound of 40, and the
        ' output an upper bound of (10+40)*2 = 100. Every array still grows one slot at a time
        ' through ReDim Preserve when a write passes its end.
        ReDim g_strInputCsv(Val(CStr(Val(arryMaxD(0)) + Val(arryMaxD(1)))) * 2)
        lngTHCount = 1
        strHeader = "XML_ID=""PCST14"" XML_File="
        For lngCount = 0 To UBound(arr)
            '１レコードを取得するー＞

            strRecordData = arr(lngCount)

            '「２」以外はデータを読まない
            If Left(LTrim(strRecordData), 1) <> "2" Then
                Continue For
            End If

            strKokanSikiBetu = CCA_Split(strRecordData, 2)   '交換識別

            '交換識別が「E751」以外はデータを読まない
            If strKokanSikiBetu <> E751 Then
                Continue For
            End If

            strNyuRyokuSikiBetu = CCA_Split(strRecordData, 3)    '入力識別

            '入力識別が「J611」以外はデータを読まない
            If strNyuRyokuSikiBetu <> J611 Then
                Continue For
            End If

            strKijyungaku = CCA_GetItem(strRecordData, 9, True)

            If strKijyungaku <> C1301 Then  '1301
                Continue For
            End If

            strNyuKokanInfo = CCA_Split(strRecordData, 4)   '入力区分

            ' A 01 line that arrives while lines are still unflushed closes the previous group.
            ' For kinds 01,02,02,01, the second 01 finds D1NW=1 > D1BG=0, so one 01 line and two
            ' 02 lines are paginated before the new group is buffered.
            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strNyuKokanInfo = "01" Then
                '行数A行＋行数B行
                Call Change()
            End If

            If strNyuKokanInfo = "01" Then
                strTextTmp = CCA_Split(strRecordData, 5)
                'ヘッダー情報を取得する
                g_strHead = GetHeadInfo(strKokanSikiBetu, strNyuRyokuSikiBetu, strTextTmp)
                ' The XML_ID line is written only once, while the output is still empty. It uses
                ' the file name that GetHeadInfo has just set.
                If g_lngInpuNW = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = strHeader & """" & g_strXmlNm & """"
                    g_lngInpuNW = g_lngInpuNW + 1
                End If
                ' An empty header means the page lookup returned nothing. The whole run is then
                ' abandoned, including groups already paginated.
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    g_strCsvD1 = Nothing
                    g_strCsvD2 = Nothing
                    g_strInputCsv = Nothing
                    FuncPCST14 = False
                    Exit Function
                End If
            End If


            ' The buffers and ChangePage read this converted line, not the raw record.
            strA2NewLine = CCA_ChangeLineFirst(strNyuKokanInfo, strRecordData)

            Call InSertDataToArr(strNyuKokanInfo, strA2NewLine)

        Next

        ' Flushes the last group, because no following 01 line closes it.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            '行数A行＋行数B行
            Call Change()
        End If


        'XML内容を１レコードとして明細書印刷ファイル内容[]配列に追加する
        If CCA_RecordChanage(g_strInputCsv, 0, "PCST14") = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            FuncPCST14 = False
            Exit Function
        End If

        ' Conversion and append both run over the whole output from index 0. A False from either
        ' one releases the buffers and returns False without logging the page count.
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then

            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            '   <<<  異常終了
            FuncPCST14 = False
            Exit Function
        End If
        ' g_lngPageCount is the sum of pages over all groups of this call.
        Call PrintLogPage("PCST14", g_strPCST14Nm, g_lngPageCount)
        '   >>>   正常終了
        FuncPCST14 = True
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        Exit Function
' Any runtime error lands here. The buffers are released, the error is shown and logged, and False
' is returned.
Err_Renamed:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        '   <<<  異常終了
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")

        'ログファイル出力ー＞異常終了
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)

        FuncPCST14 = False
    End Function

    ''' <summary>
    ''' Paginates the current group, then moves each BG mark to its NW so the next group starts
    ''' after it. It also clears the break keys so ChangePage seeds them from the next group's first
    ''' 02 line.
    ''' </summary>
    Private Sub Change()
        Call PCST14_F_D02()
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
    ''' Builds the H1 line from a lookup of the report name and XML file name, plus today's era
    ''' year, month and day without zero padding. It returns Nothing when the lookup is empty, and
    ''' in that case both name fields stay unchanged.
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strSAKUSEINENGAPI As String
        Dim strQPARAM As String
        Dim strKokanInfo As String
        Dim strBuf(4) As String
        strBuf(0) = CCA_GetWaNendo(CStr(Year(Now)))
        strBuf(1) = Month(Now)
        strBuf(2) = "月"
        strBuf(3) = Day(Now)
        strBuf(4) = "日作成"
        strSAKUSEINENGAPI = String.Concat(strBuf)
        strQPARAM = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        strKokanInfo = GetPageInfo(strQPARAM, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C1301)
        If IsNothing(strKokanInfo) Or strKokanInfo = "" Then
            GetHeadInfo = Nothing
            Exit Function
        End If
        ' Field 1 of the lookup result is the XML file name and field 0 is the report name. Each
        ' is escaped for CSV before use.
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strKokanInfo, 1))
        g_strPCST14Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strKokanInfo, 0))
        GetHeadInfo = "H1,""" & g_strPCST14Nm & """,""" & CCA_EditMojiForCSV_Proc1(strSAKUSEINENGAPI) & """"
    End Function

    ''' <summary>
    ''' Appends a converted line to the 01 or 02 buffer according to its kind, growing the buffer by
    ''' one slot when it is full. Lines of any other kind are dropped.
    ''' </summary>
    Private Sub InSertDataToArr(ByVal strPCST14_F_D01 As String, ByVal strText As String)

        Select Case strPCST14_F_D01     'F_D01

            '/* 01:帳票基本情報 */
            Case "01"

                If UBound(g_strCsvD1) < g_lngD1NW Then ReDim Preserve g_strCsvD1(g_lngD1NW)
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
                '/* 02:摘要情報１ */
            Case "02"
                If UBound(g_strCsvD2) < g_lngD2NW Then ReDim Preserve g_strCsvD2(g_lngD2NW)
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1

        End Select

    End Sub

    ''' <summary>
    ''' Each page is the header, every 01 line of the group, then 02 lines until 31 are placed or
    ''' ChangePage reports a key break. Every page except the last ends with a T1 line.
    ''' lngD2_F_D2001 counts 02 lines placed across all pages, and lngD2_F_D2001_Pg counts those on
    ''' the current page.
    ''' </summary>
    Private Sub PCST14_F_D02()
        Dim i As Integer
        Dim lngD2_F_D02 As Integer
        Dim lngD2_F_D2001 As Integer
        Dim lngD2_F_D2001_Pg As Integer
        Dim lngPageCnt As Integer

        lngD2_F_D02 = 0
        lngD2_F_D2001 = 0
        lngPageCnt = 0
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngPageCnt = lngPageCnt + 1

            For i = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            ' Each page resumes at the first 02 line not yet placed. On a key break, ChangePage
            ' has already stored the new keys. When the next page re-reads that line, ChangePage
            ' returns False, so the line opens the new page.
            For i = g_lngD2BG + lngD2_F_D2001 To g_lngD2NW - 1
                ' VB And evaluates both sides, so ChangePage runs and may store new keys even when
                ' the 31-line limit is what ends the page.
                If ChangePage(g_strCsvD2(i)) = False And lngD2_F_D2001_Pg < 31 Then

                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD2_F_D2001 = lngD2_F_D2001 + 1
                    lngD2_F_D2001_Pg = lngD2_F_D2001_Pg + 1
                ElseIf (ChangePage(g_strCsvD2(i)) = True And lngD2_F_D2001_Pg = 0) Then

                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD2_F_D2001 = lngD2_F_D2001 + 1
                    lngD2_F_D2001_Pg = lngD2_F_D2001_Pg + 1
                Else
                    lngD2_F_D2001_Pg = 0
                    Exit For
                End If

            Next
            ' Stops once every 02 line of the group is placed. A group with no 02 lines exits here
            ' after one page.
            If lngD2_F_D2001 = g_lngD2NW - g_lngD2BG Then
                Exit Do
            End If
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1


        Loop


        ' After the last page, each 01 line is written again as "T1" plus the line with its first
        ' "D1" removed, so "D1,x" becomes "T1,x".
        For i = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next



        Dim lngPageNo As Integer

        'ページ数を設定する
        lngPageNo = 1
        ' Stamps each H1 line of this group with ",total,page". For a three-page group the headers
        ' end in ",3,1", ",3,2" and ",3,3". An XML_ID line restarts the numbering.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                lngPageNo = 1
            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & lngPageCnt & "," & lngPageNo
                lngPageNo = lngPageNo + 1
            End If
        Next

        g_lngPageCount = g_lngPageCount + lngPageCnt

        Exit Sub
    End Sub


    ''' <summary>
    ''' Compares fields 2 and 4 through 8 of a 02 line with the stored keys. It returns True when
    ''' any field differs and stores the new values. The first line after a reset seeds the keys and
    ''' returns False.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strNyuKokanInfo As String
        Dim strNyuRyokuSikiBetu As String
        Dim strKijyungaku As String
        Dim strKamokuCode As String
        Dim strSubCode As String
        Dim strSikoKikanCode As String

        strNyuKokanInfo = CCA_Split(strText, 2)
        strNyuRyokuSikiBetu = CCA_Split(strText, 4)
        strKijyungaku = CCA_Split(strText, 5)
        strKamokuCode = CCA_Split(strText, 6)
        strSubCode = CCA_Split(strText, 7)
        strSikoKikanCode = CCA_Split(strText, 8)

        If g_strNyuRyoku = "" And g_strSabu = "" And
            g_strSi = "" And g_strSiye = "" And
            g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNyuKokanInfo
            g_strSabu = strNyuRyokuSikiBetu
            g_strSi = strKijyungaku
            g_strSiye = strKamokuCode
            g_strSyou = strSubCode
            g_strNenGatu = strSikoKikanCode
        End If

        If strNyuKokanInfo <> g_strNyuRyoku Or strNyuRyokuSikiBetu <> g_strSabu Or
            strKijyungaku <> g_strSi Or strKamokuCode <> g_strSiye Or
            strSubCode <> g_strSyou Or strSikoKikanCode <> g_strNenGatu Then

            ChangePage = True
            g_strNyuRyoku = strNyuKokanInfo
            g_strSabu = strNyuRyokuSikiBetu
            g_strSi = strKijyungaku
            g_strSiye = strKamokuCode
            g_strSyou = strSubCode
            g_strNenGatu = strSikoKikanCode
        Else
            ChangePage = False
        End If

    End Function

    ''' <summary>
    ''' Resets the counters and the page total only. The break keys, the header and the names are
    ''' left as they are.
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

    '明細記録項目１群を除く変数の初期化処理
    Public Sub PCST14InizialinfoP()
        ' Full reset of module state, including releasing the buffers. Unlike FuncPCST14, it
        ' starts lngTHCount at 0.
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
        g_strPCST14Nm = ""
    End Sub

End Module
