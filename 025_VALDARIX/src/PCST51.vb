' Turns input records into a paged CSV layout for the PCST51 report. FuncPCST51 keeps only the
' matching lines and buffers those numbered 01 into g_strCsvD1 and those numbered 02 into
' g_strCsvD2. When a new 01 line arrives after buffered rows, it calls Change, which runs
' PCST51_F_D02 to write that group as header, list and detail pages into g_strInputCsv. The begin
' and now indices mark where the current group starts in each array. Six key strings shared by
' ChangePage and Change decide page breaks inside a group. After the last group, the whole output
' array goes to CCA_RecordChanage and CCA_AppendCSV.
Option Explicit On

Module PCST51
    'UPGRADE_WARNING: Representing LONG as Integers could produce overflow.  Click for more: 'ms-help://MS.VSCC.v90/dv_commoner/shared/upgrade/fixedwarnings.htm?keyword="4B749B9E"'
    Private g_strNyuRyoku As String, g_strSabu As String, g_strSi As String, g_strSiye As String,
        g_strSyou As String, g_strNenGatu As String, g_strHead As String, g_strXmlNm As String,
        g_lngPageCount As Integer
    Private g_strInputCsv() As String, g_strCsvD1() As String, g_strCsvD2() As String
    ''' <summary>
    ''' In each pair, BG is the index where the current group starts and NW is the next free slot,
    ''' so rows BG to NW-1 are the group not yet written.
    ''' </summary>
    Private g_lngInpuNW As Integer, g_lngInpuBG As Integer, g_lngD1BG As Integer, g_lngD2BG As Integer,
        g_lngD1NW As Integer, g_lngD2NW As Integer
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C2101 As String = "2101"
    Private g_strPCST51Nm As String
    ''' <summary>
    ''' Set to 1 by FuncPCST51, to 0 by PCST51InizialinfoP, and incremented once per group written
    ''' by Change.
    ''' </summary>
    Private lngTHCount As Integer

    ''' <summary>
    ''' strArrMax is expected as "n1,n2", the expected counts of 01 and 02 lines. Without a comma,
    ''' strArrNum(1) raises an error and the handler returns False. Returns True only after both
    ''' output calls succeed. Every exit path releases the three arrays.
    ''' </summary>
    Function FuncPCST51(arr() As String, strArrMax As String) As Boolean
        Dim lgnArrIndex As Integer
        Dim strLine As String
        Dim strArrNum() As String
        Dim strDatKoku As String
        Dim strDatKBN As String
        Dim strNO As String
        Dim strYousiki As String
        Dim XMLID As String

        On Error GoTo ErrorSB

        '初期化 
        Inizialinfo()

        strArrNum = Split(strArrMax, ",")
        ' ReDim with upper bound n gives n+1 slots, and Val of non-numeric text gives 0. The
        ' arrays still grow one slot at a time when they fill.
        ReDim g_strCsvD1(Val(strArrNum(0)))
        ReDim g_strCsvD2(Val(strArrNum(1)))
        ReDim g_strInputCsv((Val(strArrNum(0)) + Val(strArrNum(1))) * 2)
        lngTHCount = 1
        XMLID = "XML_ID=""PCST51"" XML_File="

        For lgnArrIndex = 0 To UBound(arr)
            strLine = arr(lgnArrIndex)

            ' A line is kept only if its first non-blank character is "2", fields 2 and 3 are E751
            ' and J611, and item 9 is 2101.
            If Left(LTrim(strLine), 1) <> "2" Then

                Continue For
            End If

            strDatKoku = CCA_Split(strLine, 2)
            If strDatKoku <> E751 Then
                Continue For
            End If

            strDatKBN = CCA_Split(strLine, 3)
            If strDatKBN <> J611 Then
                Continue For
            End If

            strYousiki = CCA_GetItem(strLine, 9, True)
            If strYousiki <> C2101 Then

                Continue For
            End If
            strNO = CCA_Split(strLine, 4)
            ' A 01 line starts a new group, so any rows buffered for the previous group are
            ' written out before this one is stored.
            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strNO = "01" Then
                Call Change()
            End If

            If strNO = "01" Then

                ' GetHeadInfo also sets g_strXmlNm, so it must run before the XML_ID line below is
                ' written.
                g_strHead = GetHeadInfo(strDatKoku, strDatKBN, CCA_Split(strLine, 5))
                ' The XML_ID line is written only while the output is still empty, which makes it
                ' the first output line.
                If g_lngInpuNW = 0 Then

                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = XMLID & Chr(34) & g_strXmlNm & Chr(34)
                    g_lngInpuNW = g_lngInpuNW + 1
                End If
                ' An empty or Nothing header means GetPageInfo found no page settings, and the
                ' whole run fails.
                If IsNothing(g_strHead) = True Or g_strHead = "" Then
                    'UPGRADE_NOTE: オブジェクト g_strCsvD1 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
                    g_strCsvD1 = Nothing
                    'UPGRADE_NOTE: オブジェクト g_strCsvD2 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
                    g_strCsvD2 = Nothing
                    'UPGRADE_NOTE: オブジェクト g_strInputCsv をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
                    g_strInputCsv = Nothing
                    FuncPCST51 = False
                    Exit Function
                End If
            End If


            ' Lines numbered neither 01 nor 02 reach here but are dropped by InSertDataToArr.
            InSertDataToArr(strNO, CCA_ChangeLineFirst(strNO, strLine))

        Next

        ' Writes the last group, which no following 01 line triggered.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            Call Change()
        End If

        If CCA_RecordChanage(g_strInputCsv, 0, "PCST51") = False Then

            'UPGRADE_NOTE: オブジェクト g_strCsvD1 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
            g_strCsvD1 = Nothing
            'UPGRADE_NOTE: オブジェクト g_strCsvD2 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
            g_strCsvD2 = Nothing
            'UPGRADE_NOTE: オブジェクト g_strInputCsv をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
            g_strInputCsv = Nothing
            FuncPCST51 = False
            Exit Function
        End If

        If CCA_AppendCSV(g_strInputCsv, 0) = False Then

            'UPGRADE_NOTE: オブジェクト g_strCsvD1 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
            g_strCsvD1 = Nothing
            'UPGRADE_NOTE: オブジェクト g_strCsvD2 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
            g_strCsvD2 = Nothing
            'UPGRADE_NOTE: オブジェクト g_strInputCsv をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
            g_strInputCsv = Nothing
            FuncPCST51 = False
            Exit Function
        End If

        ' g_lngPageCount is the sum of the pages counted by each PCST51_F_D02 call.
        PrintLogPage("PCST51", g_strPCST51Nm, CStr(g_lngPageCount))

        'UPGRADE_NOTE: オブジェクト g_strCsvD1 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
        g_strCsvD1 = Nothing
        'UPGRADE_NOTE: オブジェクト g_strCsvD2 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
        g_strCsvD2 = Nothing
        'UPGRADE_NOTE: オブジェクト g_strInputCsv をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
        g_strInputCsv = Nothing
        FuncPCST51 = True
        Exit Function

' Any runtime error shows a message box, writes an error log entry and returns False.
ErrorSB:
        'UPGRADE_NOTE: オブジェクト g_strCsvD1 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
        g_strCsvD1 = Nothing
        'UPGRADE_NOTE: オブジェクト g_strCsvD2 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
        g_strCsvD2 = Nothing
        'UPGRADE_NOTE: オブジェクト g_strInputCsv をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
        g_strInputCsv = Nothing

        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.OkOnly + MsgBoxStyle.Critical, "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False

    End Function

    ''' <summary>
    ''' Writes the buffered group, then moves every begin index to the current end so the next group
    ''' starts empty. Clearing the six keys makes ChangePage adopt the first detail row of the next
    ''' group without a break.
    ''' </summary>
    Private Sub Change()

        Call PCST51_F_D02()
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
    ''' Returns "H1,"&lt;report name&gt;","&lt;date&gt;"", where the date is CCA_GetWaNendo of the
    ''' current year followed by month, day and the 作成 text. For example, a day of April 7 gives
    ''' "...4月7日作成".
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String,
                                 ByVal strNYURYOKUSIKIBETU As String,
                                 ByVal strTEKIYO As String) As String

        Dim strHead As String
        Dim strPage As String
        Dim strDeta As String

        'ヘッダー部の作成
        strDeta = CCA_GetWaNendo(CStr(Year(Now()))) & Month(Now()) & "月" & Day(Now()) & "日作成"
        strPage = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"

        strPage = GetPageInfo(strPage, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C2101)
        ' Callers treat Nothing or "" as failure.
        If IsNothing(strPage) = True Or strPage = "" Then
            Return Nothing
        Else
            ' Item 1 of the page settings becomes the XML file name used in the XML_ID line, and
            ' item 0 becomes the report name used in the header and the log.
            g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPage, 1))
            g_strPCST51Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPage, 0))
            strHead = "H1,""" & g_strPCST51Nm _
                               & """,""" & CCA_EditMojiForCSV_Proc1(strDeta) & """"
            GetHeadInfo = strHead
        End If


    End Function

    ''' <summary>
    ''' Appends strText to the list array for "01" or the detail array for "02", growing the array
    ''' by one slot when it is full. Any other number is ignored.
    ''' </summary>
    Private Sub InSertDataToArr(ByVal strPCST51_F_D01 As String,
                                ByVal strText As String)

        Select Case strPCST51_F_D01

            '1:一覧表
            Case "01"

                If UBound(g_strCsvD1) < g_lngD1NW Then ReDim Preserve g_strCsvD1(g_lngD1NW)
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1

            '2:内訳
            Case "02"
                If UBound(g_strCsvD2) < g_lngD2NW Then ReDim Preserve g_strCsvD2(g_lngD2NW)
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1

        End Select


    End Sub
    ''' <summary>
    ''' Writes one group as pages. Each page holds the shared header, all of the group's list rows,
    ''' and up to 31 detail rows, with "T1" between pages. After the pages come the list rows as T1
    ''' rows. Each header of the group is then numbered with the page total and its position.
    ''' </summary>
    Private Sub PCST51_F_D02()

        Dim lngIndex As Integer, lngIndexD1 As Integer, lngIndexD2 As Integer, lngIndexD2BG As Integer
        Dim lngPageD2 As Integer

        lngIndexD2 = 0
        lngPageD2 = 0
        lngIndexD2BG = 0

        ' lngIndexD2BG counts detail rows already placed, so each page resumes at g_lngD2BG +
        ' lngIndexD2BG. lngIndexD2 counts rows on the current page.
        Do
            '明細行に挿入
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngPageD2 = lngPageD2 + 1
            '一覧表を挿入

            For lngIndexD1 = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngIndexD1)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            ' A row joins the page while its keys match the previous row and the page has fewer
            ' than 31 rows.
            For lngIndexD1 = g_lngD2BG + lngIndexD2BG To g_lngD2NW - 1

                If ChangePage(g_strCsvD2(lngIndexD1)) = False And lngIndexD2 < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngIndexD1)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngIndexD2BG = lngIndexD2BG + 1
                    lngIndexD2 = lngIndexD2 + 1
                Else
                    If ChangePage(g_strCsvD2(lngIndexD1)) = True And lngIndexD2 = 0 Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngIndexD1)
                        g_lngInpuNW = g_lngInpuNW + 1
                        lngIndexD2BG = lngIndexD2BG + 1
                        lngIndexD2 = lngIndexD2 + 1
                    Else
                        ' A key change or a full page ends the page. ChangePage has already stored
                        ' the new keys, so the same row compares equal and starts the next page.
                        lngIndexD2 = 0
                        Exit For
                    End If
                End If

            Next
            ' The loop ends once every detail row of the group is placed. A group with no detail
            ' rows gives exactly one page.
            If lngIndexD2BG = g_lngD2NW - g_lngD2BG Then
                Exit Do
            Else
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1
            End If
        Loop

        For lngIndexD1 = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            ' Removes only the first "D1" in the row, so "D1,x,y" becomes "T1,x,y".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngIndexD1), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        Dim XmlPos As Integer
        XmlPos = 1
        ' For example, a group spread over 3 pages gives its headers the suffixes ",3,1", ",3,2"
        ' and ",3,3". An XML_ID line resets the position counter.
        For lngIndex = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngIndex), 6) = "XML_ID" Then XmlPos = 1
            If Left(g_strInputCsv(lngIndex), 2) = "H1" Then
                g_strInputCsv(lngIndex) = g_strInputCsv(lngIndex) & "," & CStr(lngPageD2) & "," & XmlPos
                XmlPos = XmlPos + 1
            End If
        Next

        g_lngPageCount = g_lngPageCount + lngPageD2

    End Sub

    ''' <summary>
    ''' Compares fields 2 and 4 to 8 of a detail row with the stored keys. If all keys are empty,
    ''' the row's values are taken first, so it does not count as a change. On a change, returns
    ''' True and stores the new values, so the next call with the same row returns False.
    ''' </summary>
    Private Function ChangePage(strText As String) As Boolean

        Dim strkoku As String, strkbn As String, strNO As String, strnobu As String,
            stryokin As String, streda As String, strcnt1 As String, strcnt2 As String, strKEYBRK1 As String

        strkoku = CCA_Split(strText, 2)
        strkbn = CCA_Split(strText, 4)
        strNO = CCA_Split(strText, 5)
        strnobu = CCA_Split(strText, 6)
        stryokin = CCA_Split(strText, 7)
        streda = CCA_Split(strText, 8)

        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strkoku
            g_strSabu = strkbn
            g_strSi = strNO
            g_strSiye = strnobu
            g_strSyou = stryokin
            g_strNenGatu = streda

        End If

        ' A difference in any one of the six fields counts as a change.
        If strkoku <> g_strNyuRyoku Or strkbn <> g_strSabu Or strNO <> g_strSi _
        Or strnobu <> g_strSiye Or stryokin <> g_strSyou Or streda <> g_strNenGatu Then

            ChangePage = True

            g_strNyuRyoku = strkoku
            g_strSabu = strkbn
            g_strSi = strNO
            g_strSiye = strnobu
            g_strSyou = stryokin
            g_strNenGatu = streda
        Else
            ChangePage = False
        End If

    End Function
    ''' <summary>
    ''' Resets only the indices and the page count. The key strings, header and lngTHCount are left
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
    ''' A full public reset of every module field. It sets lngTHCount to 0, while FuncPCST51 itself
    ''' starts it at 1.
    ''' </summary>
    Public Sub PCST51InizialinfoP()

        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strXmlNm = ""
        g_lngPageCount = 0
        'UPGRADE_NOTE: オブジェクト g_strInputCsv をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
        g_strInputCsv = Nothing
        'UPGRADE_NOTE: オブジェクト g_strCsvD1 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
        g_strCsvD1 = Nothing
        'UPGRADE_NOTE: オブジェクト g_strCsvD2 をクリーンアップ できません。 詳細については、 'ms-help://MS.VSCC.v90/dv_commoner/local/redirect.htm?keyword="6E35BFF6"' をクリックしてください。
        g_strCsvD2 = Nothing
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        lngTHCount = 0
        g_strPCST51Nm = ""

    End Sub

End Module
