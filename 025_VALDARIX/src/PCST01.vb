' Converts a set of text lines into page-laid-out CSV records for the PCST01 report and appends
' them to the output file. FuncPCST01 keeps lines that start with "2" and whose fields match E751,
' J611 and 0101, and sends type 01 rows to the D1 buffer and type 02 rows to the D2 buffer. Each
' new 01 row, and the end of input, calls Change to flush the pending group through PCST01_F_D02.
' That flush writes the pages, and ChangePage decides where pages break. The module-level counters
' and page-key fields carry state between these calls.
Option Explicit On

Module PCST01
    ''' <summary>
    ''' These six fields hold the page key last seen by ChangePage, taken from fields 2, 4, 5, 6, 7
    ''' and 8 of a D2 row; Change clears them after each group so the next group seeds a fresh key.
    ''' </summary>
    Private g_strNyuRyoku As String 'mstPCST01用データを入れる
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strNenGatu As String
    ''' <summary>
    ''' Built by GetHeadInfo and copied as the first line of every page; PCST01_F_D02 appends the
    ''' group's page total and the page number to each copy.
    ''' </summary>
    Private g_strHead As String 'ページヘッダーを入れる
    Private g_strXmlNm As String 'XMLNameを入れる
    ''' <summary>
    ''' Running sum of the pages written by every flush in one run; passed to PrintLogPage on
    ''' success.
    ''' </summary>
    Private g_lngPageCount As Integer '総頁
    'CSVファイル
    Private g_strInputCsv() As String 'ファイル内容
    ''' <summary>
    ''' Both buffers keep every group's rows; the BG and NW indexes below mark which slice belongs
    ''' to the group being flushed.
    ''' </summary>
    Private g_strCsvD1() As String 'D102内容
    Private g_strCsvD2() As String 'D103内容

    'パラメータ
    Private g_lngInpuNW As Integer 'CSVへ書き込む指定
    ''' <summary>
    ''' Output index where the current group begins; PCST01_F_D02 starts its page-numbering scan
    ''' here.
    ''' </summary>
    Private g_lngInpuBG As Integer
    ''' <summary>
    ''' For each buffer, BG is the first row of the current group and NW the next free slot, so NW
    ''' greater than BG means rows are waiting to be flushed.
    ''' </summary>
    Private g_lngD1BG As Integer 'D102のファイル指定
    Private g_lngD2BG As Integer 'D103のファイル指定
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    ''' <summary>
    ''' Set to 1 at the start of a run and raised by one on each Change.
    ''' </summary>
    Private lngTHCount As Integer 'ページカウント
    ''' <summary>
    ''' Matched against field 2, field 3 and item 9 of each input line to select the rows this
    ''' report handles.
    ''' </summary>
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C0101 As String = "0101"
    Private g_strPcst01Nm As String 'PCST01帳票
    '機能：当システムファイルをインポートする
    '入力：arr, strArrMax
    '返送値：True       成功
    '　　   False      失敗
    'イメージ：
    '作成：2020/05/15
    '改造：　/　/
    Public Function FuncPCST01(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        On Error GoTo Err_Renamed

        'この関数パラメータ初期化
        Inizialinfo()

        'ローカル変数宣言
        Dim strCode02 As String        'データコード02
        Dim strLine As String          'データコード行
        ' strArrMax carries the expected D1 and D2 row counts separated by a comma. For "3,10", D1
        ' gets upper bound 3, D2 gets 10 and the output gets (3+10)*2 = 26; every writer grows its
        ' array on demand, so these sizes are only starting capacity.
        Dim arrSUM() As String = Split(strArrMax, ",")
        Dim strXMLID As String 'XMLのヘッダー編集
        Dim i As Integer '配列のカウント
        ReDim g_strCsvD1(Val(arrSUM(0)))
        ReDim g_strCsvD2(Val(arrSUM(1)))
        ReDim g_strInputCsv((Val(CStr(CDbl(arrSUM(0)) + Val(arrSUM(1))))) * 2)
        lngTHCount = 1
        strXMLID = "XML_ID=""PCST01"" XML_File="

        For i = 0 To UBound(arr)
            strLine = arr(i)
            '行の先頭1文字目が"2"の場合
            If Left(LTrim(strLine), 1) = "2" Then
                strCode02 = CCA_Split(strLine, 2) 'データコード02分けた
                '契約先識別の場合
                If strCode02 = E751 Then
                    strCode02 = CCA_Split(strLine, 3) 'データコード03分けた
                    '経理識別の場合
                    If strCode02 = J611 Then
                        strCode02 = CCA_GetItem(strLine, 9, True) '第9項目の取得
                        '様式定義DCV34-C0101の場合
                        If strCode02 = C0101 Then
                            'データコードタイプ「01」の場合ヘージネークORヘッダー情報作成
                            strCode02 = CCA_Split(strLine, 4)
                            ' Change must run before GetHeadInfo below overwrites g_strHead, so
                            ' the pending group is flushed with its own header and not the new
                            ' one.
                            If (g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG) = True Then
                                If strCode02 = "01" Then
                                    Call Change()
                                End If
                            End If

                            If strCode02 = "01" Then
                                Dim strTEKIYO As String = CCA_Split(strLine, 5) '適用
                                g_strHead = GetHeadInfo(CCA_Split(strLine, 2), CCA_Split(strLine, 3), strTEKIYO) 'ヘッダー情報作成

                                ' The XML_ID line is written once, at output index 0, and relies
                                ' on g_strXmlNm having just been set by GetHeadInfo.
                                If g_lngInpuNW = 0 Then
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    g_strInputCsv(g_lngInpuNW) = strXMLID & """" & g_strXmlNm & """"
                                    g_lngInpuNW = g_lngInpuNW + 1
                                End If
                                ' An empty header means GetPageInfo found no report definition;
                                ' all buffers are discarded and the run fails.
                                If IsNothing(g_strHead) = True Or g_strHead = "" Then
                                    g_strCsvD1 = Nothing 'D1クリア
                                    g_strCsvD2 = Nothing 'D2クリア
                                    g_strInputCsv = Nothing '全データクリア
                                    Return False '失敗の場合
                                End If
                            End If
                            '格納データを一次配列に作成
                            Call InSertDataToArr(strCode02, CCA_ChangeLineFirst(strCode02, strLine)) 'データを配列に入れる
                        End If
                    End If
                End If
            End If
        Next i
        ' Flushes the last group, which no following 01 row would trigger.
        If (g_lngD1NW > g_lngD1BG) Or (g_lngD2NW > g_lngD2BG) = True Then
            Call Change()
        End If

        ' The three post-processing steps run in order on the full output; the first that fails
        ' clears the buffers and ends the run with False.
        If CCA_RecordChanage(g_strInputCsv, 0, "PCST01") = False Then
            g_strCsvD1 = Nothing 'D1クリア
            g_strCsvD2 = Nothing 'D2クリア
            g_strInputCsv = Nothing '全データクリア
            Return False
        End If

        If CCA_KetasuChanage(g_strInputCsv, C0101) = False Then
            g_strCsvD1 = Nothing 'D1クリア
            g_strCsvD2 = Nothing 'D2クリア
            g_strInputCsv = Nothing '全データクリア
            Return False
        End If

        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            g_strCsvD1 = Nothing 'D1クリア
            g_strCsvD2 = Nothing 'D2クリア
            g_strInputCsv = Nothing '全データクリア
            Return False
        End If

        PrintLogPage("PCST01", g_strPcst01Nm, CStr(g_lngPageCount))
        g_strCsvD1 = Nothing 'D1クリア
        g_strCsvD2 = Nothing 'D2クリア
        g_strInputCsv = Nothing '全データクリア
        Return True
Err_Renamed:
        ' The buffers are released on every exit path, including this handler, so a failed run
        ' leaves no partial data for the next call.
        g_strCsvD1 = Nothing 'D1クリア
        g_strCsvD2 = Nothing 'D2クリア
        g_strInputCsv = Nothing '全データクリア
        MsgBox("NEL10E9999:" &
               "例外。" & vbCrLf &
               "Err.Number=" & Err.Number & vbCrLf &
               "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function
    '機能：ページ単位(改頁キー単位)で制御
    'パラメータ:
    '作成：2020/05/15
    '改造：　/　/
    Private Sub Change()
        'D01の中身を作成
        Call PCST01_F_D02()
        ' Moving the start indexes up to the write positions marks the flushed rows as done, and
        ' clearing the page key lets ChangePage seed from the next group's first row.
        g_lngD1BG = g_lngD1NW 'D1番地更新
        g_lngD2BG = g_lngD2NW 'D2番地更新
        g_lngInpuBG = g_lngInpuNW 'Input番地更新
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        lngTHCount = lngTHCount + 1
    End Sub
    '機能：ヘッダー情報作成
    'パラメータ:
    '返送値：strResult      ヘッダー情報
    '作成：2020/05/15
    '改造：　/　/
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strBuffer(4) As String
        Dim strResult As String '返却データ
        Dim strYear As String '帳票情報
        Dim strWareki As String '和暦
        ' Produces a creation-date label of the form era year, month, "月", day, "日作成" from the
        ' current clock.
        strBuffer(0) = CCA_GetWaNendo(Year(Now())) '年号取得
        strBuffer(1) = Month(Now())
        strBuffer(2) = "月"
        strBuffer(3) = Day(Now())
        strBuffer(4) = "日作成"
        strWareki = String.Concat(strBuffer) 'ブロン用日付取得
        Dim strKeys As String = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        '不足定義チェック
        strYear = GetPageInfo(strKeys,
                              strKOKANSIKIBETU,
                              strNYURYOKUSIKIBETU,
                              strTEKIYO,
                              "01",
                              C0101)
        ' GetPageInfo returns the report name as field 0 and the XML file name as field 1; an
        ' empty result makes this function return Nothing, which FuncPCST01 treats as failure.
        If IsNothing(strYear) = True Or strYear = "" Then
            Return Nothing
        End If
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strYear, 1))
        g_strPcst01Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strYear, 0))
        strResult = "H1,""" & g_strPcst01Nm & """,""" & CCA_EditMojiForCSV_Proc1(strWareki) & """"
        Return strResult
    End Function
    '機能:arrに格納データを入れてください
    '
    '引数:strPCST01_F_D01　書き込む指示
    '    :strText            書き込むデータ
    '戻ぅ値:
    '作成日：　/　/
    '改造：　/　/
    Private Sub InSertDataToArr(ByVal strPCST01_F_D01 As String, ByVal strText As String)
        ' Rows are appended at the buffer's NW index, and the buffer grows by one slot when it is
        ' full.
        Select Case strPCST01_F_D01
            Case "01"
                If UBound(g_strCsvD1) < g_lngD1NW Then
                    ReDim Preserve g_strCsvD1(g_lngD1NW)
                End If
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
                Exit Select
            Case "02"
                If UBound(g_strCsvD2) < g_lngD2NW Then
                    ReDim Preserve g_strCsvD2(g_lngD2NW)
                End If
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
                Exit Select
        End Select
    End Sub
    '機能：arrに入れたデータを帳票に合わせさせてCSVファイルに書き込む
    '
    '引数:Nothing
    '戻ぅ値:Nothing
    '作成日：2020/065/15
    '改造：　/　/
    Private Sub PCST01_F_D02()
        Dim i As Integer 'D01の回数
        Dim j As Integer 'D02の回数
        Dim lngGage As Integer '改頁のため
        Dim lngTHMei As Integer '赤明細線のため
        Dim lngKouMei As Integer '計の赤明細線のため
        lngTHMei = 0
        lngKouMei = 0
        lngGage = 0
        ' Each pass writes one page: the header, every D1 row of the group, then D2 rows until the
        ' key changes or 31 D2 rows are on the page. lngKouMei counts D2 rows written so far, so
        ' the next pass resumes after them.
        Do
            '1頁のh1を書く
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngGage = lngGage + 1
            For i = g_lngD1BG To (g_lngD1NW - 1) '１ページ内D02
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
                g_lngInpuNW = g_lngInpuNW + 1
            Next i

            '契約名D03のループ
            For i = (g_lngD2BG + lngKouMei) To (g_lngD2NW - 1) Step 1 'D03のループ
                '替わらず1頁を超えない場合
                If ChangePage(g_strCsvD2(i)) = False And lngTHMei < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngKouMei = lngKouMei + 1
                    lngTHMei = lngTHMei + 1
                ElseIf ChangePage(g_strCsvD2(i)) = True And lngTHMei = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngKouMei = lngKouMei + 1
                    lngTHMei = lngTHMei + 1
                Else
                    lngTHMei = 0
                    Exit For
                End If
            Next i
            '１行がすべての場合ページ終わり
            If lngKouMei = (g_lngD2NW - g_lngD2BG) Then
                Exit Do
            End If
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' A bare T1 closes each page that is followed by another page.
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop
        ' The last page is closed by one T1 line per D1 row, made by removing the first "D1" from
        ' that row; for example, "D1,abc" becomes "T1,abc".
        For i = g_lngD1BG To (g_lngD1NW - 1) '続く行作成
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next i
        Dim strnKataHe1 As Integer
        strnKataHe1 = 1 'ページ数
        ' Numbers the H1 lines of this group. For a three-page group they receive ",3,1", ",3,2"
        ' and ",3,3". An XML_ID line, present only in the first group's range, resets the counter.
        For i = g_lngInpuBG To (g_lngInpuNW - 1) 'ページの数を追加
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                strnKataHe1 = 1
            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & lngGage & "," & strnKataHe1
                strnKataHe1 = strnKataHe1 + 1
            End If

        Next i
        g_lngPageCount = g_lngPageCount + lngGage
    End Sub
    '機能：頁者変換の確認
    '
    '引数:strText　　行のデータ
    '戻ぅ値:True        頁変換する
    '      :False       頁変換しない
    '作成日：　/　/
    '改造：　/　/
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strCode02 As String        'データコード02 頁用
        Dim strCode04 As String        'データコード04 頁用
        Dim strCode05 As String        'データコード05 頁用
        Dim strCode06 As String        'データコード06 頁用
        Dim strCode07 As String        'データコード07 頁用
        Dim strCode08 As String        'データコード08 頁用

        strCode02 = CCA_Split(strText, 2) 'データコード02分けた
        strCode04 = CCA_Split(strText, 4) 'データコード04分けた
        strCode05 = CCA_Split(strText, 5) 'データコード05分けた
        strCode06 = CCA_Split(strText, 6) 'データコード06分けた

        strCode07 = CCA_Split(strText, 7) 'データコード07分けた

        strCode08 = CCA_Split(strText, 8) 'データコード08分けた

        '頁者はまだ設定されてない場合
        If g_strNyuRyoku = "" And
            g_strSabu = "" And
            g_strSi = "" And
            g_strSiye = "" And
            g_strSyou = "" And
            g_strNenGatu = "" Then
            g_strNyuRyoku = strCode02
            g_strSabu = strCode04
            g_strSi = strCode05
            g_strSiye = strCode06
            g_strSyou = strCode07
            g_strNenGatu = strCode08
        End If

        '頁者が替わった場合
        If strCode02 <> g_strNyuRyoku Or
            strCode04 <> g_strSabu Or
            strCode05 <> g_strSi Or
            strCode06 <> g_strSiye Or
            strCode07 <> g_strSyou Or
            strCode08 <> g_strNenGatu Then
            g_strNyuRyoku = strCode02
            g_strSabu = strCode04
            g_strSi = strCode05
            g_strSiye = strCode06
            g_strSyou = strCode07
            g_strNenGatu = strCode08
            Return True
        Else
            Return False
        End If
    End Function
    '機能：パラメータ初期化
    '
    '引数:NoThing
    '戻ぅ値:NoThing
    '作成日：　/　/
    '改造：　/　/
    Private Sub Inizialinfo()
        ' Resets only the positions and page total; the page key, the header and lngTHCount are
        ' left as they are.
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngPageCount = 0
    End Sub
    ''' <summary>
    ''' Full reset of every module field, including releasing the three buffers and setting
    ''' lngTHCount to 0.
    ''' </summary>
    Public Sub PCST01InizialinfoP()
        g_strNyuRyoku = "" 'mstPCST01用データを入れる
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = "" 'ページヘッダーを入れる
        g_strXmlNm = "" 'XMLNameを入れる
        g_lngPageCount = 0 '総頁
        'CSVファイル
        g_strInputCsv = Nothing 'ファイル内容
        g_strCsvD1 = Nothing 'D102内容
        g_strCsvD2 = Nothing 'D103内容
        'パラメータ
        g_lngInpuNW = 0 'CSVへ書き込む指定
        g_lngInpuBG = 0
        g_lngD1BG = 0 'D102のファイル指定
        g_lngD2BG = 0 'D103のファイル指定
        g_lngD1NW = 0
        g_lngD2NW = 0
        lngTHCount = 0 'ページカウント
        g_strPcst01Nm = "" 'PCST01帳票
    End Sub
End Module
