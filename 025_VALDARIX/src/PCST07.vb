''' <summary>
''' Filters the incoming record lines down to those of kind E751/J611 with applicable code 0601. It
''' buffers their "01" and "02" rows group by group and rewrites each group as paged CSV lines with
''' headers and trailer lines. The output array then goes to CCA_RecordChanage and CCA_AppendCSV.
''' FuncPCST07 drives the work: each "01" row first closes the group buffered so far through Change,
''' which pages it with PCST07_F_D02 and then moves the BG markers up to the NW counters. The
''' helpers share module-level arrays, counters and six key fields, so Inizialinfo runs at the start
''' of each pass, and the arrays are released on every exit path.
''' </summary>
Module PCST07
    Private g_strHead As String
    Private g_strInputCsv() As String
    ''' <summary>
    ''' Next free slot in g_strInputCsv. g_lngInpuBG marks where the current group's output began,
    ''' so the header numbering in PCST07_F_D02 touches only that group's lines.
    ''' </summary>
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    ''' <summary>
    ''' BG values index the first buffered row not yet paged and NW values the next free slot, so NW
    ''' greater than BG means rows are waiting for Change.
    ''' </summary>
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    ''' <summary>
    ''' XML name taken from field 1 of the page info in GetHeadInfo. boolFlg limits the XML_ID line
    ''' to one write per pass.
    ''' </summary>
    Private strXMLNM As String
    Private boolFlg As Boolean
    ''' <summary>
    ''' Running total of pages over all groups, passed to the page log at the end.
    ''' </summary>
    Private g_lngPageCount As Integer
    ''' <summary>
    ''' Key fields of the last "02" row ChangePage saw. All six empty means no row of the current
    ''' group has been seen yet.
    ''' </summary>
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String
    '/******************************************************************************
    '* Method：PCST07メイン処理ファンクション
    '* Input： arr()  --　レコードが保存する配列
    '*         strArrMax　--　データ種別の最大数
    '* Output：TRUE--正常 FALSE--異常
    '*******************************************************************************/
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const TEKIYO_CD As String = "0601"
    Private Const REPORTNM As String = "短期入所サービス提供実績記録票（様式６）"
    Private Const REPORTID As String = "PCST07"
    Private Const SYSTEMNM As String = "明細書印刷システム"
    ''' <summary>
    ''' Returns True after the output is converted and appended. It returns False when a header
    ''' lookup fails, when either CCA call fails, or on any runtime error.
    ''' </summary>
    Public Function FuncPCST07(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        '**********メイン処理****************************
        On Error GoTo EndErr
        Dim strRecord As String
        Dim strArrMaxSP() As String
        Dim strXMLFile As String
        Dim strKOKANSIKIBETU As String
        Dim strNYURYOKUSIKIBETU As String
        Dim strTEKIYO As String
        Dim strTEKIYOCD As String
        Dim strKubun As String
        Dim lngRow As Integer
        Call Inizialinfo()   '初期化処理
        ' strArrMax holds two comma-separated initial sizes, for "01" and "02" rows. If the second
        ' part is missing, index 1 raises an error that lands in EndErr.
        strArrMaxSP = Split(strArrMax, ",")
        ReDim g_strCsvD1(Val(strArrMaxSP(0)))
        ReDim g_strCsvD2(Val(strArrMaxSP(1)))
        ' Starting size only, since every write grows the array on demand. For example, sizes 10
        ' and 40 give an upper bound of (10+40)*2+3 = 103.
        ReDim g_strInputCsv((Val(strArrMaxSP(0)) + Val(strArrMaxSP(1))) * 2 + 3)
        strXMLFile = "XML_ID=""PCST07"" XML_File="""
        For lngRow = 0 To UBound(arr)
            strRecord = arr(lngRow)
            ' Only lines whose first nonblank character is "2" are considered.
            If Left(LTrim(strRecord), 1) <> "2" Then Continue For
            strKOKANSIKIBETU = VALDARIX_COMFUNC.CCA_Split(strRecord, 2)
            If strKOKANSIKIBETU <> E751 Then Continue For
            strNYURYOKUSIKIBETU = VALDARIX_COMFUNC.CCA_Split(strRecord, 3)
            If strNYURYOKUSIKIBETU <> J611 Then Continue For
            strKubun = VALDARIX_COMFUNC.CCA_Split(strRecord, 4)
            strTEKIYO = VALDARIX_COMFUNC.CCA_GetItem(strRecord, 9, True)
            If strTEKIYO <> TEKIYO_CD Then Continue For
            strTEKIYOCD = VALDARIX_COMFUNC.CCA_Split(strRecord, 5)
            ' The flush must happen before GetHeadInfo replaces g_strHead, so that the finished
            ' group is paged under its own header and not the new one.
            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strKubun = "01" Then
                Call Change()
            End If
            If strKubun = "01" Then
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strHead = GetHeadInfo(strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYOCD)
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    FuncPCST07 = False
                    g_strCsvD1 = Nothing
                    g_strCsvD2 = Nothing
                    g_strInputCsv = Nothing
                    Exit Function
                End If
                If boolFlg = False Then
                    ' Written once, at the first kept "01" row, using the XML name that
                    ' GetHeadInfo has just stored.
                    g_strInputCsv(g_lngInpuNW) = strXMLFile & strXMLNM & """"
                    g_lngInpuNW = g_lngInpuNW + 1
                    boolFlg = True
                End If
            End If
            ' Every kept row is buffered, header rows included, after CCA_ChangeLineFirst rewrites
            ' it for its row kind.
            Call InSertDataToArr(strKubun, VALDARIX_COMFUNC.CCA_ChangeLineFirst(strKubun, strRecord))
        Next
        ' Pages the last group, which no following "01" row would otherwise close.
        If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) Then
            Call Change()
        End If
        If CCA_RecordChanage(g_strInputCsv, 0, REPORTID) = False Then
            FuncPCST07 = False
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            FuncPCST07 = False
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If
        ' Logs the page total collected by PCST07_F_D02 over all groups.
        Call VALDARIX_LOG.PrintLogPage(REPORTID, REPORTNM, g_lngPageCount)
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        FuncPCST07 = True
        Exit Function
' Any runtime error above lands here, shows a message box, logs it and returns False.
EndErr:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCST07 = False
    End Function
    ''' <summary>
    ''' Pages the buffered group and then starts a new one. It resets the ChangePage keys so the
    ''' next group's first "02" row never counts as a change.
    ''' </summary>
    Private Sub Change()
        Call PCST07_F_D02()
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
    End Sub
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim str作成年月日冒頭 As String
        Dim strReportNM As String
        Dim strPageInfo As String
        Dim strHead As String
        ' Creation-date text, built from the year text that CCA_GetWaNendo returns plus today's
        ' month and day.
        str作成年月日冒頭 = VALDARIX_COMFUNC.CCA_GetWaNendo(CStr(Year(Now))) & Month(Now) & "月" & Day(Now) & "日作成"
        strReportNM = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        strPageInfo = VALDARIX_COMFUNC.GetPageInfo(strReportNM, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", TEKIYO_CD)
        ' An empty lookup makes FuncPCST07 abandon the whole pass.
        If IsNothing(strPageInfo) Or strPageInfo = "" Then
            GetHeadInfo = Nothing
            Exit Function
        End If
        strXMLNM = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInfo, 1))
        strPageInfo = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInfo, 0))
        ' Quoted header line "H1","title","date". PCST07_F_D02 later appends the page total and
        ' the page number.
        strHead = "H1,""" & strPageInfo & """,""" & CCA_EditMojiForCSV_Proc1(str作成年月日冒頭) & """"
        Return strHead
    End Function
    ''' <summary>
    ''' Appends the text to the D1 or D2 buffer by row kind, growing the buffer by one slot when it
    ''' is full. Kinds other than "01" and "02" are dropped.
    ''' </summary>
    Private Sub InSertDataToArr(ByRef strPCST07_F_D01 As String, ByRef strText As String)
        Select Case strPCST07_F_D01
            Case "01"
                If UBound(g_strCsvD1) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW += 1
            Case "02"
                If UBound(g_strCsvD2) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW += 1
        End Select
    End Sub
    ''' <summary>
    ''' Writes the current group as pages, each made of the header, all D1 rows and up to 31 D2
    ''' rows. A new page also starts when a D2 row's key fields change. For example, 1 D1 row and 70
    ''' D2 rows with one key give pages of 31, 31 and 8 D2 rows, each followed by a T1 line.
    ''' </summary>
    Private Sub PCST07_F_D02()
        Dim IPX_01 As Integer
        Dim IPX_02 As Integer
        Dim intPageCount As Integer = 0
        Dim IPX_03 As Integer = 0
        Dim IPX_04 As Integer = 0
        Dim lngHeadFoot As Integer
        Dim i_int As Integer
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW += 1
            intPageCount = intPageCount + 1
            ' The group's D1 rows are repeated on every page.
            For IPX_01 = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(IPX_01)
                g_lngInpuNW += 1
            Next
            ' IPX_03 counts the D2 rows placed so far, so each page resumes after them. IPX_04
            ' counts the rows on the current page.
            For IPX_02 = g_lngD2BG + IPX_03 To g_lngD2NW - 1
                ' A row stays on the page while its key is unchanged and fewer than 31 rows are
                ' placed. When the key changes, ChangePage has already stored the new key, so on
                ' the next pass the same row returns False and opens the new page.
                If Not ChangePage(g_strCsvD2(IPX_02)) And IPX_04 < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(IPX_02)
                    g_lngInpuNW += 1
                    IPX_03 += 1
                    IPX_04 += 1
                Else
                    If ChangePage(g_strCsvD2(IPX_02)) And IPX_04 = 0 Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(IPX_02)
                        g_lngInpuNW += 1
                        IPX_03 += 1
                        IPX_04 += 1
                    Else
                        IPX_04 = 0
                        Exit For
                    End If
                End If
            Next
            ' The loop ends once every D2 row is placed. A group with no D2 rows ends after a
            ' single page.
            If IPX_03 = g_lngD2NW - g_lngD2BG Then
                Exit Do
            Else
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW += 1
            End If
        Loop
        ' Trailer lines carry each D1 row with its first "D1" replaced by the "T1" prefix.
        For i_int = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i_int), "D1", "", 1, 1)
            g_lngInpuNW += 1
        Next
        lngHeadFoot = 1
        ' Stamps each header of this group with the page total and a running page number. With 3
        ' pages, the headers get ",3,1", ",3,2" and ",3,3".
        For i_int = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i_int), 6) = "XML_ID" Then
                lngHeadFoot = 1
            End If
            If Left(g_strInputCsv(i_int), 2) = "H1" Then
                g_strInputCsv(i_int) = g_strInputCsv(i_int) & "," & intPageCount & "," & lngHeadFoot
                lngHeadFoot = lngHeadFoot + 1
            End If
        Next
        g_lngPageCount = g_lngPageCount + intPageCount
    End Sub
    ''' <summary>
    ''' The key is made of fields 2, 4, 5, 6, 7 and 8 of a D2 row. This returns True only when the
    ''' key differs from the stored one and then stores the new key, so a repeated call with the
    ''' same row returns False.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strNyuRyoku As String
        Dim strSabu As String
        Dim strSi As String
        Dim strSiye As String
        Dim strSyou As String
        Dim strNenGatu As String
        strNyuRyoku = VALDARIX_COMFUNC.CCA_Split(strText, 2)
        strSabu = VALDARIX_COMFUNC.CCA_Split(strText, 4)
        strSi = VALDARIX_COMFUNC.CCA_Split(strText, 5)
        strSiye = VALDARIX_COMFUNC.CCA_Split(strText, 6)
        strSyou = VALDARIX_COMFUNC.CCA_Split(strText, 7)
        strNenGatu = VALDARIX_COMFUNC.CCA_Split(strText, 8)
        ' When nothing is stored yet, the first row's key is adopted and counts as no change.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu
        End If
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
    ''' Resets counters and flags for a new pass. The header, the XML name and the key fields keep
    ''' their values.
    ''' </summary>
    Private Sub Inizialinfo()
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        boolFlg = False
        g_lngPageCount = 0
    End Sub
    '/****************************************************
    '* Module name： PCST07のInizialinfoP
    '* Function ： グローバル変数再付与
    '******************************************************/
    Public Sub PCST07InizialinfoP()
        ' Full reset that also clears the arrays, header, XML name and ChangePage keys left over
        ' from an earlier run.
        g_strHead = ""
        g_strInputCsv = Nothing
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        strXMLNM = ""
        boolFlg = False
        g_lngPageCount = 0
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
    End Sub
End Module
