' Turns filtered report-data lines into paged CSV output. FuncPCST50 keeps only record-type-2
' lines carrying the E751/J611/2001 keys and sorts them by field 4 into a "01" buffer and a "02"
' buffer. It flushes one group each time a new "01" line arrives and once more at the end. Each
' flush (Change, then PCST50_F_D02) lays out pages of header, "01" lines and at most 31 "02"
' lines, breaking early where ChangePage sees key fields change, then stamps page totals and
' numbers onto each H1 header. All routines share the module-level buffers and indexes;
' PCST50InizialinfoP resets all of them, including the page-break keys that Inizialinfo leaves
' alone.
Option Strict Off
Option Explicit On
Module PCST50
    ''' <summary>
    ''' Six break keys from the last "02" line ChangePage examined; all empty means the next line is
    ''' adopted as the reference without causing a break.
    ''' </summary>
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String
    ''' <summary>
    ''' Current H1 header line, rebuilt on every "01" line and written at the top of each page.
    ''' </summary>
    Private g_strHead As String
    ''' <summary>
    ''' Output name read from the lookup in GetHeadInfo and written into the XML_ID line.
    ''' </summary>
    Private g_strXmlNm As String
    Private g_lngPageCount As Integer
    ''' <summary>
    ''' Output lines in final order, followed by the "01" and "02" holding buffers; each index below
    ''' is the next free slot (NW) or the start of the group not yet flushed (BG).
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
    ''' <summary>
    ''' Filter values a line's fields must match before it is kept.
    ''' </summary>
    Const E751 As String = "E751"
    Const J611 As String = "J611"
    Const C2001 As String = "2001"
    Private g_strPCST50Nm As String
    '*********************************************************************************
    '*　機能：　PCST50_帳票データCSV判定
    '*　引数：　（I ) arr() As String        - 読み取った全体配列
    '*　　　　　（I ) strArrMax As String    - 配列サイズ（カンマ区切り）
    '*
    '*　戻り値：  True   - 判定成功
    '*　　　　　　False  - 判定失敗 
    '*　機能説明：ＣＳＶファイルへインポート
    '*　備考：
    '*********************************************************************************
    Public Function FuncPCST50(arr As String(), strArrMax As String) As Boolean

        On Error GoTo ErrorHandler
        Dim strTmp1 As String       'OCRデータ一覧表CSVの1行分
        Dim strXMLID As String      'XML固定文字
        Dim strKOKANSIKIBETU As String  '項目の交換識別
        Dim strNYURYOKUSIKIBETU As String   '入力識別
        Dim strIndex As String  '項目の交換識別振分け
        Dim strTEKIYO As String
        '配列初期化
        Inizialinfo()
        Dim arrArrMax() As String
        ' strArrMax holds the expected "01" and "02" line counts, e.g. "3,40" presizes D1 to 3, D2
        ' to 40 and output to (3+40)*2 = 86; with fewer than two items the index error jumps to
        ' ErrorHandler.
        arrArrMax = Split(strArrMax, ",")

        ReDim g_strCsvD1(Val(arrArrMax(0)))
        ReDim g_strCsvD2(Val(arrArrMax(1)))
        ReDim g_strInputCsv((Val(arrArrMax(0)) + Val(arrArrMax(1))) * 2)


        lngTHCount = 1
        ''XML_IDに加える
        strXMLID = "XML_ID=" + Chr(34) + "PCST50" + Chr(34) + " XML_File="
        For i As Integer = 0 To UBound(arr)
            strTmp1 = arr(i)
            ' LTrim means leading blanks before the record-type digit are ignored.
            If (Left(LTrim(strTmp1), 1) <> "2") Then
                Continue For
            End If
            strKOKANSIKIBETU = CCA_Split(strTmp1, 2)
            If (strKOKANSIKIBETU <> E751) Then
                Continue For
            End If


            strNYURYOKUSIKIBETU = CCA_Split(strTmp1, 3)
            If (strNYURYOKUSIKIBETU <> J611) Then
                Continue For
            End If

            strTEKIYO = CCA_GetItem(strTmp1, 9, True)
            If (strTEKIYO <> C2001) Then
                Continue For
            End If

            strIndex = CCA_Split(strTmp1, 4)
            '帳票データCSV読み空白になることを防ぎ
            If (g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG) Then
                If strIndex = "01" Then
                    Change()
                End If
            End If

            If strIndex = "01" Then
                ' GetHeadInfo must run before the XML_ID line is written because it sets
                ' g_strXmlNm.
                g_strHead = GetHeadInfo(strKOKANSIKIBETU, strNYURYOKUSIKIBETU, CCA_Split(strTmp1, 5))

                If (g_lngInpuNW = 0) Then
                    If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = strXMLID + Chr(34) & g_strXmlNm & Chr(34)
                    g_lngInpuNW = g_lngInpuNW + 1
                End If
                '１行目が「総括表」などアの場合はCSV出力中止 
                If (IsNothing(g_strHead) Or (g_strHead = "")) Then
                    Erase g_strCsvD1
                    Erase g_strCsvD2
                    Erase g_strInputCsv
                    FuncPCST50 = False
                    Exit Function
                End If
            End If
            ' Lines whose field 4 is neither "01" nor "02" pass the filters but are dropped inside
            ' InSertDataToArr.
            InSertDataToArr(strIndex, CCA_ChangeLineFirst(strIndex, strTmp1))
        Next
        '最終ページデータCSV出力
        If (g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG) Then
            Change()
        End If

        '値の置き換享
        If (CCA_RecordChanage(g_strInputCsv, 0, "PCST50") = False) Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            FuncPCST50 = False
            Exit Function
        End If
        'CSVファイルへ出力
        If (CCA_AppendCSV(g_strInputCsv, 0) = False) Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            FuncPCST50 = False
            Exit Function
        End If
        PrintLogPage("PCST50", g_strPCST50Nm, g_lngPageCount)
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        FuncPCST50 = True
        Exit Function

