' Turns the data rows of an input line array into paged CSV records for the PCST10 report, then
' passes them on for template import and text output. FuncPCST10 filters the rows and sorts them
' into a D1 and a D2 buffer per group. Each time an "01" row starts a new group, Change flushes
' the previous group through PCST10_F_D02 into the shared output buffer. Module-level BG counters
' mark where the current group begins and NW counters the next free slot, so the order is
' Inizialinfo, then the rows, then a final flush.
Option Strict Off
Option Explicit On

Module PCST10
    Private g_strHead As String         'ヘッダ情報
    Private g_strInputCsv() As String        'CSVファイル出力用
    ''' <summary>
    ''' Next free index in g_strInputCsv; the B/G counter keeps the index where the current group's
    ''' output began, which PCST10_F_D02 uses as the start of its page-numbering pass.
    ''' </summary>
    Private g_lngInpuNW As Integer           'CSVファイル出力用カウンタNow
    Private g_lngInpuBG As Integer           'CSVファイル出力用カウンタB/G
    Private g_strCsvD1() As String           'データCSV格納files
    Private g_strCsvD2() As String           'データCSV格納files
    ''' <summary>
    ''' Rows between a BG counter and its NW counter are the group still waiting for Change to write
    ''' it.
    ''' </summary>
    Private g_lngD1BG As Integer             'データCSV格納カウンタb/g
    Private g_lngD2BG As Integer             'データCSV格納カウンタb/g
    Private g_lngD1NW As Integer             'データCSV格納カウンタnow
    Private g_lngD2NW As Integer             'データCSV格納カウンタnow
    Private Const E751 As String = "E751"   'サービス提供年月（様式9のタグは"E751"
    Private Const J611 As String = "J611"
    Private Const YOSHIKI As String = "0901"
    Private Const REPORTID As String = "PCST10"
    Private Const REPORTNM As String = "施設入所支援サービス提供実績記録票（様式９）"
    Private strXMLNM As String          'タグ情報
    ''' <summary>
    ''' Set once the XML_ID line has been written, so only the first group in a run gets that line
    ''' ahead of it.
    ''' </summary>
    Private boolFlg As Boolean          'ヘッダ出否
    Private g_lngPageCount As Integer   'ページカウント
    ''' <summary>
    ''' These six fields hold the key of the D2 row last seen by ChangePage; all empty means the
    ''' current group has not set one yet.
    ''' </summary>
    Private g_strNyuRyoku As String     '入力識別
    Private g_strSabu As String         '作業部番号
    Private g_strSi As String           '資産番号
    Private g_strSiye As String         '指定番号
    Private g_strSyou As String         '商品ID
    Private g_strNenGatu As String      '年月
    Private Const SYSTEMNM As String = "明細書印刷システム"

    ''' <summary>
    ''' Returns True only when all rows were processed and both the import and output calls succeed;
    ''' on failure or a runtime error all three buffers are erased and False is returned. strArrMax
    ''' gives the starting upper bounds of the D1 and D2 buffers as "n1,n2".
    ''' </summary>
    Public Function FuncPCST10(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        On Error GoTo Err_Renamed

        Dim str行 As String 'CSV１行格納用
        Dim strBUF3, strBUF4, strBUF9 As String '項目格納用
        Dim strNYURYOKU As String
        Dim strTEKIYO As String
        Dim strPCST10_F_D01 As String

        Const strProgName As String = "ＣＳＶファイルへインポート処理"
        Const strCharErr2 As String = "NEL10E9999"

        Dim i As Integer
        Call Inizialinfo()

        Dim arrMAX() As String
        Dim strXmlID As String

        arrMAX = Split(strArrMax, ",")

        ' Example: "5,20" gives D1 bounds 0 to 5, D2 bounds 0 to 20 and output bounds 0 to 53; all
        ' three still grow one slot at a time when a write goes past the end.
        ReDim g_strCsvD1(CInt(Val(arrMAX(0))))
        ReDim g_strCsvD2(CInt(Val(arrMAX(1))))
        ReDim g_strInputCsv(CInt((Val(arrMAX(0)) + Val(arrMAX(1))) * 2 + 3))
        strXmlID = "XML_ID=""PCST10"" XML_File="""


        '１行ずつデータをセットする
        For i = 0 To UBound(arr)
            str行 = arr(i)
            ' A data row is kept only if its first non-blank character is "2", field 2 is E751,
            ' field 3 is J611 and item 9 is "0901"; any other row is skipped.
            If Left(LTrim(str行), 1) = "2" Then 'データ行
                'チェック処理
                'regタグ取得
                strBUF3 = CCA_Split(str行, 2)

                'サービス提供年月を見るニャー
                If strBUF3 <> E751 Then
                    GoTo NextProc
                End If
                strNYURYOKU = CCA_Split(str行, 3)
                If strNYURYOKU <> J611 Then
                    GoTo NextProc
                End If

                strBUF4 = CCA_Split(str行, 4)
                strBUF9 = CCA_GetItem(str行, 9, True)
                If strBUF9 <> YOSHIKI Then
                    GoTo NextProc
                End If
                strTEKIYO = CCA_Split(str行, 5)
                ' An "01" row that arrives while rows are pending closes the previous group. This
                ' must run before GetHeadInfo below, because PCST10_F_D02 writes g_strHead, which
                ' would otherwise already hold the new group's header.
                If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strBUF4 = "01" Then
                    Call Change()
                End If
                If strBUF4 = "01" Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    ' GetHeadInfo also sets strXMLNM, and the XML_ID line written just below
                    ' depends on it.
                    g_strHead = GetHeadInfo(strBUF3, strNYURYOKU, strTEKIYO)
                    If IsNothing(g_strHead) = True Or g_strHead = "" Then
                        FuncPCST10 = False
                        Erase g_strCsvD1
                        Erase g_strCsvD2
                        Erase g_strInputCsv
                        Exit Function
                    End If

                    If boolFlg = False Then
                        'ヘッダを差し込む
                        g_strInputCsv(g_lngInpuNW) = strXmlID & strXMLNM & """"
                        g_lngInpuNW = g_lngInpuNW + 1
                        boolFlg = True
                    End If
                End If
                ' Rows of any kind other than "01" or "02" are still converted, but
                ' InSertDataToArr drops them.
                strPCST10_F_D01 = CCA_ChangeLineFirst(strBUF4, str行)

                Call InSertDataToArr(strBUF4, strPCST10_F_D01)
            End If
NextProc:
        Next

        '最終レコードのD1データの切替
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            Call Change()
        End If

        'XMLテンプレートインポート
        If CCA_RecordChanage(g_strInputCsv, 0, REPORTID) = False Then
            FuncPCST10 = False
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Exit Function
        End If
        'データをテキスト出力します。
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            FuncPCST10 = False
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Exit Function
        End If

        'ページ数を取る
        Call PrintLogPage(REPORTID, REPORTNM, g_lngPageCount)

        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv

        'TRUEを返す
        FuncPCST10 = True

        Exit Function
' A runtime error here, or one passed up from a called helper without its own handler, lands at
' this point. The buffers are discarded so a later call starts empty, and the error is shown and
' logged before False is returned.
Err_Renamed:
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        MsgBox("NEL10E9999:例外。" & vbCrLf & _
            "Err.Number=" & Err.Number & vbCrLf & _
            "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr(strProgName, strCharErr2, Err.Description)
        FuncPCST10 = False
    End Function

    ''' <summary>
    ''' Writes the pending group, then moves each BG counter to its NW so the next group starts
    ''' after it. It also clears the page key so ChangePage adopts the next group's first D2 row
    ''' instead of treating it as a page break.
    ''' </summary>
    Private Sub Change()
        'CSVファイルD２をセットする
        Call PCST10_F_D02()

        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW

        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
    End Sub

    ''' <summary>
    ''' Builds the H1 line from a GetPageInfo lookup: item 0 becomes the quoted title, item 1 is
    ''' stored in strXMLNM, and the creation date is the second quoted field. Example: month 4, day
    ''' 7 gives the era year followed by "4月7日作成". Returns Nothing when the lookup is empty, which
    ''' FuncPCST10 treats as failure.
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strArray(4) As String
        Dim strVALUE As String
        Dim strNENDO As String
        Dim strHEAD As String

        strArray(0) = CCA_GetWaNendo(Year(Now))
        strArray(1) = Month(Now)
        strArray(2) = "月"
        strArray(3) = Day(Now)
        strArray(4) = "日作成"
        strVALUE = Join(strArray, "")

        strNENDO = GetPageInfo("VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE", strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", YOSHIKI)

        'リターン値の変更開始　2005/10/13
        If IsNothing(strNENDO) = True Or strNENDO = "" Then
            GetHeadInfo = Nothing
            Exit Function
        Else
            strXMLNM = CCA_EditMojiForCSV_Proc1(CCA_Split(strNENDO, 1))
            strNENDO = CCA_EditMojiForCSV_Proc1(CCA_Split(strNENDO, 0))
            strHEAD = "H1," & """" & strNENDO & """" & "," & """" & CCA_EditMojiForCSV_Proc1(strVALUE) & """"

            GetHeadInfo = strHEAD
        End If

    End Function

    ''' <summary>
    ''' Appends a row to D1 for kind "01" or to D2 for kind "02", growing the array by one slot when
    ''' the next index is past its end; any other kind is dropped.
    ''' </summary>
    Private Sub InSertDataToArr(ByRef strPCST10_F_D01 As String, ByRef strText As String)
        '配列へデータのセット
        Select Case strPCST10_F_D01
            Case "01"
                'CSV配列を拡張
                If UBound(g_strCsvD1) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
            Case "02"
                'CSV配列を拡張
                If UBound(g_strCsvD2) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
        End Select

    End Sub

    ''' <summary>
    ''' Writes the current group as pages: each page is the header, all of the group's D1 rows, and
    ''' the next run of D2 rows. Pages are separated by "T1" lines, and after the last page the D1
    ''' rows appear again with "T1" in place of their first "D1". It ends by adding page totals to
    ''' the H1 lines and g_lngPageCount.
    ''' </summary>
    Private Sub PCST10_F_D02()
        Dim ifrom As Integer 'ループカウンタ

        Dim lngCount As Integer 'ヘッダの数をカウントする
        Dim lngPage As Integer  'ページカウント
        Dim lngCount1 As Integer 'D1処理の数をカウント
        Dim intCountA As Integer 'A4，F4カウント
        lngCount = 0
        lngPage = 0
        lngCount1 = 0
        intCountA = 0

        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1

            ' lngCount counts this group's pages; lngCount1 counts D2 rows already placed, so each
            ' page resumes after them.
            lngCount = lngCount + 1

            '1ページ目のCSVの配列を作る
            For ifrom = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(ifrom)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            '縦10行
            'A4， F4処理がA3，B3のマッチング処理を行うので
            'A2, F2の場合、A3、B3の処理は発生しないので
            'A2, F2を初回出力する時も２単位加算する必要有

            For ifrom = g_lngD2BG + lngCount1 To g_lngD2NW - 1
                ' A page takes D2 rows while the key stays the same, up to 31 rows: intCountA
                ' values 0 to 30 admit 31 rows and the 32nd breaks the page. ChangePage stores the
                ' new key when it returns True, so the second call on that same row in the ElseIf
                ' returns False. A row with a new key therefore ends the page and becomes the
                ' first row of the next one.
                If ChangePage(g_strCsvD2(ifrom)) = False And intCountA < 31 Then
                    'if判定で調べる。A4, F4が次行にある場合、改ページする。
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(ifrom)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngCount1 = lngCount1 + 1
                    intCountA = intCountA + 1
                ElseIf ChangePage(g_strCsvD2(ifrom)) = True And intCountA = 0 Then
                    'if判定で調べる。A4, F4が次行にある場合、改ページする。
                    'A4, F4が次行にある場合、それ１行でページ出力
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(ifrom)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngCount1 = lngCount1 + 1
                    intCountA = intCountA + 1
                Else
                    intCountA = 0
                    Exit For
                End If
            Next
            ' The group is done once every D2 row between the BG and NW counters is placed, so an
            ' empty D2 group yields a single page of header and D1 rows.
            If lngCount1 = g_lngD2NW - g_lngD2BG Then
                Exit Do
            Else
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1
            End If
        Loop

        'D1の処理
        For ifrom = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' Replace with start 1 and count 1 removes only the first "D1", so "D1,x" becomes
            ' "T1,x".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(ifrom), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        '帳票ページ連番
        Dim lngPageCnt As Integer

        'D2の処理
        lngPageCnt = 1
        ' Appends the group's page total and a running page number to each H1 line in this group's
        ' output, and an XML_ID line resets the number to 1. Example: three pages give ",3,1",
        ' ",3,2" and ",3,3".
        For ifrom = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(ifrom), 6) = "XML_ID" Then
                lngPageCnt = 1
            End If
            If Left(g_strInputCsv(ifrom), 2) = "H1" Then
                g_strInputCsv(ifrom) = g_strInputCsv(ifrom) & "," & lngCount & "," & lngPageCnt
                lngPageCnt = lngPageCnt + 1
            End If
        Next ifrom

        'ログファイル出力用カウント
        g_lngPageCount = g_lngPageCount + lngCount
    End Sub

    ''' <summary>
    ''' Compares fields 2 and 4 to 8 of a D2 row with the stored key. When the key is all empty, the
    ''' row's values are adopted first, so a group's first row returns False. When any field
    ''' differs, the row's values become the new key and True is returned.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean

        Dim strNYURYOKU As String
        Dim strSABU As String
        Dim strSI As String
        Dim strSIYE As String
        Dim strSYOU As String
        Dim strNENGATU As String

        strNYURYOKU = CCA_Split(strText, 2)
        strSABU = CCA_Split(strText, 4)
        strSI = CCA_Split(strText, 5)
        strSIYE = CCA_Split(strText, 6)
        strSYOU = CCA_Split(strText, 7)
        strNENGATU = CCA_Split(strText, 8)

        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And _
                g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNYURYOKU
            g_strSabu = strSABU
            g_strSi = strSI
            g_strSiye = strSIYE
            g_strSyou = strSYOU
            g_strNenGatu = strNENGATU

        End If

        If strNYURYOKU <> g_strNyuRyoku Or strSABU <> g_strSabu Or _
                strSI <> g_strSi Or strSIYE <> g_strSiye Or _
                strSYOU <> g_strSyou Or strNENGATU <> g_strNenGatu Then
            ChangePage = True
            g_strNyuRyoku = strNYURYOKU
            g_strSabu = strSABU
            g_strSi = strSI
            g_strSiye = strSIYE
            g_strSyou = strSYOU
            g_strNenGatu = strNENGATU
        Else
            ChangePage = False

        End If
    End Function

    ''' <summary>
    ''' Resets the counters and the XML_ID flag for each FuncPCST10 call, but leaves g_strHead,
    ''' strXMLNM and the page key as they are; PCST10InizialinfoP clears those too and erases the
    ''' buffers.
    ''' </summary>
    Private Sub Inizialinfo()
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        boolFlg = False
        g_lngPageCount = 0
    End Sub

    Public Sub PCST10InizialinfoP()
        g_strHead = ""
        Erase g_strInputCsv
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        Erase g_strCsvD1
        Erase g_strCsvD2
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        strXMLNM = ""
        boolFlg = False
        g_lngPageCount = 0
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
    End Sub

End Module
