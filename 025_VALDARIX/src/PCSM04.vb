' Filters input lines down to type-2 records of exchange kind B731 with input kind K122 or K221,
' buffers each claim's rows by record type 01 to 05, and lays every claim out as paginated CSV
' lines in g_strInputCsv. FuncPCSM04 drives the whole run: a "01" record starts a new claim, and
' Change sends the previous claim through PCSM04_F_D02, which writes H1 headers, section rows and
' T1 separators and then stamps page numbers. The BG/NW index pairs shared at module level mark
' the pending claim's slice in each buffer and the next free output slot. After all input is read,
' the output is renumbered, date-converted and appended through the CCA_ helpers, and page totals
' per kind pair are logged by PrintLog.
Option Strict Off
Option Explicit On

Imports System.Collections.Generic
Module PCSM04
    ''' <summary>
    ''' Page key for the current page's section rows. ChangePage seeds it from the first row it
    ''' tests and compares later rows against it, so it must be emptied before each page.
    ''' </summary>
    Private g_strNyuRyoku, g_strSabu, g_strSi, g_strSiye, g_strSyou, g_strNenGatu As String '入力次,差分,施設,施設*ｼｽﾃﾑ,商品,年月
    ''' <summary>
    ''' Kind pair of the claim being buffered. Its concatenation, e.g. "B731K122", keys DicPageHead
    ''' and DicPageSum. Inizialinfo does not clear it, so a value can survive from an earlier call
    ''' unless PCSM04InizialinfoP runs.
    ''' </summary>
    Private g_strKokanSikiBetu, g_strNyuRyokuSikiBetu As String '交換種別,入力識別
    ''' <summary>
    ''' g_strHead holds the H1 line built for the current claim, and PCSM04_F_D02 writes it at the
    ''' top of every page.
    ''' </summary>
    Private g_strHead, g_strReportNm As String
    Private g_strXmlNm As String
    ''' <summary>
    ''' Report name per kind pair; the first name seen for a pair is kept.
    ''' </summary>
    Private DicPageHead As New System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' Pages produced for the current kind pair since it became current. The count is added into
    ''' DicPageSum when the pair changes or the input ends.
    ''' </summary>
    Private g_lngPageCount As Integer
    ''' <summary>
    ''' Page totals per kind pair, stored as text and converted back with CInt when summed.
    ''' </summary>
    Private DicPageSum As New System.Collections.Generic.Dictionary(Of String, String)
    ''' <summary>
    ''' g_strCsvD1 to D5 buffer rows of record types 01 to 05; g_strInputCsv receives the laid-out
    ''' output.
    ''' </summary>
    Private g_strInputCsv(), g_strCsvD1(), g_strCsvD2(), g_strCsvD3(), g_strCsvD4(), g_strCsvD5() As String
    ''' <summary>
    ''' For each buffer, BG is the first row of the claim not yet paginated and NW is the next free
    ''' slot, so rows BG to NW-1 belong to the pending claim. InpuBG and InpuNW do the same for the
    ''' output array.
    ''' </summary>
    Private g_lngInpuNW, g_lngInpuBG, g_lngD1BG, g_lngD2BG, g_lngD3BG, g_lngD4BG, g_lngD5BG, g_lngD1NW, g_lngD2NW, g_lngD3NW, g_lngD4NW, g_lngD5NW As Integer
    Private lngTHCount As Integer
    Private Const B731 As String = "B731"
    Private Const K122 As String = "K122"
    Private Const K221 As String = "K221"
    Private Const PCSM04NM As String = "一次審査済明細書等情報"

    ''' <summary>
    ''' arr holds raw input lines, and strArrMax holds five comma-separated initial sizes for the
    ''' type 01 to 05 buffers. Returns True only when every step through appending succeeds.
    ''' </summary>
    Public Function FuncPCSM04(ByVal arr() As String, ByVal strArrMax As String) As Boolean

        On Error GoTo ErrCatch

        Dim strBuffer As String    'バッファー
        Dim strPageHead As String
        Dim strSpl() As String = Split(strArrMax, ",")

        ' Resets the indexes and dictionaries so each call starts from an empty output.
        Call Inizialinfo()

        '配列領域設定（CSV）
        ReDim g_strCsvD1(CInt(Val(strSpl(0))))  'ヘッダー型
        ReDim g_strCsvD2(CInt(Val(strSpl(1))))  'ヘッダー型
        ReDim g_strCsvD3(CInt(Val(strSpl(2))))  'ヘッダー型
        ReDim g_strCsvD4(CInt(Val(strSpl(3))))  'ヘッダー型
        ReDim g_strCsvD5(CInt(Val(strSpl(4))))  'ヘッダー型
        ' The output is presized to twice the sum of the five sizes; for example, "3,4,5,2,1"
        ' gives 15 * 2 = 30 as the upper bound. Every write still grows the arrays with ReDim
        ' Preserve when this is too small.
        ReDim g_strInputCsv(CInt(Val(CStr(Val(strSpl(0)) + Val(strSpl(1)) + Val(strSpl(2)) + Val(strSpl(3)) + Val(strSpl(4)))) * 2))

        lngTHCount = 1
        strPageHead = "XML_ID=""PCSM04"" XML_File="
        Dim strKOKANSIKIBETU As String
        Dim strNYURYOKUSIKIBETU As String
        Dim strPCSM04_F_D01 As String
        Dim strTEKIYO As String
        For i As Integer = 0 To UBound(arr)

            strBuffer = arr(i)

            ' Leading spaces are ignored before the record-type check.
            If Left(LTrim(strBuffer), 1) <> "2" Then Continue For       'ヘッダー②以外は読み飛ばす

            strKOKANSIKIBETU = CCA_Split(strBuffer, 2)   '交換種別
            If strKOKANSIKIBETU <> B731 Then Continue For          '交換種別が"B731"以外は読み飛ばす

            strNYURYOKUSIKIBETU = CCA_Split(strBuffer, 3) '入力識別
            ' The exchange kind is already B731 here, so only input kinds K122 and K221 pass.
            If strKOKANSIKIBETU = B731 And (strNYURYOKUSIKIBETU <> K122 And strNYURYOKUSIKIBETU <> K221) Then Continue For

            ' The first accepted record seeds the current kind pair, so the comparison below does
            ' not treat it as a change.
            If (IsNothing(g_strKokanSikiBetu) Or g_strKokanSikiBetu = "") And (IsNothing(g_strNyuRyokuSikiBetu) Or g_strNyuRyokuSikiBetu = "") Then
                g_strKokanSikiBetu = strKOKANSIKIBETU
                g_strNyuRyokuSikiBetu = strNYURYOKUSIKIBETU
            End If
            strPCSM04_F_D01 = CCA_Split(strBuffer, 4)

            ' A "01" record opens a new claim, and if any buffer holds rows beyond its BG mark,
            ' the previous claim is paginated first. This must come before the pair check so that
            ' claim's pages are counted under the old pair.
            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Or g_lngD3NW > g_lngD3BG Or g_lngD4NW > g_lngD4BG Or g_lngD5NW > g_lngD5BG) And strPCSM04_F_D01 = "01" Then
                Call Change()
            End If

            ' On a pair change, the pages so far are booked to the old pair and counting restarts
            ' for the new one.
            If g_strKokanSikiBetu <> strKOKANSIKIBETU Or g_strNyuRyokuSikiBetu <> strNYURYOKUSIKIBETU Then
                Call GetDicPageSum()
                g_strKokanSikiBetu = strKOKANSIKIBETU
                g_strNyuRyokuSikiBetu = strNYURYOKUSIKIBETU
                g_lngPageCount = 0
            End If
            If strPCSM04_F_D01 = "01" Then
                strTEKIYO = CCA_Split(strBuffer, 8)
                g_strHead = GetHeadInfo(strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO)
                ' The XML_ID line is written once, at output index 0, after GetHeadInfo has set
                ' g_strXmlNm.
                If g_lngInpuNW = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = strPageHead & """" & g_strXmlNm & """"
                    g_lngInpuNW = g_lngInpuNW + 1
                End If

                ' An empty header means no page information was found for this pair and summary,
                ' so the whole run is abandoned.
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    Erase g_strCsvD1   'CSV変数初期化
                    Erase g_strCsvD2   'CSV変数初期化
                    Erase g_strCsvD3   'CSV変数初期化
                    Erase g_strCsvD4   'CSV変数初期化
                    Erase g_strCsvD5   'CSV変数初期化
                    Erase g_strInputCsv   'CSV変数初期化
                    Return False
                End If
            End If
            ' Every accepted record, including the 01 row itself, is buffered by its record type.
            Call InSertDataToArr(strPCSM04_F_D01, CCA_ChangeLineFirst(strPCSM04_F_D01, strBuffer))
        Next

        ' Flushes the last claim, because no later "01" record will trigger it.
        If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Or g_lngD3NW > g_lngD3BG Or g_lngD4NW > g_lngD4BG Or g_lngD5NW > g_lngD5BG) Then Call Change()
        ' Books the last pair's pages before PrintLog reads the totals.
        Call GetDicPageSum()

        '連番の振りなおし
        If Not (CCA_RecordChanage(g_strInputCsv, 0, "PCSM04")) Then
            Erase g_strCsvD1   'CSV変数初期化
            Erase g_strCsvD2   'CSV変数初期化
            Erase g_strCsvD3   'CSV変数初期化
            Erase g_strCsvD4   'CSV変数初期化
            Erase g_strCsvD5   'CSV変数初期化
            Erase g_strInputCsv   'CSV変数初期化

            Return False
        End If

        '　日付変換（和暦　→　西暦）処理
        If CCA_KyuhuritsuChanage(g_strInputCsv) = False Then
            Erase g_strCsvD1   'CSV変数初期化
            Erase g_strCsvD2   'CSV変数初期化
            Erase g_strCsvD3   'CSV変数初期化
            Erase g_strCsvD4   'CSV変数初期化
            Erase g_strCsvD5   'CSV変数初期化
            Erase g_strInputCsv   'CSV変数初期化

            Return False
        End If

        ' A failure at any of these post-processing steps clears the buffers and returns False
        ' without logging pages.
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            Erase g_strCsvD1   'CSV変数初期化
            Erase g_strCsvD2   'CSV変数初期化
            Erase g_strCsvD3   'CSV変数初期化
            Erase g_strCsvD4   'CSV変数初期化
            Erase g_strCsvD5   'CSV変数初期化
            Erase g_strInputCsv   'CSV変数初期化

            Return False
        End If
        Call PrintLog()
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strCsvD3
        Erase g_strCsvD4
        Erase g_strCsvD5
        Erase g_strInputCsv
        Return True

