' Turns a batch of comma-separated input lines into paginated report records and appends them to
' the CSV output. FuncPCSM01 keeps only lines that start with 2 and whose field-2/field-3 pair is
' one of five accepted combinations. It buffers each line by the record type in field 4. When a
' new 01 record arrives while rows are still pending, Change hands the group to PCSM01_F_D02,
' which lays out pages of an H1 header, detail rows and T1 trailers. All state sits in
' module-level fields; page totals per pair and report names are collected in two dictionaries and
' written to the log at the end.
Option Explicit On
Imports System
Imports System.Runtime.InteropServices
Imports System.Text

Module PCSM01
    ''' <summary>
    ''' Field-2 codes accepted by FuncPCSM01 are E751 and B731; the rest are field-3 codes. E751 is
    ''' accepted with J121, J131, J221 or L121, and B731 only with K121.
    ''' </summary>
    Private Const E751 As String = "E751"
    Private Const B731 As String = "B731"
    Private Const J121 As String = "J121"
    Private Const J131 As String = "J131"
    Private Const J221 As String = "J221"
    Private Const L121 As String = "L121"
    Private Const K121 As String = "K121"
    ''' <summary>
    ''' Break fields from g_strNyuRyoku to g_strNenGatu hold the key of the first row placed on the
    ''' current page; ChangePage compares later rows with them, and they are blanked at the start of
    ''' every page and by Change.
    ''' </summary>
    Dim g_strNyuRyoku As String
    Dim g_strSabu As String
    Dim g_strSi As String
    Dim g_strSiye As String
    Dim g_strSyou As String
    Dim g_strNenGatu As String
    ''' <summary>
    ''' H1 line that GetHeadInfo built for the latest 01 record; PCSM01_F_D02 writes it at the top
    ''' of every page of the group.
    ''' </summary>
    Dim g_strHead As String
    Dim g_strReportNm As String
    ''' <summary>
    ''' Current field-2/field-3 pair; pages counted in g_lngPageCount belong to this pair until
    ''' GetDicPageSum records them.
    ''' </summary>
    Dim g_strKokanSikiBetu As String
    Dim g_strNyuRyokuSikiBetu As String
    Dim g_strXmlNm As String
    Dim g_lngPageCount As Integer
    ''' <summary>
    ''' g_strInputCsv is the output, built in order; g_strCsvD1 to g_strCsvD5 buffer rows of record
    ''' types 01 to 05 until their group is paginated.
    ''' </summary>
    Dim g_strInputCsv() As String
    Dim g_strCsvD1() As String
    Dim g_strCsvD2() As String
    Dim g_strCsvD3() As String
    Dim g_strCsvD4() As String
    Dim g_strCsvD5() As String
    ''' <summary>
    ''' Each NW field is the next free index of its array, and each BG field is where the
    ''' not-yet-paginated group starts, so NW &gt; BG means rows are pending; Change moves every BG
    ''' up to its NW.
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
    ''' <summary>
    ''' Set to 1 by FuncPCSM01, raised by one on each Change, and set to 0 by PCSM01InizialinfoP.
    ''' </summary>
    Dim lngTHCount As Integer
    ''' <summary>
    ''' Both dictionaries are keyed by field 2 and field 3 joined, e.g. "E751J121": DicPageHead
    ''' holds the report name and DicPageSum the running page total as text.
    ''' </summary>
    Dim DicPageHead As New Dictionary(Of String, String)
    Dim DicPageSum As New Dictionary(Of String, String)
    ''' <summary>
    ''' Prefix for each page-count log line written by PrintLog.
    ''' </summary>
    Private Const PCSM01NM As String = "一次審査済明細書等情報"
    ''' <summary>
    ''' arr holds the input lines, and strArrMax holds five comma-separated starting sizes for D1 to
    ''' D5. For "10,20,30,5,5" the buffers get upper bounds 10, 20, 30, 5 and 5, and the output gets
    ''' (10+20+30+5+5)*2 = 140. It returns True after the CSV append and the log. It returns False
    ''' when a header lookup, the record change or the append fails, or when a runtime error occurs,
    ''' and every exit erases the arrays.
    ''' </summary>
    Public Function FuncPCSM01(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        ' Any runtime error jumps to L0, which frees the arrays, shows a message, logs the error
        ' and returns False.
        On Error GoTo L0

        Dim strLineBuffer As String         'データ領域
        Dim strID As String
        Dim strArr() As String
        Dim strHead As String
        Dim strXmlHead As String
        Dim strTEKIYO As String
        Dim i As Integer
        ' Resets the marks and dictionaries before buffering; the ReDims below must come after it,
        ' since it does not size the arrays.
        Inizialinfo()

        strArr = Split(strArrMax, ",")
        ' These are only starting sizes: every writer grows its array by one slot when its index
        ' passes the upper bound.
        ReDim g_strCsvD1(Val(strArr(0)))
        ReDim g_strCsvD2(Val(strArr(1)))
        ReDim g_strCsvD3(Val(strArr(2)))
        ReDim g_strCsvD4(Val(strArr(3)))
        ReDim g_strCsvD5(Val(strArr(4)))
        '出力ファイル配列を設定
        ReDim g_strInputCsv((Val(strArr(0)) + Val(strArr(1)) + Val(strArr(2)) + Val(strArr(3)) + Val(strArr(4))) * 2)
        lngTHCount = 1
        ' Prefix of the XML_ID line, completed with the quoted g_strXmlNm when the first 01 header
        ' is read.
        strXmlHead = "XML_ID=" & Chr(34) & "PCSM01" & Chr(34) & " XML_File="
        For i = 0 To UBound(arr)
            strLineBuffer = arr(i)
            '処理行は２で始まる行のみ
            If Left(LTrim(strLineBuffer), 1) <> "2" Then
                Continue For
            End If
            '交換識別を取り出す
            strID = CCA_Split(strLineBuffer, 2)
            ' Quick reject on field 2, then the Select checks the field-3 code; empty Case
            ' branches mean the pair is accepted and processing goes on below.
            If strID <> E751 And strID <> B731 Then
                Continue For
            End If
            Select Case strID
                Case E751
                    Select Case CCA_Split(strLineBuffer, 3)
                        Case J121
                        Case J131
                        Case J221
                        Case L121
                        Case Else
                            Continue For
                    End Select
                Case B731
                    Select Case CCA_Split(strLineBuffer, 3)
                        Case K121
                        Case Else
                            Continue For
                    End Select
                Case Else
                    '対象外のデータの場合、処理を抜ける
                    Continue For
            End Select
            ' The first accepted line captures the pair only when both fields are empty;
            ' Inizialinfo does not clear them, so a pair left by an earlier call stays until it is
            ' switched below.
            If (IsNothing(g_strKokanSikiBetu) Or g_strKokanSikiBetu = "") And (IsNothing(g_strNyuRyokuSikiBetu) Or g_strNyuRyokuSikiBetu = "") Then
                g_strKokanSikiBetu = strID
                g_strNyuRyokuSikiBetu = CCA_Split(strLineBuffer, 3)
            End If
            strHead = CCA_Split(strLineBuffer, 4)
            ' A new 01 record closes the previous group. This must run before GetHeadInfo
            ' overwrites g_strHead, so the old group's pages keep their own header. It must also
            ' run before the pair switch, so those pages are counted under the old pair.
            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Or g_lngD3NW > g_lngD3BG Or g_lngD4NW > g_lngD4BG _
                Or g_lngD5NW > g_lngD5BG) And strHead = "01" Then
                Change()
            End If


            ' On a pair switch, the old pair's pages are totalled first, then the new pair is
            ' captured and the count is zeroed.
            If g_strKokanSikiBetu <> strID Or g_strNyuRyokuSikiBetu <> CCA_Split(strLineBuffer, 3) Then
                GetDicPageSum()
                g_strKokanSikiBetu = strID
                g_strNyuRyokuSikiBetu = CCA_Split(strLineBuffer, 3)
                g_lngPageCount = 0
            End If
            'ヘッダー部取得(画面項目)
            If strHead = "01" Then
                ' Field 8 is passed to the settings lookup with both pair codes.
                strTEKIYO = CCA_Split(strLineBuffer, 8)
                g_strHead = GetHeadInfo(strID, CCA_Split(strLineBuffer, 3), strTEKIYO)
                ' The XML_ID line is written only while the output is empty, so it is placed once
                ' at index 0, using the g_strXmlNm that GetHeadInfo has just set.
                If g_lngInpuNW = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = strXmlHead & Chr(34) & g_strXmlNm & Chr(34)
                    g_lngInpuNW = g_lngInpuNW + 1
                End If
                ' An empty header means GetPageInfo returned nothing for this pair, and the whole
                ' run is abandoned.
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    Erase g_strCsvD1 '配列の解放（共通）
                    Erase g_strCsvD2 '配列の解放（共通）
                    Erase g_strCsvD3 '配列の解放（共通）
                    Erase g_strCsvD4 '配列の解放（共通）
                    Erase g_strCsvD5 '配列の解放（共通）
                    Erase g_strInputCsv
                    Return False
                End If
            End If
            '目次情報を配列に格納（画面項目）
            Call InSertDataToArr(strHead, CCA_ChangeLineFirst(strHead, strLineBuffer))
        Next
        ' After the last line, any pending group is paginated without waiting for another 01
        ' record.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Or g_lngD3NW > g_lngD3BG Or g_lngD4NW > g_lngD4BG _
             Or g_lngD5NW > g_lngD5BG Then
            Change()
        End If
        ' Records the final group's pages under the last pair; the record change and the CSV
        ' append then work on the whole output from index 0.
        GetDicPageSum()
        '目次レコード変更処理（画面項目）
        If CCA_RecordChanage(g_strInputCsv, 0, "PCSM01") = False Then
            Erase g_strCsvD1 '配列の解放（共通）
            Erase g_strCsvD2 '配列の解放（共通）
            Erase g_strCsvD3 '配列の解放（共通）
            Erase g_strCsvD4 '配列の解放（共通）
            Erase g_strCsvD5 '配列の解放（共通）
            Erase g_strInputCsv
            Return False
        End If
        'データをＣＳＶファイルへ出力
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            Erase g_strCsvD1 '配列の解放（共通）
            Erase g_strCsvD2 '配列の解放（共通）
            Erase g_strCsvD3 '配列の解放（共通）
            Erase g_strCsvD4 '配列の解放（共通）
            Erase g_strCsvD5 '配列の解放（共通）
            Erase g_strInputCsv
            Return False
        End If
        'ログ記録をとる
        PrintLog()
        Erase g_strCsvD1 '配列の解放（共通）
        Erase g_strCsvD2 '配列の解放（共通）
        Erase g_strCsvD3 '配列の解放（共通）
        Erase g_strCsvD4 '配列の解放（共通）
        Erase g_strCsvD5 '配列の解放（共通）
        Erase g_strInputCsv
        FuncPCSM01 = True
        Exit Function  '追加
