' Turns the detail records of one form into CSV output lines. FuncPCST15 keeps only the matching
' records and buffers their type "01" and "02" details in g_strCsvD1 and g_strCsvD2. Each 01
' record that arrives after buffered data, and the end of input, makes Change call PCST15_F_D02 to
' expand the current group into pages. A page is an H1 head line, all of the group's 01 lines and
' up to 31 of its 02 lines, and it breaks earlier when ChangePage sees the 02 key fields change.
' Pages are separated by "T1" lines and followed by T1 lines built from the 01 lines. All state
' lives in module fields, and the BG/NW index pairs mark where the current group starts and where
' the next write goes.
Option Strict Off
Option Explicit On

Imports Scripting
Module PCST15

    ''' <summary>
    ''' Key fields of the last 02 record seen by ChangePage (fields 2 and 4 to 8). When all of them
    ''' are empty, no page has started yet, and Change empties them so each group starts fresh.
    ''' </summary>
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String

    '***************************
    'HEADREC情報
    '***************************
    Private g_strHead As String
    'XMLファイル名
    Private g_strXmlNm As String

    ''' <summary>
    ''' Pages produced across all groups of one call, added to at each flush and written to the run
    ''' log at the end.
    ''' </summary>
    Private g_lngPageCount As Integer

    ''' <summary>
    ''' Output lines in order. Each of these arrays grows one element at a time whenever the next
    ''' write index passes UBound.
    ''' </summary>
    Private g_strInputCsv() As String
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    ''' <summary>
    ''' NW fields are the next free index in each array. BG fields mark where the current group
    ''' begins, so a flush reads only the entries from BG to NW - 1.
    ''' </summary>
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    ''' <summary>
    ''' Set to 1 at the start of a run and raised by one at each flush.
    ''' </summary>
    Private lngTHCount As Integer

    ''' <summary>
    ''' A record belongs to this form only when its field 2, field 3 and item 9 equal these values;
    ''' all other records are skipped.
    ''' </summary>
    Private Const E751 = "E751"
    Private Const J611 = "J611"
    Private Const C1401 = "1401"

    ''' <summary>
    ''' Report name from the page info lookup, used in the H1 line and the run log.
    ''' </summary>
    Private g_strPCST15Nm As String

    ''' <summary>
    ''' strArrMax must hold two comma-separated sizes, for the 01 and 02 buffers. The output buffer
    ''' starts at twice their sum, e.g. "10,40" gives indexes 0..10, 0..40 and 0..100. Returns True
    ''' once the CSV is appended and False when the head lookup, the order check or the append
    ''' fails. The three arrays are released on every exit path.
    ''' </summary>
    Public Function FuncPCST15(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        On Error GoTo Err_Renamed

        '---------------------------------------------------------------------------
        '  処理
        '---------------------------------------------------------------------------
        Dim strLine As String
        Dim tmp As String
        Dim aryArr() As String
        Dim lngIdx As Integer

        ' Resets the indexes and page count but not the stored key strings, the head or the names;
        ' PCST15InizialinfoP clears those.
        Inizialinfo()
        aryArr = Split(strArrMax, ",")

        ' A missing second entry makes aryArr(1) fail and jumps to the error handler. A
        ' non-numeric entry gives Val 0, which makes a one-element buffer that still grows on
        ' demand.
        ReDim g_strCsvD1(CInt(Val(aryArr(0))))
        ReDim g_strCsvD2(CInt(Val(aryArr(1))))
        ReDim g_strInputCsv(((Val(aryArr(0)) + Val(aryArr(1))) * 2))

        '帳票のＸＭＬファイル名を取得する


        lngTHCount = 1
        Dim strXmlName As String
        Dim strCCA_Split As String
        Dim strCCA_GetItem As String
        Dim strCCA_Split16 As String

        ' Prefix of the first output line; the XML file name is appended in quotes once g_strXmlNm
        ' is known.
        strXmlName = "XML_ID=""PCST15"" XML_File="

        For lngIdx = 0 To UBound(arr)

            strLine = arr(lngIdx)

            '***********************************
            ' 明細レコード（２）取得
            '***********************************
            If Left(LTrim(strLine), 1) = "2" Then
                '交換識別情報の取得
                strCCA_Split = CCA_Split(strLine, 2)

                ' The nested checks keep only records whose field 2, field 3 and item 9 match the
                ' form's codes.
                If strCCA_Split = E751 Then
                    '入力識別情報の取得
                    strCCA_Split16 = CCA_Split(strLine, 3)

                    If strCCA_Split16 = J611 Then
                        ' 様式類別コード（様式番号）を取得する
                        strCCA_GetItem = CCA_GetItem(strLine, 9, True)
                        If strCCA_GetItem = C1401 Then

                            '明細種別情報の取得
                            Dim PCST15_F_D01 As String
                            ' Detail type: "01" goes to the D1 buffer and "02" to D2, and
                            ' InSertDataToArr drops any other value.
                            PCST15_F_D01 = CCA_Split(strLine, 4)

                            '２明細レコード（１）　明細レコード（２）同様条件
                            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And PCST15_F_D01 = "01" Then
                                ' A 01 record that arrives after any buffered detail closes the
                                ' previous group. Each group therefore holds at most one 01 record
                                ' plus the 02 records that follow it.
                                Call Change()
                            End If
                            If PCST15_F_D01 = "01" Then
                                ''取得条件（９００）
                                tmp = CCA_Split(strLine, 5)
                                ' Field 5 is the lookup condition. The head line built here is
                                ' used by the next flush, and the lookup also sets g_strXmlNm and
                                ' g_strPCST15Nm.
                                g_strHead = GetHeadInfo(strCCA_Split, strCCA_Split16, tmp)

                                '2018/11/08　帳票個別応答タグを追加する
                                If g_lngInpuNW = 0 Then
                                    ' Only the first head writes the XML_ID line, at index 0,
                                    ' since nothing has been written yet.
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    End If
                                    g_strInputCsv(g_lngInpuNW) = strXmlName & """" & g_strXmlNm & """"
                                    g_lngInpuNW = g_lngInpuNW + 1
                                End If
                                ' An empty lookup result aborts the whole run, even when earlier
                                ' groups are already in the buffer.
                                If IsNothing(g_strHead) Or g_strHead = "" Then
                                    g_strCsvD1 = Nothing
                                    g_strCsvD2 = Nothing
                                    g_strInputCsv = Nothing
                                    Return False
                                End If
                            End If

                            '***********************************
                            ' 明細レコードデータ１，２取得
                            '***********************************
                            Call InSertDataToArr(PCST15_F_D01, CCA_ChangeLineFirst(PCST15_F_D01, strLine))
                        End If
                    End If
                End If
            End If

        Next lngIdx
        ' Flushes the last group, which no following 01 record closed.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            Call Change()
        End If

        '***********************************
        ' レコード順番チェック
        '***********************************
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCST15") Then
            ' A failed record order check drops the whole buffer, so no CSV is appended.
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If

        '***********************************
        ' ＣＳＶ出力
        '***********************************
        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Return False
        End If

        '---------------------------------------------------------------------------
        '  終了処理
        '---------------------------------------------------------------------------
        '実行ログを出力する
        Call PrintLogPage("PCST15", g_strPCST15Nm, g_lngPageCount)

        ' Only the buffers are released here; the counters and keys stay until the next
        ' Inizialinfo or PCST15InizialinfoP.
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        Return True

Err_Renamed:

        '---------------------------------------------------------------------------
        '  例外エラー
        '---------------------------------------------------------------------------
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        ' Nothing converts to False in a Boolean function, so callers get the same result as for
        ' the other failures.
        Return Nothing

    End Function


    '2011/07/20 対処(S) ----------------------------------------------------------
    Private Sub Change()
        '各変数の初期化
        Call PCST15_F_D02()
        ' Moving each BG to NW marks the flushed entries as done, so the next group reads only new
        ' records. The emptied keys make ChangePage treat the next group's first record as a page
        ' start.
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
    '2011/07/20 対処(E) ----------------------------------------------------------

    '**************************************************************************
    'HEADREC情報を取得する
    '**************************************************************************
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String

        ' Returns Nothing when the page info lookup is empty. Otherwise returns a line of the form
        ' H1,"name","date" with the CSV-edited report name and creation date.
        Dim strGetPageInfo As String
        Dim strInfomation As String
        Dim work As String
        Dim WORK1(4) As String

        '処理年月日の取得
        WORK1(0) = CCA_GetWaNendo(CStr(Year(Now())))
        ' The date text is the era year from CCA_GetWaNendo followed by month and day without zero
        ' padding, e.g. March 5 gives the era year then 3月5日作成.
        WORK1(1) = CStr(Month(Now()))
        WORK1(2) = "月"
        WORK1(3) = CStr(Day(Now()))
        WORK1(4) = "日作成"
        work = WORK1(0) & WORK1(1) & WORK1(2) & WORK1(3) & WORK1(4)

        Dim SearchFiledNm As String
        SearchFiledNm = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        '2016/11/2 構成Mod -----------------------------------------------Start
        strGetPageInfo = GetPageInfo(SearchFiledNm, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C1401)
        '2016/11/2 構成Mod -----------------------------------------------End

        If IsNothing(strGetPageInfo) Or strGetPageInfo = "" Then
            Return Nothing
        End If
        ' The lookup result is comma-separated: item 1 is the XML file name and item 0 the report
        ' name, and both are edited for CSV before use.
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strGetPageInfo, 1))

        '改ページデータを取得する
        g_strPCST15Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strGetPageInfo, 0))
        strInfomation = "H1,""" & g_strPCST15Nm & """,""" & CCA_EditMojiForCSV_Proc1(work) & """"
        Return strInfomation
    End Function

    '***************************************************************************************************
    'INポイント    :PCST15_F_D01      用紙ID
    '           strText          取得したレコード
    'パラメータ    :g_strCsvD1      明細レコード1
    '           g_strCsvD2          明細レコード2
    '***************************************************************************************************
    Private Sub InSertDataToArr(ByVal strPCST15_F_D01 As String, ByVal strText As String)

        ' Appends the record to the buffer for its type and advances that buffer's next index.
        Select Case strPCST15_F_D01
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
    ''' m counts the pages of this group, and j counts the 02 records already placed. intlengths
    ''' counts the 02 lines on the current page; as an unassigned Integer it starts at 0.
    ''' </summary>
    Private Sub PCST15_F_D02()
        Dim j As Integer
        Dim n As Integer
        Dim m As Integer
        Dim intlengths As Integer
        n = 0
        j = 0
        m = 0
        '明細データの取得
        Dim II As Integer
        Do While True

            ' Every page starts with the head line and then repeats all of the group's 01 lines.
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            m = m + 1

            For II = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(II)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            ' Starting at D2BG + j resumes with the first 02 record not yet placed.
            For II = g_lngD2BG + j To g_lngD2NW - 1
                ' VB And does not short-circuit, so ChangePage runs for every record here. When it
                ' reports a key change it also stores the new keys, so the record falls to the
                ' Else branch, ends the page, and goes first on the next page, where its keys now
                ' match. The Else branch also ends a page once 31 lines are on it, e.g. 40 records
                ' with equal keys give pages of 31 and 9.
                If Not ChangePage(g_strCsvD2(II)) And intlengths < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(II)
                    g_lngInpuNW = g_lngInpuNW + 1
                    j = j + 1
                    intlengths = intlengths + 1
                ElseIf ChangePage(g_strCsvD2(II)) And intlengths = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(II)
                    g_lngInpuNW = g_lngInpuNW + 1
                    j = j + 1
                    intlengths = intlengths + 1
                Else
                    intlengths = 0
                    Exit For
                End If
            Next

            ' The loop ends once every 02 record is placed; otherwise a T1 separator closes the
            ' page and another page follows. A group with no 02 records gives one page.
            If j = g_lngD2NW - g_lngD2BG Then
                Exit Do
            Else
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1
            End If
        Loop

        ' After the pages, each 01 line is written again with T1 in front and its first "D1"
        ' removed.
        For II = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(II), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        'ヘッドレコードにページ数を追加
        '2017/06/26 手違い修正 アップ版07/06とベタ版2017/04/25を統合（アップ版がベース）　--------------------Start
        Dim intPageCount As Integer = 1
        '2017/06/26 手違い修正 ----------------------------------------------------------------------------------End
        For II = g_lngInpuBG To g_lngInpuNW - 1
            ' Only this group's lines are scanned, and the counter restarts at the XML_ID line,
            ' which is in range only for the first group. Each H1 line gets the group's page total
            ' and its own page number, e.g. m = 2 appends ",2,1" and ",2,2".
            If (Left(g_strInputCsv(II), 6)) = "XML_ID" Then
                intPageCount = 1
            End If
            If (Left(g_strInputCsv(II), 2)) = "H1" Then
                g_strInputCsv(II) = g_strInputCsv(II) & "," & m & "," & intPageCount
                intPageCount = intPageCount + 1
            End If
        Next

        g_lngPageCount = g_lngPageCount + m
    End Sub

    ''' <summary>
    ''' Returns True when any of fields 2 and 4 to 8 differs from the stored keys, and then stores
    ''' the new values. When no keys are stored, the record's own values become the keys and the
    ''' result is False.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strCCA_Split As String
        Dim strCCA_Split10 As String
        Dim strCCA_Split11 As String
        Dim strCCA_Split12 As String
        Dim strCCA_Split13 As String
        Dim strCCA_Split14 As String

        strCCA_Split = CCA_Split(strText, 2)
        strCCA_Split10 = CCA_Split(strText, 4)
        strCCA_Split11 = CCA_Split(strText, 5)
        strCCA_Split12 = CCA_Split(strText, 6)
        strCCA_Split13 = CCA_Split(strText, 7)
        strCCA_Split14 = CCA_Split(strText, 8)

        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strCCA_Split
            g_strSabu = strCCA_Split10
            g_strSi = strCCA_Split11
            g_strSiye = strCCA_Split12
            g_strSyou = strCCA_Split13
            g_strNenGatu = strCCA_Split14
        End If

        If strCCA_Split <> g_strNyuRyoku Or
           strCCA_Split10 <> g_strSabu Or
           strCCA_Split11 <> g_strSi Or
           strCCA_Split12 <> g_strSiye Or
           strCCA_Split13 <> g_strSyou Or
           strCCA_Split14 <> g_strNenGatu Then
            ChangePage = True
            g_strNyuRyoku = strCCA_Split
            g_strSabu = strCCA_Split10
            g_strSi = strCCA_Split11
            g_strSiye = strCCA_Split12
            g_strSyou = strCCA_Split13
            g_strNenGatu = strCCA_Split14
        Else
            ChangePage = False
        End If
    End Function

    '***************************************************************************
    ' 機能  ：　各共通変数の初期化
    '***************************************************************************
    Private Sub Inizialinfo()
        ' Called at the start of FuncPCST15. It leaves lngTHCount, the key strings, the head and
        ' the names unchanged.
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngPageCount = 0
    End Sub

    '***************************************************************************
    ' 機能  ：　各共通変数の初期化
    '***************************************************************************
    Public Sub PCST15InizialinfoP()
        ' Public full reset of every module field, including the key strings and names that
        ' Inizialinfo keeps.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""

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
        g_lngD1NW = 0
        g_lngD2NW = 0
        lngTHCount = 0
        g_strPCST15Nm = ""

    End Sub

End Module