' Any runtime error in the function lands here. The buffers are cleared, a message box and an
' error log entry are produced, and False is returned.
ErrCatch:
        Erase g_strCsvD1   'CSV変数初期化
        Erase g_strCsvD2   'CSV変数初期化
        Erase g_strCsvD3   'CSV変数初期化
        Erase g_strCsvD4   'CSV変数初期化
        Erase g_strCsvD5   'CSV変数初期化
        Erase g_strInputCsv   'CSV変数初期化
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCSM04 = False
    End Function
    ''' <summary>
    ''' After pagination, the BG marks move to NW so the next claim's rows start after the ones just
    ''' written, and the page key is cleared.
    ''' </summary>
    Private Sub Change()
        Call PCSM04_F_D02()
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngD3BG = g_lngD3NW
        g_lngD4BG = g_lngD4NW
        g_lngD5BG = g_lngD5NW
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
    ''' Builds the H1 line from "H1", the report name, a creation date (the era year from
    ''' CCA_GetWaNendo with month and day) and fields 2, 4 and 6 of the page information. Each value
    ''' is passed through CCA_EditMojiForCSV_Proc1 and quoted. Also sets g_strReportNm and
    ''' g_strXmlNm, and returns Nothing when GetPageInfo yields nothing.
    ''' </summary>
    Private Function GetHeadInfo(strKOKANSIKIBETU As String, strNYURYOKUSIKIBETU As String, strTEKIYO As String) As String
        Dim strArray(4) As String
        strArray(0) = CCA_GetWaNendo(Year(Now))
        strArray(1) = Month(Now)
        strArray(2) = "月"
        strArray(3) = Day(Now)
        strArray(4) = "日 作成"
        Dim strHead, strPage As String
        Dim strRec As String
        strHead = Join(strArray, "")
        strPage = GetPageInfo("VALDARIX_02_REPORTNAME,VALDARIX_02_ChangeField1,VALDARIX_02_ChangeField2,VALDARIX_02_ChangeField3,VALDARIX_02_XMLFILE", strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", "")
        If IsNothing(strPage) Or strPage = "" Then
            Return Nothing
        End If
        g_strReportNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPage, 0))  'タイトル情報
        ' Only the first report name per pair is kept.
        If Not DicPageHead.ContainsKey(strKOKANSIKIBETU + strNYURYOKUSIKIBETU) Then DicPageHead.Add(strKOKANSIKIBETU + strNYURYOKUSIKIBETU, g_strReportNm)
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPage, 7))  'XMLファイル情報
        strRec = "H1," & """" & g_strReportNm & """,""" & CCA_EditMojiForCSV_Proc1(strHead) & """,""" & _
                  CCA_EditMojiForCSV_Proc1(CCA_Split(strPage, 2)) & """,""" & _
                  CCA_EditMojiForCSV_Proc1(CCA_Split(strPage, 4)) & """,""" & _
                  CCA_EditMojiForCSV_Proc1(CCA_Split(strPage, 6)) & """"
        Return strRec
    End Function
    ''' <summary>
    ''' Appends a row to the buffer for its record type, growing the array by one slot when needed.
    ''' Codes other than 01 to 05 are dropped.
    ''' </summary>
    Private Sub InSertDataToArr(strPCSM04_F_D01 As String, strText As String)
        Select Case strPCSM04_F_D01
            Case "01"
                If UBound(g_strCsvD1) < g_lngD1NW Then ReDim Preserve g_strCsvD1(g_lngD1NW)
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
            Case "02"
                If UBound(g_strCsvD2) < g_lngD2NW Then ReDim Preserve g_strCsvD2(g_lngD2NW)
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
            Case "03"
                If UBound(g_strCsvD3) < g_lngD3NW Then ReDim Preserve g_strCsvD3(g_lngD3NW)
                g_strCsvD3(g_lngD3NW) = strText
                g_lngD3NW = g_lngD3NW + 1
            Case "04"
                If UBound(g_strCsvD4) < g_lngD4NW Then ReDim Preserve g_strCsvD4(g_lngD4NW)
                g_strCsvD4(g_lngD4NW) = strText
                g_lngD4NW = g_lngD4NW + 1
            Case "05"
                If UBound(g_strCsvD5) < g_lngD5NW Then ReDim Preserve g_strCsvD5(g_lngD5NW)
                g_strCsvD5(g_lngD5NW) = strText
                g_lngD5NW = g_lngD5NW + 1
        End Select
    End Sub
    ''' <summary>
    ''' Paginates the current claim (rows BG to NW-1 of each buffer). Each page gets the H1 header,
    ''' every D1 row, then at most 4 D2, 12 D3, 5 D4 and 4 D5 rows. A row whose key fields differ
    ''' from the key seeded by the page's first tested row ends that section for the page.
    ''' </summary>
    Private Sub PCSM04_F_D02()
        ' Each intDnCount counts rows of its section already placed across all pages of this
        ' claim. Each intDnLoopCount counts rows placed on the current page and is reset when its
        ' section stops.
        Dim i, intD As Integer
        Dim intD2Count, intD3Count, intD4Count, intD5Count, intPageCount1 As Integer
        Dim intD2LoopCount, intD3LoopCount, intD4LoopCount, intD5LoopCount As Integer
        intD2Count = 0
        intD3Count = 0
        intD4Count = 0
        intD5Count = 0
        intPageCount1 = 0
        ' Each pass writes one page. For example, with six D2 rows sharing one key and no other
        ' sections, page 1 takes four rows, the fifth test hits the limit and a T1 line follows.
        ' Page 2 then takes the last two rows and the loop ends, giving two pages.
        Do
            ' Clearing the key lets the first row tested on this page seed it afresh.
            g_strNyuRyoku = ""
            g_strSabu = ""
            g_strSi = ""
            g_strSiye = ""
            g_strSyou = ""
            g_strNenGatu = ""
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            intPageCount1 = intPageCount1 + 1
            'D1-D5のNext文
            'D1
            For i = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW = g_lngInpuNW + 1
            Next
            'D2
            For i = g_lngD2BG + intD2Count To g_lngD2NW - 1
                ' And does not short-circuit, so ChangePage still runs, and may seed the key, even
                ' when the per-page limit is already reached.
                If Not ChangePage(g_strCsvD2(i)) And intD2LoopCount < 4 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    intD2Count = intD2Count + 1
                    intD2LoopCount = intD2LoopCount + 1
                Else
                    intD2LoopCount = 0
                    Exit For
                End If
            Next
            'D3
            For i = g_lngD3BG + intD3Count To g_lngD3NW - 1
                If Not ChangePage(g_strCsvD3(i)) And intD3LoopCount < 12 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD3(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    intD3Count = intD3Count + 1
                    intD3LoopCount = intD3LoopCount + 1
                Else
                    intD3LoopCount = 0
                    Exit For
                End If
            Next
            'D4
            For i = g_lngD4BG + intD4Count To g_lngD4NW - 1
                ' Stops if the index runs past the buffer's bound.
                If UBound(g_strCsvD4) < i Then Exit For
                If Not ChangePage(g_strCsvD4(i)) And intD4LoopCount < 5 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD4(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    intD4Count = intD4Count + 1
                    intD4LoopCount = intD4LoopCount + 1
                Else
                    intD4LoopCount = 0
                    Exit For
                End If
            Next
            'D5
            For i = g_lngD5BG + intD5Count To g_lngD5NW - 1
                If UBound(g_strCsvD5) < i Then Exit For
                If Not ChangePage(g_strCsvD5(i)) And intD5LoopCount < 4 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD5(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    intD5Count = intD5Count + 1
                    intD5LoopCount = intD5LoopCount + 1
                Else
                    intD5LoopCount = 0
                    Exit For
                End If
            Next

            'Ｄ１・Ｄ２・Ｄ３・Ｄ４・Ｄ５Ｄレコードが終了の場合、
            If intD2Count = g_lngD2NW - g_lngD2BG And intD3Count = g_lngD3NW - g_lngD3BG And intD4Count = g_lngD4NW - g_lngD4BG And intD5Count = g_lngD5NW - g_lngD5BG Then
                Exit Do
            Else
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1
            End If
        Loop

        '該当ページのＤ１レコードが存在しない場合、
        For i = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        intD = 1
        ' Appends ",total pages,page number" to each H1 line of this claim, so with two pages the
        ' headers end in ",2,1" and ",2,2". An XML_ID line restarts the numbering at 1.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then intD = 1  '初期化
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & intPageCount1 & "," & intD
                intD = intD + 1
            End If
        Next
        g_lngPageCount = g_lngPageCount + intPageCount1
    End Sub
    ''' <summary>
    ''' Returns True when the row's key differs from the page key. The key is fields 2, 5, 6, 7 and
    ''' 8 plus item 1 of the reversed row from CCA_GetItem. If all six stored parts are empty, the
    ''' row seeds the key first and the function returns False.
    ''' </summary>
    Private Function ChangePage(strText As String) As Boolean
        Dim strNYURYOKU, strSABU, strSI, strSIYE, strSYOU, strNENGATU As String
        strNYURYOKU = CCA_Split(strText, 2)  '入力
        strSABU = CCA_Split(strText, 5) ' 差分
        strSI = CCA_Split(strText, 6)
        strSIYE = CCA_Split(strText, 7)
        strSYOU = CCA_Split(strText, 8)
        strNENGATU = CCA_GetItem(StrReverse(strText), 1, True)
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNYURYOKU
            g_strSabu = strSABU
            g_strSi = strSI
            g_strSiye = strSIYE
            g_strSyou = strSYOU
            g_strNenGatu = strNENGATU
        End If
        If g_strNyuRyoku <> strNYURYOKU Or g_strSabu <> strSABU Or g_strSi <> strSI Or g_strSiye <> strSIYE Or g_strSyou <> strSYOU Or g_strNenGatu <> strNENGATU Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>
    ''' Leaves the kind pair strings and the page key untouched.
    ''' </summary>
    Private Sub Inizialinfo()
        DicPageSum = New System.Collections.Generic.Dictionary(Of String, String)
        DicPageHead = New System.Collections.Generic.Dictionary(Of String, String)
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
    ''' <summary>
    ''' Adds g_lngPageCount to the current pair's total, creating the entry if it is absent. For an
    ''' existing entry, only B731K122 and B731K221 are summed.
    ''' </summary>
    Private Sub GetDicPageSum()
        Dim strKey As String
        If Not DicPageSum.ContainsKey(g_strKokanSikiBetu + g_strNyuRyokuSikiBetu) Then
            DicPageSum.Add(g_strKokanSikiBetu + g_strNyuRyokuSikiBetu, g_lngPageCount)
        Else
            strKey = g_strKokanSikiBetu + g_strNyuRyokuSikiBetu
            Select Case strKey
                Case "B731K122"
                    DicPageSum("B731K122") = CInt(DicPageSum("B731K122")) + g_lngPageCount
                Case "B731K221"
                    DicPageSum("B731K221") = CInt(DicPageSum("B731K221")) + g_lngPageCount
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Every pair in DicPageHead also has a DicPageSum entry, because each pair that got a header
    ''' is booked at a pair change or at the end. intPagecount is assigned only when the total is
    ''' positive, so a zero total leaves its previous value.
    ''' </summary>
    Private Sub PrintLog()
        Dim strKey As String
        Dim intPagecount As Integer
        If DicPageHead.ContainsKey("B731K122") Then
            strKey = DicPageHead("B731K122")
            If CInt(DicPageSum("B731K122")) > 0 Then intPagecount = DicPageSum("B731K122")
            PrintLogPage("PCSM04", PCSM04NM & strKey, intPagecount)
        End If
        If DicPageHead.ContainsKey("B731K221") Then
            strKey = DicPageHead("B731K221")
            If CInt(DicPageSum("B731K221")) > 0 Then intPagecount = DicPageSum("B731K221")
            PrintLogPage("PCSM04", PCSM04NM & strKey, intPagecount)
        End If
    End Sub

    ''' <summary>
    ''' Public full reset, including the kind pair, page key, headers and both dictionaries, so the
    ''' next FuncPCSM04 call sees no leftovers. It sets lngTHCount to 0, whereas FuncPCSM04 starts
    ''' it at 1.
    ''' </summary>
    Public Sub PCSM04InizialinfoP()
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
        Erase g_strInputCsv   'CSV変数初期化
        Erase g_strCsvD1   'CSV変数初期化
        Erase g_strCsvD2   'CSV変数初期化
        Erase g_strCsvD3   'CSV変数初期化
        Erase g_strCsvD4   'CSV変数初期化
        Erase g_strCsvD5   'CSV変数初期化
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
