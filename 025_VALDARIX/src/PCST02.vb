''' <summary>
''' Turns input record lines into a paged print CSV. Lines starting with 2 are filtered by fixed
''' codes and buffered as D1 rows (kind 01) or D2 rows (kind 02). Each new 01 row flushes the
''' buffered group into output pages. FuncPCST02 drives one pass, Change calls PCST02_F_D02 to lay
''' out a group and then moves the begin markers, and ChangePage keeps the previous row's key in
''' module fields to decide page breaks. All of these share the buffers and counters held at module
''' level.
''' </summary>
Module PCST02

    '----------------------------------------
    '機能    :ファイル分割
    '              
    '返り値  :なし
    '機能説明:なし
    '備考    :
    '----------------------------------------
    Private g_strNyuRyoku As String       '入力域識別コード
    ''' <summary>
    ''' With the field above and the four below, holds the page-break key of the last D2 row
    ''' ChangePage saw; all six empty means no key has been taken yet for the current group.
    ''' </summary>
    Private g_strSabu As String           '作付識別コード
    Private g_strSi As String             '市コード
    Private g_strSiye As String           '字コード
    Private g_strSyou As String           '証明番号
    Private g_strYousikiSyuBetu As String '様式種別コード
    ''' <summary>
    ''' H1 header line of the current group from GetHeadInfo; PCST02_F_D02 writes it at the top of
    ''' every page, so it must not be replaced before the previous group is flushed.
    ''' </summary>
    Private g_strHead As String
    ''' <summary>
    ''' File name placed in the XML_ID line that opens the output.
    ''' </summary>
    Private g_strXmlNm As String
    ''' <summary>
    ''' Running total of pages over all groups, added to by PCST02_F_D02 and passed to the page log.
    ''' </summary>
    Private g_lngPageCount As Integer
    Private g_strInputCsv() As String '処理後データ
    ''' <summary>
    ''' D1 and D2 buffers keep every buffered row of the pass; only the slice from the BG marker up
    ''' to the NW count belongs to the group being built.
    ''' </summary>
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String

    ''' <summary>
    ''' NW values are next free indexes (counts) and BG values are where the current group starts,
    ''' so NW greater than BG means rows are waiting to be flushed.
    ''' </summary>
    Private g_lngInpuNW As Integer  '処理後行数
    Private g_lngInpuBG As Integer  '処理後開始行
    Private g_lngD1BG As Integer    '処理前D1開始行
    Private g_lngD2BG As Integer    '処理前D2開始行
    Private g_lngD1NW As Integer    '処理前D1行数
    Private g_lngD2NW As Integer    '処理前D2行数
    ''' <summary>
    ''' Set to 1 at the start of a pass and increased once per flushed group.
    ''' </summary>
    Private lngTHCount As Integer
    ''' <summary>
    ''' Field 2, field 3 and item 9 of a line must equal these three codes or the line is skipped.
    ''' </summary>
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C0201 As String = "0201"
    ''' <summary>
    ''' Report name from GetHeadInfo, used in the H1 line and the page log.
    ''' </summary>
    Private g_strPcst02Nm As String

    '----------------------------------------
    '機能    :ファイル分割
    '              
    '返り値  :なし
    '機能説明:なし
    '備考    :
    '----------------------------------------
    Public Function FuncPCST02(ByVal arr() As String, strArrMax As String) As Boolean

        ' Every exit path, including this handler, sets the three arrays to Nothing and returns
        ' False on failure.
        On Error GoTo E999

        Inizialinfo()
        Dim strReadLine As String
        Dim strD1 As String
        Dim strD2 As String
        Dim strDataKbn As String
        Dim strArr() As String
        Dim lngTh As Integer
        Dim strText As String
        ' strArrMax holds two comma-separated counts used as upper bounds, e.g. "10,40" gives
        ' D1(10), D2(40) and an output array of upper bound 100; all three still grow by one when
        ' full.
        strArr = Split(strArrMax, ",")
        ReDim g_strCsvD1(Val(strArr(0)))
        ReDim g_strCsvD2(Val(strArr(1)))
        ReDim g_strInputCsv((Val(strArr(0)) + Val(strArr(1))) * 2)
        Dim strXML_ID As String
        lngTHCount = 1
        strXML_ID = "XML_ID=" & Chr(34) & "PCST02" & Chr(34) & " XML_File="
        For lngTh = 0 To UBound(arr)
            strReadLine = arr(lngTh)
            If Left(LTrim(strReadLine), 1) = "2" Then
                strD1 = CCA_Split(strReadLine, 2)
                If strD1 <> E751 Then Continue For
                strD2 = CCA_Split(strReadLine, 3)
                If strD2 <> J611 Then Continue For
                If CCA_GetItem(strReadLine, 9, True) <> C0201 Then Continue For
                strDataKbn = CCA_Split(strReadLine, 4)

                ' A 01 row opens a new group, so the pending group is flushed first while
                ' g_strHead still holds that group's header.
                If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
                    If strDataKbn = "01" Then Change()
                End If
                If strDataKbn = "01" Then
                    Dim tekiyou As String = CCA_Split(strReadLine, 5)
                    g_strHead = GetHeadInfo(strD1, strD2, tekiyou)

                    ' Only the very first group writes the XML_ID line, using the name that
                    ' GetHeadInfo has just set.
                    If g_lngInpuNW = 0 Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = strXML_ID & Chr(34) & g_strXmlNm & Chr(34)
                        g_lngInpuNW = g_lngInpuNW + 1
                    End If

                    ' An empty header means the report lookup failed, and the whole pass is
                    ' abandoned.
                    If IsNothing(g_strHead) Or g_strHead = "" Then
                        FuncPCST02 = False
                        g_strCsvD1 = Nothing
                        g_strCsvD2 = Nothing
                        g_strInputCsv = Nothing
                        Exit Function
                    End If
                End If
                strText = CCA_ChangeLineFirst(strDataKbn, strReadLine)
                ' Rows of kinds other than 01 and 02 are converted but not kept.
                InSertDataToArr(strDataKbn, strText)
            End If
        Next

        ' The last group has no following 01 row to trigger its flush, so it is flushed here.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            Change()
        End If

        ' The assembled output goes through three helper steps in turn, and the first one that
        ' returns False ends the pass.
        If CCA_RecordChanage(g_strInputCsv, 0, "PCST02") = False Then
            FuncPCST02 = False
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If
        If CCA_KetasuChanage(g_strInputCsv, C0201) = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            FuncPCST02 = False
            Exit Function
        End If
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            FuncPCST02 = False
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If
        Call PrintLogPage("PCST02", g_strPcst02Nm, g_lngPageCount)

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        FuncPCST02 = True
        Exit Function

E999:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCST02 = False
    End Function

    ''' <summary>
    ''' Flushes the pending group, then moves the begin markers to the current counts so the next
    ''' group starts after it, and clears the page-break key so ChangePage takes it fresh from the
    ''' next group's first D2 row.
    ''' </summary>
    Private Sub Change()

        PCST02_F_D02()
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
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
    ''' Returns H1,"report name","date text" and as a side effect sets g_strXmlNm and g_strPcst02Nm
    ''' from fields 1 and 0 of the lookup result; an empty lookup returns Nothing and leaves both
    ''' unchanged.
    ''' </summary>
    Private Function GetHeadInfo(strKOKANSIKIBETU As String, strNYURYOKUSIKIBETU As String, strTEKIYO As String) As String
        Dim arrPage(4) As String
        ' Date text is the era year from CCA_GetWaNendo followed by month, 月, day and 日作成, taken
        ' from the current clock.
        arrPage(0) = CCA_GetWaNendo(Year(Now))
        arrPage(1) = Month(Now)
        arrPage(2) = "月"
        arrPage(3) = Day(Now)
        arrPage(4) = "日作成"
        Dim strPage As String = String.Join("", arrPage)

        Dim strArray As String = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        Dim strReturn As String = GetPageInfo(strArray, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0201)
        If IsNothing(strReturn) Or strReturn = "" Then
            GetHeadInfo = Nothing
            Exit Function
        Else
            g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strReturn, 1))
            g_strPcst02Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strReturn, 0))
            Dim strText1 As String
            strText1 = "H1" & "," & Chr(34) & g_strPcst02Nm & Chr(34) & "," & Chr(34) & CCA_EditMojiForCSV_Proc1(strPage) & Chr(34)
            GetHeadInfo = strText1
        End If
    End Function
    ''' <summary>
    ''' Appends a row to the buffer picked by kind; the array grows to exactly the needed index when
    ''' full.
    ''' </summary>
    Private Sub InSertDataToArr(ByRef strPCST02_F_D01 As String, ByRef strText As String)

        Select Case strPCST02_F_D01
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

        Exit Sub

    End Sub
    ''' <summary>
    ''' Lays out one group as pages: each page is the header, all D1 rows of the group, then up to
    ''' 31 D2 rows, and pages are separated by a T1 line. lngCount counts D2 rows written and starts
    ''' at 0.
    ''' </summary>
    Private Sub PCST02_F_D02()
        Dim i As Integer
        Dim lngCnn As Integer
        Dim lngCount As Integer
        Dim lngPage As Integer
        lngCnn = 0
        lngPage = 0
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            '↓↓2014/08/29 ADD BEGIN
            lngPage = lngPage + 1
            '↑↑2014/08/29 ADD END

            For i = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If

                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)

                g_lngInpuNW = g_lngInpuNW + 1

            Next i
            For i = g_lngD2BG + lngCount To g_lngD2NW - 1
                ' ChangePage also stores the new key, so the second call on the same row in the
                ' Else branch sees no change. As a result, a row with a new key, or a row arriving
                ' when 31 rows are already on the page, ends the page and is written first on the
                ' next one.
                If Not ChangePage(g_strCsvD2(i)) And lngCnn < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngCount = lngCount + 1
                    lngCnn = lngCnn + 1
                Else

                    If ChangePage(g_strCsvD2(i)) And lngCnn = 0 Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                        g_lngInpuNW = g_lngInpuNW + 1
                        lngCount = lngCount + 1
                        lngCnn = lngCnn + 1
                    Else

                        lngCnn = 0
                        GoTo Rtn

                    End If


                End If
            Next i

Rtn:

            ' With no D2 rows, e.g. BG = NW = 5, this exits after the first header and D1 rows, so
            ' a group always has at least one page.
            If lngCount = g_lngD2NW - g_lngD2BG Then Exit Do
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


            ' After the last page, each D1 row is repeated with its first D1 text replaced, e.g.
            ' "D1,abc" becomes "T1,abc".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1

        Next i

        Dim LNGPCB As Integer = 1
        ' Each H1 line of this group gets the group's page total and its own page number, e.g.
        ' three pages give ",3,1", ",3,2" and ",3,3"; an XML_ID line in range restarts the
        ' numbering.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                LNGPCB = 1
            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & lngPage & "," & LNGPCB
                LNGPCB = LNGPCB + 1
            End If
        Next
        g_lngPageCount = g_lngPageCount + lngPage
    End Sub
    ''' <summary>
    ''' Compares fields 2 and 4 to 8 of a D2 row with the stored key and returns True when any
    ''' differ, storing the new key. When no key is stored yet, the row's key is taken first, so the
    ''' first row returns False.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strNyuRyoku As String
        Dim strSabu As String
        Dim strSi As String
        Dim strSiye As String
        Dim strSyou As String
        Dim strYousikiSyu As String
        strNyuRyoku = CCA_Split(strText, 2)
        strSabu = CCA_Split(strText, 4)
        strSi = CCA_Split(strText, 5)
        strSiye = CCA_Split(strText, 6)
        strSyou = CCA_Split(strText, 7)
        strYousikiSyu = CCA_Split(strText, 8)
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strYousikiSyuBetu = "" Then
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strYousikiSyuBetu = strYousikiSyu
        End If
        If strNyuRyoku <> g_strNyuRyoku Or strSabu <> g_strSabu Or strSi <> g_strSi Or strSiye <> g_strSiye Or strSyou <> g_strSyou Or strYousikiSyu <> g_strYousikiSyuBetu Then
            ChangePage = True
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strYousikiSyuBetu = strYousikiSyu
        Else
            ChangePage = False
        End If

    End Function
    ''' <summary>
    ''' Resets only the counters; the key fields and header are left as they are.
    ''' </summary>
    Private Sub Inizialinfo()
        g_lngInpuNW = 0 '更新後レコード数
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngPageCount = 0
    End Sub
    ''' <summary>
    ''' Clears all module state, including the buffers, names and key fields, for use between
    ''' passes.
    ''' </summary>
    Sub PCST02InizialinfoP()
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
        g_lngInpuNW = 0 '更新後レコード数
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        lngTHCount = 0
        g_strPcst02Nm = ""
    End Sub
End Module
