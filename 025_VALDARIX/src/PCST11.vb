''' <summary>
''' Filters the input CSV lines down to one record type, groups them into blocks that each start
''' with a header, and lays each block out as paged report rows in one output array. That array is
''' then passed to the shared CSV conversion and append routines. FuncPCST11 drives the scan: a
''' print-order "01" line starts a block and builds its H1 header through GetHeadInfo, and
''' InSertDataToArr routes "01" and "02" lines into the D1 and D2 buffers. When a new block begins
''' or input ends, Change calls PCST11_F_D02 to write a header, every D1 row and up to 31 D2 rows
''' per page, with ChangePage forcing a break when key fields of a D2 row change. Module-level BG/NW
''' index pairs mark where the current block starts and where the next row goes in each buffer, so
''' these calls must keep them in step.
''' </summary>
Module PCST11
    ''' <summary>
    ''' Break keys compared by ChangePage; when all six are empty, no key has been seen yet, so the
    ''' next D2 row seeds them instead of causing a break.
    ''' </summary>
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String
    Private g_strHead As String
    Private g_strXmlNm As String
    ''' <summary>
    ''' Pages written in this run, summed over all blocks and passed to PrintLogPage.
    ''' </summary>
    Private g_lngPageCount As Integer
    ''' <summary>
    ''' Output rows in order; each NW counter is the next free slot of its array and each BG counter
    ''' the first slot of the block not yet paged out.
    ''' </summary>
    Private g_strInputCsv() As String
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    Private lngTHCount As Integer
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C1001 As String = "1001"
    Private g_strPCST11Nm As String

    '機能:  メインプロセス
    '引数:	 Arr():入力元ＣＳＶファイルの中身
    '       strArrMax:Arr()の最大の番号
    '戻値: True:成功、False:失敗
    Public Function FuncPCST11(ByVal arr() As String, strArrMax As String) As Boolean
        On Error GoTo Err
        Inizialinfo()

        Dim strText As String

        Dim strArrMaxAll() As String
        strArrMaxAll = Split(strArrMax, ",")

        ReDim g_strCsvD1(Val(strArrMaxAll(0)))
        ReDim g_strCsvD2(Val(strArrMaxAll(1)))
        ' Initial capacities come from the two counts in strArrMax, which must hold at least two
        ' comma-separated values or the indexing raises and the Err handler returns False. Each
        ' write below still grows its array by one when it is full, so low counts only cost extra
        ' reallocations.
        ReDim g_strInputCsv((Val(strArrMaxAll(0)) + Val(strArrMaxAll(1))) * 2)

        lngTHCount = 1

        Dim strXMLID As String

        strXMLID = "XML_ID=""PCST11""" & " XML_File="

        '　ラインループ
        For i As Integer = 0 To UBound(arr) Step 1

            'ラウンド１　データ出力
            strText = arr(i)

            'ＣＳＶファイルの一行目を確認
            If Strings.Left(LTrim(strText), 1) <> "2" Then
                Continue For
            End If

            Dim strFld1 As String
            Dim strFld2 As String
            Dim strFld4 As String
            Dim strFld5 As String
            Dim strFld6 As String

            ' A line is kept only if field 2 is E751, field 3 is J611 and item 9 is 1001; any
            ' mismatch skips it without error.
            strFld1 = CCA_Split(strText, 2)
            If strFld1 <> E751 Then
                Continue For
            End If
            strFld2 = CCA_Split(strText, 3)
            If strFld2 <> J611 Then
                Continue For
            End If
            strFld4 = CCA_GetItem(strText, 9, True)
            If strFld4 <> C1001 Then
                Continue For
            End If

            strFld5 = CCA_Split(strText, 4)      '印刷順序
            ' A new "01" line while either buffer holds rows past its BG mark means the previous
            ' block is complete, so that block is paged out before this line's header replaces
            ' g_strHead.
            If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
                If strFld5 = "01" Then
                    Change()
                End If
            End If

            If strFld5 = "01" Then
                strFld6 = CCA_Split(strText, 5)
                g_strHead = GetHeadInfo(strFld1, strFld2, strFld6)

                ' The XML_ID line is written only while nothing else has been, so it appears once,
                ' at index 0, after GetHeadInfo has set g_strXmlNm.
                If g_lngInpuNW = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = strXMLID & Chr(34) & g_strXmlNm & Chr(34)
                    g_lngInpuNW += 1
                End If
                ' An empty header, as when GetPageInfo returns nothing, releases the buffers and
                ' fails the whole run.
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    Erase g_strCsvD1
                    Erase g_strCsvD2
                    Erase g_strInputCsv
                    Return False
                End If
            End If

            '改行無し連続项目を改行する。改行有りデータの場合、初期値
            '通常
            InSertDataToArr(strFld5, CCA_ChangeLineFirst(strFld5, strText))
        Next i

        ' Pages out the last block, because no later "01" line will do it.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            'データ印字
            Change()
        End If

        ' The record conversion and the append both work on the whole array from index 0; if
        ' either fails, the buffers are released and the run returns False.
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCST11") Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If

        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If
        PrintLogPage("PCST11", g_strPCST11Nm, g_lngPageCount)
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        Return True
' Any runtime error, including a short strArrMax, lands here; the buffers are released so the next
' call starts from fresh arrays.
Err:
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv

        MsgBox("NEL10E9999:例外。" & vbCrLf _
                        & "Err.Number=" & Err.Number & vbCrLf _
                        & "Err.Description=" & Err.Description,
                        MsgBoxStyle.Critical,
                        "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function


    '機能:  改ページを処理
    '引数:	 なし
    Private Sub Change()
        ' Rows are paged out before the marks move because PCST11_F_D02 reads the block through
        ' the current BG marks; moving them afterwards makes the next block begin at the rows that
        ' follow.
        PCST11_F_D02()

        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW

        ' Clearing the break keys lets the first D2 row of the next block reseed them in
        ' ChangePage instead of being compared with the old block.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        lngTHCount += 1
    End Sub

    '関数名:  GetHeadInfo
    '機能:    HEADの情報を取得
    '引数:	  strKOKANSIKIBETU:交換指示識別
    '         strNYURYOKUSIKIBETU:入力指示識別
    '         strTEKIYO:摘要
    '戻値:   HEADの情報
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String,
                                 ByVal strNYURYOKUSIKIBETU As String,
                                 ByVal strTEKIYO As String) As String
        ' Creation date text is the era year from CCA_GetWaNendo, then month, "月", day and "日作成";
        ' month and day are not zero-padded.
        Dim strHead(4) As String
        strHead(0) = CCA_GetWaNendo(Year(Now()))
        strHead(1) = Month(Now())
        strHead(2) = "月"
        strHead(3) = Day(Now())
        strHead(4) = "日作成"
        Dim strWorkMD As String = strHead(0) & strHead(1) & strHead(2) & strHead(3) & strHead(4)

        Dim strXMLIDandXmlFile As String = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"

        ' GetPageInfo's result is read as a comma-separated pair: field 0 is the report name and
        ' field 1 the XML file name. Both are kept in module fields for the XML_ID line and the
        ' page log.
        Dim strWork As String = GetPageInfo(strXMLIDandXmlFile, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C1001)
        If IsNothing(strWork) Or strWork = "" Then
            Return Nothing
        End If
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strWork, 1))

        g_strPCST11Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strWork, 0))

        ' The header is H1, the quoted name and the quoted date; PCST11_F_D02 later appends the
        ' block's page total and the page number.
        Dim strText As String = "H1" & "," & Chr(34) & g_strPCST11Nm & Chr(34) & "," & Chr(34) & CCA_EditMojiForCSV_Proc1(strWorkMD) & Chr(34)
        Return strText
    End Function


    '機能:  振り分け
    '引数:	 strPCST11_F_D01:印刷順序	strText:変動情報
    Private Sub InSertDataToArr(ByVal strPCST11_F_D01 As String, ByVal strText As String)

        ' Any print order other than 01 or 02 is dropped, even though the line passed the filters
        ' in FuncPCST11.
        Select Case strPCST11_F_D01
            Case "01"
                '■出力データ
                If UBound(g_strCsvD1) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW += 1
            Case "02"
                'D2データ出力用
                If UBound(g_strCsvD2) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW += 1
        End Select

    End Sub

    '機能:  p行処理
    '引数:	 なし
    Private Sub PCST11_F_D02()
        Dim i As Integer
        Dim lngCount As Integer = 0
        Dim lngCountPage As Integer = 0
        Dim lngK As Integer

        ' Each pass writes one page: the header, every D1 row of the block, then D2 rows resuming
        ' at g_lngD2BG plus lngCountPage, the count already placed. lngK counts the D2 rows on the
        ' current page and starts at 0.
        Do
            '見出し情報P01-01
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If

            g_strInputCsv(g_lngInpuNW) = g_strHead

            g_lngInpuNW += 1
            lngCount += 1
            'P01-02～P01-11

            'D01
            For i = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW += 1
            Next i

            'P01-14～P01-32
            For i = g_lngD2BG + lngCountPage To g_lngD2NW - 1
                ' VB And does not short-circuit, so ChangePage runs on every test and stores new
                ' keys whenever it reports a change. A row is placed if its keys are unchanged and
                ' fewer than 31 rows are on the page, or if it is the first row of the page.
                If Not ChangePage(g_strCsvD2(i)) And lngK < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW += 1
                    lngCountPage += 1
                    lngK += 1
                Else
                    ' When a key change ends a page, the first call has already stored the new
                    ' keys, so this second call returns False and the loop breaks. At the top of
                    ' the next page the same row compares equal and is placed first.
                    If ChangePage(g_strCsvD2(i)) And lngK = 0 Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                        g_lngInpuNW += 1
                        lngCountPage += 1
                        lngK += 1
                    Else
                        ' Resetting lngK gives the next page a fresh count toward 31; if the For
                        ' runs out instead, every row has been placed and the Do ends below.
                        lngK = 0
                        Exit For
                    End If
                End If
            Next i

            '最後のデータを判定

            If lngCountPage = g_lngD2NW - g_lngD2BG Then
                ' Example: 40 D2 rows with unchanged keys give 31 rows on page one, then T1, then
                ' 9 rows on page two, and the loop exits with lngCount 2. An empty D2 buffer ends
                ' after one page.
                Exit Do
            End If

            'P01-33
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' The T1 separator is written only between pages; the last page is followed by the D1
            ' trailer rows below.
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW += 1
        Loop While True

        For i = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' Each D1 row is repeated as a trailer with its first "D1" removed and "T1" put in
            ' front, so "D1,x" becomes "T1,x".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW += 1
        Next i

        ' Numbers the H1 lines of this block; j restarts at the XML_ID line, which exists only in
        ' the first block, at index 0.
        Dim j As Integer = 1
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Strings.Left(g_strInputCsv(i), 6) = "XML_ID" Then
                j = 1
            End If
            If Strings.Left(g_strInputCsv(i), 2) = "H1" Then
                ' With two pages the headers become "H1,...,2,1" and "H1,...,2,2".
                g_strInputCsv(i) = g_strInputCsv(i) & "," & lngCount & "," & j
                j += 1
            End If

        Next

        g_lngPageCount += lngCount
    End Sub

    '機能:  改ページを判定する。
    '引数:	 strText 検査行
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strWork11 As String
        Dim strWork12 As String
        Dim strWork13 As String
        Dim strWork14 As String
        Dim strWork15 As String
        Dim strWork16 As String
        Dim p As Boolean
        ' The break keys are fields 2, 4, 5, 6, 7 and 8 of the row.
        strWork11 = CCA_Split(strText, 2)
        strWork12 = CCA_Split(strText, 4)
        strWork13 = CCA_Split(strText, 5)
        strWork14 = CCA_Split(strText, 6)
        strWork15 = CCA_Split(strText, 7)
        strWork16 = CCA_Split(strText, 8)

        ' Seeding the keys when all are empty makes the first row after a reset compare equal, so
        ' it returns False.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And
            g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strWork11
            g_strSabu = strWork12
            g_strSi = strWork13
            g_strSiye = strWork14
            g_strSyou = strWork15
            g_strNenGatu = strWork16
        End If
        ' Any differing field reports a break and stores the row's fields as the new keys, so
        ' following rows with the same values do not break again.
        If strWork11 <> g_strNyuRyoku Or strWork12 <> g_strSabu Or strWork13 <> g_strSi Or strWork14 <> g_strSiye Or strWork15 <> g_strSyou Or strWork16 <> g_strNenGatu Then
            p = True
            g_strNyuRyoku = strWork11
            g_strSabu = strWork12
            g_strSi = strWork13
            g_strSiye = strWork14
            g_strSyou = strWork15
            g_strNenGatu = strWork16
        Else
            p = False
        End If
        Return p
    End Function

    '機能:  変数を定義する。
    '引数:	 なし
    Private Sub Inizialinfo()
        ' Resets only the counters; FuncPCST11 re-dimensions the arrays right after, while the
        ' break keys, header and names keep their values until Change or PCST11InizialinfoP clears
        ' them.
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngPageCount = 0
    End Sub

    '機能:  変数を定義する。
    '引数:	 なし
    Public Sub PCST11InizialinfoP()
        ' Full reset of module state, including the break keys, names and buffers that Inizialinfo
        ' leaves alone; lngTHCount goes to 0 here, whereas FuncPCST11 starts it at 1.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strXmlNm = ""
        g_lngPageCount = 0
        Erase g_strInputCsv
        Erase g_strCsvD1
        Erase g_strCsvD2

        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        lngTHCount = 0
        g_strPCST11Nm = ""
    End Sub

End Module
