' Builds the CSV input for a printed form from incoming records. FuncPCST17 keeps only lines that
' match three fixed codes, buffers their "01" rows in the D1 array and their "02" rows in the D2
' array, and lets each new "01" row or the end of input close a group. Change then calls
' PCST17_F_D02 to lay that group out as pages in g_strInputCsv. The arrays, the BG/NW index pairs
' and the ChangePage key fields are shared module state, so Inizialinfo must run first and the BG
' markers must move forward after every flush. Page totals go to DicPageSum and DicPageHead, and
' PrintLog writes them once the CSV has been passed on.
Imports Scripting

Module PCST17
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C1601 As String = "1601"
    Private Const PCST17NM As String = "就労移行支援提供実績記録票（様式１６）"
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String
    Private g_strHead As String
    Private g_strXmlNm As String
    Private g_lngPageCount As Integer
    Private g_Temp As String
    Private g_strReportNm As String
    ''' <summary>
    ''' Output lines, plus the D1 ("01") and D2 ("02") row buffers. Each array grows one slot at a
    ''' time with ReDim Preserve whenever its write index passes UBound.
    ''' </summary>
    Private g_strInputCsv() As String
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    ''' <summary>
    ''' Each *NW field is the next free index in its array. Each *BG field marks where the group not
    ''' yet flushed begins, so NW minus BG is that group's row count.
    ''' </summary>
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    Private lngTHCount As Integer
    ''' <summary>
    ''' Both dictionaries are keyed by the record code. DicPageSum holds the page total as a string,
    ''' and DicPageHead holds the report name taken from the first header for that code.
    ''' </summary>
    Private DicPageSum As New Dictionary(Of String, String)
    Private DicPageHead As New Dictionary(Of String, String)


    Public Function FuncPCST17(ByVal arr As String(), ByVal strArrMax As String) As Boolean
        On Error GoTo Err_PrintBeginDocument

        Dim strNewLine As String
        Dim Text As String, strUsingArr() As String

        Call Inizialinfo()

        ' strArrMax holds the two buffer sizes as "D1,D2". For example, "3,40" gives g_strCsvD1 a
        ' UBound of 3, g_strCsvD2 a UBound of 40, and g_strInputCsv a UBound of (3+40)*2+1 = 87.
        strUsingArr = Split(strArrMax, ",")

        ReDim g_strCsvD1(Val(strUsingArr(0)))
        ReDim g_strCsvD2(Val(strUsingArr(1)))
        ReDim g_strInputCsv(((Val(strUsingArr(0)) + Val(strUsingArr(1))) * 2) + 1)

        lngTHCount = 1

        Text = "XML_ID=" + Chr(34) + "PCST17" + Chr(34) + " XML_File="
        For i As Integer = 0 To UBound(arr)
            strNewLine = arr(i)
            ' Only lines whose first non-blank character is "2" are examined. Their fields are
            ' then checked against E751, J611 and the code in item 9.
            If Left(LTrim(strNewLine), 1) = "2" Then
                Dim KOKANSIKIBETU As String = CCA_Split(strNewLine, 2)
                If KOKANSIKIBETU = E751 Then
                    Dim NYURYOKUSIKIBETU As String = CCA_Split(strNewLine, 3)
                    If NYURYOKUSIKIBETU = J611 Then
                        Dim strCODE As String = CCA_GetItem(strNewLine, 9, True)
                        If strCODE = C1601 Then
                            If IsNothing(g_Temp) Or g_Temp = "" Then
                                g_Temp = strCODE
                            End If
                            Dim strDataKbn As String = CCA_Split(strNewLine, 4)

                            ' A new "01" row begins a new group, so any buffered rows are flushed
                            ' first. This must happen before GetHeadInfo replaces g_strHead,
                            ' because PCST17_F_D02 stamps the old header onto the pages it writes.
                            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strDataKbn = "01" Then
                                Call Change()
                            End If
                            If g_Temp <> strCODE Then

                                Call GetDicPageSum()

                                g_Temp = strCODE
                                g_lngPageCount = 0
                            End If

                            If strDataKbn = "01" Then
                                Dim strTEKIYO As String = CCA_Split(strNewLine, 5)
                                g_strHead = GetHeadInfo(KOKANSIKIBETU, NYURYOKUSIKIBETU, strTEKIYO, strCODE)
                                ' The XML_ID line is written once, at index 0, before the first
                                ' group. It needs g_strXmlNm, which GetHeadInfo has just set.
                                If g_lngInpuNW = 0 Then
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    End If
                                    g_strInputCsv(g_lngInpuNW) = Text & Chr(34) & g_strXmlNm & Chr(34)
                                    g_lngInpuNW = g_lngInpuNW + 1
                                End If
                                ' If no report name or XML file could be found, the run stops and
                                ' the buffers are released. The method returns False without
                                ' writing anything.
                                If IsNothing(g_strHead) Or g_strHead = "" Then
                                    g_strCsvD1 = Nothing
                                    g_strCsvD2 = Nothing
                                    g_strInputCsv = Nothing
                                    Return False
                                End If
                            End If

                            Call InSertDataToArr(strDataKbn, CCA_ChangeLineFirst(strDataKbn, strNewLine))
                        End If
                    End If
                End If
            End If
        Next i

        ' Flushes the last group, since no later "01" row will trigger the flush.
        If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) Then
            Call Change()
        End If

        Call GetDicPageSum()

        ' The finished lines are handed on from index 0. If either step fails, the buffers are
        ' released and the method returns False.
        If CCA_RecordChanage(g_strInputCsv, 0, "PCST17") = False Then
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

        Call PrintLog()

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        Return True

