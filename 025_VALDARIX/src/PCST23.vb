''' <summary>
''' Converts the filtered records of one report type into CSV lines and appends them to the output
''' file, split into pages of header, kind-01 rows, up to 31 kind-02 rows and a trailer. FuncPCST23
''' gathers the kind-01 and kind-02 rows of each group into two module-level buffers. On each new
''' kind-01 row, and again at the end, it calls Change, which has PCST23_F_D02 lay the buffered
''' group out as pages in the shared output array. ChangePage keeps the previous row's key fields in
''' module state to decide where a page must break. GetHeadInfo builds the header line and sets the
''' XML and report names used later. FuncPCST23 resets only the counters, so PCST23InizialinfoP must
''' be called to clear the key fields and names between runs.
''' </summary>
Module PCST23

    ''' <summary>
    ''' Key fields of the last kind-02 row ChangePage saw. When all six are empty, no row of the
    ''' current group has been seen yet.
    ''' </summary>
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strYousikiSyuBetu As String
    ''' <summary>
    ''' Header line from GetHeadInfo, written at the top of every page of the group. FuncPCST23
    ''' fails when it comes back empty.
    ''' </summary>
    Private g_strHead As String
    Private g_strXmlNm As String                         'XMLファイル名
    Private g_lngPageCount As Integer                    '帳票数
    Private Const B731 As String = "B731"
    Private Const K611 As String = "K611"
    Private Const C0301 As String = "0301"
    'ＣＳＶファイル出力エリア
    Private g_strInputCsv() As String                   'ＣＳＶレコード
    ''' <summary>
    ''' Buffered kind-01 (D1) and kind-02 (D2) rows. They are kept across groups, so only the span
    ''' from the *BG index to the *NW index belongs to the group not yet written out.
    ''' </summary>
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    ''' <summary>
    ''' Next free slot in g_strInputCsv. g_lngInpuBG marks where the current group's output starts,
    ''' so PCST23_F_D02 numbers only that group's H1 lines.
    ''' </summary>
    Private g_lngInpuNW As Integer                      'ＣＳＶレコード数
    Private g_lngInpuBG As Integer                      'ＣＳＶレコード数
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_intD1NW As Integer
    Private g_intD2NW As Integer
    Private lngTHCount As Integer                 'ヘッダー数
    Private g_strPcst23Nm As String

    ''' <summary>
    ''' strArrMax holds two comma-separated sizes for the D1 and D2 buffers. A missing or
    ''' non-numeric first field raises an error and goes to ErrorHandle. Returns True only after the
    ''' CSV is edited, appended and logged.
    ''' </summary>
    Public Function FuncPCST23(arr() As String, strArrMax As String) As Boolean

        On Error GoTo ErrorHandle                        'エラー処理開始　★★★

        Dim i As Integer
        Dim strRecord As String
        Dim strD01 As String
        Dim strD02 As String
        Dim strD07 As String
        Dim strD0601 As String
        Dim strD0602 As String
        Dim strD0603 As String
        Dim strD0501 As String
        Dim strD0502 As String
        Dim strD0202 As String
        Dim strSplitArr() As String

        Inizialinfo()
        ' The sizes are starting bounds only, because each append grows its array on demand. For
        ' example, "3,5" gives D1 bounds 0..3, D2 bounds 0..5 and output bounds 0..16.
        strSplitArr = Split(strArrMax, ",")
        ReDim g_strCsvD1(CInt(Val(strSplitArr(0))))
        ReDim g_strCsvD2(CInt(Val(strSplitArr(1))))
        ReDim g_strInputCsv(CInt(Val(CStr(CDbl(strSplitArr(0)) + Val(strSplitArr(1)))) * 2))
        lngTHCount = 1
        For i = 0 To UBound(arr)                                 'レコード単位ループ
            strRecord = arr(i)
            ' A row is kept only when it starts with "2" and its fields match B731, K611 and item
            ' 9 = 0301. Other rows are skipped silently.
            If Left(LTrim(strRecord), 1) = "2" Then               'データレコードの時
                strD01 = VALDARIX_COMFUNC.CCA_Split(strRecord, 2)
                If strD01 = B731 Then
                    strD02 = VALDARIX_COMFUNC.CCA_Split(strRecord, 3)
                    If strD02 = K611 Then
                        strD07 = VALDARIX_COMFUNC.CCA_GetItem(strRecord, 9, True)
                        If strD07 = C0301 Then
                            strD0601 = VALDARIX_COMFUNC.CCA_Split(strRecord, 4)
                            ' A new kind-01 row starts a new group, so any buffered rows of the
                            ' previous group are paged out first.
                            If (g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG) And strD0601 = "01" Then
                                Change()
                            End If
                            If strD0601 = "01" Then              'ヘッダーレコードの時
                                'CSVファイルのヘッドレコード編集
                                strD0602 = VALDARIX_COMFUNC.CCA_Split(strRecord, 5)
                                g_strHead = GetHeadInfo(strD01, strD02, strD0602)
                                ' The XML_ID line is written once, at output index 0. It must
                                ' follow GetHeadInfo because that call sets g_strXmlNm.
                                If g_lngInpuNW = 0 Then
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    End If
                                    g_strInputCsv(g_lngInpuNW) = "XML_ID=" & Chr(34) & "PCST23" & Chr(34) & " " & "XML_File=" & Chr(34) & g_strXmlNm & Chr(34)
                                    g_lngInpuNW = g_lngInpuNW + 1
                                End If
                                ' An empty header ends the run with False and frees the buffers,
                                ' even if earlier groups were already paged.
                                If IsNothing(g_strHead) Or g_strHead = "" Then
                                    FuncPCST23 = False
                                    Erase g_strCsvD1
                                    Erase g_strCsvD2
                                    Erase g_strInputCsv
                                    Exit Function
                                End If
                            End If
                            'データ編集
                            InSertDataToArr(strD0601, VALDARIX_COMFUNC.CCA_ChangeLineFirst(strD0601, strRecord))
                        End If
                    End If
                End If
            End If
        Next
        ' Flushes the last group, which no following kind-01 row would trigger.
        If g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG Then
            Change()
        End If
        'CSV出力
        If VALDARIX_COMFUNC.CCA_RecordChanage(g_strInputCsv, 0, "PCST23") = False Then
            FuncPCST23 = False
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Exit Function
        End If

        If VALDARIX_COMFUNC.CCA_AppendCSV(g_strInputCsv, 0) = False Then
            FuncPCST23 = False
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Exit Function
        End If
        'LOGの出力
        Call VALDARIX_LOG.PrintLogPage("PCST23", g_strPcst23Nm, CStr(g_lngPageCount))
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        FuncPCST23 = True
        Exit Function

' Any runtime error, including a bad strArrMax, frees the buffers, shows a message, logs it and
' returns False.
ErrorHandle:                                                            '例外発生時の処理　★★★

        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv

        '例外メッセージの出力
        MsgBox("NEL10E9999:例外。" & vbCrLf _
                & "Err.Number=" & Err.Number & vbCrLf _
                & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call VALDARIX_LOG.PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCST23 = False
    End Function
    ''' <summary>
    ''' Pages the current group, then moves the begin markers to the current counts so the next
    ''' group starts with fresh rows. It also clears the saved keys so ChangePage treats the next
    ''' group's first row as a match.
    ''' </summary>
    Private Sub Change()
        PCST23_F_D02()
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
    Private Function GetHeadInfo(strKOKANSIKIBETU As String, strNYURYOKUSIKIBETU As String, strTEKIYO As String) As String

        Dim strHead As String
        Dim strDate As String
        Dim strPrintInfo As String
        ' The date text is made from the result of CCA_GetWaNendo for the current year, then the
        ' month with 月 and the day with 日作成.
        strDate = VALDARIX_COMFUNC.CCA_GetWaNendo(CStr(Year(Now))) & CStr(Month(Now)) & "月" & CStr(Microsoft.VisualBasic.Day(Now)) & "日作成"
        strPrintInfo = VALDARIX_COMFUNC.GetPageInfo("VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE", strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0301)
        ' GetPageInfo's result is split by field: field 1 gives the XML file name and field 0 the
        ' report name. Both are also used by FuncPCST23.
        g_strXmlNm = VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strPrintInfo, 1))
        g_strPcst23Nm = VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strPrintInfo, 0))
        strHead = "H1," & Chr(34) & g_strPcst23Nm & Chr(34) & "," & Chr(34) & VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(strDate) & Chr(34)
        GetHeadInfo = strHead
    End Function
    ''' <summary>
    ''' Any kind other than "01" or "02" is dropped. Each buffer grows by one slot when its next
    ''' index passes its bound.
    ''' </summary>
    Private Sub InSertDataToArr(strPCST23_F_D01 As String, strText As String)
        Select Case strPCST23_F_D01
            Case "01"
                If UBound(g_strCsvD1) < g_intD1NW Then
                    ReDim Preserve g_strCsvD1(g_intD1NW)
                End If
                g_strCsvD1(g_intD1NW) = strText
                g_intD1NW = g_intD1NW + 1
            Case "02"
                If UBound(g_strCsvD2) < g_intD2NW Then
                    ReDim Preserve g_strCsvD2(g_intD2NW)
                End If
                g_strCsvD2(g_intD2NW) = strText
                g_intD2NW = g_intD2NW + 1
        End Select
    End Sub
    ''' <summary>
    ''' Writes the group as pages. Each page is the header, every D1 row of the group, a run of D2
    ''' rows, then "T1" between pages. Finally it writes the D1 rows again as T1 lines and stamps
    ''' the page totals on the headers.
    ''' </summary>
    Private Sub PCST23_F_D02()
        Dim i As Integer
        Dim j As Integer
        Dim lngCountKa As Integer
        Dim lngCount As Integer
        ' LngFnk counts the D2 rows written so far, so each page resumes after the last written
        ' row.
        Dim LngFnk As Integer = 0
        lngCountKa = 0
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1

            lngCountKa = lngCountKa + 1
            ' Every page repeats all D1 rows of the group.
            For i = g_lngD1BG To g_intD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW = g_lngInpuNW + 1
            Next
            For i = g_lngD2BG + LngFnk To g_intD2NW - 1   'ループ
                ' lngCount starts at 0 and carries across pages, reset only on a break. ChangePage
                ' saves a new key on its first call, so the ElseIf test normally sees no change. A
                ' row with a new key therefore ends the page, and the next pass writes it first.
                If ChangePage(g_strCsvD2(i)) = False And lngCount < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    LngFnk = LngFnk + 1
                    lngCount = lngCount + 1

                ElseIf ChangePage(g_strCsvD2(i)) = True And lngCount = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    LngFnk = LngFnk + 1
                    lngCount = lngCount + 1
                Else
                    ' A break happens on a key change or after 31 rows. For example, 40 rows with
                    ' one key give pages of 31 and 9.
                    lngCount = 0
                    Exit For
                End If
            Next
            ' Stops once every D2 row is written, which is after one page if the group has none.
            ' "T1" is therefore written only between pages.
            If LngFnk = (g_intD2NW - g_lngD2BG) Then
                Exit Do
            End If
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop
        ' Each D1 row is written again with its first "D1" removed and "T1" put in front.
        For i = g_lngD1BG To g_intD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next
        ' Each H1 line of this group gets the group's page count and its own page number. For
        ' example, two pages give "...,2,1" and "...,2,2".
        j = 1
        For i = g_lngInpuBG To g_lngInpuNW - 1      'ループ
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                j = 1
            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & CStr(lngCountKa) & "," & CStr(j)
                j = j + 1
            End If
        Next

        g_lngPageCount = g_lngPageCount + lngCountKa
    End Sub
    ''' <summary>
    ''' Compares fields 2 and 4 to 8 of the row with the saved key and saves the row's key when they
    ''' differ. When nothing is saved yet, the row's key is adopted first, so the result is False.
    ''' </summary>
    Private Function ChangePage(strText As String) As Boolean
        Dim strSabunn As String
        Dim strNyuryoku As String
        Dim strKeijo As String
        Dim strSi As String
        Dim strSyou As String
        Dim strYoushikisyubetu As String
        strNyuryoku = VALDARIX_COMFUNC.CCA_Split(strText, 2)
        strSabunn = VALDARIX_COMFUNC.CCA_Split(strText, 4)
        strKeijo = VALDARIX_COMFUNC.CCA_Split(strText, 5)
        strSi = VALDARIX_COMFUNC.CCA_Split(strText, 6)
        strSyou = VALDARIX_COMFUNC.CCA_Split(strText, 7)
        strYoushikisyubetu = VALDARIX_COMFUNC.CCA_Split(strText, 8)
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strYousikiSyuBetu = "" Then
            g_strNyuRyoku = strNyuryoku
            g_strSabu = strSabunn
            g_strSi = strKeijo
            g_strSiye = strSi
            g_strSyou = strSyou
            g_strYousikiSyuBetu = strYoushikisyubetu
        End If
        If strNyuryoku <> g_strNyuRyoku Or strSabunn <> g_strSabu Or strKeijo <> g_strSi Or strSi <> g_strSiye Or strSyou <> g_strSyou Or strYoushikisyubetu <> g_strYousikiSyuBetu Then
            ChangePage = True
            g_strNyuRyoku = strNyuryoku
            g_strSabu = strSabunn
            g_strSi = strKeijo
            g_strSiye = strSi
            g_strSyou = strSyou
            g_strYousikiSyuBetu = strYoushikisyubetu
        Else
            ChangePage = False
        End If
    End Function
    ''' <summary>
    ''' Resets only the counters. The saved key fields, header, names and lngTHCount keep their
    ''' values from earlier calls.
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
    ''' Clears every module field and buffer, including the key fields, header and names that
    ''' FuncPCST23 does not reset.
    ''' </summary>
    Public Sub PCST23InizialinfoP()
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strYousikiSyuBetu = ""
        g_strHead = ""
        g_strXmlNm = ""
        g_lngPageCount = 0
        Erase g_strInputCsv                 'ＣＳＶレコード
        Erase g_strCsvD1
        Erase g_strCsvD2
        g_lngInpuNW = 0                      'ＣＳＶレコード数
        g_lngInpuBG = 0                      'ＣＳＶレコード数
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_intD1NW = 0
        g_intD2NW = 0
        lngTHCount = 0                 'ヘッダー数
        g_strPcst23Nm = ""
    End Sub
End Module
