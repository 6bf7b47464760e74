''' <summary>
''' Builds the row list for the PCST24 report from CSV detail lines and appends it to the output
''' CSV. FuncPCST24 filters the lines and sorts the matching ones by branch number into the 01
''' buffer and the 02 buffer. When a new 01 row starts a group, Change passes the buffered group to
''' PCST24_F_D02, which lays it out as pages in g_strInputCsv. The module-level begin and current
''' indexes mark the unwritten group in each buffer, and ChangePage keeps the last seen key fields
''' between calls so it can detect breaks. GetHeadInfo must run before the first data-header row is
''' written, because it fills in the XML file name that row uses.
''' </summary>
Module PCST24

    ''PCST24帳票専用領域 Start
    Private g_strNyuRyoku As String  '入力識別
    Private g_strSabu As String      's部
    Private g_strSi As String        '支
    Private g_strSiye As String      '支
    Private g_strSyou As String      '章
    Private g_strYousikiSyuBetu As String '様式種別
    Private g_strHead As String ''ヘッダ情報
    Private g_strXmlNm As String '電子納品ファイル序数

    Private g_lngPageCount As Integer  'ページ数
    ''' <summary>
    ''' Output rows in write order: one XML_ID row first, then for each page an H1 header, the 01
    ''' rows and the 02 rows, with T1 rows between pages and after the last one.
    ''' </summary>
    Private g_strInputCsv() As String  '書込みCSV 
    ''' <summary>
    ''' Both buffers keep rows from every group. Only the slots from the begin index up to the
    ''' current index minus one belong to the group that is not yet written.
    ''' </summary>
    Private g_strCsvD1() As String     'D01の処理保留文字格納
    Private g_strCsvD2() As String     'D02の処理保留文字格納
    ''' <summary>
    ''' g_lngInpuNW is the next free output slot. g_lngInpuBG is where the current group's output
    ''' began, so page numbering touches only that group.
    ''' </summary>
    Private g_lngInpuNW As Integer     '書込みCSV現在行
    Private g_lngInpuBG As Integer     '書き込みCSV開始行
    ''' <summary>
    ''' When a current index is greater than its begin index, rows are waiting to be written.
    ''' </summary>
    Private g_lngD1BG As Integer       'D1開始位置
    Private g_lngD2BG As Integer       'D2開始位置
    Private g_intD1NW As Integer       'D1現在位置
    Private g_intD2NW As Integer       'D2現在位置
    ''PCST24帳票専用領域 End

    ''PCST24帳票内の定数区画 Start
    Private Const B731 As String = "B731"
    Private Const K611 As String = "K611"
    Private Const C0401 As String = "0401"
    ''' <summary>
    ''' Group counter. FuncPCST24 sets it to 1 and Change adds one for each group written.
    ''' </summary>
    Private lngTHCount As Integer

    '帳票名称
    Private g_strPcst24Nm As String


    ''' <summary>
    ''' strArrMax holds two comma-separated counts that size the 01 and 02 buffers. Returns True
    ''' once the rows are appended; on every failure path the three arrays are released and False is
    ''' returned.
    ''' </summary>
    Public Function FuncPCST24(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        On Error GoTo Err_FuncPCST24

        Dim strArr() As String
        Dim strLine As String
        Dim Str1 As String
        Dim Str2 As String '交換識別
        Dim Str3 As String '入力識別
        Dim Str4 As String '伝票項目枝番
        Dim Str5 As String '摘要
        Dim Str7 As String
        Dim i As Integer

        ' Resets only the indexes and the page total. The key fields and the header persist from
        ' the previous call unless PCST24InizialinfoP runs.
        Inizialinfo()

        strArr = Split(strArrMax, ",")

        '配列行数の設定
        ReDim g_strCsvD1(Val(strArr(0)))
        ReDim g_strCsvD2(Val(strArr(1)))
        ' Each page repeats the 01 rows and adds header and T1 rows, so the start size is twice
        ' the detail total. Every write still grows the array by one slot when it is full.
        ReDim g_strInputCsv((Val(strArr(0)) + Val(strArr(1))) * 2)

        lngTHCount = 1 ''帳票位置
        'CSV出力ヘッダー作成
        Str7 = "XML_ID=""PCST24"" XML_File="
        '項目内容
        For i = 0 To UBound(arr)
            strLine = arr(i)
            ' Only detail lines, whose first non-blank character is "2", are used; header lines
            ' are skipped.
            If Left$(LTrim(strLine), 1) = "2" Then   ''1:ヘッダー　2:明細
                '伝票識別ごとに追加
                Str1 = VALDARIX_COMFUNC.CCA_Split(strLine, 2)   '交換識別
                If Str1 = B731 Then
                    Str2 = VALDARIX_COMFUNC.CCA_Split(strLine, 3)   '入力識別
                    If Str2 = K611 Then
                        Str3 = VALDARIX_COMFUNC.CCA_GetItem(strLine, 9, True)  ''01.帳票内容レイアウト
                        If Str3 = C0401 Then
                            Str4 = VALDARIX_COMFUNC.CCA_Split(strLine, 4)   '伝票項目枝番
                            ' A new 01 row while rows are still buffered means the previous group
                            ' is complete. It is written out here, before this row's header
                            ' replaces g_strHead.
                            If (g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG) And Str4 = "01" Then
                                Call Change()
                            End If

                            If Str4 = "01" Then
                                Str5 = VALDARIX_COMFUNC.CCA_Split(strLine, 5)   '摘要
                                '''ヘッダー項目取得
                                g_strHead = GetHeadInfo(Str1, Str2, Str5)
                                ' True only for the very first output row. GetHeadInfo, called
                                ' just above, has already set g_strXmlNm, which this row uses.
                                If g_lngInpuNW = 0 Then    ''DATAヘッダー
                                    '' 配列数不足の場合は拡張
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    End If
                                    g_strInputCsv(g_lngInpuNW) = Str7 & """" & g_strXmlNm & """"
                                    g_lngInpuNW = g_lngInpuNW + 1
                                End If
                                ' An empty header stops the whole run, including groups that were
                                ' already buffered.
                                If IsNothing(g_strHead) Or g_strHead = "" Then
                                    FuncPCST24 = False

                                    g_strCsvD1 = Nothing
                                    g_strCsvD2 = Nothing
                                    g_strInputCsv = Nothing
                                    Exit Function
                                End If
                            End If
                            ' InSertDataToArr drops rows whose branch is neither 01 nor 02.
                            Call InSertDataToArr(Str4, VALDARIX_COMFUNC.CCA_ChangeLineFirst(Str4, strLine))
                        End If
                    End If
                End If
            End If
        Next

        ' No later 01 row will trigger a flush for the last group, so it is written out here.
        If g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG Then
            Call Change()
        End If

        'ページ集計
        '「レコード数調整処理
        If CCA_RecordChanage(g_strInputCsv, 0, "PCST24") = False Then
            FuncPCST24 = False

            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If
        'CSV書き込みファイルへの追加書き込み
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            FuncPCST24 = False

            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If
        PrintLogPage("PCST24", g_strPcst24Nm, g_lngPageCount)

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        FuncPCST24 = True
        Exit Function

' Reached on any runtime error. It shows the error, logs it, and returns False.
Err_FuncPCST24:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing

        MsgBox("NEL10E9999:例外。" & vbCrLf &
               "Err.Number=" & Err.Number & vbCrLf &
                "Err.Description=" & Err.Description, vbCritical,
                "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCST24 = False
        Exit Function

    End Function

    ''' <summary>
    ''' After the group is written, the begin indexes move to the current ends so the next group
    ''' starts after it. The six key fields are cleared so that ChangePage adopts the next group's
    ''' first 02 row instead of treating it as a break.
    ''' </summary>
    Private Sub Change()
        Call PCST24_F_D02()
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
    ''' Returns an H1 row holding the report name and a creation date. It also sets g_strXmlNm and
    ''' g_strPcst24Nm as side effects.
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim Str1 As String
        Dim Str2 As String
        Dim Str3() As String = New String(4) {}

        Str3(0) = VALDARIX_COMFUNC.CCA_GetWaNendo(Year(Now))
        Str3(1) = Month(Now)
        Str3(2) = "月"
        Str3(3) = Day(Now)
        Str3(4) = "日作成"

        Str1 = ""

        Str2 = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        ' The result is comma-separated: field 0 is the report name and field 1 is the XML file
        ' name.
        Str1 = VALDARIX_COMFUNC.GetPageInfo(Str2, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0401)
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(Str1, 1))
        '帳票名
        g_strPcst24Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(Str1, 0))

        Str1 = ""
        ' For example, month 4 and day 5 give the era-year text followed by "4月5日作成". PCST24_F_D02
        ' later appends the page numbers to this row.
        Str1 = "H1" & "," & """" & g_strPcst24Nm & """" & "," & """" & CCA_EditMojiForCSV_Proc1(Str3(0) & Str3(1) & Str3(2) & Str3(3) & Str3(4)) & """"
        GetHeadInfo = Str1
    End Function

    Private Sub InSertDataToArr(ByVal strPCST24_F_D01 As String, ByVal strText As String)
        Select Case strPCST24_F_D01
            Case "01"
                ' 配列数不足の場合は拡張
                If UBound(g_strCsvD1) < g_intD1NW Then
                    ReDim Preserve g_strCsvD1(g_intD1NW)
                End If
                g_strCsvD1(g_intD1NW) = strText
                g_intD1NW = g_intD1NW + 1
            Case "02"
                ' 配列数不足の場合は拡張
                If UBound(g_strCsvD2) < g_intD2NW Then
                    ReDim Preserve g_strCsvD2(g_intD2NW)
                End If
                g_strCsvD2(g_intD2NW) = strText
                g_intD2NW = g_intD2NW + 1
        End Select

    End Sub

    ''' <summary>
    ''' Writes one buffered group as pages and counts them in j. Each page gets the header, all of
    ''' the group's 01 rows, and then as many 02 rows as fit.
    ''' </summary>
    Private Sub PCST24_F_D02()
        Dim i As Integer
        Dim j As Integer          'ページカウント
        Dim lngZD2 As Integer
        Dim lngCount As Integer   '一覧処理カウント
        Dim lngJudg As Integer

        lngZD2 = 0
        j = 0

        ' Each pass writes one page.
        Do
            '' 配列数不足の場合は拡張
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1

            j = j + 1



            For i = g_lngD1BG To g_intD1NW - 1
                ' 配列数不足の場合は拡張
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            ' lngZD2 counts the 02 rows already placed, so each page resumes where the previous
            ' one stopped.
            For i = g_lngD2BG + lngZD2 To g_intD2NW - 1
                ' A row is added while its keys match and the page holds fewer than 31 rows. When
                ' the keys change, the first ChangePage call stores the new keys and returns True,
                ' and the second call then returns False, so the row closes the page and becomes
                ' the first row of the next page. For example, 70 rows with the same keys give
                ' pages of 31, 31 and 8 rows, so j is 3.
                If ChangePage(g_strCsvD2(i)) = False And lngJudg < 31 Then
                    ' 配列数不足の場合は拡張
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)

                    g_lngInpuNW = g_lngInpuNW + 1

                    lngZD2 = lngZD2 + 1
                    lngJudg = lngJudg + 1
                ElseIf ChangePage(g_strCsvD2(i)) = True And lngJudg = 0 Then
                    ' 配列数不足の場合は拡張
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)

                    g_lngInpuNW = g_lngInpuNW + 1

                    lngZD2 = lngZD2 + 1
                    lngJudg = lngJudg + 1
                Else
                    lngJudg = 0
                    Exit For
                End If
            Next

            ' If all rows are placed the loop ends; otherwise a T1 separator row is written before
            ' the next page. With zero 02 rows, one page is written.
            If lngZD2 = g_intD2NW - g_lngD2BG Then
                Exit Do
            Else
                ' 配列数不足の場合は拡張
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1
            End If
        Loop

        ' After the last page, the 01 rows are written again as T1 rows with their first "D1"
        ' removed.
        For i = g_lngD1BG To g_intD1NW - 1
            ' 配列数不足の場合は拡張
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        'ページ番号編
        lngCount = 1
        ' Appends ",j,n" to each H1 row of this group. For example, 3 pages give ",3,1", ",3,2"
        ' and ",3,3". The XML_ID reset applies only to the first group, whose range includes that
        ' row.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left$(g_strInputCsv(i), 6) = "XML_ID" Then
                lngCount = 1
            End If
            If Left$(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & j & "," & lngCount
                lngCount = lngCount + 1
            End If
        Next

        ' Running total, passed to PrintLogPage at the end.
        g_lngPageCount = g_lngPageCount + j
    End Sub

    ''' <summary>
    ''' Compares fields 2 and 4 to 8 of a 02 row with the stored keys. It returns True and stores
    ''' the row's values when any of them differs.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strNyuRyoku2 As String
        Dim strSabu2 As String
        Dim strSi2 As String
        Dim streSiye2 As String
        Dim strSyou2 As String
        Dim strYousikiSyuBetu2 As String

        strNyuRyoku2 = VALDARIX_COMFUNC.CCA_Split(strText, 2)
        strSabu2 = VALDARIX_COMFUNC.CCA_Split(strText, 4)
        strSi2 = VALDARIX_COMFUNC.CCA_Split(strText, 5)
        streSiye2 = VALDARIX_COMFUNC.CCA_Split(strText, 6)
        strSyou2 = VALDARIX_COMFUNC.CCA_Split(strText, 7)
        strYousikiSyuBetu2 = VALDARIX_COMFUNC.CCA_Split(strText, 8)

        ' When all stored keys are empty (after Change or a full reset), the row's keys are
        ' adopted, so the first row of a group returns False.
        If g_strNyuRyoku = "" And
           g_strSabu = "" And
           g_strSi = "" And
           g_strSiye = "" And
           g_strSyou = "" And
           g_strYousikiSyuBetu = "" Then
            g_strNyuRyoku = strNyuRyoku2
            g_strSabu = strSabu2
            g_strSi = strSi2
            g_strSiye = streSiye2
            g_strSyou = strSyou2
            g_strYousikiSyuBetu = strYousikiSyuBetu2
        End If

        If strNyuRyoku2 <> g_strNyuRyoku Or
               strSabu2 <> g_strSabu Or
               strSi2 <> g_strSi Or
               streSiye2 <> g_strSiye Or
               strSyou2 <> g_strSyou Or
               strYousikiSyuBetu2 <> g_strYousikiSyuBetu Then

            ChangePage = True
            g_strNyuRyoku = strNyuRyoku2
            g_strSabu = strSabu2
            g_strSi = strSi2
            g_strSiye = streSiye2
            g_strSyou = strSyou2
            g_strYousikiSyuBetu = strYousikiSyuBetu2
        Else
            ChangePage = False
        End If
    End Function

    ''PCST24帳票の初期値の設定
    Private Sub Inizialinfo()
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_intD1NW = 0
        g_intD2NW = 0
        g_lngPageCount = 0
    End Sub

    ''PCST24帳票の共通変数を全部クリアする。
    Public Sub PCST24InizialinfoP()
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
        g_strPcst24Nm = ""
    End Sub
End Module
