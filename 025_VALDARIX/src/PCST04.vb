''' <summary>
''' Picks the type-2 E751/J611 records of length 0302 from an input line array, sorts them into a D1
''' list (item 4 = "01") or a D2 list ("02"), and rebuilds them page by page into one output line
''' array. Each "01" record opens a group. When the next "01" record arrives, or the input ends,
''' Change flushes the previous group through PCST04_F_D02 and moves the BG markers up to the NW
''' counters. The arrays, counters, header and page keys are module-level state shared by all these
''' calls. The finished array then passes through three CCA_ steps in order.
''' </summary>
Module PCST04
    'ヘッダー部(宣言しているエリアはヘッダー)
    Private g_strHead As String
    'CSVファイル(1明細)
    Private g_strInputCsv() As String
    '現在位置(1明細)
    Private g_lngInpuNW As Integer
    ''' <summary>
    ''' g_lngInpuBG marks where the current group starts in g_strInputCsv, and g_lngInpuNW is the
    ''' next free slot; PCST04_F_D02 numbers the H1 lines between them.
    ''' </summary>
    Private g_lngInpuBG As Integer
    'ＣＳＶファイル(入力データ)
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    ''' <summary>
    ''' Running page total over all groups, written to the log at the end.
    ''' </summary>
    Private g_lngPageCount As Integer
    ''' <summary>
    ''' BG is the first index of the current group in g_strCsvD1/g_strCsvD2, and NW is the next free
    ''' slot; rows BG to NW-1 stay pending until Change sets BG to NW.
    ''' </summary>
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    'テーブル数
    Private lngTHCount As Integer
    'XMLファイル名
    Private g_strXmlNm As String
    ''' <summary>
    ''' Key fields of the D2 row now on the page; ChangePage compares each row with them, and a
    ''' difference starts a new page.
    ''' </summary>
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C0302 As String = "0302"
    ''' <summary>
    ''' Report name from GetPageInfo, written into each H1 line and into the final log entry.
    ''' </summary>
    Private g_strPageName As String
    '*******************************************************************************
    ' 機能     : PCST04関数
    '
    ' 返り値   : 
    '
    ' 機能説明 : CSVファイル入力内容を届書種類毎にＣＳＶファイルへ出力する
    '
    ' 備考     : 
    '*******************************************************************************
    Public Function FuncPCST04(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        ' Any runtime error jumps to err_exit and returns False, including a strArrMax with fewer
        ' than two comma-separated values.
        On Error GoTo err_exit

        'データの初期化
        Inizialinfo()

        Dim blnRet As Boolean
        Dim strBuf As String
        Dim strInfo As String
        Dim strTEKIYO As String
        Dim strKOKANSIKIBETU As String
        Dim strNYURYOKUSIKIBETU As String
        Dim strRecLen As String
        Dim lngArrCount As Integer
        Dim lngArrMaxCnt() As String

        ' strArrMax holds "d1,d2" capacities used as upper bounds, so "5,10" gives 6 and 11 slots;
        ' Val turns non-numeric text into 0.
        lngArrMaxCnt = Split(strArrMax, ",")
        ReDim g_strCsvD1(CInt(Val(lngArrMaxCnt(0))))
        ReDim g_strCsvD2(CInt(Val(lngArrMaxCnt(1))))
        ' Upper bound (d1+d2)*2+3, e.g. 33 for "5,10"; this only presizes, since every write grows
        ' the array with ReDim Preserve once the index passes its bound.
        ReDim g_strInputCsv(CType(Val(CType(CType(lngArrMaxCnt(0), Double) + Val(lngArrMaxCnt(1)), String)) * 2 + 3, Integer))

        lngTHCount = 1

        Dim strXMLID As String

        strXMLID = "XML_ID=""PCST04"" " & "XML_File="

        '２レコードのみのテーブルから処理する。
        For lngArrCount = 0 To UBound(arr)

            strInfo = arr(lngArrCount)

            ' Only type-2 records are taken; leading blanks are ignored.
            If Left(LTrim(strInfo), 1) = "2" Then
                'テーブル識別       (E751)
                strKOKANSIKIBETU = CCA_Split(strInfo, 2)
                If strKOKANSIKIBETU = E751 Then

                    'レコード識別       (J611)
                    strNYURYOKUSIKIBETU = CCA_Split(strInfo, 3)
                    If strNYURYOKUSIKIBETU = J611 Then

                        'レコード通番       (00001)
                        strBuf = CCA_Split(strInfo, 4)

                        'レコード長         (0302)
                        strRecLen = CCA_GetItem(strInfo, 9, True)
                        If strRecLen = C0302 Then

                            ' A new "01" record with D1 or D2 rows pending closes the previous
                            ' group. Change runs before GetHeadInfo, so the flushed pages still
                            ' use the previous group's header in g_strHead.
                            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And (strBuf = "01") Then
                                Change()
                            End If

                            'PCST04_F_D01
                            If strBuf = "01" Then

                                '項目情報テーブル(年度他)
                                'KOKANSIKIBETU KETA N (01 ～ * )
                                strTEKIYO = CCA_Split(strInfo, 5)
                                ' GetHeadInfo also sets g_strXmlNm and g_strPageName, which the
                                ' XML_ID line below reads.
                                g_strHead = GetHeadInfo(strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO)
                                ' The XML_ID line is written once per call, as the first output
                                ' line; later groups find g_lngInpuNW above 0.
                                If g_lngInpuNW = 0 Then
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    g_strInputCsv(g_lngInpuNW) = strXMLID & """" & g_strXmlNm & """"
                                    g_lngInpuNW = g_lngInpuNW + 1
                                End If
                                ' No report entry for this record aborts the run; FuncPCST04 is
                                ' not assigned, so it returns False.
                                If IsNothing(g_strHead) Or g_strHead = "" Then
                                    g_strCsvD1 = Nothing
                                    g_strCsvD2 = Nothing
                                    g_strInputCsv = Nothing
                                    Exit Function
                                End If

                            End If
                            ' The reworked line is stored by its strBuf value: "01" into D1, "02"
                            ' into D2; InSertDataToArr drops any other value.
                            Dim strTmp As String
                            strTmp = CCA_ChangeLineFirst(strBuf, strInfo)
                            InSertDataToArr(strBuf, strTmp)

                        End If
                    End If
                End If
            End If

        Next lngArrCount
        ' Flushes the last group, which no later "01" record closes.
        If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) Then
            Change()
        End If

        ' 0.レコードの入れ替わり項目を入れ替える
        blnRet = CCA_RecordChanage(g_strInputCsv, 0, "PCST04")
        ' Error
        If Not blnRet Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If

        ' 1.桁数変更
        '1.1 桁数を変更する
        blnRet = CCA_KetasuChanage(g_strInputCsv, C0302)
        ' Error
        If Not blnRet Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If

        ' 2.追加文字列（日付型）
        blnRet = CCA_AppendCSV(g_strInputCsv, 0)
        ' Error
        If Not blnRet Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        FuncPCST04 = True
        '「明細書印刷システム」ログファイル出力
        PrintLogPage("PCST04", g_strPageName, CType(g_lngPageCount, String))
        Exit Function

