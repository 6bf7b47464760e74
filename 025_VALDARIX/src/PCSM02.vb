' Converts an array of fixed-layout records into paged CSV output lines and appends them through
' shared helpers. FuncPCSM02 keeps only records starting with "2" whose exchange code is E751 and
' whose input code is J121, J131 or J221, and it sorts each record by data kind "01" to "05" into
' five buffers. A kind "01" record starts a new group: the buffered rows of the previous group are
' flushed by Change into pages, each led by an H1 header line. All procedures share the
' module-level buffers, counters and the two dictionaries, which record the report name and the
' total page count for each code pair. Page totals are logged once the output has been appended.
Option Strict Off
Option Explicit On

''' <summary>
''' PCSM02
''' </summary>
''' <remarks></remarks>
Module PCSM02
    '/*===================================================================================*/
    '/* Module変数定義                                                               */
    '/*===================================================================================*/
    ''' <summary> 入力 </summary>
    Dim g_strNyuRyoku As String
    ''' <summary> 作表 </summary>
    Dim g_strSabu As String
    ''' <summary> 資料 </summary>
    Dim g_strSi As String
    ''' <summary> 資料名 </summary>
    Dim g_strSiye As String
    ''' <summary> 章 </summary>
    Dim g_strSyou As String
    ''' <summary> 年月 </summary>
    Dim g_strNenGatu As String

    ''' <summary> CSVヘッダー </summary>
    Dim g_strHead As String
    ''' <summary>報告書名称</summary>
    Dim g_strReportNm As String
    ''' <summary> 交換符号 </summary>
    Dim g_strKokanSikiBetu As String
    ''' <summary> 入力符号 </summary>
    Dim g_strNyuRyokuSikiBetu As String
    ''' <summary> XML名 </summary>
    Dim g_strXmlNm As String

    ''' <summary>
    ''' Pages written so far for the current exchange/input code pair; GetDicPageSum adds it into
    ''' DicPageSum and it is reset when the pair changes.
    ''' </summary>
    Dim g_lngPageCount As Integer
    ''' <summary>
    ''' Output lines in write order: one XML_ID line, then the H1 header, detail rows and T1 lines
    ''' of each page.
    ''' </summary>
    Dim g_strInputCsv() As String

    ''' <summary>
    ''' Per-kind buffers for data kinds "01" to "05". They are not cleared between groups; each
    ''' group is the index window from the matching BG value up to NW - 1.
    ''' </summary>
    Dim g_strCsvD1() As String
    Dim g_strCsvD2() As String
    Dim g_strCsvD3() As String
    Dim g_strCsvD4() As String
    Dim g_strCsvD5() As String

    ''' <summary>
    ''' Each NW value is the next free index of its array, and each BG value is where the current
    ''' group starts. Change sets BG to NW once a group is written.
    ''' </summary>
    Dim g_lngInpuNW As Integer
    Dim g_lngInpuBG As Integer
    Dim g_lngD1BG As Integer
    Dim g_lngD2BG As Integer
    Dim g_lngD3BG As Integer
    Dim g_lngD4BG As Integer
    Dim g_lngD5BG As Integer
    Dim g_lngD1NW As Integer
    Dim g_lngD2NW As Integer
    Dim g_lngD3NW As Integer
    Dim g_lngD4NW As Integer
    Dim g_lngD5NW As Integer
    Dim lngTHCount As Integer

    ''' <summary>
    ''' Only records with exchange code E751 and one of these three input codes are processed, and
    ''' the concatenation of both codes keys both dictionaries.
    ''' </summary>
    Const E751 As String = "E751"
    Const J121 As String = "J121"
    Const J131 As String = "J131"
    Const J221 As String = "J221"
    Const PCSM02NM As String = "一次審査済明細書等情報"

    ''' <summary>
    ''' DicPageHead maps a code pair to the first report name built for it, and DicPageSum maps it
    ''' to its summed page count as a string.
    ''' </summary>
    Dim DicPageHead As New Dictionary(Of String, String)
    Dim DicPageSum As New Dictionary(Of String, String)

    ''' <summary>
    '''   【機能】  一次審査済明細書等情報処理関数Ｆ（Ｄ０２）
    ''' </summary>
    ''' <returns>  OK:True/NG:False </returns>
    ''' <remarks></remarks>
    Public Function FuncPCSM02(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        ' Every exception jumps to Err_Renamed, which clears the buffers, reports the error and
        ' returns False.
        On Error GoTo Err_Renamed

        Dim strSourceLine As String     '/* 読込んだファイル行              */
        Dim strKokanSikibetu As String  '/* 交換識別                        */
        Dim strNyuryokuSikibetu As String '/* 入力識別                      */
        Dim strDataKbn As String        '/* データ区分                      */
        Dim strTEKIYO As String         '/* 摘要                            */
        ' Resets the counters and dictionaries only; the current code pair, header and page-break
        ' keys survive from an earlier call unless PCSM02InizialinfoP has been called.
        Call Inizialinfo()
        Dim existXML As String = "XML_ID=""PCSM02"" XML_File="
        Dim strMax As String = strArrMax
        ' strArrMax holds five comma-separated capacities in D1..D5 order. Val turns a non-numeric
        ' item into 0, and fewer than five items raises an index error, which the handler catches.
        Dim ArrMax() As String = Split(strMax, ",")
        ReDim g_strCsvD1(CInt(Val(ArrMax(0))))
        ReDim g_strCsvD2(CInt(Val(ArrMax(1))))
        ReDim g_strCsvD3(CInt(Val(ArrMax(2))))
        ReDim g_strCsvD4(CInt(Val(ArrMax(3))))
        ReDim g_strCsvD5(CInt(Val(ArrMax(4))))
        ' The output array is sized to twice the sum of the five capacities. For "3,4,5,1,1" the
        ' sum is 14, so ReDim gives 29 slots (0..28), and each D buffer gets one slot more than
        ' its own value.
        ReDim g_strInputCsv(CInt(Val(CStr(Val(ArrMax(0)) + Val(ArrMax(1)) + Val(ArrMax(2)) + Val(ArrMax(3)) + Val(ArrMax(4)))) * 2))

        ' lngTHCount starts at 1 and Change adds one for each group it flushes.
        lngTHCount = 1
        '/*------------------------------*/
        '/* レコード一行ずつ読込む        */
        '/*------------------------------*/
        For lngPtr As Integer = 0 To UBound(arr)

            ' Only records whose first non-blank character is "2" are used; every other line is
            ' skipped.
            strSourceLine = arr(lngPtr)
            '/*------------------------------*/
            '/* レコード(H1)                */
            '/*------------------------------*/
            If Left(LTrim(strSourceLine), 1) <> "2" Then
                Continue For
            End If
            '/*------------------------------*/
            '会計年度
            strKokanSikibetu = VALDARIX_COMFUNC.CCA_Split(strSourceLine, 2)

            ' Field 2 is the exchange code; field 3 is read only after it matches E751.
            If strKokanSikibetu <> E751 Then
                Continue For
            End If
            '/*------------------------------*/

            '/*------------------------------*/
            strNyuryokuSikibetu = VALDARIX_COMFUNC.CCA_Split(strSourceLine, 3)
            ' The E751 test always holds at this point, so the condition reduces to the input code
            ' being one of J121, J131 or J221.
            If strKokanSikibetu = E751 And strNyuryokuSikibetu <> J121 And strNyuryokuSikibetu <> J131 And strNyuryokuSikibetu <> J221 Then
                Continue For
            End If
            '/*------------------------------*/
            If (IsNothing(g_strKokanSikiBetu) Or g_strKokanSikiBetu = "") And (IsNothing(g_strNyuRyokuSikiBetu) Or g_strNyuRyokuSikiBetu = "") Then

                ' Adopting the codes here also means GetDicPageSum is never first called for an
                ' empty pair.
                g_strKokanSikiBetu = strKokanSikibetu
                g_strNyuRyokuSikiBetu = strNyuryokuSikibetu
            End If

            '/*------------------------------*/
            strDataKbn = VALDARIX_COMFUNC.CCA_Split(strSourceLine, 4)

            '/*------------------------------*/
            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Or g_lngD3NW > g_lngD3BG Or g_lngD4NW > g_lngD4BG Or g_lngD5NW > g_lngD5BG) And strDataKbn = "01" Then
                Call Change()
            End If


            ' On a code change the pages of the old pair are added to DicPageSum under the old
            ' key, and then counting restarts at 0 for the new pair.
            If g_strKokanSikiBetu <> strKokanSikibetu Or g_strNyuRyokuSikiBetu <> strNyuryokuSikibetu Then
                '合計1ページ数を保存
                GetDicPageSum()
                g_strKokanSikiBetu = strKokanSikibetu
                g_strNyuRyokuSikiBetu = strNyuryokuSikibetu
                g_lngPageCount = 0
            End If


            'REPORT NAME
            If strDataKbn = "01" Then
                ' Field 8 is passed with both codes to GetHeadInfo, which looks up the report
                ' settings and returns the H1 line that every page of this group repeats.
                strTEKIYO = VALDARIX_COMFUNC.CCA_Split(strSourceLine, 8)
                g_strHead = GetHeadInfo(strKokanSikibetu, strNyuryokuSikibetu, strTEKIYO)

                ' The XML_ID line is written only when the output is still empty, as its first
                ' line. It uses g_strXmlNm, which GetHeadInfo has just set from the lookup.
                If g_lngInpuNW = 0 Then
                    '/* 配列数多！                  */
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    ' Produces XML_ID="PCSM02" XML_File="name", with the XML name in doubled-up
                    ' quotes.
                    g_strInputCsv(g_lngInpuNW) = existXML & """" & g_strXmlNm & """"
                    g_lngInpuNW = g_lngInpuNW + 1
                End If

                ' An empty header means the lookup found nothing, so the whole conversion stops,
                ' discarding every buffered and output line.
                If IsNothing(g_strHead) Or g_strHead = "" Then

                    Erase g_strCsvD1
                    Erase g_strCsvD2
                    Erase g_strCsvD3
                    Erase g_strCsvD4
                    Erase g_strCsvD5
                    '入力したレコードを再初期化
                    Erase g_strInputCsv

                    Return False
                End If
            End If
            '/*------------------------------*/
            '/*------------------------------*/

            '行データ詰め込む
            Call InSertDataToArr(strDataKbn, CCA_ChangeLineFirst(strDataKbn, strSourceLine))

        Next
        ' The last group has no following "01" record to trigger Change, so any pending rows are
        ' flushed here.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Or g_lngD3NW > g_lngD3BG Or g_lngD4NW > g_lngD4BG Or g_lngD5NW > g_lngD5BG Then
            Call Change()
        End If

        ' Adds the pages of the last code pair, which no code change has saved yet.
        GetDicPageSum()

        ' The output passes through three helpers in turn, and a False from any of them stops the
        ' run. Every exit, success included, erases the buffers and output so the next call starts
        ' empty.
        If Not VALDARIX_COMFUNC.CCA_RecordChanage(g_strInputCsv, 0, "PCSM02") Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strCsvD3
            Erase g_strCsvD4
            Erase g_strCsvD5
            '入力したレコードを再初期化
            Erase g_strInputCsv
            Return False
        End If

        If Not CCA_KyuhuritsuChanage(g_strInputCsv) Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strCsvD3
            Erase g_strCsvD4
            Erase g_strCsvD5
            '入力したレコードを再初期化
            Erase g_strInputCsv
            Return False
        End If

        '追加
        If CCA_AppendCSV(g_strInputCsv, 0) Then
            ' Page totals are logged only after the append succeeds.
            Call PrintLog()
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strCsvD3
            Erase g_strCsvD4
            Erase g_strCsvD5
            '入力したレコードを再初期化
            Erase g_strInputCsv
            Return True
        Else
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strCsvD3
            Erase g_strCsvD4
            Erase g_strCsvD5
            '入力したレコードを再初期化
            Erase g_strInputCsv
            Return False
        End If


        Exit Function
