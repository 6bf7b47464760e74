''' <summary>
''' Turns the incoming record lines into CSV rows for the PCST22 statement report. FuncPCST22
''' filters the lines and buffers each "01" row and the "02" rows that follow it as one group.
''' Whenever a new "01" row arrives, and once more at the end, it calls Change. Change has
''' PCST22_F_D02 lay the pending group out as pages of header, detail and "T1" rows, using
''' ChangePage to spot key changes. The begin/now index pairs and the six page-key strings are
''' shared module state that must be reset before a run.
''' </summary>
Module PCST22
    '２−２−６．ドック初任時訓練費用明細書（４８の２７）

    '2-2-6_ドック初任時訓練費用明細書（４８の２７）_PCST22.xls
    '****************************************************************************
    '*
    '*　機能：PCST22_ドック初任時訓練費用明細書（４８の２７）
    '*
    '*　返値：True or False
    '*
    '****************************************************************************

    Private g_strHead As String
    ''' <summary>
    ''' Output rows in order. g_lngInpuNW is the next free slot and g_lngInpuBG is the first slot of
    ''' the group being written, so only that group's H1 rows get page numbers stamped.
    ''' </summary>
    Private g_strInputCsv() As String

    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer

    ''' <summary>
    ''' Buffered "01" and "02" rows. For each, the BG index marks the first row of the pending group
    ''' and NW the next free slot, so rows BG to NW-1 are the group not yet written.
    ''' </summary>
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String

    Private g_lngPageCount As Integer
    Private g_strXmlNm As String

    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer

    ''' <summary>
    ''' Group counter: set to 1 at the start of FuncPCST22 and raised by one in each Change.
    ''' </summary>
    Private lngTHCount As Integer

    ''' <summary>
    ''' Keys of the page now being filled, kept by ChangePage. Change clears all six so the next
    ''' group starts fresh.
    ''' </summary>
    Private g_strNyuRyoku As String '（TCN_KOKANSIKIBETU＋TCN_NYURYOKUSIKIBETU＋TCN_TEKIYO）インデックス:　（２，４，５）
    Private g_strSabu As String 'T_NYURYOKUSIKIBETU インデックス：　（４）
    Private g_strSi As String 'TCN_KENSAKUKOMOKU１ インデックス：（３２）
    Private g_strSiye As String 'ＴＣＮ＿ＫＥＮＳＡＫＵＫＯＭＯＫＵ２インデックス：（４６）
    Private g_strSyou As String 'ＴＣＮ＿ＫＥＮＳＡＫＵＫＯＭＯＫＵ３インデックス：（６０）
    Private g_strNenGatu As String 'ＴＣＮ＿ＫＥＮＳＡＫＵＫＯＭＯＫＵ４インデックス：（７４）

    ''' <summary>
    ''' Only lines whose field 2 equals B731 and whose item 9 equals C0201 are processed.
    ''' </summary>
    Private Const B731 As String = "B731"
    Private Const K611 As String = "K611"
    Private Const C0201 As String = "0201"

    ''' <summary>
    ''' Report name from the page lookup, passed to the page log after a successful run.
    ''' </summary>
    Private g_strPageName As String

    '****************************************************************************
    '*
    '*　返値：True or False
    '*
    '****************************************************************************
    Public Function FuncPCST22(arr() As String, ByVal strArrMax As String) As Boolean

        ' Any runtime error jumps to ExitErr, which empties the buffers, shows and logs the error,
        ' and returns False.
        On Error GoTo ExitErr

        '変数	初期化　	
        Call Inizialinfo()

        Dim strLine As String, K As Integer
        Dim strInputText As String

        Dim vntSplit() As String
        ' strArrMax holds the expected "01" and "02" row counts as "n1,n2" and only presizes the
        ' buffers, since every write grows its array when full. E.g. "3,10" gives D1 slots 0-3, D2
        ' slots 0-10 and output slots 0-29 ((3+10)*2+3).
        vntSplit = Split(strArrMax, ",")
        ReDim g_strCsvD1(Val(vntSplit(0)))
        ReDim g_strCsvD2(Val(vntSplit(1)))
        ReDim g_strInputCsv((((Val(vntSplit(0)) + Val(vntSplit(1))) * 2) + 3))

        lngTHCount = 1
        strInputText = "XML_ID=""PCST22"" XML_File="


        For K = 0 To UBound(arr)
            strLine = arr(K)
            ' Only lines whose first non-blank character is "2" are data lines.
            If Left$(LTrim(strLine), 1) <> "2" Then
                Continue For
            End If

            Dim strRepoID As String
            strRepoID = CCA_Split(strLine, 2)
            If strRepoID <> B731 Then
                Continue For
            End If

            Dim strSikibetu As String
            strSikibetu = CCA_Split(strLine, 3)
            If strRepoID <> B731 Then
                Continue For
            End If

            Dim strTenshu As String
            strTenshu = CCA_Split(strLine, 4)

            Dim strYousiki As String
            ' Item 9 read through CCA_GetItem must be the form code 0201.
            strYousiki = CCA_GetItem(strLine, 9, True)
            If strYousiki <> C0201 Then
                Continue For
            End If

            '       一時配列が埋まったトラップ' 次の行へ,
            If ((g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG)) And strTenshu = "01" Then
                ' A new "01" row closes the previous group. The pending rows must be written
                ' before GetHeadInfo overwrites g_strHead, because PCST22_F_D02 puts g_strHead on
                ' that group's pages. As a result, each flushed group holds one "01" row and the
                ' "02" rows after it.
                Call Change()
            End If
            If strTenshu = "01" Then


                Dim strRyakugo As String
                strRyakugo = CCA_Split(strLine, 5)
                'header固定項目を設定
                g_strHead = GetHeadInfo(strRepoID, strSikibetu, strRyakugo)

                ' Only the first header of the run writes the XML_ID line, since g_lngInpuNW is 0
                ' only until then. It relies on g_strXmlNm, which GetHeadInfo has just set.
                If g_lngInpuNW = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = strInputText & """" & g_strXmlNm & """"
                    g_lngInpuNW = g_lngInpuNW + 1
                End If

                ' If the report lookup gave no header, the run stops with False and the buffers
                ' are emptied.
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    Erase g_strCsvD1
                    Erase g_strCsvD2
                    Erase g_strInputCsv
                    Return False
                End If
            End If

            Dim strText As String
            ' Rows whose type is neither "01" nor "02" are ignored by InSertDataToArr.
            strText = CCA_ChangeLineFirst(strTenshu, strLine)

            Call InSertDataToArr(strTenshu, strText)
        Next K
        ' After the last line, the last group is still pending and is written here.
        If ((g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG)) Then
            Call Change()
        End If

        'g_strInputCsv CSV出力を制御するのに,判定が必要
        'TR11との比較なし
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCST22") Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If

        ' Rows are appended to the CSV only after CCA_RecordChanage has accepted them.
        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If
        ' The buffers are erased on every exit path, so the next call starts with arrays sized
        ' anew from strArrMax.
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        FuncPCST22 = True
        ' By now g_lngPageCount is the sum of the pages of all groups.
        Call PrintLogPage("PCST22", g_strPageName, g_lngPageCount)
        Exit Function


ExitErr:
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        MsgBox("NEL10E9999:例外。" & vbCrLf &
      "Err.Number=" & Err.Number & vbCrLf &
      "Err.Description=" & Err.Description,
      vbCritical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function

    '****************************************************************************
    '*
    '*　機能：Change
    '*
    '****************************************************************************
    Private Sub Change()

        ' The group is written before the BG marks move. This lets the next group's rows, and the
        ' H1 stamping in PCST22_F_D02, start right after this group.
        Call PCST22_F_D02()

        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        '書込マーク
        g_lngInpuBG = g_lngInpuNW

        ' Clearing the keys lets ChangePage treat the next group's first "02" row as the start of
        ' a page rather than as a change.
        g_strNyuRyoku = "" '（TCN_KOKANSIKIBETU＋TCN_NYURYOKUSIKIBETU＋TCN_TEKIYO）インデックス:　（２，４，５）
        g_strSabu = "" 'T_NYURYOKUSIKIBETU インデックス：　（４）
        g_strSi = "" 'TCN_KENSAKUKOMOKU１ インデックス：（３２）
        g_strSiye = "" 'ＴＣＮ＿ＫＥＮＳＡＫＵＫＯＭＯＫＵ２インデックス：（４６）
        g_strSyou = "" 'ＴＣＮ＿ＫＥＮＳＡＫＵＫＯＭＯＫＵ３インデックス：（６０）
        g_strNenGatu = "" 'ＴＣＮ＿ＫＥＮＳＡＫＵＫＯＭＯＫＵ４インデックス：（７４）
        lngTHCount = lngTHCount + 1

    End Sub

    '****************************************************************************
    '*
    '*　機能：GetHeadInfo
    '*
    '****************************************************************************
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, _
                                 ByVal strNYURYOKUSIKIBETU As String, _
                                 ByVal strTEKIYO As String) As String

        'HEADER部の作成
        Dim tmpStr As String
        Dim arrDate(4) As String
        Dim strChohyoTime As String
        '帳票タイムスタンプ
        arrDate(0) = CCA_GetWaNendo(Year(Now))
        arrDate(1) = Month(Now)
        arrDate(2) = "月"
        arrDate(3) = Day(Now)
        arrDate(4) = "日作成"
        strChohyoTime = Join(arrDate, "")




        Dim strXmlHead As String

        strXmlHead = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        ' The result is comma separated, with the report name at index 0 and the XML file name at
        ' index 1.
        tmpStr = GetPageInfo(strXmlHead, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0201)

        If IsNothing(tmpStr) Or tmpStr = "" Then
            ' Nothing tells FuncPCST22 to abort the run.
            Return Nothing
        End If

        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(tmpStr, 1))
        g_strPageName = CCA_EditMojiForCSV_Proc1(CCA_Split(tmpStr, 0))
        ' Builds the header row H1,"name","timestamp". PCST22_F_D02 later appends the page total
        ' and page number.
        GetHeadInfo = "H1," & """" & g_strPageName & """," & """" & CCA_EditMojiForCSV_Proc1(strChohyoTime) & """"


    End Function

    '****************************************************************************
    '*
    '*　機能：InSertDataToArr
    '*
    '****************************************************************************
    Private Sub InSertDataToArr(ByRef strPCST22_F_D01 As String, ByRef strText As String)

        ' "01" rows go to g_strCsvD1 and "02" rows to g_strCsvD2. When the next slot is past the
        ' upper bound, the array grows by one slot and keeps its contents.
        Select Case (strPCST22_F_D01)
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

    '****************************************************************************
    '*
    '*　機能：PCST22_F_D02
    '*
    '****************************************************************************
    Private Sub PCST22_F_D02()

        ' lngCOUNT counts "02" rows on the current page, lngCOUNT2 counts the group's "02" rows
        ' written so far, and lngCOUNT3 counts the group's pages.
        Dim K As Integer
        Dim lngCOUNT As Integer, lngCOUNT2 As Integer, lngCOUNT3 As Integer
        lngCOUNT = 0
        lngCOUNT2 = 0
        lngCOUNT3 = 0

        ' Each pass writes one page: the header, the group's "01" rows, then its next "02" rows.
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1

            lngCOUNT3 = lngCOUNT3 + 1

            For K = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(K)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            ' Resumes after the "02" rows already placed on earlier pages.
            For K = (g_lngD2BG + lngCOUNT2) To g_lngD2NW - 1
                ' A row goes on the page while its keys are unchanged and fewer than 31 rows are
                ' on it. ChangePage stores the new keys when it reports a change, so the row that
                ' broke the page matches on the next pass and opens the new page. E.g. 40 rows
                ' with equal keys give 31 rows on page 1 and 9 on page 2.
                If Not ChangePage(g_strCsvD2(K)) And lngCOUNT < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(K)
                    g_lngInpuNW = g_lngInpuNW + 1

                    lngCOUNT2 = lngCOUNT2 + 1
                    lngCOUNT = lngCOUNT + 1
                Else
                    If ChangePage(g_strCsvD2(K)) And lngCOUNT = 0 Then
                        '一行目はカットしない
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(K)
                        g_lngInpuNW = g_lngInpuNW + 1

                        lngCOUNT2 = lngCOUNT2 + 1
                        lngCOUNT = lngCOUNT + 1
                    Else
                        ' Reset so the next page counts its rows from zero.
                        lngCOUNT = 0
                        Exit For
                    End If

                End If
            Next K

            '全ての2行目を出力したら終了
            '２行目が１枚なら,終了
            If lngCOUNT2 = g_lngD2NW - g_lngD2BG Then
                ' The loop ends once all of the group's "02" rows are placed, so a group with no
                ' "02" rows gives one page. Otherwise a "T1" row goes between pages.
                Exit Do
            Else
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1

            End If
        Loop

        '前提言は複数ページがあって出る
        For K = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' After the pages, each "01" row is repeated as a T1 row. Replace drops only the first
            ' "D1", so "D1,abc" becomes "T1,abc".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(K), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next K


        Dim lngSyoniti As Integer
        lngSyoniti = 1

        ' Appends the group's page total and each header's page number to its H1 row. E.g. a group
        ' of three pages gives ",3,1", ",3,2" and ",3,3". Starting at g_lngInpuBG leaves earlier
        ' groups' headers untouched.
        For K = g_lngInpuBG To g_lngInpuNW - 1
            If Left$(g_strInputCsv(K), 6) = "XML_ID" Then
                lngSyoniti = 1
            End If

            If Left$(g_strInputCsv(K), 2) = "H1" Then
                g_strInputCsv(K) = g_strInputCsv(K) & "," & lngCOUNT3 & "," & lngSyoniti
                lngSyoniti = lngSyoniti + 1
            End If
        Next K
        ' Accumulates the page total across groups for the page log.
        g_lngPageCount = g_lngPageCount + lngCOUNT3

    End Sub

    '****************************************************************************
    '*
    '*　機能：ChangePage
    '*
    '*　返値：True or False
    '*
    '****************************************************************************
    Private Function ChangePage(strText As String) As Boolean

        Dim strNyuRyoku As String 'ttn_nyuryoku + ttn_nyuryokusikibetu + ttn_tekiyo
        Dim strNyuRyokuCheck As String
        ' The six page keys are fields 2, 4, 5, 6, 7 and 8 of the row.
        strNyuRyoku = CCA_Split(strText, 2)
        strNyuRyokuCheck = CCA_Split(strText, 4)

        Dim strKensaku_1 As String
        Dim strKensaku_2 As String
        Dim strKensaku_3 As String
        Dim strKensaku_4 As String
        strKensaku_1 = CCA_Split(strText, 5)
        strKensaku_2 = CCA_Split(strText, 6)
        strKensaku_3 = CCA_Split(strText, 7)
        strKensaku_4 = CCA_Split(strText, 8)

        ' When all stored keys are empty, the row's keys are adopted, so the first row after a
        ' reset never reports a change.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strNyuRyokuCheck
            g_strSi = strKensaku_1
            g_strSiye = strKensaku_2
            g_strSyou = strKensaku_3
            g_strNenGatu = strKensaku_4
        End If

        If strNyuRyoku <> g_strNyuRyoku Or _
            strNyuRyokuCheck <> g_strSabu Or _
            strKensaku_1 <> g_strSi Or _
            strKensaku_2 <> g_strSiye Or _
            strKensaku_3 <> g_strSyou Or _
            strKensaku_4 <> g_strNenGatu Then
            ' Any difference reports a page change and stores the new keys, so a second call on
            ' the same row returns False.
            ChangePage = True
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strNyuRyokuCheck
            g_strSi = strKensaku_1
            g_strSiye = strKensaku_2
            g_strSyou = strKensaku_3
            g_strNenGatu = strKensaku_4

        Else
            ChangePage = False
        End If
    End Function

    '****************************************************************************
    '*
    '*　機能：Inizialinfo
    '*
    '****************************************************************************
    Private Sub Inizialinfo()

        ' Resets only the indexes and the page count at the start of each FuncPCST22 call; the
        ' header and page keys are not touched here.
        g_lngInpuNW = 0
        g_lngInpuBG = 0

        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0

        g_lngPageCount = 0

    End Sub

    '****************************************************************************
    '* 機能：PCST22変数初期化
    '*
    '* 戻値：なし
    '*
    '* 機能：PCST22変数初期化
    '*
    '* 備考：なし
    '****************************************************************************
    Public Sub PCST22InizialinfoP()

        '変数	"0"または""で初期化
        g_strHead = ""
        ' Full reset of the module state, including the arrays and page keys. lngTHCount is set to
        ' 0 here, while FuncPCST22 sets it to 1.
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

        g_strNyuRyoku = "" '（TCN_KOKANSIKIBETU＋TCN_NYURYOKUSIKIBETU＋TCN_TEKIYO）インデックス:　（２，４，５）
        g_strSabu = "" 'T_NYURYOKUSIKIBETU インデックス：　（４）
        g_strSi = "" 'TCN_KENSAKUKOMOKU１ インデックス：（３２）
        g_strSiye = "" 'ＴＣＮ＿ＫＥＮＳＡＫＵＫＯＭＯＫＵ２インデックス：（４６）
        g_strSyou = "" 'ＴＣＮ＿ＫＥＮＳＡＫＵＫＯＭＯＫＵ３インデックス：（６０）
        g_strNenGatu = "" 'ＴＣＮ＿ＫＥＮＳＡＫＵＫＯＭＯＫＵ４インデックス：（７４）

        g_strPageName = ""

    End Sub
End Module