ErrorHandler:
        ' Every exit path clears the three buffers, so nothing carries over to the next call.
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf _
                  & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCST50 = False
        Exit Function

    End Function
    Private Sub Change()
        PCST50_F_D02()
        ' Moving the begin markers to the current write positions marks the flushed lines as
        ' consumed. Clearing the keys makes the next group's first "02" line the new ChangePage
        ' reference.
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
    '********************************************************************************
    '*　機能：　見出し行出力
    '*　引数：　（I ) strKOKANSIKIBETU     - 項目の交換識別
    '*          （I ) strNYURYOKUSIKIBETU   - 項目の入力識別
    '*　戻り値：strTEXT - 見出し行
    '*********************************************************************************
    Private Function GetHeadInfo(strKOKANSIKIBETU As String, _
                                    strNYURYOKUSIKIBETU As String, _
                                    strTEKIYO As String) As String
        'レポート取得
        Dim arr(4) As String
        ' Creation date text: era year from CCA_GetWaNendo, then month, "月", day and "日作成".
        arr(0) = CCA_GetWaNendo(CStr(Year(Now)))
        arr(1) = Month(Now)
        arr(2) = "月"
        arr(3) = Day(Now)
        arr(4) = "日作成"
        Dim strTmp1 As String
        Dim strTmp2 As String
        strTmp1 = String.Concat(arr)
        Dim strTable As String
        strTable = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"

        ' The third argument receives field 5 of the input line from the caller. The lookup result
        ' is split so field 1 becomes the XML name and field 0 the report name.
        strTmp2 = GetPageInfo(strTable, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C2001)
        ' Nothing here makes FuncPCST50 abort.
        If (IsNothing(strTmp2)) Or (strTmp2 = "") Then
            GetHeadInfo = Nothing
            Exit Function
        End If
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strTmp2, 1))
        g_strPCST50Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strTmp2, 0))
        strTmp2 = "H1," & Chr(34) & g_strPCST50Nm & Chr(34) & "," & Chr(34) & CCA_EditMojiForCSV_Proc1(strTmp1) & Chr(34)

        GetHeadInfo = strTmp2

    End Function
    ''*********************************************************************************
    '*　機能：　帳票データDBの合計行データを判定
    '*　引数：　（I ) strPCST50_F_D01 - データのインデックス
    '*　戻り値：（O ) strText         - CSVの１行分
    '*　機能説明：判定はデータのインデックスは"01"なら合計行を判定
    '*　備考：
    '*********************************************************************************
    Private Sub InSertDataToArr(strPCST50_F_D01 As String,
                                strText As String)

        Select Case strPCST50_F_D01
            Case "01"
                ' Arrays are presized from strArrMax; they grow one slot at a time only when a
                ' count exceeds that size.
                If (UBound(g_strCsvD1) < g_lngD1NW) Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1

            Case "02"
                If (UBound(g_strCsvD2) < g_lngD2NW) Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1

        End Select
    End Sub
    '********************************************************************************
    '*　機能：　ＯＣＲデータ一覧表CSVを出力
    '*　戻り値：　なし
    '********************************************************************************
    Private Sub PCST50_F_D02()
        Dim intI As Integer
        Dim intJ As Integer
        Dim intK As Integer
        Dim intD2LineCount As Integer
        Dim intD2LineSum As Integer
        Dim intD2ChangePage As Integer
        intD2LineSum = 0
        intD2LineCount = 0
        ' Each pass writes one page: header, every "01" line of the group, then "02" lines from
        ' the first not yet written. intD2LineSum counts pages.
        Do
            If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            intD2LineSum = intD2LineSum + 1
            For intI = g_lngD1BG To g_lngD1NW - 1
                If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(intI)
                g_lngInpuNW = g_lngInpuNW + 1
            Next
            For intI = g_lngD2BG + intD2LineCount To g_lngD2NW - 1
                ' VB And does not short-circuit, so ChangePage runs on every test, including the
                ' second one below. A line that ends a page is not counted; because ChangePage has
                ' already stored its keys, it compares equal and opens the next page. Example: 70
                ' "02" lines with one key set give pages of 31, 31 and 8.
                If (Not ChangePage(g_strCsvD2(intI)) And intD2ChangePage < 31) Then
                    If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(intI)
                    g_lngInpuNW = g_lngInpuNW + 1
                    intD2LineCount = intD2LineCount + 1
                    intD2ChangePage = intD2ChangePage + 1
                Else
                    If (ChangePage(g_strCsvD2(intI)) And intD2ChangePage = 0) Then
                        If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(intI)
                        g_lngInpuNW = g_lngInpuNW + 1
                        intD2LineCount = intD2LineCount + 1
                        intD2ChangePage = intD2ChangePage + 1
                    Else
                        intD2ChangePage = 0
                        Exit For
                    End If
                End If
            Next
            ' All of the group's "02" lines are placed once the counted lines equal NW minus BG.
            ' An empty "02" group exits on the first pass with a single page.
            If (intD2LineCount = g_lngD2NW - g_lngD2BG) Then
                Exit Do
            End If
            If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' Bare "T1" closes every page but the last; the last page is closed by the "T1" total
            ' lines below.
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop
        For intI = g_lngD1BG To g_lngD1NW - 1
            If (UBound(g_strInputCsv) < g_lngInpuNW) Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' Each "01" line is repeated as a total line, with only its first "D1" removed and
            ' "T1" put in front.
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(intI), "D1", "", 1, 1, CompareMethod.Binary)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        intJ = 1
        ' Appends ",<pages in group>,<page number>" to each header from this flush, e.g. ",3,1",
        ' ",3,2", ",3,3". An XML_ID line restarts numbering at 1.
        For intK = g_lngInpuBG To g_lngInpuNW - 1

            If (Left(g_strInputCsv(intK), 6) = "XML_ID") Then
                intJ = 1
            End If

            If (Left(g_strInputCsv(intK), 2) = "H1") Then
                g_strInputCsv(intK) = g_strInputCsv(intK) & "," & CStr(intD2LineSum) & "," & CStr(intJ)
                intJ = intJ + 1
            End If

        Next
        g_lngPageCount = g_lngPageCount + intD2LineSum
    End Sub
    ''判定は必要するキーが異なる場合、真となるは返す
    Private Function ChangePage(strText As String) As Boolean
        ' Break keys are fields 2 and 4 through 8 of the stored "02" line; field 3 is not
        ' compared.
        Dim strNyuRyoku As String = CCA_Split(strText, 2)
        Dim strSabu As String = CCA_Split(strText, 4)
        Dim strSi As String = CCA_Split(strText, 5)
        Dim strSiye As String = CCA_Split(strText, 6)
        Dim strSyou As String = CCA_Split(strText, 7)
        Dim strNenGatu As String = CCA_Split(strText, 8)
        ' When every key is empty (after a flush or full reset) the line's keys are taken as the
        ' reference, so the first line of a group never counts as a change.
        If (g_strNyuRyoku = "") And (g_strSabu = "") And (g_strSi = "") And (g_strSiye = "") And (g_strSyou = "") _
            And (g_strNenGatu = "") Then
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu
        End If
        If (strNyuRyoku <> g_strNyuRyoku) Or (strSabu <> g_strSabu) Or (strSi <> g_strSi) Or (strSiye <> g_strSiye) _
            Or (strSyou <> g_strSyou) Or (strNenGatu <> g_strNenGatu) Then
            ' Storing the new keys means a second call on the same line returns False.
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
    ''' Resets only counters; the break keys, header, names and lngTHCount survive until
    ''' PCST50InizialinfoP or Change clears them.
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
    ''' Full reset callable from outside, setting the buffers to Nothing and every key, name and
    ''' counter back to empty or zero.
    ''' </summary>
    Public Sub PCST50InizialinfoP()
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
        g_strPCST50Nm = ""
    End Sub
End Module
