' Converts the input CSV lines into the output records for the PCRK01 report and appends them
' through CCA_AppendCSV. FuncPCRK01 keeps only lines that start with "2" and carry the accepted
' exchange and input identifiers. It buffers "01" lines in the D1 array and "02" lines in the D2
' array. Each new "01" line starts a group, and the previous group is first flushed by Change into
' pages: a header, every D1 row, then up to 15 D2 rows. All state sits in module-level variables,
' so Inizialinfo must run before any rows are buffered.
Option Strict Off
Option Explicit On
Imports Scripting

Module PCRK01
    '内部変数定義
    Dim g_strNyuRyoku As String 'ブレイク判断（入力）
    ''' <summary>
    ''' These four break keys hold the D2 key fields that ChangePage saw last. All four empty means
    ''' no key has been taken yet, and the next row seeds them.
    ''' </summary>
    Dim g_strSabu As String 'ブレイク判断（作業）
    Dim g_strSi As String 'ブレイク判断（氏名）
    Dim g_strSyou As String 'ブレイク判断（照合番号）
    ''' <summary>
    ''' Header of the current group. PCRK01_F_D02 writes it again at the top of every page it
    ''' produces.
    ''' </summary>
    Dim g_strHead As String '一ページのH行
    Dim g_strInputCsv() As String
    Dim g_strCsvD1() As String 'D1配列変数
    Dim g_strCsvD2() As String 'D2配列変数
    ''' <summary>
    ''' The NW counters are the next free slot in each array. The BG counters mark where the
    ''' unflushed group begins, so the rows from BG to NW-1 are still pending.
    ''' </summary>
    Dim g_lngInpuNW As Integer '新しいレコーーー番号
    Dim g_lngInpuBG As Integer '古いレコーーー番号
    Dim g_lngD1BG As Integer '古いD1レコーーー番号
    Dim g_lngD2BG As Integer '古いD2レコーーー番号
    Dim g_lngD1NW As Integer '新しいD1レコーーー番号
    Dim g_lngD2NW As Integer '新しいD2レコーーー番号
    ''' <summary>
    ''' strXMLNM is filled as a side effect of GetHeadInfo. boolFlg records that the single XML_ID
    ''' line has already been written.
    ''' </summary>
    Dim strXMLNM As String
    Dim boolFlg As Boolean
    ''' <summary>
    ''' Running total of pages across all groups, passed to PrintLogPage at the end.
    ''' </summary>
    Dim g_lngPageCount As Integer
    '定数定義
    Const E751 As String = "E751"
    Const B731 As String = "B731"
    Const J411 As String = "J411"
    Const K411 As String = "K411"
    Const REPORTNM As String = "利用者負担額上限額管理結果票"   'ログ出力用帳票名
    Const SYSTEMNM As String = "明細書印刷システム"   'ログ出力用システム名
    Const REPORTID As String = "PCRK01"
    ''' <summary>
    ''' Returns True once the records are appended, and False when the header lookup fails, a CCA
    ''' step fails or any runtime error occurs. The work buffers are erased on every exit path.
    ''' </summary>
    Public Function FuncPCRK01(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        '------------------------------------------------------------------------------------
        'パラメータ説明
        'arr：入力CSV行配列
        'strArrMax：arr配列の要素番号
        '------------------------------------------------------------------------------------
        Dim strText As String
        Dim strTemp As String
        Dim strValue As String
        Dim strD1() As String
        Dim strKOKANSIKIBETSU As String
        Dim strYURYOKUSIKIBETSU As String
        Dim strTEKIYO As String
        Dim strDATAKBN As String
        Dim i As Integer
        On Error GoTo ErrorHandler
        '以下初期化項目
        Call Inizialinfo()
        '一次元配列の再定義
        strD1 = Split(strArrMax, ",")
        ' strArrMax is expected as "D1 count,D2 count". Val gives 0 for a non-numeric part. A
        ' missing second part raises an index error, which goes to ErrorHandler. These sizes are
        ' only a starting point, since each insert grows its array as needed.
        ReDim g_strCsvD1(Val(strD1(0)))
        ReDim g_strCsvD2(Val(strD1(1)))
        ReDim g_strInputCsv((Val(strD1(0)) + Val(strD1(1))) * 2)
        strXMLNM = ""
        strValue = "XML_ID=""PCRK01"" XML_File="""
        For i = 0 To UBound(arr)
            strText = arr(i)
            'データ区分
            If Left((LTrim(strText)), 1) = "2" Then
                '交換識別
                strKOKANSIKIBETSU = CCA_Split(strText, 2)
                If strKOKANSIKIBETSU <> E751 And strKOKANSIKIBETSU <> B731 Then
                    GoTo L_NEXT
                End If
                '入力識別
                strYURYOKUSIKIBETSU = CCA_Split(strText, 3)
                If strYURYOKUSIKIBETSU <> J411 And strYURYOKUSIKIBETSU <> K411 Then
                    GoTo L_NEXT
                End If
                'データ区分
                strDATAKBN = CCA_Split(strText, 4)
                ' Flushing has to happen before GetHeadInfo below replaces g_strHead. Otherwise
                ' the previous group's rows would be paged under the new group's header.
                If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strDATAKBN = "01" Then
                    Call Change()
                End If
                If strDATAKBN = "01" Then
                    If (UBound(g_strInputCsv)) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    '摘要
                    strTEKIYO = CCA_Split(strText, 5)
                    'ページID「H」行項目設定
                    g_strHead = GetHeadInfo(strKOKANSIKIBETSU, strYURYOKUSIKIBETSU, strTEKIYO)
                    ' An empty header means GetPageInfo found no report settings for this
                    ' identifier and summary, so the whole run is abandoned.
                    If IsNothing(g_strHead) Or g_strHead = "" Then
                        FuncPCRK01 = False
                        Erase g_strCsvD1
                        Erase g_strCsvD2
                        Erase g_strInputCsv
                        Exit Function
                    End If
                    ' The XML_ID line is written only once per run, at slot 0 on the first group.
                    ' It uses the file name that GetHeadInfo has just placed in strXMLNM.
                    If boolFlg = False Then
                        g_strInputCsv(g_lngInpuNW) = strValue & strXMLNM & ChrW(34)
                        g_lngInpuNW = g_lngInpuNW + 1
                        boolFlg = True
                    End If
                End If
                ' Lines with a data kind other than "01" or "02" still reach this call, but
                ' InSertDataToArr ignores them.
                Call InSertDataToArr(strDATAKBN, CCA_ChangeLineFirst(strDATAKBN, strText))
            End If
L_NEXT:
        Next i
        '保留行があったらデータへ転送
        If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) Then
            Call Change()
        End If
        'レコード格納後配列の「XML_ID」とH行の値を入れ替ええ対応
        If CCA_RecordChanage(g_strInputCsv, 0, REPORTID) = False Then
            FuncPCRK01 = False
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Exit Function
        End If
        'CSV追加
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            FuncPCRK01 = False
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Exit Function
        End If
        Call PrintLogPage(REPORTID, REPORTNM, g_lngPageCount)
        '以下後始末
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        FuncPCRK01 = True
        Exit Function
' Any runtime error lands here. The user is shown a message, the error is logged, and the function
' returns False.
ErrorHandler:
        '以下後始末
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        MsgBox("NEL10E9999:例外。" & vbNewLine & "Err.Number=" & Err.Number & vbNewLine & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, SYSTEMNM & "エラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCRK01 = False
    End Function
    '------------------------------------------------------------------------------------
    '機能        : 保留中のD1・D2行を出力配列へ転送する
    '------------------------------------------------------------------------------------
    Private Sub Change()
        '------------------------------------------------------------------------------------
        '出力
        '------------------------------------------------------------------------------------
        Call PCRK01_F_D02()
        ' Moving the BG markers up to NW marks the flushed rows as done. Clearing the keys makes
        ' ChangePage seed fresh keys from the first D2 row of the next group.
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSyou = ""
    End Sub
    '------------------------------------------------------------------------------------
    '機能        : 「H」行項目設定処理
    '戻り値      : strHead文字列
    '------------------------------------------------------------------------------------
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strHeadConvert As String
        Dim strArr(4) As String
        Dim strTemp1 As String
        Dim strTemp2 As String
        Dim strDAY As String
        Dim strMONTH As String
        Dim strYEAR As String
        Dim strHead As String
        Dim strSakuseibi As String
        '一次元配列の再定義
        strArr(0) = CCA_GetWaNendo(Year(Now()))
        strArr(1) = Month(Now())
        strArr(2) = "月"
        strArr(3) = Day(Now())
        strArr(4) = "日作成"
        '作成日付を取得
        strSakuseibi = String.Concat(strArr)
        'メニュー一覧テーブル・帳票一覧テーブルよりXML_File名を取得
        strHeadConvert = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE,VALDARIX_02_ChangeField1"
        ' The lookup uses the identifiers, the summary and data kind "01". On a match, fields 0, 1
        ' and 3 of the result are used below.
        strHead = GetPageInfo(strHeadConvert, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", "")
        If IsNothing(strHead) Or strHead = "" Then
            GetHeadInfo = Nothing
            Exit Function
        End If
        ' Sets the module-level strXMLNM as a side effect, which FuncPCRK01 reads right after this
        ' call returns. The returned header has the form H1,"field 0","creation date","field 3".
        strXMLNM = CCA_EditMojiForCSV_Proc1(CCA_Split(strHead, 1))
        strTemp1 = CCA_EditMojiForCSV_Proc1(CCA_Split(strHead, 3))
        strTemp2 = CCA_EditMojiForCSV_Proc1(CCA_Split(strHead, 0))
        strHead = "H1,""" & strTemp2 & """,""" & CCA_EditMojiForCSV_Proc1(strSakuseibi) & """,""" & strTemp1 & """"
        GetHeadInfo = strHead
    End Function
    '------------------------------------------------------------------------------------
    '機能        : D1・D2のCSV出力配列にデータを追加する
    '------------------------------------------------------------------------------------
    Private Sub InSertDataToArr(ByVal strPCRK01_F_D01 As String, ByVal strText As String)
        Select Case strPCRK01_F_D01
            Case "01"
                ' Arrays grow one element at a time when the sized bound is passed. Slots beyond
                ' the counter stay unused.
                If (UBound(g_strCsvD1)) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
            Case "02"
                If (UBound(g_strCsvD2)) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
        End Select
    End Sub
    '------------------------------------------------------------------------------------
    '機能        : D1・D2の行をページ単位でCSV出力配列に追加する
    '------------------------------------------------------------------------------------
    Private Sub PCRK01_F_D02()
        '------------------------------------------------------------------------------------
        '出力
        '------------------------------------------------------------------------------------
        Dim i As Integer
        Dim lngPage As Integer
        Dim lngSyousaiGyou As Integer
        Dim lngTmpD2 As Integer
        Dim lngFlg As Integer
        Dim lngKino As Integer
        ' Each pass of the loop builds one page. lngTmpD2 counts the D2 rows already placed, so
        ' the next page starts just after them. lngFlg counts the D2 rows on the current page. A
        ' group with no D2 rows exits after a single page.
        Do
            If (UBound(g_strInputCsv)) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngPage = lngPage + 1
            ' Every page repeats all of the group's D1 rows under its header.
            For i = g_lngD1BG To g_lngD1NW - 1
                If (UBound(g_strInputCsv)) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW = g_lngInpuNW + 1
            Next
            For i = (g_lngD2BG + lngTmpD2) To g_lngD2NW - 1
                ' ChangePage both tests the key and stores it. A row whose keys differ updates the
                ' stored keys and ends the page. On the next pass, the same row matches and opens
                ' the new page. Example with 20 same-key rows: rows 0 to 14 fill page 1, row 15
                ' fails the lngFlg < 15 test, a "T1" line follows, and page 2 takes rows 15 to 19.
                If ChangePage(g_strCsvD2(i)) = False And lngFlg < 15 Then
                    If (UBound(g_strInputCsv)) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngTmpD2 = lngTmpD2 + 1
                    lngFlg = lngFlg + 1
                Else
                    If ChangePage(g_strCsvD2(i)) = True And lngFlg = 0 Then
                        If (UBound(g_strInputCsv)) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                        g_lngInpuNW = g_lngInpuNW + 1
                        lngTmpD2 = lngTmpD2 + 1
                        lngFlg = lngFlg + 1
                    Else
                        lngFlg = 0
                        Exit For
                    End If
                End If
            Next i
            ' The loop ends only when every D2 row of the group has been placed. Until then, a
            ' "T1" line separates one page from the next.
            If lngTmpD2 = g_lngD2NW - g_lngD2BG Then
                Exit Do
            Else
                If (UBound(g_strInputCsv)) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1
            End If
        Loop
        For i = g_lngD1BG To g_lngD1NW - 1
            If (UBound(g_strInputCsv)) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' After the pages, each D1 row is written once more. Its first "D1" is removed and
            ' "T1" is put in front.
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next
        lngKino = 1
        ' The scan covers only the lines written for this group. Each H1 line gets the group's
        ' page total and its own page number, so a two-page group ends with ",2,1" and ",2,2". The
        ' counter restarts at 1 after an XML_ID line.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                lngKino = 1
            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & lngPage & "," & lngKino
                lngKino = lngKino + 1
            End If
        Next
        g_lngPageCount = g_lngPageCount + lngPage
    End Sub
    '------------------------------------------------------------------------------------
    '機能        : 「 ページ」情報設定をチェックする
    '------------------------------------------------------------------------------------
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim str入力 As String
        Dim str作業 As String
        Dim str氏名 As String
        Dim str照合 As String
        ChangePage = False
        ' The page-break key is made of fields 2, 4, 5 and 7 of a D2 row.
        str入力 = CCA_Split(strText, 2)
        str作業 = CCA_Split(strText, 4)
        str氏名 = CCA_Split(strText, 5)
        str照合 = CCA_Split(strText, 7)
        ' When nothing is stored yet, the row's own keys are stored first. The first row of a
        ' group therefore never counts as a break.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSyou = "" Then
            g_strNyuRyoku = str入力
            g_strSabu = str作業
            g_strSi = str氏名
            g_strSyou = str照合
        End If
        If (str入力 <> g_strNyuRyoku) Or (str作業 <> g_strSabu) Or (str氏名 <> g_strSi) _
            Or (str照合 <> g_strSyou) Then
            ChangePage = True
            g_strNyuRyoku = str入力
            g_strSabu = str作業
            g_strSi = str氏名
            g_strSyou = str照合
        End If
    End Function
    '------------------------------------------------------------------------------------
    '機能        : 変数初期化処理
    '------------------------------------------------------------------------------------
    Private Sub Inizialinfo()
        ' Resets only the counters and the XML_ID flag. The break keys, g_strHead and strXMLNM
        ' keep their values. g_strHead and strXMLNM are replaced before they are used again, and
        ' the keys are cleared by Change.
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        boolFlg = False
        g_lngPageCount = 0
    End Sub
    '------------------------------------------------------------------------------------
    '機能        : OBJファイル吐き出し用処理
    '------------------------------------------------------------------------------------
    Public Sub PCRK01InizialinfoP()

        ' Resets every piece of module state, including the buffers and the break keys that
        ' Inizialinfo leaves alone.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSyou = ""
        g_strHead = ""
        Erase g_strInputCsv
        Erase g_strCsvD1
        Erase g_strCsvD2
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        strXMLNM = ""
        boolFlg = False
        g_lngPageCount = 0
    End Sub

End Module