Err_PrintBeginDocument:

        ' The error path releases the buffers, shows the error number and description, and logs
        ' them before returning False.
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & _
               "Err.Number=" & Err.Number & vbCrLf & _
               "Err.Description=" & Err.Description, _
               MsgBoxStyle.Critical, _
               "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function
    ''' <summary>
    ''' Writes the pending group's pages, then moves every BG marker up to its NW index so the next
    ''' group starts empty. It also clears the ChangePage keys so the next group's first D2 row sets
    ''' new keys instead of forcing a page break.
    ''' </summary>
    Private Sub Change()
        Call PCST17_F_D02()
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

    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String, ByVal Code As String) As String
        Dim DATE_CREATED As String
        ' The date text is the year from CCA_GetWaNendo joined with the month and day, followed by
        ' the "月" and "日作成" markers.
        DATE_CREATED = CCA_GetWaNendo(Year(Now)) & Month(Now) & "月" & Day(Now) & "日作成"

        Dim strOutput As String
        Dim strItem As String = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        ' GetPageInfo returns a comma-separated pair: field 0 is the report name and field 1 is
        ' the XML file name. An empty result makes this method return Nothing.
        strOutput = GetPageInfo(strItem, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", Code)
        If IsNothing(strOutput) Or strOutput = "" Then
            Return Nothing
        End If
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strOutput, 1))

        Dim strIn As String
        ' The header line reads H1,"report name","date". PCST17_F_D02 later adds the page count
        ' and page number to it.
        strIn = "H1" & "," & """" & CCA_EditMojiForCSV_Proc1(CCA_Split(strOutput, 0)) & """" & "," & """" & CCA_EditMojiForCSV_Proc1(DATE_CREATED) & """"
        g_strReportNm = LTrim(CCA_EditMojiForCSV_Proc1(CCA_Split(strOutput, 0)))
        If Not DicPageHead.ContainsKey(Code) Then
            DicPageHead.Add(Code, g_strReportNm)
        End If
        Return strIn
    End Function

    Private Sub InSertDataToArr(ByVal strPCST17_F_D01 As String, ByVal strText As String)

        ' Row kinds other than "01" and "02" are dropped without notice.
        Select Case strPCST17_F_D01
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
    ''' Pages out one group. Every page gets the header, all of the group's D1 rows, then D2 rows
    ''' until 31 are on the page or ChangePage reports a key change. Pages after the first in a
    ''' group are preceded by a lone "T1" line. At the end the D1 rows are repeated once as "T1"
    ''' lines.
    ''' </summary>
    Private Sub PCST17_F_D02()
        Dim i As Integer
        Dim lngD1 As Integer = 0
        Dim lngD2 As Integer = 0
        Dim lngPageCount As Integer = 0

        Do

            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1

            lngPageCount = lngPageCount + 1

            'D1
            For i = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            For i = g_lngD2BG + lngD2 To g_lngD2NW - 1
                ' lngD1 counts D2 rows on the current page, and lngD2 counts D2 rows written for
                ' the whole group. VB's And evaluates both sides, so ChangePage runs on every row
                ' and stores that row's keys even when the 31-row limit is what ends the page.
                If ChangePage(g_strCsvD2(i)) = False And lngD1 < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD2 = lngD2 + 1
                    lngD1 = lngD1 + 1
                Else
                    ' ChangePage is called a second time on the same row. The first call already
                    ' stored this row's keys, so on the next page that row compares as unchanged
                    ' and is written as the page's first line.
                    If ChangePage(g_strCsvD2(i)) = True And lngD1 = 0 Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                        g_lngInpuNW = g_lngInpuNW + 1
                        lngD2 = lngD2 + 1
                        lngD1 = lngD1 + 1
                    Else
                        lngD1 = 0
                        Exit For
                    End If
                End If
            Next

            ' The loop ends once every D2 row in the group is written. An empty D2 buffer gives 0
            ' = 0 on the first pass, so the group produces one page holding only the header and D1
            ' rows.
            If lngD2 = (g_lngD2NW - g_lngD2BG) Then
                Exit Do
            Else
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1

            End If

        Loop

        For i = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' Only the first "D1" in each row is replaced, turning it into a "T1" line.
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        Dim SYUBETUNO As Integer = 1
        ' Appends ",total,number" to each header line in this group. For example, 70 D2 rows with
        ' no key change give pages of 31, 31 and 8, so the headers get ",3,1", ",3,2" and ",3,3".
        ' Numbering restarts at 1 after the XML_ID line.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then SYUBETUNO = 1
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & CStr(lngPageCount) & "," & SYUBETUNO
                SYUBETUNO = SYUBETUNO + 1
            End If
        Next

        g_lngPageCount = g_lngPageCount + lngPageCount

    End Sub

    ''' <summary>
    ''' Compares fields 2 and 4–8 of a D2 row with the stored keys. When all stored keys are empty
    ''' it adopts the row's values, so the first row of a group never counts as a change. On any
    ''' difference it stores the new values and returns True.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim bolFFlg As Boolean
        Dim strNyuRyoku As String = CCA_Split(strText, 2)
        Dim strSabu As String = CCA_Split(strText, 4)
        Dim strSi As String = CCA_Split(strText, 5)
        Dim strSiye As String = CCA_Split(strText, 6)
        Dim strSyou As String = CCA_Split(strText, 7)
        Dim strNenGatu As String = CCA_Split(strText, 8)

        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu
        End If
        If strNyuRyoku <> g_strNyuRyoku Or _
            strSabu <> g_strSabu Or _
            strSi <> g_strSi Or _
            strSiye <> g_strSiye Or _
            strSyou <> g_strSyou Or _
            strNenGatu <> g_strNenGatu Then
            bolFFlg = True
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu
        Else
            bolFFlg = False
        End If

        Return bolFFlg
    End Function

    ''' <summary>
    ''' Resets only the indexes, dictionaries, page count and XML name. g_Temp, the header strings
    ''' and the ChangePage keys keep their values unless PCST17InizialinfoP is called.
    ''' </summary>
    Private Sub Inizialinfo()
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0

        DicPageSum = New Dictionary(Of String, String)
        DicPageHead = New Dictionary(Of String, String)
        g_lngPageCount = 0
        g_strXmlNm = Nothing
    End Sub

    Private Sub GetDicPageSum()

        ' The first call for a code stores the current page count. Later calls for C1601 add to
        ' it, and any other code is left unchanged.
        If Not DicPageSum.ContainsKey(g_Temp) Then
            DicPageSum.Add(g_Temp, CStr(g_lngPageCount))
            Exit Sub
        End If


        Select Case g_Temp
            Case C1601
                DicPageSum.Item(C1601) = CStr(CInt(DicPageSum.Item(C1601)) + g_lngPageCount)
            Case Else
                Exit Sub
        End Select

    End Sub
    Private Sub PrintLog()
        Dim strName As String
        Dim lngPageSurm As Integer

        If DicPageHead.ContainsKey(C1601) Then
            strName = DicPageHead.Item(C1601)
            ' A total that is not positive is logged as 0, because lngPageSurm keeps its default
            ' value.
            If CInt(DicPageSum.Item(C1601)) > 0 Then
                lngPageSurm = CInt(DicPageSum.Item(C1601))
            End If
            PrintLogPage("PCST17", strName, CStr(lngPageSurm))
        End If

    End Sub
    ''' <summary>
    ''' Resets every module field, including g_Temp, the header strings and the ChangePage keys,
    ''' which Inizialinfo does not reset.
    ''' </summary>
    Public Sub PCST17InizialinfoP()
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strXmlNm = ""
        g_lngPageCount = 0
        g_Temp = ""
        g_strReportNm = ""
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
        DicPageHead.Clear()
        DicPageSum.Clear()
    End Sub

End Module
