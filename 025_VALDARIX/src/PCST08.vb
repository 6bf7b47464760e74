''' <summary>
''' Filters incoming text records down to one report's rows and buffers them into 01 (heading) and
''' 02 (detail) groups. It then lays each group out as pages of CSV lines. FuncPCST08 drives the
''' scan, and whenever a new 01 record arrives after buffered rows, Change hands the finished group
''' to PCST08_F_D02. That routine writes H1 header lines, the group's 01 rows again on every page,
''' at most 31 detail rows per page, and T1 trailer lines into g_strInputCsv. Every routine shares
''' the module-level arrays and counters, so the NW write indexes only grow and the BG markers must
''' be moved up after each flush.
''' </summary>
Module PCST08
    Private g_strHead As String
    Private g_strInputCsv() As String
    ''' <summary>
    ''' g_lngInpuNW is the next free slot in g_strInputCsv, and g_lngInpuBG is the first slot
    ''' written for the group currently being paged.
    ''' </summary>
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    ''' <summary>
    ''' BG marks where the current group starts in each buffer, and NW is the next free slot, so NW
    ''' greater than BG means rows are still waiting to be paged.
    ''' </summary>
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    Private strXMLNM As String
    ''' <summary>
    ''' Set once the single XML_ID line has been written during a run, so later groups do not repeat
    ''' it.
    ''' </summary>
    Private boolFlg As Boolean
    Private g_lngPageCount As Integer
    ''' <summary>
    ''' Keys of the last detail row compared by ChangePage, where all of them empty means nothing
    ''' has been compared yet.
    ''' </summary>
    Private g_strNyuRyoku, g_strSabu, g_strSi, g_strSiye, g_strSyou, g_strNenGatu As String
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C0701 As String = "0701"
    Private Const REPORTNM As String = "生活介護サービス提供実績記録票（様式７）"
    Private Const REPORTID As String = "PCST08"
    Private Const SYSTEMNM As String = "明細書印刷システム"
    Public Function FuncPCST08(arr() As String, strArrMax As String) As Boolean
        On Error GoTo ErrorProc
        Call Inizialinfo()
        Dim strLine As String, strKOKANSIKIBETU As String, strNYURYOKUSIKIBETU As String
        Dim strTEKIYO As String, strPCST08_F_D01 As String, strText As String
        Dim strKEY As String
        Dim strArr() As String = Split(strArrMax, ",")
        ' strArrMax carries two comma-separated sizes, for example "10,40" gives upper bounds 10
        ' and 40 and an output upper bound of (10+40)*2+3 = 103. Fewer than two values raises an
        ' error that ErrorProc turns into False.
        ReDim g_strCsvD1(CInt(Val(strArr(0))))
        ReDim g_strCsvD2(CInt(Val(strArr(1))))
        ReDim g_strInputCsv(CInt(Val(CStr(CDbl(strArr(0)) + Val(strArr(1)))) * 2 + 3))
        strKEY = "XML_ID=""PCST08"" XML_File="""
        For lngCnt As Integer = 0 To UBound(arr)
            strLine = arr(lngCnt)
            ' A line is kept only if it starts with "2", item 2 is E751, item 3 is J611 and item 9
            ' is 0701. Item 4 decides whether it is an 01 or 02 row.
            If Left(LTrim(strLine), 1) <> "2" Then
                Continue For
            End If
            strKOKANSIKIBETU = CCA_Split(strLine, 2)
            If strKOKANSIKIBETU <> E751 Then
                Continue For
            End If
            strNYURYOKUSIKIBETU = CCA_Split(strLine, 3)
            If strNYURYOKUSIKIBETU <> J611 Then
                Continue For
            End If
            strPCST08_F_D01 = CCA_Split(strLine, 4)
            If CCA_GetItem(strLine, 9, True) <> C0701 Then
                Continue For
            End If
            strTEKIYO = CCA_Split(strLine, 5)
            ' The previous group is flushed before GetHeadInfo runs, because PCST08_F_D02 writes
            ' g_strHead and a new header would overwrite the finished group's one.
            If ((g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG)) And (strPCST08_F_D01 = "01") Then
                Call Change()
            End If
            If strPCST08_F_D01 = "01" Then
                '2015/06/23 Resize処理の追加 START
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                '2015/06/23 Resize処理の追加 END
                g_strHead = GetHeadInfo(strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO)
                ' A missing header makes the whole run fail, and the buffers are released as on
                ' every exit.
                If (IsNothing(g_strHead)) Or (g_strHead = "") Then
                    FuncPCST08 = False
                    g_strCsvD1 = Nothing
                    g_strCsvD2 = Nothing
                    g_strInputCsv = Nothing
                    Exit Function
                End If
                ' strXMLNM was just filled by GetHeadInfo, so the XML_ID line names the file from
                ' the first 01 row.
                If Not (boolFlg) Then
                    g_strInputCsv(g_lngInpuNW) = strKEY & strXMLNM & """"
                    g_lngInpuNW += 1
                    boolFlg = True
                End If
            End If
            strText = CCA_ChangeLineFirst(strPCST08_F_D01, strLine)
            Call InSertDataToArr(strPCST08_F_D01, strText)
        Next
        ' The last group has no following 01 row to trigger its flush, so it is paged here.
        If ((g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG)) Then
            Call Change()
        End If
        If CCA_RecordChanage(g_strInputCsv, 0, REPORTID) = False Then
            FuncPCST08 = False
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            FuncPCST08 = False
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If
        Call PrintLogPage(REPORTID, REPORTNM, CStr(g_lngPageCount))
        FuncPCST08 = True
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        Exit Function
' Any runtime error, including bad sizes in strArrMax, lands here, releases the buffers, reports
' and logs the error, and returns False.
ErrorProc:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf &
               "Err.Number=" & Err.Number & vbCrLf &
               "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー"
              )
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCST08 = False
    End Function
    Private Sub Change()
        Call PCST08_F_D02()
        ' Moving the begin markers to the write positions starts the next group empty without
        ' clearing the arrays.
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW
        ' Clearing the keys lets the next group's first detail row seed ChangePage instead of
        ' counting as a page break.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
    End Sub
    ''' <summary>
    ''' Looks up the report name and XML file name for these codes and returns "H1,"name","creation
    ''' date"", or Nothing when the lookup is empty. Page numbers are appended later by
    ''' PCST08_F_D02.
    ''' </summary>
    Private Function GetHeadInfo(strKOKANSIKIBETU As String, strNYURYOKUSIKIBETU As String,
                                 strTEKIYO As String) As String
        Dim strDate As String
        Dim strKEYNM1 As String
        Dim strGETNM01 As String
        Dim strHead As String
        strDate = CCA_GetWaNendo(CStr(Year(Now))) & Month(Now) &
                  "月" & Day(Now) & "日作成"
        strKEYNM1 = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        strGETNM01 = GetPageInfo(strKEYNM1, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0701)
        If (IsNothing(strGETNM01)) Or (strGETNM01 = "") Then
            Return (Nothing)
        Else
            ' GetPageInfo answers in the order of strKEYNM1, so item 1 is the XML file name and
            ' item 0 is the report name.
            strXMLNM = CCA_EditMojiForCSV_Proc1(CCA_Split(strGETNM01, 1))
            strGETNM01 = CCA_EditMojiForCSV_Proc1(CCA_Split(strGETNM01, 0))
            strHead = "H1,""" & strGETNM01 & """,""" & CCA_EditMojiForCSV_Proc1(strDate) & """"
            Return strHead
        End If
    End Function

    ''' <summary>
    ''' Appends one row to the D1 or D2 buffer and grows it by a single slot when full. Kinds other
    ''' than 01 and 02 are dropped.
    ''' </summary>
    Private Sub InSertDataToArr(ByRef strPCST08_F_D01 As String, ByRef strText As String)
        Select Case strPCST08_F_D01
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
    ''' Each pass from Pc writes one page: the header, every 01 row of the group, then detail rows
    ''' from offset lng. Intermediate pages end with a bare T1, and the final page's trailer is
    ''' built at Bv.
    ''' </summary>
    Private Sub PCST08_F_D02()
        Dim lngRcnt As Integer
        Dim lng As Integer = 0
        Dim lngPage As Integer = 0
        Dim lngPageR As Integer = 0
        Dim lngCnt As Integer
Pc:
        If UBound(g_strInputCsv) < g_lngInpuNW Then
            ReDim Preserve g_strInputCsv(g_lngInpuNW)
        End If
        g_strInputCsv(g_lngInpuNW) = g_strHead
        g_lngInpuNW += 1
        lngPage += 1
        For lngCnt = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngCnt)
            g_lngInpuNW += 1
        Next
        ' lng counts detail rows already written, so each new page resumes at the row that ended
        ' the previous page.
        For lngCnt = g_lngD2BG + lng To g_lngD2NW - 1
            ' A row is written while its keys match the previous row and fewer than 31 rows are on
            ' the page. A key change or a 32nd row ends the page, and that row is carried over,
            ' with lngPageR reset, to start the next page.
            If Not ChangePage(g_strCsvD2(lngCnt)) And (lngPageR < 31) Then
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngCnt)
                g_lngInpuNW += 1
                lng += 1
                lngPageR += 1
            Else
                If (ChangePage(g_strCsvD2(lngCnt))) And (lngPageR = 0) Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngCnt)
                    g_lngInpuNW += 1
                    lng += 1
                    lngPageR += 1
                Else
                    lngPageR = 0
                    Exit For
                End If
            End If
        Next
        ' When every detail row of the group has been written, the page just filled is the last
        ' one.
        If lng = g_lngD2NW - g_lngD2BG Then
            GoTo Bv
        End If
        If UBound(g_strInputCsv) < g_lngInpuNW Then
            ReDim Preserve g_strInputCsv(g_lngInpuNW)
        End If
        g_strInputCsv(g_lngInpuNW) = "T1"
        g_lngInpuNW += 1
        GoTo Pc
Bv:
        ' The last page ends with the group's 01 rows turned into trailers by removing the first
        ' "D1" and prefixing "T1".
        For lngCnt = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngCnt), "D1", "", 1, 1)
            g_lngInpuNW += 1
        Next
        ' Every H1 line of the group gets ",total pages,page number". For example, 70 matching
        ' detail rows give pages of 31, 31 and 8, with headers ending ",3,1", ",3,2" and ",3,3".
        lngRcnt = 1
        For lngCnt = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngCnt), 6) = "XML_ID" Then
                lngRcnt = 1
            End If
            If Left(g_strInputCsv(lngCnt), 2) = "H1" Then
                g_strInputCsv(lngCnt) = g_strInputCsv(lngCnt) & "," & CStr(lngPage) & "," & CStr(lngRcnt)
                lngRcnt += 1
            End If
        Next
        g_lngPageCount += lngPage
    End Sub
    ''' <summary>
    ''' Compares items 2 and 4 to 8 of a detail row with the stored keys. It returns True and adopts
    ''' the row's keys when any of them differs.
    ''' </summary>
    Private Function ChangePage(strText As String) As Boolean
        Dim strNyuRyokuR, strSabuR, strSiR, strSiyeR, strSyouR, strNenGatuR As String
        strNyuRyokuR = CCA_Split(strText, 2)
        strSabuR = CCA_Split(strText, 4)
        strSiR = CCA_Split(strText, 5)
        strSiyeR = CCA_Split(strText, 6)
        strSyouR = CCA_Split(strText, 7)
        strNenGatuR = CCA_Split(strText, 8)
        ' With no stored keys, the first row becomes the reference, so it compares equal and
        ' returns False.
        If (g_strNyuRyoku = "") And (g_strSabu = "") And (g_strSi = "") And
            (g_strSiye = "") And (g_strSyou = "") And (g_strNenGatu = "") Then
            g_strNyuRyoku = strNyuRyokuR
            g_strSabu = strSabuR
            g_strSi = strSiR
            g_strSiye = strSiyeR
            g_strSyou = strSyouR
            g_strNenGatu = strNenGatuR
        End If
        If (Not (strNyuRyokuR = g_strNyuRyoku)) Or (Not (strSabuR = g_strSabu)) Or
            (Not (strSiR = g_strSi)) Or (Not (strSiyeR = g_strSiye)) Or
            (Not (strSyouR = g_strSyou)) Or (Not (strNenGatuR = g_strNenGatu)) Then
            ChangePage = True
            g_strNyuRyoku = strNyuRyokuR
            g_strSabu = strSabuR
            g_strSi = strSiR
            g_strSiye = strSiyeR
            g_strSyou = strSyouR
            g_strNenGatu = strNenGatuR
        Else
            ChangePage = False
        End If
    End Function
    ''' <summary>
    ''' Resets the counters and the XML_ID flag at the start of each FuncPCST08 call. The header,
    ''' file name and comparison keys are left as they are.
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
    ''' <summary>
    ''' Full reset of all module state, including the buffers, header, file name and comparison
    ''' keys.
    ''' </summary>
    Public Sub PCST08InizialinfoP()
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
