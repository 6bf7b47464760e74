''' <summary>
''' Converts filtered input rows into a paged CSV for one report layout. FuncPCST09 keeps only
''' matching rows, holds type 01 rows in the D1 buffer and type 02 rows in the D2 buffer, and
''' flushes each buffered group when the next 01 row arrives or when input ends. Change and
''' PCST09_F_D02 turn each group into header, detail and footer lines in the output array.
''' Module-level begin/now indices, the current header text and the page-break key are shared by all
''' routines, so Inizialinfo must run first. The finished array is then checked, appended to the CSV
''' file, and the page count is logged.
''' </summary>
Module PCST09
#Region "定義部"
    Private g_strHead As String     '  "H1"用文字列
    Private g_strInputCsv() As String '  作成する CSV ファイルの内容
    Private g_lngInpuNW As Integer          ' 出力文字列用の添字(NOW)
    Private g_lngInpuBG As Integer          ' 出力文字列用の添字(BG)
    Private g_strCsvD1() As String    ' D01レコード格納用
    Private g_strCsvD2() As String        ' D02レコード格納用
    ''' <summary>
    ''' Each BG/NW pair describes the group being buffered: slots BG to NW-1 are still unflushed,
    ''' and NW is the next free slot.
    ''' </summary>
    Private g_lngD1BG As Integer            ' D01レコード格納用の添字（開始）
    Private g_lngD2BG As Integer            ' D02レコード格納用の添字（開始）
    Private g_lngD1NW As Integer            ' D01レコード格納用の添字（終了）
    Private g_lngD2NW As Integer            ' D02レコード格納用の添字（終了）
    '1．レコード型名を参照するための定数　※変更時は桁（開始、長さ）を中心に見直しの必要あり
    Private Const E751 As String = "E751"        '年月
    Private Const J611 As String = "J611"        '事業所
    Private Const C0801 As String = "0801"           '帳票種類
    '消すなよ！††††††††††††††††††††††††††††††††††††††††††
    Const REPORTID As String = "PCST09"    ' 標準レイアウト ID
    Const REPORTNM As String = "共同生活介護サービス提供実績記録票（様式８）"    ' 標準レイアウト名称
    Private strXMLNM As String  ' XMLファイル名
    Private boolFlg As Boolean              '帳票出力フラグ
    Private g_lngPageCount As Integer       'ページ数カウント
    '改ページチェック用変数
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String
    Const SYSTEMNM As String = "明細書印刷システム"
#End Region


    ''' <summary>
    ''' 共同生活介護サービス提供実績記録票（様式８）ファイルへインポート処理
    ''' </summary>
    Function FuncPCST09(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        On Error GoTo err_proc
        Call Inizialinfo()
        Const XMLID As String = "XML_ID="""     'XML_ID
        Const XMLFILE As String = """ XML_File="""     'XML_FILE
        Dim b_row As String ''1行分一時保存
        Dim strText As String ''変換データ格納用
        Dim TEKIYOU As String
        Dim strRcd As String

        Dim rowcountmax() As String
        Dim i As Integer

        'strArrMaxを分ける
        rowcountmax = Split(strArrMax, ",")
        ' Example: strArrMax "2,31" gives a D1 buffer with indexes 0..2, a D2 buffer with 0..31
        ' and an output buffer with 0..69. Each buffer still grows one slot at a time when it
        ' fills.
        ReDim g_strCsvD1(Val(rowcountmax(0)))  '1頁に付き、最大行数だけ確保
        ReDim g_strCsvD2(Val(rowcountmax(1)))  '1頁に付き、最大行数だけ確保
        ReDim g_strInputCsv(((Val(rowcountmax(0)) + Val(rowcountmax(1))) * 2) + 3)

        strText = XMLID & REPORTID & XMLFILE
        For i = 0 To UBound(arr)
            b_row = arr(i)
            ' After leading spaces are removed, only rows that start with "2" are processed. All
            ' other rows go to nextrow.
            If Left(LTrim(b_row), 1) <> "2" Then
                GoTo nextrow
            End If

            '2.レコード識別番号チェック
            'レコード型名の切り取り
            Dim strMoto As String   ' 旧レコード型一時保存
            Dim strNyuryoku As String   ' 入力識別一時保存
            Dim strRecordType As String ' 新レコード型一時保存
            ' A row is used only when field 2 is E751, field 3 is J611 and item 9 is 0801. Field 4
            ' sets the record type, which decides D1 or D2.
            strMoto = CCA_Split(b_row, 2)        '１項目目（レコード型）の切り取り
            If strMoto = E751 Then
            Else
                GoTo nextrow
            End If
            strNyuryoku = CCA_Split(b_row, 3)
            If strNyuryoku = J611 Then
            Else
                GoTo nextrow
            End If
            strRecordType = CCA_Split(b_row, 4)
            strRcd = CCA_GetItem(b_row, 9, True)

            If strRcd <> C0801 Then GoTo nextrow

            TEKIYOU = CCA_Split(b_row, 5)   '項目２（摘要）の切り取り
            ' A new 01 row starts a new group, so the previous group is flushed first. This must
            ' happen before GetHeadInfo below, because the flush writes the old g_strHead.
            If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
                If strRecordType = "01" Then
                    '３．変換処理
                    Call Change()       '１項目目が"01"の場合、変換処理発生
                End If

            End If

            '第１項目が"01"の場合、１レコード目の時にヘッダーをセット
            If strRecordType = "01" Then
                '項目数をINPUTCSVより多くする。
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                '3.1.2ヘッダー作成
                g_strHead = GetHeadInfo(strMoto, strNyuryoku, TEKIYOU)
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    FuncPCST09 = False
                    'メモリーを開放
                    Erase g_strCsvD1
                    Erase g_strCsvD2
                    Erase g_strInputCsv
                    Exit Function
                End If
                ' The XML_ID line is written once per call, before the first header. It uses the
                ' XML file name that GetHeadInfo has just stored in strXMLNM.
                If boolFlg = False Then     'boolFlg＝TRUE:XML－ID出力済
                    g_strInputCsv(g_lngInpuNW) = strText & strXMLNM & """"
                    g_lngInpuNW = g_lngInpuNW + 1
                    boolFlg = True
                End If
            End If

            Dim strD1OrD2 As String
            '4.レコードの振分け
            strD1OrD2 = CCA_ChangeLineFirst(strRecordType, b_row)      'b_rowの編集
            Call InSertDataToArr(strRecordType, strD1OrD2)
nextrow:
        Next i

        ' Flushes the last group, since no later 01 row will trigger it.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            Call Change()       'データが最後まで行ってない場合の処理
        End If

        'レコード件数をチェック
        If CCA_RecordChanage(g_strInputCsv, 0, REPORTID) = False Then
            FuncPCST09 = False
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Exit Function
        End If
        'ファイル出力
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            FuncPCST09 = False
            'メモリーを開放
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Exit Function
        End If

        'ログに実行後状況を書く
        Call PrintLogPage(REPORTID, REPORTNM, g_lngPageCount)

        'メモリーを開放
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv

        Return True

        '例外処理
err_proc:
        ' On any runtime error the buffers are released, and the error is both shown and logged.
        ' The function then returns False.
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        MsgBox("NEL10E9999:例外。" & vbCrLf & _
         "Err.Number=" & Err.Number & vbCrLf & _
         "Err.Description=" & Err.Description, MsgBoxStyle.Critical, SYSTEMNM & "エラー")
        ' ログに書く
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False

    End Function


    ''' <summary>
    ''' 明細書レコード型振分け
    ''' </summary>
    Private Sub Change()

        'D01、D02レコードをINPUTCsvにセット
        Call PCST09_F_D02()

        ' Advancing BG to NW marks the flushed rows as used. New rows are appended after them, not
        ' written over them. Clearing the key lets the first D2 row of the next group set a fresh
        ' page-break key.
        g_lngD1BG = g_lngD1NW           'D01レコードの処理対象開始添字を更新
        g_lngD2BG = g_lngD2NW           'D02レコードの処理対象開始添字を更新
        g_lngInpuBG = g_lngInpuNW       ' 次頁の出力用配列のセット開始添字
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""

    End Sub

    ''' <summary>
    ''' ヘッダー摘要情報の取得
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, _
                                 ByVal strNYURYOKUSIKIBETU As String, _
                                 ByVal strTEKIYO As String) As String

        Dim strHead2 As String   '「H2,帳票タイトル(機関名を除く),帳票作成日付」
        Dim TmpStr As String

        '作成日取得
        strHead2 = CCA_GetWaNendo(CStr(Year(Now))) & CStr(Month(Now)) & "月" & CStr(Day(Now)) & "日作成"
        'XMLファイルから必要情報を取得
        Dim xmlAttr As String   '取得属性’
        xmlAttr = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"

        ' Field 1 of the result is kept as the XML file name and field 0 is used as the title. An
        ' empty result makes GetHeadInfo return Nothing.
        TmpStr = GetPageInfo(xmlAttr, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0801)
        If IsNothing(TmpStr) Or TmpStr = "" Then Return Nothing
        strXMLNM = CCA_EditMojiForCSV_Proc1(CCA_Split(TmpStr, 1))
        'ヘッダーの編集
        TmpStr = CCA_EditMojiForCSV_Proc1(CCA_Split(TmpStr, 0))
        '１レコード目の編集
        GetHeadInfo = "H1" & ",""" & TmpStr & """,""" & _
                      CCA_EditMojiForCSV_Proc1(strHead2) & """"


    End Function

    ''' <summary>
    ''' CSV ファイル内容を編集し、INPUTCSV ファイルへセットする。
    ''' </summary>
    Private Sub InSertDataToArr(ByRef strPCST09_F_D01 As String, ByRef strText As String)

        '編集したCSV内容をINPUTCsvにセットする
        Select Case strPCST09_F_D01
            Case "01"
                ' When the buffer is full it grows by exactly one slot, so index NW always exists
                ' before the write.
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
            ' Rows of any other record type are not stored, and their counters stay unchanged.
            Case Else
                Exit Sub
        End Select

    End Sub

    Private Sub PCST09_F_D02()
        Dim tmpcount As Integer
        Dim PageCount As Integer = 0
        Dim k As Integer
        Dim num As Integer = 0

        ' Each pass writes one page: the header, every D1 row of the group, then as many D2 rows
        ' as fit. num counts the D2 rows already placed, so the next page continues from g_lngD2BG
        ' + num.
        Do
            '１頁目の先頭行にヘッダー（H1～）出力
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            PageCount = PageCount + 1
            ' D01レコード出力
            For tmpcount = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(tmpcount)
                g_lngInpuNW = g_lngInpuNW + 1
            Next
            'D02レコード出力
            For tmpcount = g_lngD2BG + num To g_lngD2NW - 1
                ' A D2 row joins the page while its key has not changed and fewer than 31 D2 rows
                ' are on the page. Otherwise k resets to 0 and the page closes. ChangePage stores
                ' the new key when it reports a change, so the row that caused the break is
                ' accepted at the top of the next page. Example: 40 rows with one key give 31 rows
                ' on page 1 and 9 on page 2.
                If ChangePage(g_strCsvD2(tmpcount)) = False And k < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(tmpcount)
                    g_lngInpuNW = g_lngInpuNW + 1
                    num = num + 1
                    k = k + 1
                ElseIf ChangePage(g_strCsvD2(tmpcount)) = True And k = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(tmpcount)
                    g_lngInpuNW = g_lngInpuNW + 1
                    num = num + 1
                    k = k + 1
                Else
                    k = 0
                    Exit For
                End If
            Next

            ' When every D2 row has been placed the loop ends. If the group has no D2 rows, num =
            ' 0 matches at once and only one page is produced. Otherwise a plain T1 line closes
            ' the page before the next one starts.
            If num = g_lngD2NW - g_lngD2BG Then
                Exit Do
            Else
                'フッタ行1行書き込み
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = "T1"
                g_lngInpuNW = g_lngInpuNW + 1
            End If
        Loop

        '最終頁の処理
        '最終行にフッタ行書き込み
        For tmpcount = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(tmpcount), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next
        '各レコード項目にページ数追加（通番）
        Dim intPage As Integer
        intPage = 1

        ' Only lines written for this group are numbered. Each H1 line gets the group's page total
        ' and a running page number. Example: two pages give ",2,1" and ",2,2". The XML_ID line,
        ' which is in range only for the first group, restarts the numbering.
        For tmpcount = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(tmpcount), 6) = "XML_ID" Then
                intPage = 1
            End If
            If (Left(g_strInputCsv(tmpcount), 2) = "H1") Then
                g_strInputCsv(tmpcount) = g_strInputCsv(tmpcount) & "," & PageCount & "," & intPage
                intPage = intPage + 1
            End If
        Next

        ' Adds this group's pages to the total for the call.
        g_lngPageCount = g_lngPageCount + PageCount

    End Sub

    ''' <summary>
    ''' 改ページのチェック
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean

        Dim strNyuRyoku As String
        Dim strSabu As String
        Dim strSi As String
        Dim strSiye As String
        Dim strSyou As String
        Dim strNenGatu As String
        ' Fields 2 and 4 to 8 of the D2 row together form the page-break key.
        strNyuRyoku = CCA_Split(strText, 2)
        strSabu = CCA_Split(strText, 4)
        strSi = CCA_Split(strText, 5)
        strSiye = CCA_Split(strText, 6)
        strSyou = CCA_Split(strText, 7)
        strNenGatu = CCA_Split(strText, 8)

        ' Right after a reset, the first row compared sets the key, so it never counts as a
        ' change.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strNyuRyoku
            g_strSabu = strSabu
            g_strSi = strSi
            g_strSiye = strSiye
            g_strSyou = strSyou
            g_strNenGatu = strNenGatu

        End If

        ' If any key field differs, the result is True and the new key replaces the stored one. A
        ' second call with the same row therefore returns False.
        If strNyuRyoku <> g_strNyuRyoku Or strSabu <> g_strSabu Or strSi <> g_strSi _
        Or strSiye <> g_strSiye Or strSyou <> g_strSyou Or strNenGatu <> g_strNenGatu Then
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
    ''' 変数を初期化する
    ''' </summary>
    Private Sub Inizialinfo()

        ' Resets the counters and the XML_ID flag at the start of each import. It does not change
        ' the buffers, the header text, strXMLNM or the page-break key.
        g_lngD1BG = 0    '  D01レコード格納用の添字（開始）
        g_lngD2BG = 0
        g_lngD1NW = 0    '  D01レコード格納用の添字（終了）
        g_lngD2NW = 0
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        boolFlg = False
        ' ページカウンタを初期化
        g_lngPageCount = 0
    End Sub

    ''' <summary>
    ''' A public, fuller reset: it also erases all three buffers and clears the header text, the XML
    ''' file name and the page-break key.
    ''' </summary>
    Public Sub PCST09InizialinfoP()
        g_strHead = ""   '  "H1"用文字列
        Erase g_strInputCsv
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        Erase g_strCsvD1
        Erase g_strCsvD2
        g_lngD1BG = 0    '  D01レコード格納用の添字（開始）
        g_lngD2BG = 0
        g_lngD1NW = 0    '  D01レコード格納用の添字（終了）
        g_lngD2NW = 0
        strXMLNM = ""
        boolFlg = False
        ' ページカウンタを初期化
        g_lngPageCount = 0
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
    End Sub


End Module
