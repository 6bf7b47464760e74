''' <summary>
''' Turns the record lines in arr into paged report output lines and appends them through the shared
''' CSV routines. FuncPCST13 keeps only the E751/J611 lines with item 1201 and sorts them into D1
''' ("01") and D2 ("02") buffers. Each "01" line starts a new group, and Change hands the group it
''' closes to PCST13_F_D02 for paging. PCST13_F_D02 writes each page as a header, the group's D1
''' lines and up to 31 D2 lines, and uses ChangePage to end a page when the D2 key fields change.
''' All of this state is module-level and shared by these routines, so the BG/NW counters and key
''' fields must be reset between runs.
''' </summary>
Module PCST13
    '**************** XML要素子取得 *************
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String '年月額
    ''' <summary>
    ''' H1 header of the current group, written at the top of every page of that group.
    ''' </summary>
    Private g_strHead As String
    Private g_strXmlNm As String
    ''' <summary>
    ''' Pages written in this run, summed over all groups for the log.
    ''' </summary>
    Private g_lngPageCount As Integer
    '**************** XMLドキュメント作成 *******************
    Private g_strInputCsv() As String '出力ドキュメント配列
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    ''' <summary>
    ''' Each NW counter is the next free index of its array. Each BG counter marks where the current
    ''' group begins, so entries from BG to NW-1 have not yet been paged.
    ''' </summary>
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    Private lngTHCount As Integer '業法もと、ﾍｯﾀﾞーが作成した数を記録する
    '定数定義
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C1201 As String = "1201"
    Private g_strPCST13Nm As String
    ''' <summary>
    ''' Returns True when every matching line has been paged and both shared CSV calls succeed. On
    ''' any failure it releases the three arrays and returns False.
    ''' </summary>
    Public Function FuncPCST13(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        On Error GoTo CCA_Err
        Inizialinfo()
        Dim strTempRec As String
        Dim strTableID As String
        Dim strTable_Code As String
        Dim strC9_KOMOKU_C As String
        Dim strTDF As String
        Dim strTDF1 As String
        Dim strValue() As String
        Dim strXml_IDFStr As String
        ' strArrMax must be "n1,n2". For example, "3,5" gives D1 bounds 0..3, D2 bounds 0..5 and
        ' output bounds 0..16, and the arrays grow later as needed. If the second value is
        ' missing, the index fails and control goes to CCA_Err.
        strValue = Split(strArrMax, ",")
        ReDim g_strCsvD1(Val(strValue(0)))
        ReDim g_strCsvD2(Val(strValue(1)))
        '********************* XML_IDを出力する *****
        ReDim g_strInputCsv(0 To (Val(strValue(0)) + Val(strValue(1))) * 2)
        lngTHCount = 1
        strXml_IDFStr = "XML_ID=""PCST13"" XML_File="
        Dim intFOR As Integer
        For intFOR = 0 To UBound(arr)
            strTempRec = arr(intFOR)
            ' LTrim lets leading spaces pass; the line must still start with "2".
            If Microsoft.VisualBasic.Left(LTrim(strTempRec), 1) <> "2" Then
                '明細部を分割した後分割なし
                GoTo CCA_FCNext
            End If
            'テーブルID
            strTableID = VALDARIX_COMFUNC.CCA_Split(strTempRec, 2)
            If strTableID <> E751 Then
                '住宅ローン控除（居住年月日、住宅借入金等の年末残高等）に関する事項（２年目以降用）
                GoTo CCA_FCNext
            End If
            'A__テーブル_コード
            strTable_Code = VALDARIX_COMFUNC.CCA_Split(strTempRec, 3)
            If strTable_Code <> J611 Then
                '住宅ローン控除（居住年月日、住宅借入金等の年末残高等）に関する事項明細（２年目以降用）
                GoTo CCA_FCNext
            End If
            strC9_KOMOKU_C = VALDARIX_COMFUNC.CCA_GetItem(strTempRec, 9, True)
            '項目コードチェック
            If strC9_KOMOKU_C <> C1201 Then
                GoTo CCA_FCNext
            End If
            strTDF = VALDARIX_COMFUNC.CCA_Split(strTempRec, 4)
            '***********　データが一時配列においてすくない場合 ***
            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strTDF = "01" Then
                'データー処理用
                Change()
            End If
            If strTDF = "01" Then
                strTDF1 = VALDARIX_COMFUNC.CCA_Split(strTempRec, 5)
                ' GetHeadInfo also sets g_strXmlNm, and the XML_ID line below reads that value, so
                ' this call must come first.
                g_strHead = GetHeadInfo(strTableID, strTable_Code, strTDF1)
                '頭データ入れない処理
                If g_lngInpuNW = 0 Then
                    '********* XML_IDを出力する *****
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = strXml_IDFStr & """" & g_strXmlNm & """"
                    g_lngInpuNW = g_lngInpuNW + 1
                End If
                '*********** データ不整合　*****************
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    g_strCsvD1 = Nothing
                    g_strCsvD2 = Nothing
                    g_strInputCsv = Nothing
                    Return False
                End If
            End If
            '処理データ配列に入れる
            Call InSertDataToArr(strTDF, VALDARIX_COMFUNC.CCA_ChangeLineFirst(strTDF, strTempRec))
CCA_FCNext:
        Next

        ' Pages the last group, which no later "01" line will close.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            'データー処理用
            Change()
        End If
        '固有、業法異動
        If Not VALDARIX_COMFUNC.CCA_RecordChanage(g_strInputCsv, 0, "PCST13") Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If
        If Not VALDARIX_COMFUNC.CCA_AppendCSV(g_strInputCsv, 0) Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If
        ' The name is the one from the last GetHeadInfo call, and the count covers every group.
        VALDARIX_LOG.PrintLogPage("PCST13", g_strPCST13Nm, g_lngPageCount)
        '***終了処理 ****
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        Return True
CCA_Err:
        '**終了処理
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & _
            "Err.Number=" & Err.Number & vbCrLf & _
            "Err.Description=" & Err.Description, _
            MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function
    '
    Private Sub Change()
        '********* 差し控え行を調整する ****
        PCST13_F_D02()
        ' Moving the BG counters up to NW makes the next group start empty. Clearing the key
        ' fields lets its first D2 line set the key rather than force an early page break.
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW
        '********* グローバル変数の初期化 ********
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        lngTHCount = lngTHCount + 1
    End Sub
    ''' <summary>
    ''' Returns the H1 line for a group, or Nothing when GetPageInfo gives an empty result, which
    ''' the caller rejects. As a side effect it sets the report name and XML file name used by the
    ''' log and the XML_ID line.
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strDate As String
        Dim strWar As String
        Dim strTempRec As String
        Dim strValue As String()
        Dim strTemp As String
        strValue = New String(4) {}
        ' Month and day are not padded. For the 5th of April this gives "4月5日作成" after the
        ' era-year text.
        strValue(0) = VALDARIX_COMFUNC.CCA_GetWaNendo(Year(Now))
        strValue(1) = Month(Now)
        strValue(2) = "月"
        strValue(3) = Day(Now)
        strValue(4) = "日作成"
        strDate = Join(strValue, "")
        strTemp = "VALDARIX_02_REPORTNAME," & _
            "VALDARIX_02_XMLFILE"
        ' The result is comma-separated: field 0 is the report name and field 1 is the XML file
        ' name.
        strWar = VALDARIX_COMFUNC.GetPageInfo(strTemp, _
                        strKOKANSIKIBETU, _
                        strNYURYOKUSIKIBETU, _
                        strTEKIYO, _
                        "01", _
                        C1201)
        If IsNothing(strWar) Or strWar = "" Then
            Return Nothing
        End If
        g_strXmlNm = VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strWar, 1))
        g_strPCST13Nm = VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strWar, 0))
        ' Gives H1,"name","date". PCST13_F_D02 later appends the page count and the page number.
        strTempRec = "H1," & """" & g_strPCST13Nm & """" & _
            "," & """" & VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(strDate) & """"
        Return strTempRec

    End Function
    ''' <summary>
    ''' Adds the line to D1 or D2 by its type code. The array grows one slot at a time once the
    ''' sized bound is passed.
    ''' </summary>
    Private Sub InSertDataToArr(ByVal strPCST13_F_D01 As String, ByVal strText As String)
        Select Case strPCST13_F_D01
            Case "01"
                '****** 配列はまだサイズがない場合 *********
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
    ''' Writes the current group as one or more pages, then numbers their headers. For example, 70
    ''' D2 lines with one key give pages of 31, 31 and 8 lines, so the group has 3 pages.
    ''' </summary>
    Private Sub PCST13_F_D02()
        Dim lngForI As Integer
        Dim lngForJ As Integer
        Dim lngForK As Integer
        Dim lngD2C As Integer
        Dim lngPageCnt As Integer
        Dim lngHC As Integer
        Dim lngDC As Integer
        ' lngPageLine starts at 0 on each call and counts only D2 lines on the current page.
        Dim lngPageLine As Integer
        lngD2C = 0
        lngPageCnt = 0
        lngHC = 0
        lngDC = 0
