' Turns the input report lines that match a fixed list ID, group number and page code into print
' CSV lines for the PCST05 layout. FuncPCST05 filters the lines and buffers "01" lines in
' g_strCsvD1 and "02" lines in g_strCsvD2. Each "01" line that arrives while buffered lines are
' pending closes the previous group through Change. PCST05_F_D02 writes that group into
' g_strInputCsv as pages: a header, the D1 lines, then D2 lines, with ChangePage splitting pages
' when the D2 key fields change. The counters and key strings are module-level and persist between
' calls; PCST05InizialinfoP clears all of them, while Inizialinfo resets only the counters.
Option Strict Off
Option Explicit On

Module PCST05
    Private g_strHead As String
    Private g_strInputCsv() As String
    ''' <summary>
    ''' Next free index in g_strInputCsv. g_lngInpuBG marks where the group now being paged begins,
    ''' so the H1 numbering in PCST05_F_D02 touches only that group's lines.
    ''' </summary>
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    Private g_lngPageCount As Integer
    Private g_strXmlNm As String
    ''' <summary>
    ''' BG values mark the first buffered D1/D2 line of the open group, and NW values mark the next
    ''' free slot. NW greater than BG means the group holds lines not yet written out.
    ''' </summary>
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    Private lngTHCount As Integer
    ''' <summary>
    ''' Key fields of the last D2 line ChangePage compared. If all are empty, no key is held yet and
    ''' the next line's fields are adopted.
    ''' </summary>
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String
    Const E751 As String = "E751"
    Const J611 As String = "J611"
    Const KBN0401 As String = "0401"
    Dim g_strPageName As String
    ''' <summary>
    ''' Returns True only when all matching lines are written and the three CCA post-processing
    ''' steps succeed. Every path clears the three buffers before leaving.
    ''' </summary>
    Public Function FuncPCST05(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        On Error GoTo ErrHandler
        Dim lngcount As Integer
        Dim strCsvTmp As String
        Dim strListID As String
        Dim strKumiNo As String
        Dim strDataKBN As String
        Dim strPageKBN As String
        Dim strTEKIYO As String
        Dim strPCST05_F_D01 As String
        Dim strArrTmp() As String
        Dim strXMLFILE As String
        '0埋め
        Inizialinfo()
        ' strArrMax must hold at least two comma-separated numbers. If the second is missing, the
        ' index error jumps to ErrHandler. For example, "10,40" gives upper bounds 10, 40 and
        ' (10+40)*2+3 = 103, and the arrays still grow on demand.
        strArrTmp = Split(strArrMax, ",")
        ReDim g_strCsvD1(Val(strArrTmp(0)))
        ReDim g_strCsvD2(Val(strArrTmp(1)))
        ReDim g_strInputCsv((Val(strArrTmp(0)) + Val(strArrTmp(1))) * 2 + 3)

        lngTHCount = 1
        strXMLFILE = "XML_ID=""PCST05"" XML_File="
        For lngcount = 0 To UBound(arr)
            strCsvTmp = arr(lngcount)

            ' Only lines starting with "2" that carry E751, J611 and page code 0401 are used; all
            ' other lines are skipped silently.
            If Left(LTrim(strCsvTmp), 1) = "2" Then
                strListID = CCA_Split(strCsvTmp, 2)
                If strListID = E751 Then
                    strKumiNo = CCA_Split(strCsvTmp, 3)
                    If strKumiNo = J611 Then
                        strDataKBN = CCA_Split(strCsvTmp, 4)
                        strPageKBN = CCA_GetItem(strCsvTmp, 9, True)
                        If strPageKBN = KBN0401 Then
                            ' A new "01" line after buffered data starts a new group, so the
                            ' pending group is paged out first with the old header.
                            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strDataKBN = "01" Then
                                Call Change()
                            End If
                            If strDataKBN = "01" Then
                                strTEKIYO = CCA_Split(strCsvTmp, 5)
                                '連番で入力情報を取得する
                                g_strHead = GetHeadInfo(strListID, strKumiNo, strTEKIYO)
                                ' The XML_ID line is written once at index 0. It uses the
                                ' g_strXmlNm that GetHeadInfo has just set.
                                If g_lngInpuNW = 0 Then
                                    ' Each write checks capacity first and grows the array by one
                                    ' slot if the index is past the end.
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    g_strInputCsv(g_lngInpuNW) = strXMLFILE & """" & g_strXmlNm & """"
                                    g_lngInpuNW = g_lngInpuNW + 1
                                End If
                                If IsNothing(g_strHead) Or g_strHead = "" Then
                                    g_strCsvD1 = Nothing
                                    g_strCsvD2 = Nothing
                                    g_strInputCsv = Nothing
                                    Return False
                                End If
                            End If
                            strPCST05_F_D01 = CCA_ChangeLineFirst(strDataKBN, strCsvTmp)
                            Call InSertDataToArr(strDataKBN, strPCST05_F_D01)
                        End If
                    End If
                End If
            End If
        Next lngcount
        ' The last group has no following "01" line to close it, so it is flushed here.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            Call Change()
        End If
        ' The three steps run in this order on the finished buffer, and the first one that fails
        ' makes the function return False.
        If CCA_RecordChanage(g_strInputCsv, 0, "PCST05") = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If
        If CCA_KetasuChanage(g_strInputCsv, KBN0401) = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        FuncPCST05 = True
        '２０２２／０５／１７　ログページ追加
        PrintLogPage("PCST05", g_strPageName, g_lngPageCount)
        Exit Function
' The function value is never set on this path, so the caller receives False.
ErrHandler:
        '0埋め
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Exit Function
    End Function
    ''' <summary>
    ''' Writes the open group, then moves the BG markers to the current ends so that later lines
    ''' form a new group. It also clears the D2 key so the next group starts with no key.
    ''' </summary>
    Private Sub Change() '（改ページ）
        Call PCST05_F_D02()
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
    ''' Builds the H1 header: the era year from CCA_GetWaNendo, then month, "月", day and "日作成" from
    ''' today's date. It returns Nothing when no page settings are found.
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strHead(4) As String
        Dim strHEADINPUTCSV As String
        Dim strSETNAMES As String
        Dim strHEADINPUT As String
        Dim strSETNAME As String

        strHead(0) = CCA_GetWaNendo(CStr(Year(Now)))
        strHead(1) = Month(Now)
        strHead(2) = "月"
        strHead(3) = Day(Now)
        strHead(4) = "日作成"

        strHEADINPUTCSV = strHead(0) & strHead(1) & strHead(2) & strHead(3) & strHead(4)

        strSETNAMES = "VALDARIX_02_REPORTNAME" & "," & "VALDARIX_02_XMLFILE"
        ' The lookup returns a comma-separated pair: field 0 is the page name used in H1 and the
        ' log, and field 1 is the XML file name used in the XML_ID line.
        strSETNAME = GetPageInfo(strSETNAMES, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", KBN0401)
        If IsNothing(strSETNAME) Or strSETNAME = "" Then Return Nothing
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strSETNAME, 1))
        g_strPageName = CCA_EditMojiForCSV_Proc1(CCA_Split(strSETNAME, 0))
        strHEADINPUT = "H1" & "," & """" & g_strPageName & """" & "," & """" & CCA_EditMojiForCSV_Proc1(strHEADINPUTCSV) & """"
        Return strHEADINPUT

    End Function
    ''' <summary>
    ''' Appends the line to the D1 or D2 buffer according to the data code and advances that
    ''' buffer's counter. Any other code is dropped.
    ''' </summary>
    Private Sub InSertDataToArr(ByRef strPCST05_F_D01 As String, ByRef strText As String) 'データを配列に入れる
        Select Case strPCST05_F_D01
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
    ''' Each pass of the Do loop writes one page. The page number and count are appended to the H1
    ''' lines only after all pages are known.
    ''' </summary>
    Private Sub PCST05_F_D02() 'D2
        Dim lngcount As Integer
        Dim G_lngOnePageInputCNT As Integer
        Dim G_lngOnePageInputCNT2 As Integer
        Dim lngpage As Integer
        Dim lngD2PointCount As Integer

        G_lngOnePageInputCNT = 0
        G_lngOnePageInputCNT2 = 0
        lngpage = 0
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1

            lngpage = lngpage + 1
            ' Every page repeats all of the group's D1 lines after its header.
            For lngcount = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngcount)
                g_lngInpuNW = g_lngInpuNW + 1
            Next lngcount
            ' G_lngOnePageInputCNT2 counts the D2 lines already written, so each page continues
            ' where the previous page stopped.
            For lngcount = g_lngD2BG + G_lngOnePageInputCNT2 To g_lngD2NW - 1
                ' A page holds at most 31 D2 lines. For example, 70 lines with one key give pages
                ' of 31, 31 and 8.
                If ChangePage(g_strCsvD2(lngcount)) = False And lngD2PointCount < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngcount)
                    g_lngInpuNW = g_lngInpuNW + 1
                    G_lngOnePageInputCNT2 = G_lngOnePageInputCNT2 + 1
                    lngD2PointCount = lngD2PointCount + 1
                Else
                    ' ChangePage is called again here. After it has reported a change, it has
                    ' already taken that line's keys. The triggering line then compares equal and
                    ' is written as the first line of the next page.
                    If ChangePage(g_strCsvD2(lngcount)) = True And lngD2PointCount = 0 Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngcount)
                        g_lngInpuNW = g_lngInpuNW + 1
                        G_lngOnePageInputCNT2 = G_lngOnePageInputCNT2 + 1
                        lngD2PointCount = lngD2PointCount + 1
                    Else
                        lngD2PointCount = 0
                        Exit For
                    End If
                End If
            Next lngcount
            ' The loop ends once every D2 line of the group is written, and the last page gets no
            ' T1 line from here. A group with no D2 lines gives a single page.
            If G_lngOnePageInputCNT2 = g_lngD2NW - g_lngD2BG Then Exit Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop
        ' The D1 lines are written once more as trailer rows. The first "D1" in each is replaced
        ' by the "T1" prefix, so "D1,x" becomes "T1,x".
        For lngcount = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngcount), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next lngcount
        Dim lngXmlidNo As Integer
        lngXmlidNo = 1
        ' Each H1 line of this group gets the page total and its own position, e.g. three pages
        ' give ",3,1", ",3,2" and ",3,3". An XML_ID line restarts the position at 1.
        For lngcount = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngcount), 6) = "XML_ID" Then
                lngXmlidNo = 1
            End If
            If Left(g_strInputCsv(lngcount), 2) = "H1" Then
                g_strInputCsv(lngcount) = g_strInputCsv(lngcount) & "," & CStr(lngpage) & "," & CStr(lngXmlidNo)
                lngXmlidNo = lngXmlidNo + 1
            End If

        Next lngcount

        g_lngPageCount = g_lngPageCount + lngpage
    End Sub
    ''' <summary>
    ''' Compares six fields of a D2 line with the stored key. It returns True when any field differs
    ''' and then adopts the line's fields as the new key.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean '項目情報にチェンジする
        Dim strNYURYOKUSIKIBETU As String
        Dim strKUMI As String
        Dim strSIBU As String
        Dim strSYOU As String
        Dim strSIYOU As String
        Dim strNENGATU As String

        strNYURYOKUSIKIBETU = CCA_Split(strText, 2)
        strKUMI = CCA_Split(strText, 4)
        strSIBU = CCA_Split(strText, 5)
        strSYOU = CCA_Split(strText, 6)
        strSIYOU = CCA_Split(strText, 7)
        strNENGATU = CCA_Split(strText, 8)
        ' With no key held, the first line becomes the key, so it never counts as a change.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNYURYOKUSIKIBETU
            g_strSabu = strKUMI
            g_strSi = strSIBU
            g_strSiye = strSYOU
            g_strSyou = strSIYOU
            g_strNenGatu = strNENGATU
        End If
        If strNYURYOKUSIKIBETU <> g_strNyuRyoku Or strKUMI <> g_strSabu Or strSIBU <> g_strSi Or strSYOU <> g_strSiye Or strSIYOU <> g_strSyou Or strNENGATU <> g_strNenGatu Then
            ChangePage = True
            g_strNyuRyoku = strNYURYOKUSIKIBETU
            g_strSabu = strKUMI
            g_strSi = strSIBU
            g_strSiye = strSYOU
            g_strSyou = strSIYOU
            g_strNenGatu = strNENGATU
        Else
            ChangePage = False
        End If
    End Function
    ''' <summary>
    ''' Resets only the counters. The key strings, header and lngTHCount are left as they are.
    ''' </summary>
    Private Sub Inizialinfo() 'インズアル
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngPageCount = 0
    End Sub
    ''' <summary>
    ''' Clears every buffer, counter and key of the module. Unlike FuncPCST05, it sets lngTHCount to
    ''' 0 rather than 1.
    ''' </summary>
    Public Sub PCST05InizialinfoP()
        g_strHead = ""
        g_strInputCsv = Nothing
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_lngPageCount = 0
        g_strXmlNm = ""
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        lngTHCount = 0
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strPageName = ""
    End Sub
End Module