' Releases the arrays, shows the error number and text in a message box and the log, and returns
' False.
err_exit:
        'エラーログ出力
        '例外エラーログを出力する
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & CType(Err.Number, String) & vbCrLf &
               "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        '「明細書印刷システム」ログファイル出力
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCST04 = False
    End Function
    ''' <summary>
    ''' Writes out the pending group, then sets each BG marker to its NW counter so the next group
    ''' starts empty. It also clears the page keys, so ChangePage adopts the next group's first D2
    ''' row without flagging a change.
    ''' </summary>
    Private Sub Change()

        'D2受取
        PCST04_F_D02()

        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW

        '取得文字列初期化
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        lngTHCount = lngTHCount + 1
    End Sub
    '*******************************************************************************
    ' 機能     : ヘッダー部情報取得
    '
    ' 返り値   : 正常：ヘッダー部の文字列
    '             異常：Nothing
    '
    ' 機能説明 : ヘッダー部を取得する
    '
    ' 備考     : 
    '*******************************************************************************
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strPrintDatemd(4) As String
        Dim strPrintDate As String
        Dim strXML As String
        Dim strReportNo As String
        Dim strDate As String

        'システム日付(年号年月日)を作成する
        Dim strTmp As String
        ' Creation date is the era year from CCA_GetWaNendo, then month, "月", day and "日作成"; month
        ' and day are not zero-padded.
        strTmp = CType(Year(Now()), String)
        strPrintDatemd(0) = CCA_GetWaNendo(strTmp)
        strPrintDatemd(1) = CType(Month(Now()), String)
        strPrintDatemd(2) = "月"
        strPrintDatemd(3) = CType(Day(Now()), String)
        strPrintDatemd(4) = "日作成"
        strPrintDate = String.Concat(strPrintDatemd)

        strXML = "VALDARIX_02_REPORTNAME" & "," & "VALDARIX_02_XMLFILE"
        ' Looks up the report entry for this table, record and item; field 0 becomes the page name
        ' and field 1 the XML file name.
        strReportNo = GetPageInfo(strXML, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0302)
        If IsNothing(strReportNo) Or strReportNo = "" Then
            Return Nothing
        Else
            g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strReportNo, 1))
            g_strPageName = CCA_EditMojiForCSV_Proc1(CCA_Split(strReportNo, 0))

            ' Header has the form H1,"name","date"; PCST04_F_D02 later appends the total page
            ' count and the page number.
            strDate = "H1" & "," & """" & g_strPageName & """" & "," & """" & CCA_EditMojiForCSV_Proc1(strPrintDate) & """"
        End If
        'システム日時
        GetHeadInfo = strDate
    End Function

    '*******************************************************************************
    ' 機能     : データ追加
    '
    ' 返り値   : ※なし
    '
    ' 機能説明 : データを配列に追加
    '
    ' 備考     : 
    '*******************************************************************************
    Private Sub InSertDataToArr(ByRef strPCST04_F_D01 As String, ByRef strText As String)

        ' The target array grows one index at a time once NW passes its bound.
        Select Case strPCST04_F_D01
            '頁単位に識別(D1、D2)した結果を追加
            Case "01"
                ' D1
                If UBound(g_strCsvD1) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
            Case "02"
                ' D2
                If UBound(g_strCsvD2) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
        End Select
    End Sub

    ''' <summary>
    ''' Each page gets the header and every D1 row of the group, then up to 31 D2 rows. A D2 row
    ''' whose key differs ends the page early. bytd2md1 counts the D2 rows written so far, so each
    ''' pass resumes where the last one stopped.
    ''' </summary>
    Private Sub PCST04_F_D02()

        Dim i As Integer
        Dim bytPageMD0 As Integer
        Dim bytPageMD1 As Integer
        Dim bytd2md1 As Integer
        Dim lngPageNo As Integer
        bytPageMD0 = 0
        bytPageMD1 = 0
        bytd2md1 = 0
        ' The loop ends only when every D2 row of the group is written; a group with no D2 rows
        ' gets one page.
        Do '無限ループ
            'ヘッダー部
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            bytPageMD1 = bytPageMD1 + 1
            'D1
            For i = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW = g_lngInpuNW + 1
            Next
            'D2
            For i = g_lngD2BG + bytd2md1 To g_lngD2NW - 1
                ' VB And does not short-circuit, so ChangePage runs on every test and stores a
                ' differing key at once. That row then ends the page; on the next pass it compares
                ' equal and opens the new page.
                If ChangePage(g_strCsvD2(i)) = False And bytPageMD0 < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    bytd2md1 = bytd2md1 + 1
                    bytPageMD0 = bytPageMD0 + 1
                Else
                    If ChangePage(g_strCsvD2(i)) = True And bytPageMD0 = 0 Then

                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                        g_lngInpuNW = g_lngInpuNW + 1
                        bytd2md1 = bytd2md1 + 1
                        bytPageMD0 = bytPageMD0 + 1
                    Else
                        ' Resets the row count for the next page; the row at i is not counted in
                        ' bytd2md1 and is retried.
                        bytPageMD0 = 0
                        Exit For
                    End If
                End If
            Next
            ' Example: 70 D2 rows with one key give pages of 31, 31 and 8 rows, so the loop exits
            ' on the third pass with bytPageMD1 = 3.
            If bytd2md1 = g_lngD2NW - g_lngD2BG Then
                Exit Do
            End If

            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' A bare T1 line closes every page except the last.
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1

        Loop

        ' The last page closes with one T1 line per D1 row, each with its first "D1" removed.
        For i = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next


        '頁番号を初期化する
        lngPageNo = 1
        '頁数を再設定する
        '総頁数と頁番号を追加する
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                lngPageNo = 1
            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & CType(bytPageMD1, String) & "," & CType(lngPageNo, String)
                lngPageNo = lngPageNo + 1
            End If
        Next i
        g_lngPageCount = g_lngPageCount + bytPageMD1
    End Sub

    ''' <summary>
    ''' Compares fields 2 and 4 to 8 of a D2 row with the stored page key. If all stored fields are
    ''' empty, the row's key is adopted first and False is returned; otherwise any difference stores
    ''' the new key and returns True.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean

        ChangePage = False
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

        If strNyuRyoku <> g_strNyuRyoku Or strSabu <> g_strSabu Or strSi <> g_strSi Or strSiye <> g_strSiye Or strSyou <> g_strSyou _
            Or strNenGatu <> g_strNenGatu Then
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
    ''' Resets only the counters; the header, page keys and lngTHCount keep earlier values, and
    ''' FuncPCST04 sets lngTHCount itself.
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
    ''' Full reset of all module state, including arrays, names and page keys, callable from outside
    ''' the module.
    ''' </summary>
    Public Sub PCST04InizialinfoP()
        'データの初期化
        g_strHead = ""

        g_strInputCsv = Nothing

        g_lngInpuNW = 0
        g_lngInpuBG = 0

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing

        g_lngPageCount = 0

        'データの初期化
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0

        lngTHCount = 0
        'XMLファイル名
        g_strXmlNm = ""

        '取得文字列初期化
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strPageName = ""

    End Sub


End Module