' Each pass from here writes one page.
Nextp:
        If UBound(g_strInputCsv) < g_lngInpuNW Then
            ReDim Preserve g_strInputCsv(g_lngInpuNW)
        End If
        g_strInputCsv(g_lngInpuNW) = g_strHead
        g_lngInpuNW = g_lngInpuNW + 1
        lngPageCnt = lngPageCnt + 1
        ' Every page repeats all D1 lines of the group.
        For lngForK = g_lngD1BG To (g_lngD1NW - 1)
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngForK)
            g_lngInpuNW = g_lngInpuNW + 1
        Next
        ' Starts after the D2 lines already placed on earlier pages.
        For lngForI = (g_lngD2BG + lngD2C) To (g_lngD2NW - 1)
            ' ChangePage stores the key of the line it checks. A line with a new key therefore
            ' ends the page through the Else branch, and on the next page its key matches, so it
            ' is placed first. A page also ends once it holds 31 D2 lines.
            If ChangePage(g_strCsvD2(lngForI)) = False And lngPageLine < 31 Then
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngForI)
                g_lngInpuNW = g_lngInpuNW + 1
                lngD2C = lngD2C + 1
                lngPageLine = lngPageLine + 1
            ElseIf ChangePage(g_strCsvD2(lngForI)) = True And lngPageLine = 0 Then
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngForI)
                g_lngInpuNW = g_lngInpuNW + 1
                lngD2C = lngD2C + 1
                lngPageLine = lngPageLine + 1
            Else
                lngPageLine = 0
                Exit For
            End If
        Next
        ' Lines left over mean another page is needed. lngPageCnt counts the pages of this group.
        If lngD2C <> g_lngD2NW - g_lngD2BG Then
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' A bare T1 line separates pages within a group.
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
            GoTo Nextp
        End If
        ' The group ends with its D1 lines, each retagged by removing the first "D1" and adding a
        ' "T1" prefix. For example, "D1,x" becomes "T1,x".
        For lngForI = g_lngD1BG To (g_lngD1NW - 1)
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngForI), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next
        ' Adds ",pages,number" to each H1 line written since g_lngInpuBG. For a 3-page group this
        ' gives ",3,1", ",3,2" and ",3,3". An XML_ID line restarts the numbering at 1.
        lngHC = 1
        For lngForI = g_lngInpuBG To (g_lngInpuNW - 1)
            If Microsoft.VisualBasic.Left(g_strInputCsv(lngForI), 6) = "XML_ID" Then
                lngHC = 1
            End If
            If Microsoft.VisualBasic.Left(g_strInputCsv(lngForI), 2) = "H1" Then
                g_strInputCsv(lngForI) = g_strInputCsv(lngForI) & "," & lngPageCnt & "," & lngHC
                lngHC = lngHC + 1
            End If
        Next
        g_lngPageCount = g_lngPageCount + lngPageCnt
    End Sub
    ''' <summary>
    ''' Returns True only when the line's key differs from the stored key, and then stores the new
    ''' key. Calling it again with the same line returns False.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim lngForI As Integer
        Dim strTableid As String
        Dim strItemCode As String
        Dim str4 As String
        Dim str5 As String
        Dim str6 As String
        Dim str7 As String
        Dim strName As String
        Dim strTempRec As String
        Dim strValue As String()
        Dim rc As Boolean
        '文字列の分割する
        strTableid = VALDARIX_COMFUNC.CCA_Split(strText, 2)
        strItemCode = VALDARIX_COMFUNC.CCA_Split(strText, 4)
        str4 = VALDARIX_COMFUNC.CCA_Split(strText, 5)
        str5 = VALDARIX_COMFUNC.CCA_Split(strText, 6)
        str6 = VALDARIX_COMFUNC.CCA_Split(strText, 7)
        str7 = VALDARIX_COMFUNC.CCA_Split(strText, 8)
        ' When all key fields are empty, right after Change or PCST13InizialinfoP, the first line
        ' becomes the key and is not reported as a change.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strTableid
            g_strSabu = strItemCode
            g_strSi = str4
            g_strSiye = str5
            g_strSyou = str6
            g_strNenGatu = str7
        End If
        If strTableid <> g_strNyuRyoku Or strItemCode <> g_strSabu Or str4 <> g_strSi Or str5 <> g_strSiye Or str6 <> g_strSyou Or str7 <> g_strNenGatu Then
            rc = True
            g_strNyuRyoku = strTableid
            g_strSabu = strItemCode
            g_strSi = str4
            g_strSiye = str5
            g_strSyou = str6
            g_strNenGatu = str7
        Else
            rc = False
        End If
        Return rc
    End Function
    ''' <summary>
    ''' Resets only the counters. The key fields, header and names keep their values from the
    ''' previous run.
    ''' </summary>
    Private Sub Inizialinfo()
        'データー総件数
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngPageCount = 0
    End Sub
    ''' <summary>
    ''' Full reset, including the key fields that the first group of FuncPCST13 needs to be empty.
    ''' </summary>
    Public Sub PCST13InizialinfoP()
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strXmlNm = ""
        g_lngPageCount = 0
        g_strInputCsv = Nothing '出力ドキュメント配列
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        lngTHCount = 0 '業法もと、ﾍｯﾀﾞーが作成した数を記録する
        g_strPCST13Nm = ""
    End Sub
End Module
