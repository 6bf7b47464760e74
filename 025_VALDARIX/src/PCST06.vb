' Turns the record lines passed to FuncPCST06 into print-input CSV lines for one report, one group
' at a time. FuncPCST06 keeps only lines with the expected record, data-type and form codes. It
' stores each kept line by its item-4 code, 01 into the summary buffer and 02 into the detail
' buffer. On each new 01 record and at the end it calls Change, which has PCST06_F_D02 lay the
' buffered group out as pages. All routines share the module-level buffers, NW next-free positions
' and BG group-start marks, so Inizialinfo must run first and Change must move BG to NW after each
' group.
Option Explicit On
Imports VB = Microsoft.VisualBasic
Module PCST06

    Private g_strHead As String '集計情報_Hセット
    Private g_strInputCsv() As String '印刷INPUT.CSV出力用変数
    Private g_lngInpuNW As Integer '配列INPUT.CSVNW
    ''' <summary>
    ''' BG is the first output index of the current group and NW the next free one; PCST06_F_D02
    ''' numbers pages only in BG..NW-1.
    ''' </summary>
    Private g_lngInpuBG As Integer '配列INPUT.CSVBG
    Private g_strCsvD1() As String '：集計情報W
    Private g_strCsvD2() As String '：明細情報W
    Private g_lngPageCount As Integer 'ページ数
    Private g_strXmlNm As String 'xml
    ''' <summary>
    ''' For each buffer, entries from BG to NW-1 are the current group not yet written out.
    ''' </summary>
    Private g_lngD1BG As Integer '明細情報１BG
    Private g_lngD2BG As Integer '明細情報２BG
    Private g_lngD1NW As Integer '明細情報１NW
    Private g_lngD2NW As Integer '明細情報２NW
    ''' <summary>
    ''' Set to 1 at the start of FuncPCST06 and raised by one in each Change.
    ''' </summary>
    Private lngTHCount As Integer '改行の数

    ''' <summary>
    ''' These six fields hold the key of the last detail line seen by ChangePage; all blank means no
    ''' line seen since the last reset.
    ''' </summary>
    Private g_strNyuRyoku As String '入力機関    
    Private g_strSabu As String '市町村  
    Private g_strSi As String '市
    Private g_strSiye As String '支所
    Private g_strSyou As String '証記載保険者番号 
    Private g_strNenGatu As String '平成２９年４月

    '定数
    Private Const E751 As String = "E751" 'レコード識別情報
    Private Const J611 As String = "J611" 'データ種別

    Private Const YOSIKI_NO As String = "0501" '様式番号
    Private g_strPageName As String 'ページ名称用

    ''' <summary>
    ''' 後期＿開示情報＿要支援者一覧表＿CSVデータの改行true/false
    ''' </summary>
    ''' <param name="arr">　配列</param>
    ''' <param name="strArrMax">　配列最大個数</param>
    Public Function FuncPCST06(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        ' Any runtime error jumps to Err_Renamed, which clears the buffers, shows a message, logs
        ' and returns False.
        On Error GoTo Err_Renamed

        Dim strArrVB() As String
        Dim strText As String
        Dim strXML_File As String

        Call Inizialinfo()

        ' strArrMax holds two comma-separated counts, summary then detail, and Val turns a
        ' non-numeric part into 0. For "3,10" the summary buffer gets bounds 0..3, the detail
        ' buffer 0..10 and the output buffer 0..29 ((3+10)*2+3); each grows by ReDim Preserve when
        ' exceeded.
        strArrVB = Split(strArrMax, ",")
        ReDim g_strCsvD1(CInt(Val(strArrVB(0))))
        ReDim g_strCsvD2(CInt(Val(strArrVB(1))))

        ReDim g_strInputCsv(CInt((Val(strArrVB(0)) + Val(strArrVB(1))) * 2 + 3))
        lngTHCount = 1
        strXML_File = "XML_ID=""PCST06"" XML_File="

        ' Lines whose first non-blank character is not "2" are skipped, as are lines whose record,
        ' data-type or form codes differ from E751, J611 and YOSIKI_NO.
        For i = 0 To UBound(arr)

            strText = arr(i)
            If Left(LTrim(strText), 1) = "2" Then


                '2.9	様式情報				14				M
                Dim strYOSIKIJYOUHOU As String = CCA_Split(strText, 2)

                Dim strDATASYUBETU As String = CCA_Split(strText, 3)

                Dim str点検事項番号 As String = CCA_Split(strText, 4)
                Dim str様式番号 As String = CCA_GetItem(strText, 9, True)
                If strYOSIKIJYOUHOU = E751 Then '様式情報'[様式情報
                    If strDATASYUBETU = J611 Then 'データ種別
                        If str様式番号 = YOSIKI_NO Then
                            ' A new 01 record closes the group buffered so far; Change runs before
                            ' g_strHead is replaced below, so the earlier group is paged with its
                            ' own header.
                            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And str点検事項番号 = "01" Then
                                Call Change()
                            End If
                            If str点検事項番号 = "01" Then

                                Dim str適用開始年月日 As String = CCA_Split(strText, 5)

                                g_strHead = GetHeadInfo(strYOSIKIJYOUHOU, strDATASYUBETU, str適用開始年月日)
                                ' The XML_ID line is written once per run, as entry 0 before the
                                ' first header, using the XML name GetHeadInfo has just set.
                                If g_lngInpuNW = 0 Then
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    g_strInputCsv(g_lngInpuNW) = strXML_File & Chr(34) & g_strXmlNm & Chr(34)
                                    g_lngInpuNW = g_lngInpuNW + 1
                                End If
                                ' An empty header means no page info was found, so the run ends
                                ' with False and the buffers are cleared.
                                If IsNothing(g_strHead) Or g_strHead = "" Then
                                    Erase g_strCsvD1
                                    Erase g_strCsvD2
                                    Erase g_strInputCsv
                                    Return False
                                End If
                            End If
                            ' Lines with an item-4 code other than 01 or 02 reach here, but
                            ' InSertDataToArr stores nothing for them.
                            Dim strChengShuen As String = CCA_ChangeLineFirst(str点検事項番号, strText)
                            Call InSertDataToArr(str点検事項番号, strChengShuen)
                        End If

                    End If
                End If
            End If
        Next
        ' Writes out the last group, which no later 01 record closes.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            Call Change()
        End If

        ' Both calls take the whole output buffer from index 0; a False from either ends the run
        ' with False.
        If CCA_RecordChanage(g_strInputCsv, 0, "PCST06") = False Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If

        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv
        FuncPCST06 = True

        ' Logs the page name from the last header and the page total summed over all groups.
        Call PrintLogPage("PCST06", g_strPageName, CStr(g_lngPageCount))

        Exit Function
Err_Renamed:
        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv

        MsgBox("NEL10E9999:例外。" & vbCrLf & _
               "Err.Number=" & Err.Number & vbCrLf & _
               "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False

    End Function

    ''' <summary>
    ''' 改行関数
    ''' </summary>
    Private Sub Change()

        ' PCST06_F_D02 writes entries BG..NW-1, so the marks may move only after it returns.
        ' Moving them to NW starts the next group empty. Clearing the six keys makes ChangePage
        ' adopt the next group's first detail line without reporting a change.
        Call PCST06_F_D02()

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


    ''' <summary>
    ''' 集計情報_Hセットを印刷inputcsvへ出力
    ''' </summary>
    ''' <param name="strKOKANSIKIBETU">媒体作成情報．交換情報識別番号</param>
    ''' <param name="strNYURYOKUSIKIBETU">媒体作成情報．入力情報識別番号</param>
    ''' <param name="strTEKIYO">適用開始年月日</param>
    ''' <returns>GetHeadInfo</returns>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String

        Dim press_datet, strPageInf, strGetHead As String

        ' The creation date is the CCA_GetWaNendo result for the current year followed by the
        ' unpadded month and day.
        press_datet = CCA_GetWaNendo(Year(Now())) & Month(Now()) & "月" & Day(Now()) & "日作成"
        strPageInf = GetPageInfo("VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE", strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", YOSIKI_NO)

        ' Nothing here makes FuncPCST06 stop with False; otherwise field 1 becomes the XML name
        ' and field 0 the page name.
        If IsNothing(strPageInf) Or strPageInf = "" Then
            Return Nothing
        End If
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInf, 1))
        g_strPageName = CCA_EditMojiForCSV_Proc1(CCA_Split(strPageInf, 0))

        ' PCST06_F_D02 later appends the page total and page number to this H1 line.
        strGetHead = "H1,""" & g_strPageName & """,""" & _
                                  CCA_EditMojiForCSV_Proc1(press_datet) & """"

        Return strGetHead
    End Function

    ''' <summary>
    ''' データを配列へインポート 
    ''' </summary>
    ''' <param name="strPCST06_F_D01">　明細情報ID</param>
    ''' <param name="strText">　取得データ</param>
    Private Sub InSertDataToArr(ByRef strPCST06_F_D01 As String, ByRef strText As String)

        ' Each line goes to its buffer at the NW position, growing the array when full; codes
        ' other than 01 and 02 are dropped.
        Select Case strPCST06_F_D01

            Case "01" '：集計情報
                If UBound(g_strCsvD1) < g_lngD1NW Then ReDim Preserve g_strCsvD1(g_lngD1NW)
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1

            Case "02" '：明細
                If UBound(g_strCsvD2) < g_lngD2NW Then ReDim Preserve g_strCsvD2(g_lngD2NW)
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1

        End Select
    End Sub

    ''' <summary>
    ''' 後期＿開示情報＿要支援者一覧表＿CSV印刷Inputcsv出力を行う
    ''' </summary>
    Private Sub PCST06_F_D02()

        Dim intCNT As Integer
        ' lngWK2 counts the group's detail lines written so far, so each page resumes at
        ' BG+lngWK2; lngWK1 counts detail lines on the current page and lngPage the group's pages.
        Dim lngWK2 As Integer = 0
        Dim lngWK1 As Integer = 0
        Dim iCount As Integer = 0
        Dim lngPage As Integer = 0
        '
        ''集計情報_Hセット'
        lngPage = 0
        ' Each pass writes one page: the header, every summary line of the group, then detail
        ' lines until the page is full or the key changes.
        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            '
            lngPage = lngPage + 1
            '
            ''明細情報
            ''：集計情報
            For intCNT = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(intCNT)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            '
            For intCNT = g_lngD2BG + lngWK2 To g_lngD2NW - 1

                ' A page takes at most 31 detail lines, so 70 lines with one key give pages of 31,
                ' 31 and 8. ChangePage stores the new key when it reports a change. A line that
                ' ends a page by changing the key therefore reads as unchanged on the next pass
                ' and heads the next page.
                If ChangePage(g_strCsvD2(intCNT)) = False And lngWK1 < 31 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(intCNT)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngWK2 = lngWK2 + 1
                    lngWK1 = lngWK1 + 1

                ElseIf ChangePage(g_strCsvD2(intCNT)) = True And lngWK1 = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(intCNT)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngWK2 = lngWK2 + 1
                    lngWK1 = lngWK1 + 1

                Else

                    ' Resetting lngWK1 and leaving the For starts a new page on the next pass.
                    lngWK1 = 0
                    Exit For
                End If

            Next
            '
            If lngWK2 = g_lngD2NW - g_lngD2BG Then

                ' Once every detail line is written the loop ends without a T1 line, so an empty
                ' detail set still yields one page.
                Exit Do
            End If
            ''Ｔセット１
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            ' Every page but the last ends with a bare T1 line.
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop
        ' After the last page each summary line is written again with its first "D1" removed and
        ' "T1" put in front, so "D1,5" becomes "T1,5".
        For intCNT = g_lngD1BG To g_lngD1NW - 1

            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(intCNT), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1

        Next
        ''--頁の出力
        ''--ページカウント
        iCount = 1
        ' Each header in this group gets the page total and its own position, so three pages give
        ' ",3,1", ",3,2" and ",3,3"; the XML_ID line, which lies only in the first group's range,
        ' restarts the count.
        For intCNT = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(intCNT), 6) = "XML_ID" Then
                iCount = 1
            End If
            If Left(g_strInputCsv(intCNT), 2) = "H1" Then
                g_strInputCsv(intCNT) = g_strInputCsv(intCNT) & "," & lngPage & "," & iCount
                iCount = iCount + 1
            End If
        Next
        ' Adds this group's pages to the run total that FuncPCST06 logs.
        g_lngPageCount = g_lngPageCount + lngPage
    End Sub

    ''' <summary>
    ''' 改頁を行う為、HE行の後まで改行する判定処理
    ''' </summary>
    ''' <param name="strText">Csv($SH)データ</param>
    ''' <returns>true/false</returns>
    Private Function ChangePage(ByVal strText As String) As Boolean

        Dim str入力の部1 As String
        Dim str入力の部2 As String
        Dim str入力の部3 As String
        Dim str入力の部4 As String
        Dim str入力の部5 As String
        Dim str入力の部6 As String


        ' The key is fields 2 and 4 to 8 of the line.
        str入力の部1 = CCA_Split(strText, 2)
        str入力の部2 = CCA_Split(strText, 4)
        str入力の部3 = CCA_Split(strText, 5)
        str入力の部4 = CCA_Split(strText, 6)
        str入力の部5 = CCA_Split(strText, 7)
        str入力の部6 = CCA_Split(strText, 8)

        ' With no key stored, the line's key is adopted, so the first line after a reset is not a
        ' change.
        If g_strNyuRyoku = "" And _
           g_strSabu = "" And _
           g_strSi = "" And _
           g_strSiye = "" And _
           g_strSyou = "" And _
           g_strNenGatu = "" Then


            g_strNyuRyoku = str入力の部1
            g_strSabu = str入力の部2
            g_strSi = str入力の部3
            g_strSiye = str入力の部4
            g_strSyou = str入力の部5
            g_strNenGatu = str入力の部6


        End If

        ' A differing field returns True and stores the new key, so calling again with the same
        ' line returns False.
        If str入力の部1 <> g_strNyuRyoku Or _
           str入力の部2 <> g_strSabu Or _
           str入力の部3 <> g_strSi Or _
           str入力の部4 <> g_strSiye Or _
           str入力の部5 <> g_strSyou Or _
           str入力の部6 <> g_strNenGatu Then

            ChangePage = True

            g_strNyuRyoku = str入力の部1
            g_strSabu = str入力の部2
            g_strSi = str入力の部3
            g_strSiye = str入力の部4
            g_strSyou = str入力の部5
            g_strNenGatu = str入力の部6
        Else
            ChangePage = False
        End If

    End Function

    ''' <summary>
    ''' 初期化
    ''' </summary>
    Private Sub Inizialinfo()

        ' Only counters are reset here; FuncPCST06 sizes the arrays and sets lngTHCount itself,
        ' and each Change clears the six keys.
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngPageCount = 0

    End Sub
    ''' <summary>
    ''' ﾌﾟﾛｸﾞﾗﾑ終了時に使用されている変数を開放処理を行う
    ''' </summary>
    Public Sub PCST06InizialinfoP()
        ' Clears every module field, including the buffers and keys, so no state from a run
        ' remains.
        g_strHead = ""
        Erase g_strInputCsv
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        Erase g_strCsvD1 '：集計情報W
        Erase g_strCsvD2 '：明細情報W
        g_lngPageCount = 0
        g_strXmlNm = "" 'xml
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        lngTHCount = 0
        g_strNyuRyoku = "" '入力機関    
        g_strSabu = "" '実績年月  
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strPageName = "" 'ページ名称用

    End Sub

End Module