' Error path; it frees the same arrays as the normal exits before reporting.
L0:
        Erase g_strCsvD1 '配列の解放（共通）
        Erase g_strCsvD2 '配列の解放（共通）
        Erase g_strCsvD3 '配列の解放（共通）
        Erase g_strCsvD4 '配列の解放（共通）
        Erase g_strCsvD5 '配列の解放（共通）
        Erase g_strInputCsv
        MsgBox("NEL10E9999:例外。" & Chr(13) & Chr(10) & _
        "Err.Number=" & Err.Number & Chr(13) & Chr(10) & _
        "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCSM01 = False
    End Function
    '=======================================================================================================
    Private Sub Change()
        ' Paginates the pending group, then marks it consumed by moving each BG to its NW, so the
        ' next PCSM01_F_D02 call sees only rows added afterwards. g_lngInpuBG likewise moves past
        ' the pages just written, so page numbering of the next group starts after them.
        Call PCSM01_F_D02()
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngD3BG = g_lngD3NW
        g_lngD4BG = g_lngD4NW
        g_lngD5BG = g_lngD5NW
        g_lngInpuBG = g_lngInpuNW
        g_strNyuRyoku = "" '入力単位名称
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        lngTHCount = lngTHCount + 1
    End Sub
    '======================================================================================================
    Private Function GetHeadInfo(strKOKANSIKIBETU As String, strNYURYOKUSIKIBETU As String, strTEKIYO As String) As String
        '明細書等管理番号ヘッダー行の編集
        Dim strXMLKanrino As String
        Dim strReportKeyList As String
        Dim arrHead(4) As String
        Dim strDate As String
        ' The date text is CCA_GetWaNendo of the current year, then the month, "月", the day and "日
        ' 作成"; month and day are not zero-padded, e.g. month 4 day 9 gives "4月9日".
        arrHead(0) = CCA_GetWaNendo(CStr(DateAndTime.Year(Now)))
        arrHead(1) = CStr(DateAndTime.Month(Now))
        arrHead(2) = "月"
        arrHead(3) = CStr(DateAndTime.Day(Now))
        arrHead(4) = "日 作成"
        strDate = String.Concat(arrHead)
        strReportKeyList = "VALDARIX_02_REPORTNAME,VALDARIX_02_ChangeField1,VALDARIX_02_ChangeField2,VALDARIX_02_ChangeField3,VALDARIX_02_ChangeField4,VALDARIX_02_ChangeField5,VALDARIX_02_XMLFILE"
        ' GetPageInfo returns one comma-separated settings line for this pair with category 01:
        ' field 0 is the report name, field 7 the XML file name, and fields 2, 4, 6 and 8 go into
        ' the H1 line.
        strXMLKanrino = GetPageInfo(strReportKeyList, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", "")
        ' Returning Nothing makes FuncPCSM01 stop and return False.
        If IsNothing(strXMLKanrino) Or strXMLKanrino = "" Then
            Return Nothing
        End If
        g_strReportNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strXMLKanrino, 0))
        ' Only the first report name seen for each pair is kept for PrintLog.
        If DicPageHead.ContainsKey(strKOKANSIKIBETU + strNYURYOKUSIKIBETU) = False Then
            DicPageHead.Add(strKOKANSIKIBETU + strNYURYOKUSIKIBETU, g_strReportNm)
        End If
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strXMLKanrino, 7))
        ' The H1 line is "H1" followed by the report name, the date and settings fields 2, 4, 6
        ' and 8, each passed through CCA_EditMojiForCSV_Proc1 and quoted; PCSM01_F_D02 later
        ' appends the page total and page number.
        Dim InfoList As String
        'ヘッダー行見出し
        InfoList = "H1" _
        & "," & Chr(34) & g_strReportNm & Chr(34) _
        & "," & Chr(34) & CCA_EditMojiForCSV_Proc1(strDate) & Chr(34) _
        & "," & Chr(34) & CCA_EditMojiForCSV_Proc1(CCA_Split(strXMLKanrino, 2)) & Chr(34) _
        & "," & Chr(34) & CCA_EditMojiForCSV_Proc1(CCA_Split(strXMLKanrino, 4)) & Chr(34) _
        & "," & Chr(34) & CCA_EditMojiForCSV_Proc1(CCA_Split(strXMLKanrino, 6)) & Chr(34) _
        & "," & Chr(34) & CCA_EditMojiForCSV_Proc1(CCA_Split(strXMLKanrino, 8)) & Chr(34)
        Return InfoList
    End Function
    '=======================================================================================================
    Private Sub InSertDataToArr(strPCSM01_F_D01 As String, strText As String)
        '目次情報を配列に格納
        Select Case strPCSM01_F_D01
            ' Each case appends at its NW index, growing the array by one slot when full, then
            ' advances NW. Record types other than 01 to 05 match no case and are dropped.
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
    '=======================================================================================================
    Private Sub PCSM01_F_D02()
        ' Writes the pending group as pages from g_lngInpuNW onward. Each DxPoint counts rows of
        ' that section already placed, relative to its BG. n1 to n4 count rows placed on the
        ' current page per section and start at 0 on each call.
        Dim i As Integer
        Dim lngCount As Integer
        Dim lngD2Point As Integer
        Dim lngD3Point As Integer
        Dim lngD4Point As Integer
        Dim lngD5Point As Integer
        Dim n1 As Integer
        Dim n2 As Integer
        Dim n3 As Integer
        Dim n4 As Integer
        Dim lngNextPage As Integer
        lngD2Point = 0
        lngD3Point = 0
        lngD4Point = 0
        lngD5Point = 0
        lngCount = 0
        ' Each pass of the loop writes one page.
        Do
            ' Blanking the break fields lets the first row checked on this page set the page key.
            g_strNyuRyoku = ""
            g_strSabu = ""
            g_strSi = ""
            g_strSiye = ""
            g_strSyou = ""
            g_strNenGatu = ""
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' The page opens with the group header, and lngCount counts the pages.
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngCount = lngCount + 1
            ' Every D1 row of the group is repeated on each page.
            For i = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW = g_lngInpuNW + 1
            Next
            ' Up to 4 D2 rows per page. A key change or the limit resets n1 and leaves that row
            ' for the next page. Example: 6 matching rows give rows 1 to 4 on page 1, because the
            ' 5th fails n1 < 4; rows 5 and 6 go on page 2.
            For i = g_lngD2BG + lngD2Point To g_lngD2NW - 1
                If ChangePage(g_strCsvD2(i)) = False And n1 < 4 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD2Point = lngD2Point + 1
                    n1 = n1 + 1
                Else
                    n1 = 0
                    Exit For
                End If
            Next
            ' Up to 12 D3 rows per page. The break fields are shared by all sections on a page, so
            ' a D3 row is compared with the key taken from the page's first D2 row when there is
            ' one.
            For i = g_lngD3BG + lngD3Point To g_lngD3NW - 1
                If ChangePage(g_strCsvD3(i)) = False And n2 < 12 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD3(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD3Point = lngD3Point + 1
                    n2 = n2 + 1
                Else
                    n2 = 0
                    Exit For
                End If
            Next
            ' Up to 5 D4 rows per page; the loop also stops at the array's upper bound.
            For i = g_lngD4BG + lngD4Point To g_lngD4NW - 1
                If UBound(g_strCsvD4) < i Then
                    Exit For
                End If
                If ChangePage(g_strCsvD4(i)) = False And n3 < 5 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD4(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD4Point = lngD4Point + 1
                    n3 = n3 + 1
                Else
                    n3 = 0
                    Exit For
                End If
            Next
            ' Up to 4 D5 rows per page, with the same bound check.
            For i = g_lngD5BG + lngD5Point To g_lngD5NW - 1
                If UBound(g_strCsvD5) < i Then
                    Exit For
                End If
                If ChangePage(g_strCsvD5(i)) = False And n4 < 4 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD5(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngD5Point = lngD5Point + 1
                    n4 = n4 + 1
                Else
                    n4 = 0
                    Exit For
                End If
            Next
            ' The loop ends once every section has been fully placed. Otherwise a bare T1 line
            ' closes this page and another starts, so the last page gets no bare T1.
            If lngD2Point = g_lngD2NW - g_lngD2BG And lngD3Point = g_lngD3NW - g_lngD3BG And lngD4Point = g_lngD4NW - g_lngD4BG _
                 And lngD5Point = g_lngD5NW - g_lngD5BG Then Exit Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop
        ' The closing trailer repeats the D1 rows with the first "D1" removed and "T1" put in
        ' front, e.g. 'D1,"a"' becomes 'T1,"a"'.
        For i = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next
        ' Every H1 line from g_lngInpuBG on gets ",total,page" appended, e.g. a 3-page group gives
        ' ",3,1", ",3,2" and ",3,3"; numbering restarts at 1 after an XML_ID line.
        lngNextPage = 1
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then lngNextPage = 1
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & lngCount & "," & lngNextPage
                lngNextPage = lngNextPage + 1
            End If
        Next
        ' Adds this group's pages to the current pair's count, which GetDicPageSum later totals.
        g_lngPageCount = g_lngPageCount + lngCount
    End Sub
    '=======================================================================================================
    Private Function ChangePage(strText As String) As Boolean
        ' Returns True when the row's key differs from the page's break fields. The key is fields
        ' 2, 5, 6, 7 and 8 plus the CCA_GetItem item taken from the reversed line. The first row
        ' checked after a blanking copies its key in and so returns False. If all six values are
        ' empty the fields stay blank, and the next row is captured instead of compared.
        Dim str1 As String
        Dim str2 As String
        Dim str3 As String
        Dim str4 As String
        Dim str5 As String
        Dim str6 As String
        str1 = CCA_Split(strText, 2)
        str2 = CCA_Split(strText, 5)
        str3 = CCA_Split(strText, 6)
        str4 = CCA_Split(strText, 7)
        str5 = CCA_Split(strText, 8)
        str6 = CCA_GetItem(StrReverse(strText), 1, True)
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = str1
            g_strSabu = str2
            g_strSi = str3
            g_strSiye = str4
            g_strSyou = str5
            g_strNenGatu = str6
        End If
        If str1 <> g_strNyuRyoku Or str2 <> g_strSabu Or str3 <> g_strSi Or str4 <> g_strSiye Or str5 <> g_strSyou Or str6 <> g_strNenGatu Then
            Return True
        Else
            Return False
        End If
    End Function
    '=======================================================================================================
    Private Sub Inizialinfo()
        ' Gives fresh dictionaries, zeroed marks and page count, and a cleared XML name. It leaves
        ' the break fields, g_strHead, the current pair and lngTHCount alone; PCSM01InizialinfoP
        ' clears those.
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
        g_strXmlNm = Nothing
    End Sub
    '=====================================================================================================================
    Private Sub GetDicPageSum()
        ' The first total for a pair creates its entry; later totals add to it. E.g. E751J121 with
        ' 3 pages, then E751J131, then E751J121 with 4 more, stores "7". Only the five pairs
        ' accepted by FuncPCSM01 have an add branch.
        If Not DicPageSum.ContainsKey(g_strKokanSikiBetu & g_strNyuRyokuSikiBetu) Then
            DicPageSum.Add(g_strKokanSikiBetu & g_strNyuRyokuSikiBetu, CStr(g_lngPageCount))
        Else
            Select Case g_strKokanSikiBetu & g_strNyuRyokuSikiBetu
                Case "E751J121"
                    '明細書等
                    DicPageSum("E751J121") = CStr(CInt(DicPageSum("E751J121")) + g_lngPageCount)
                Case "E751J131"
                    '訂正審査関連
                    DicPageSum("E751J131") = CStr(CInt(DicPageSum("E751J131")) + g_lngPageCount)
                Case "E751J221"
                    '図面
                    DicPageSum("E751J221") = CStr(CInt(DicPageSum("E751J221")) + g_lngPageCount)
                Case "E751L121"
                    '要約書
                    DicPageSum("E751L121") = CStr(CInt(DicPageSum("E751L121")) + g_lngPageCount)
                Case "B731K121"
                    '証明写真又は図面の説明図
                    DicPageSum("B731K121") = CStr(CInt(DicPageSum("B731K121")) + g_lngPageCount)
            End Select
        End If
    End Sub
    '=====================================================================================================================
    Private Sub PrintLog()
        ' Logs one line per pair that has a report name, in the fixed order J121, J131, J221,
        ' L121, K121. lngPageSum starts at 0 and is reassigned only when a stored total is above
        ' 0.
        Dim strPageHead As String
        Dim lngPageSum As Integer
        '件数ログ
        If DicPageHead.ContainsKey("E751J121") Then
            strPageHead = DicPageHead.Item("E751J121")
            If CInt(DicPageSum("E751J121")) > 0 Then
                lngPageSum = CInt(DicPageSum("E751J121"))
            End If
            Call PrintLogPage("PCSM01", PCSM01NM + strPageHead, CStr(lngPageSum))
        End If
        If DicPageHead.ContainsKey("E751J131") Then
            strPageHead = DicPageHead.Item("E751J131")
            If CInt(DicPageSum("E751J131")) > 0 Then
                lngPageSum = CInt(DicPageSum("E751J131"))
            End If
            Call PrintLogPage("PCSM01", PCSM01NM + strPageHead, CStr(lngPageSum))
        End If
        If DicPageHead.ContainsKey("E751J221") Then
            strPageHead = DicPageHead.Item("E751J221")
            If CInt(DicPageSum("E751J221")) > 0 Then
                lngPageSum = CInt(DicPageSum("E751J221"))
            End If
            Call PrintLogPage("PCSM01", PCSM01NM + strPageHead, CStr(lngPageSum))
        End If
        If DicPageHead.ContainsKey("E751L121") Then
            strPageHead = DicPageHead.Item("E751L121")
            If CInt(DicPageSum("E751L121")) > 0 Then
                lngPageSum = CInt(DicPageSum("E751L121"))
            End If
            Call PrintLogPage("PCSM01", PCSM01NM + strPageHead, CStr(lngPageSum))
        End If
        If DicPageHead.ContainsKey("B731K121") Then
            strPageHead = DicPageHead.Item("B731K121")
            If CInt(DicPageSum("B731K121")) > 0 Then
                lngPageSum = CInt(DicPageSum("B731K121"))
            End If
            Call PrintLogPage("PCSM01", PCSM01NM + strPageHead, CStr(lngPageSum))
        End If
    End Sub
    '--------------------------------------------------------------------------------------------------------------------------
    ' Function Name : KetteisyaFutangaku
    '--------------------------------------------------------------------------------------------------------------------------
    ' Function Detail
    '   検定列が"0"以外で、減免・徴収猶予・譲与の各列が"0"の場合、その列をNULLに変換
    '   行配列をカンマ区切り文字列に変換
    '--------------------------------------------------------------------------------------------------------------------------
    '   Inputパラメータ
    '   strColume：行配列
    '   intKeitei：検定取得列
    '   intGenmen：減免許可の判定列
    '   intTyose：徴収猶予の判定列
    '   intJyogen：譲与の判定列
    '   Outputパラメータ
    '   out:文字列（strResult）
    '=======================================================================================================
    Public Function KetteisyaFutangaku(ByRef strColume() As String _
        , ByVal intkeitei As Short, ByVal intgenmen As Short, ByVal inttyose As Short, ByVal intjyogen As Short) As String
        ' The tests are text comparisons with "0", so only an exact "0" is blanked. The blanked
        ' columns also change in the caller's array.
        Dim i As Short
        Dim objSbr As StringBuilder = New StringBuilder()
        Dim strkeiteia As String
        Dim strgenmena As String
        Dim strtyosea As String
        Dim strjyogena As String
        strkeiteia = strColume(intkeitei)
        strgenmena = strColume(intgenmen)
        strtyosea = strColume(inttyose)
        strjyogena = strColume(intjyogen)
        '検定×減免徴譲不一致
        If ((strkeiteia <> "0") And (strgenmena = "0")) Then
            '入力項目値をNULL
            strColume(intgenmen) = Nothing
        End If
        If ((strkeiteia <> "0") And (strtyosea = "0")) Then
            '入力項目値をNULL
            strColume(inttyose) = Nothing
        End If
        If ((strkeiteia <> "0") And (strjyogena = "0")) Then
            '入力項目値をNULL
            strColume(intjyogen) = Nothing
        End If
        'カンマ区切りデータに変換
        For i = 0 To strColume.Length - 1
            ' The first column is written bare and every later one quoted, with Nothing giving
            ' empty quotes. E.g. {"D1","5","0","3","0"} with columns 1, 2, 3 and 4 gives
            ' D1,"5","","3","".
            If (i = 0) Then
                'i=0の場合
                objSbr.Append(strColume(i))
            Else
                objSbr.AppendFormat(",""{0}""", strColume(i))
            End If
        Next i
        KetteisyaFutangaku = objSbr.ToString
    End Function
    '=======================================================================================================
    Public Sub PCSM01InizialinfoP()
        ' Full reset of all module state: clears every string field, erases all arrays, zeroes
        ' every mark, and clears both dictionaries; lngTHCount goes to 0, while FuncPCSM01 starts
        ' it at 1.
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
'END