' Clears the same state as the normal exits, shows a critical message with the error number and
' text, logs the failure and returns False.
Err_Renamed:
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strCsvD3
        Erase g_strCsvD4
        Erase g_strCsvD5
        '入力したレコードを再初期化
        Erase g_strInputCsv
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCSM02 = False
        Exit Function
    End Function

    ''' <summary>
    '''   【機能】  改ページ処理を行う
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub Change()
        ' Pages the group in each buffer's BG..NW-1 window, then moves every BG to NW so the next
        ' group starts after these rows.
        Call PCSM02_F_D02()
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngD3BG = g_lngD3NW
        g_lngD4BG = g_lngD4NW
        g_lngD5BG = g_lngD5NW
        g_lngInpuBG = g_lngInpuNW
        ' Clearing the six keys lets the first row of the next group set new page-break keys in
        ' ChangePage.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        lngTHCount = lngTHCount + 1
    End Sub

    ''' <summary>
    '''   【機能】  ヘッドの情報を取得を行う
    ''' </summary>
    ''' <returns>  
    ''' </returns>
    ''' <remarks></remarks>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        ' Builds the creation text from today's date: the era year from CCA_GetWaNendo, then month
        ' & "月" & day & "日 作成".
        Dim strArray(4) As String
        Dim strArray2 As String
        Dim strArray3 As String
        Dim strHead As String
        Dim strColumName As String
        strArray(0) = VALDARIX_COMFUNC.CCA_GetWaNendo(Year(Now))
        strArray(1) = Month(Now)
        strArray(2) = "月"
        strArray(3) = Day(Now)
        strArray(4) = "日 作成"
        strArray2 = String.Concat(strArray)

        strColumName = "VALDARIX_02_REPORTNAME,VALDARIX_02_ChangeField1,VALDARIX_02_ChangeField2,VALDARIX_02_ChangeField3,VALDARIX_02_XMLFILE"


        '名称,小分類名称,大分類名称
        strArray3 = VALDARIX_COMFUNC.GetPageInfo(strColumName, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", "")

        If IsNothing(strArray3) Or strArray3 = "" Then
            Return Nothing
        End If
        '報告書名称
        g_strReportNm = VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strArray3, 0))

        ' Only the first report name per code pair is kept, and PrintLog logs that name.
        If Not DicPageHead.ContainsKey(strKOKANSIKIBETU & strNYURYOKUSIKIBETU) Then DicPageHead.Add(strKOKANSIKIBETU & strNYURYOKUSIKIBETU, g_strReportNm)

        'XML
        g_strXmlNm = VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strArray3, 7))

        ' The header is H1 followed by five quoted values: report name, creation text, and lookup
        ' fields 2, 4 and 6. PCSM02_F_D02 later appends the total page count and the page number.
        strColumName = "H1,"
        strColumName = strColumName & """" & g_strReportNm & ""","
        strColumName = strColumName & """" & VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(strArray2) & ""","
        strColumName = strColumName & """" & VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strArray3, 2)) & ""","
        strColumName = strColumName & """" & VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strArray3, 4)) & ""","
        strColumName = strColumName & """" & VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strArray3, 6)) & """"
        strHead = strColumName

        Return strHead
    End Function

    ''' <summary>
    '''   【機能】  配列にデータを格納する
    ''' </summary>
    ''' <returns>  
    ''' </returns>
    ''' <remarks></remarks>
    Private Sub InSertDataToArr(ByVal strPCSM02_F_D01 As String, ByVal strText As String)
        ' Appends the row to the buffer for its data kind, growing that array by one slot when it
        ' is full. Any other kind is ignored.
        Select Case strPCSM02_F_D01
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

            Case "03"
                If UBound(g_strCsvD3) < g_lngD3NW Then
                    ReDim Preserve g_strCsvD3(g_lngD3NW)
                End If
                g_strCsvD3(g_lngD3NW) = strText
                g_lngD3NW = g_lngD3NW + 1

            Case "04"
                If UBound(g_strCsvD4) < g_lngD4NW Then
                    ReDim Preserve g_strCsvD4(g_lngD4NW)
                End If
                g_strCsvD4(g_lngD4NW) = strText
                g_lngD4NW = g_lngD4NW + 1

            Case "05"
                If UBound(g_strCsvD5) < g_lngD5NW Then
                    ReDim Preserve g_strCsvD5(g_lngD5NW)
                End If
                g_strCsvD5(g_lngD5NW) = strText
                g_lngD5NW = g_lngD5NW + 1

        End Select


    End Sub

    ''' <summary>
    ''' Writes one group as pages. Each page repeats the header and all of the group's D1 rows, then
    ''' takes at most 4 D2, 12 D3, 5 D4 and 4 D5 rows. A buffer stops early when ChangePage reports
    ''' that a row's key fields differ from the page's.
    ''' </summary>
    Private Sub PCSM02_F_D02()
        Dim lngLoop As Integer
        Dim lngLoop2 As Integer
        Dim lngLoop3 As Integer
        Dim lngLoop4 As Integer
        Dim lngLoop5 As Integer
        Dim lngCount0 As Integer
        Dim lngCount1 As Integer
        Dim lngCount2 As Integer
        Dim lngCount3 As Integer
        Dim lngPageNW As Integer

        ' lngCount0 to lngCount3 count the D2 to D5 rows used so far on all pages, so each page
        ' resumes where the previous one stopped. lngLoop2 to lngLoop5 count the rows placed on
        ' the current page.
        lngCount0 = 0
        lngCount1 = 0
        lngCount2 = 0
        lngCount3 = 0
        lngPageNW = 0

        Do

            '/* 配列数多！                  */
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1

            lngPageNW = lngPageNW + 1
            ' Every D1 row of the group is repeated on each page.
            For lngLoop = g_lngD1BG To g_lngD1NW - 1
                '/* 配列数多！                  */
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngLoop)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            For lngLoop = g_lngD2BG + lngCount0 To g_lngD2NW - 1
                ' The row that hits the limit or the key change is not used; its counter resets to
                ' 0 and the next page starts at that row. The page keys are shared by D2 to D5, so
                ' every row on a page matches the first row that ChangePage checked.
                If Not ChangePage(g_strCsvD2(lngLoop)) And lngLoop2 < 4 Then
                    '/* 配列数多！                  */
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngLoop)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngCount0 = lngCount0 + 1
                    lngLoop2 = lngLoop2 + 1
                Else
                    lngLoop2 = 0
                    Exit For
                End If
            Next

            For lngLoop = g_lngD3BG + lngCount1 To g_lngD3NW - 1
                If Not ChangePage(g_strCsvD3(lngLoop)) And lngLoop3 < 12 Then
                    '/* 配列数多！                  */
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD3(lngLoop)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngCount1 = lngCount1 + 1
                    lngLoop3 = lngLoop3 + 1
                Else
                    lngLoop3 = 0
                    Exit For
                End If
            Next

            For lngLoop = g_lngD4BG + lngCount2 To g_lngD4NW - 1
                '20151125 配列存在しない際にループを抜ける
                If UBound(g_strCsvD4) < lngLoop Then
                    Exit For
                End If
                If Not ChangePage(g_strCsvD4(lngLoop)) And lngLoop4 < 5 Then
                    '/* 配列数多！                  */
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD4(lngLoop)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngCount2 = lngCount2 + 1
                    lngLoop4 = lngLoop4 + 1
                Else
                    lngLoop4 = 0
                    Exit For
                End If
            Next

            For lngLoop = g_lngD5BG + lngCount3 To g_lngD5NW - 1
                '20151125 配列存在しない際にループを抜ける
                If UBound(g_strCsvD5) < lngLoop Then
                    Exit For
                End If
                If Not ChangePage(g_strCsvD5(lngLoop)) And lngLoop5 < 4 Then

                    '/* 配列数多！                  */
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD5(lngLoop)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngCount3 = lngCount3 + 1
                    lngLoop5 = lngLoop5 + 1
                Else
                    lngLoop5 = 0
                    Exit For
                End If

            Next

            ' The group ends once every D2 to D5 row has been used. Otherwise a T1 line closes the
            ' page and the keys are cleared, so the next page sets new keys from its first row.
            If lngCount0 = g_lngD2NW - g_lngD2BG And lngCount1 = g_lngD3NW - g_lngD3BG And lngCount2 = g_lngD4NW - g_lngD4BG And lngCount3 = g_lngD5NW - g_lngD5BG Then
                Exit Do
            Else
                '/* 配列数多！                  */
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1
                g_strNyuRyoku = ""
                g_strSabu = ""
                g_strSi = ""
                g_strSiye = ""
                g_strSyou = ""
                g_strNenGatu = ""
            End If

        Loop

        ' After the last page each D1 row is written once more, with its first "D1" removed and
        ' "T1" put in front, so "D1,x" becomes "T1,x".
        For lngLoop = g_lngD1BG To g_lngD1NW - 1
            '/* 配列数多！                  */
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngLoop), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next
        Dim lngPageTemp As Integer = 1
        ' Scans this group's output from g_lngInpuBG, which Change moves only after this returns.
        ' Each H1 line gets ",total,number"; with 3 pages the headers end in ",3,1", ",3,2" and
        ' ",3,3". An XML_ID line restarts the numbering at 1.
        For lngLoop = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngLoop), 6) = "XML_ID" Then
                lngPageTemp = 1
            End If
            If Left(g_strInputCsv(lngLoop), 2) = "H1" Then
                g_strInputCsv(lngLoop) = g_strInputCsv(lngLoop) & "," & lngPageNW & "," & lngPageTemp
                lngPageTemp = lngPageTemp + 1
            End If
        Next

        ' Adds this group's pages to the running count for the current code pair.
        g_lngPageCount = g_lngPageCount + lngPageNW

    End Sub

    ''' <summary>
    ''' Returns True when the row's key fields differ from the page's keys: fields 2, 5, 6, 7 and 8,
    ''' and the item that CCA_GetItem takes from the reversed row. When all keys are empty, this
    ''' row's values become the keys, so the first row checked on a page never causes a break.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strKOKANSIKIBETU As String
        Dim strSabu As String
        Dim strSi As String
        Dim strSiye As String
        Dim strSyou As String
        Dim strNenGatu As String
        strKOKANSIKIBETU = VALDARIX_COMFUNC.CCA_Split(strText, 2)
        strSabu = VALDARIX_COMFUNC.CCA_Split(strText, 5)
        strSi = VALDARIX_COMFUNC.CCA_Split(strText, 6)
        strSiye = VALDARIX_COMFUNC.CCA_Split(strText, 7)
        strSyou = VALDARIX_COMFUNC.CCA_Split(strText, 8)
        ' The item is taken from the reversed text and stored and compared still reversed, so both
        ' sides of the comparison are reversed the same way.
        strNenGatu = VALDARIX_COMFUNC.CCA_GetItem(StrReverse(strText), 1, True)

        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strKOKANSIKIBETU
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu
        End If


        If strKOKANSIKIBETU <> g_strNyuRyoku Or strSabu <> g_strSabu Or strSi <> g_strSi Or strSiye <> g_strSiye Or strSyou <> g_strSyou Or strNenGatu <> g_strNenGatu Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs at the start of every FuncPCSM02 call. New dictionaries replace the old ones, and every
    ''' index counter returns to 0, so buffers refill from index 0.
    ''' </summary>
    Private Sub Inizialinfo()
        DicPageSum = New Dictionary(Of String, String)
        DicPageHead = New Dictionary(Of String, String)
        g_lngPageCount = 0
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD3BG = 0
        g_lngD4BG = 0
        g_lngD5BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngD3NW = 0
        g_lngD4NW = 0
        g_lngD5NW = 0
        g_strXmlNm = vbNullString
    End Sub

    ''' <summary>
    ''' Saves g_lngPageCount under the current code pair. If the pair is already present, as when
    ''' input switches back to an earlier pair, the count is added for the three known pairs. For
    ''' example, 3 pages and later 2 more for E751J121 store "5".
    ''' </summary>
    Private Sub GetDicPageSum()
        If Not DicPageSum.ContainsKey(g_strKokanSikiBetu & g_strNyuRyokuSikiBetu) Then
            DicPageSum.Add(g_strKokanSikiBetu & g_strNyuRyokuSikiBetu, CStr(g_lngPageCount))
        Else
            Select Case g_strKokanSikiBetu & g_strNyuRyokuSikiBetu
                Case E751 & J121
                    DicPageSum(E751 & J121) = CStr((CInt(DicPageSum(E751 & J121)) + g_lngPageCount))
                Case E751 & J131
                    DicPageSum(E751 & J131) = CStr((CInt(DicPageSum(E751 & J131)) + g_lngPageCount))
                Case E751 & J221
                    DicPageSum(E751 & J221) = CStr((CInt(DicPageSum(E751 & J221)) + g_lngPageCount))

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Logs one line for each of the three code pairs that produced a header, with the report name
    ''' prefixed by PCSM02NM and the page total from DicPageSum.
    ''' </summary>
    Private Sub PrintLog()
        Dim strReportNm As String
        Dim lngPageSum As Integer
        If DicPageHead.ContainsKey(E751 & J121) Then
            strReportNm = DicPageHead(E751 & J121)
            ' lngPageSum is overwritten only when the stored total is positive.
            If CInt(DicPageSum(E751 & J121)) > 0 Then
                lngPageSum = CInt(DicPageSum(E751 & J121))
            End If
            VALDARIX_LOG.PrintLogPage("PCSM02", PCSM02NM & strReportNm, CStr(lngPageSum))
        End If
        If DicPageHead.ContainsKey(E751 & J131) Then
            strReportNm = DicPageHead(E751 & J131)
            If CInt(DicPageSum(E751 & J131)) > 0 Then
                lngPageSum = CInt(DicPageSum(E751 & J131))
            End If
            VALDARIX_LOG.PrintLogPage("PCSM02", PCSM02NM & strReportNm, CStr(lngPageSum))
        End If
        If DicPageHead.ContainsKey(E751 & J221) Then
            strReportNm = DicPageHead(E751 & J221)
            If CInt(DicPageSum(E751 & J221)) > 0 Then
                lngPageSum = CInt(DicPageSum(E751 & J221))
            End If
            VALDARIX_LOG.PrintLogPage("PCSM02", PCSM02NM & strReportNm, CStr(lngPageSum))
        End If
    End Sub

    ''' <summary>
    ''' Fully resets the module, including the code pair, header, XML name, page-break keys, arrays
    ''' and both dictionaries, none of which Inizialinfo clears all of. lngTHCount is set to 0 here,
    ''' whereas FuncPCSM02 starts it at 1.
    ''' </summary>
    Public Sub PCSM02InizialinfoP()

        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strReportNm = ""
        g_strKokanSikiBetu = ""
        g_strNyuRyokuSikiBetu = ""
        g_strXmlNm = ""
        g_lngPageCount = 0
        Erase g_strInputCsv

        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strCsvD3
        Erase g_strCsvD4
        Erase g_strCsvD5

        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD3BG = 0
        g_lngD4BG = 0
        g_lngD5BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngD3NW = 0
        g_lngD4NW = 0
        g_lngD5NW = 0
        lngTHCount = 0

        DicPageHead.Clear()
        DicPageSum.Clear()
    End Sub
End Module
