''' <summary>
''' Turns selected input records into a paged report CSV and logs how many pages it printed.
''' FuncPCST12 filters records of kind 2 that carry E751, J611 and 1101, then buffers their D1
''' ("01") and D2 ("02") lines in module-level arrays. Each new "01" record closes the previous
''' group: Change calls PCST12_F_D02, which pages that group into g_strInputCsv and then moves the
''' BG marks up to the NW counts. ChangePage detects key changes between D2 rows. All state lives in
''' module fields, so Inizialinfo must run first and PCST12InizialinfoP clears everything
''' afterwards.
''' </summary>
Module PCST12
    '宣言部
    Dim g_strNyuRyoku As String
    ''' <summary>
    ''' With g_strNyuRyoku above, this and the next four fields hold the six-field key of the last
    ''' D2 row ChangePage saw; all six empty means no key yet, so the next row seeds it.
    ''' </summary>
    Dim g_strSabu As String
    Dim g_strSi As String
    Dim g_strSiye As String
    Dim g_strSyou As String
    Dim g_strNenGatu As String
    ''' <summary>
    ''' H1 line built by GetHeadInfo for the current group; PCST12_F_D02 writes it at the top of
    ''' every page of that group.
    ''' </summary>
    Dim g_strHead As String
    ''' <summary>
    ''' XML file name from the last GetHeadInfo lookup; only the first one is written, in the XML_ID
    ''' line at index 0.
    ''' </summary>
    Dim g_strXmlNm As String
    ''' <summary>
    ''' Running page total across all groups, passed to the print log.
    ''' </summary>
    Dim g_lngPageCount As Integer
    Dim g_strInputCsv() As String
    Dim g_strCsvD1() As String
    Dim g_strCsvD2() As String
    Dim g_lngInpuNW As Integer
    Dim g_lngInpuBG As Integer
    Dim g_lngD1BG As Integer
    Dim g_lngD2BG As Integer
    Dim g_lngD1NW As Integer
    Dim g_lngD2NW As Integer
    Dim lngTHCount As Integer


    ''' <summary>
    ''' Values a record must carry in CCA_Split fields 2 and 3 and in CCA_GetItem item 9 before it
    ''' is used.
    ''' </summary>
    Private Const E751 As String = "E751"
    Private Const J611 As String = "J611"
    Private Const C1101 As String = "1101"

    ''' <summary>
    ''' Report name from the page lookup, used in each H1 line and in the print log.
    ''' </summary>
    Dim g_strPCST12Nm As String


    ''' <summary>
    ''' PCST12の明細書・報告書印刷機能
    ''' </summary>
    ''' <param name="arr">明細書１～８ファイルの内容</param>
    ''' <param name="strArrMax">データレコードの件数</param>
    ''' <returns>Boolean </returns>
    ''' <remarks>
    ''' </remarks>
    Public Function FuncPCST12(ByVal arr() As String, ByVal strArrMax As String) As Boolean

        On Error GoTo ErrorHand

        '変数などを初期化する
        Inizialinfo()

        Dim strText As String
        Dim arrstrArrMax() As String
        ' strArrMax must hold at least two comma-separated counts (D1, D2); a missing second part
        ' raises an index error, which is handled at ErrorHand.
        arrstrArrMax = Split(strArrMax, ",")

        ReDim g_strCsvD1(Val(arrstrArrMax(0)))
        ReDim g_strCsvD2(Val(arrstrArrMax(1)))
        ' Initial capacity is twice the combined count, e.g. "3,40" gives indexes 0 to 86; every
        ' writer still grows the array with ReDim Preserve when the index passes its bound.
        ReDim g_strInputCsv(Val(CStr(Val(arrstrArrMax(0)) + Val(arrstrArrMax(1))) * 2))

        lngTHCount = 1

        Dim strXml_IDMain As String
        strXml_IDMain = "XML_ID=""PCST12"" XML_File="

        Dim strE751 As String
        Dim strJ611 As String
        Dim strC1101 As String
        Dim strF001 As String
        Dim strPCST12_F_D As String

        Dim lngCount As Integer

        For lngCount = 0 To UBound(arr)
            strText = arr(lngCount)
            ' Only lines whose first non-blank character is "2" are data records; all others are
            ' skipped.
            If Left(LTrim(strText), 1) = "2" Then
                strE751 = VALDARIX_COMFUNC.CCA_Split(strText, 2)
                If strE751 = E751 Then
                    strJ611 = VALDARIX_COMFUNC.CCA_Split(strText, 3)
                    If strJ611 = J611 Then
                        strC1101 = VALDARIX_COMFUNC.CCA_GetItem(strText, 9, True)
                        If strC1101 = C1101 Then
                            strF001 = VALDARIX_COMFUNC.CCA_Split(strText, 4)
                            ' A new "01" with lines buffered since the last flush closes the old
                            ' group. This must run before GetHeadInfo so the old pages still use
                            ' the old g_strHead.
                            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And strF001 = "01" Then
                                Change()
                            End If

                            If strF001 = "01" Then
                                strPCST12_F_D = VALDARIX_COMFUNC.CCA_Split(strText, 5)
                                ' GetHeadInfo also sets g_strXmlNm, so it has to run before the
                                ' XML_ID line below is built.
                                g_strHead = GetHeadInfo(strE751, strJ611, strPCST12_F_D)
                                ' The insert position is 0 only before anything is written, so the
                                ' XML_ID line appears once, at index 0.
                                If g_lngInpuNW = 0 Then
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    g_strInputCsv(g_lngInpuNW) = strXml_IDMain & """" & g_strXmlNm & """"
                                    g_lngInpuNW = g_lngInpuNW + 1

                                End If
                                ' A failed page lookup aborts the whole run and releases the
                                ' buffers.
                                If IsNothing(g_strHead) Or g_strHead = "" Then
                                    Erase g_strCsvD1
                                    Erase g_strCsvD2
                                    Erase g_strInputCsv
                                    Return False
                                End If
                            End If

                            '編集したTextと項目名と挿入内容をセットする
                            InSertDataToArr(strF001, VALDARIX_COMFUNC.CCA_ChangeLineFirst(strF001, strText))

                        End If
                    End If
                End If
            End If
        Next

        ' Flushes the last group, which no later "01" record closes.
        If g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG Then
            Change()
        End If
        '*******ここから******************
        '*******05/02挿入****始*************
        If VALDARIX_COMFUNC.CCA_RecordChanage(g_strInputCsv, 0, "PCST12") = False Then
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If
        '*******05/02挿入****終*************
        '*******ここまで******************
        '***********05/03改造 Start
        If VALDARIX_COMFUNC.CCA_AppendCSV(g_strInputCsv, 0) = False Then
            '************05/03改造 End
            Erase g_strCsvD1
            Erase g_strCsvD2
            Erase g_strInputCsv
            Return False
        End If
        '帳票出力ログ作成
        VALDARIX_LOG.PrintLogPage("PCST12", g_strPCST12Nm, g_lngPageCount)



        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv

        Return True

' On any runtime error the buffers are released, the error is shown and logged, and False is
' returned.
ErrorHand:

        Erase g_strCsvD1
        Erase g_strCsvD2
        Erase g_strInputCsv

        MsgBox("NEL10E9999:例外。" & vbCrLf & _
        "Err.Number=" & Err.Number & vbCrLf & _
        "Err.Description=" & Err.Description, vbCritical, "明細書印刷システムエラー")

        VALDARIX_LOG.PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)

        Return False
    End Function

    ''' <summary>
    ''' Changeをする
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub Change()

        ' Pages the D1/D2 lines between the BG marks and the NW counts, then makes the NW values
        ' the new BG marks so the next group starts with empty ranges.
        PCST12_F_D02()

        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW

        ' Clearing the key lets ChangePage seed it from the next group's first D2 row instead of
        ' reporting a page break there.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""

        lngTHCount = lngTHCount + 1

    End Sub

    ''' <summary>
    '''全体作業区分H1を取得する
    ''' </summary>
    ''' <param name="strKOKANSIKIBETU">交換情報識別番号</param>
    ''' <param name="strNYURYOKUSIKIBETU">入力情報区分</param>
    ''' <param name="strTEKIYO">摘要</param>
    ''' <returns>String</returns>
    ''' <remarks>
    ''' 持ってきた引数値で帳票情報テーブルから対象データを取得し、
    ''' 改行＋印刷対象ページ数以降の文字列を返す
    ''' </remarks>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String

        'POINT:作成情報の編集
        '----------------
        Dim strSakuseiInfo As String
        ' Creation text: the CCA_GetWaNendo form of the current year followed by month and day
        ' without padding.
        strSakuseiInfo = VALDARIX_COMFUNC.CCA_GetWaNendo(CStr(Year(Now))) & Month(Now) & "月" & Day(Now) & "日作成"

        'POINT:VALDARIX_02_XMLFILE取得
        '----------------
        Dim strPageInfo As String
        ' Field 0 of the result is the report name and field 1 the XML file name; an empty result
        ' makes this return Nothing.
        strPageInfo = VALDARIX_COMFUNC.GetPageInfo("VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE", strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C1101)
        If IsNothing(strPageInfo) Or strPageInfo = "" Then

            Return Nothing
        Else
            'POINT:XMLファイル名の取得
            '----------------
            g_strXmlNm = VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strPageInfo, 1))

            'POINT:帳票名の取得
            '----------------
            g_strPCST12Nm = VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(VALDARIX_COMFUNC.CCA_Split(strPageInfo, 0))

            '帳票名、改行、H1レコードの編集
            '***************05/03改造力でID Start

            GetHeadInfo = "H1,""" & g_strPCST12Nm & """,""" & VALDARIX_COMFUNC.CCA_EditMojiForCSV_Proc1(strSakuseiInfo) & """"

            '***************05/03改造力でID End
        End If

    End Function

    ''' <summary>
    ''' PCST12帳票の配列処理
    ''' </summary>
    ''' <param name="strText">書き換えたText</param>
    ''' <remarks>
    ''' </remarks>
    Private Sub InSertDataToArr(ByVal strPCST12_F_D01 As String, ByVal strText As String)
        ' Appends the line to the D1 or D2 buffer, growing it as needed; kinds other than "01" and
        ' "02" are dropped.
        Select Case strPCST12_F_D01
            Case "01"
                If UBound(g_strCsvD1) < g_lngD1NW Then ReDim Preserve g_strCsvD1(g_lngD1NW)

                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
            Case "02"
                If UBound(g_strCsvD2) < g_lngD2NW Then ReDim Preserve g_strCsvD2(g_lngD2NW)

                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1

        End Select
    End Sub
    '   変数の説明
    'g_strCsvD1()				 			D1レコード１行分の情報
    'g_strCsvD2()				 			D2レコード１行分の情報
    'g_strInputCsv()			   		ファイル内容
    'g_lngInpuNW							現在の挿入位置
    'g_lngInpuBG							前回の挿入位置
    'g_lngD1NW								現在のD1レコード件数
    'g_lngD1BG								前回のD1レコード件数
    'g_lngD2NW								現在のD2レコード件数
    'g_lngD2BG							   前回のD2レコード件数

    ''' <summary>
    ''' データ編集処理
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub PCST12_F_D02()
        Dim cnt As Integer
        Dim lngNyuIndex As Integer
        Dim intTIndex As Integer
        Dim lngD1a As Integer
        Dim lngD2a As Integer
        Dim intPage As Integer
        Dim i As Integer

        ' lngNyuIndex counts D2 rows of this group already written, intTIndex counts D2 rows on
        ' the current page, and intPage counts pages.
        intPage = 0
        lngNyuIndex = 0
        lngD1a = 0
        lngD2a = 0
        intTIndex = 0
        'T1出力件数を保持


        Do While True

            '■1.ファイル設計書に基づいて、見出し内容をＣＳＶファイルに追加します。
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            ' Each page starts with the header and repeats every D1 line of the group.
            g_strInputCsv(g_lngInpuNW) = g_strHead

            g_lngInpuNW = g_lngInpuNW + 1

            intPage = intPage + 1
            '■2.ファイル設計書に基づいて、D1レコード内容１行分をＣＳＶファイルに追加します。   
            For lngD1a = g_lngD1BG To g_lngD1NW - 1
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngD1a)

                g_lngInpuNW = g_lngInpuNW + 1
            Next

            ' Resumes after the D2 rows already placed, so each row is written once.
            For lngD2a = g_lngD2BG + lngNyuIndex To g_lngD2NW - 1

                ' A row joins the page while its key matches and fewer than 31 D2 rows are on it.
                ' ChangePage stores the new key when it reports a change.
                If ChangePage(g_strCsvD2(lngD2a)) = False And intTIndex < 31 Then
                    '■4.帳票固有の処理に基づいて、D2レコード内容１行分をＣＳＶファイルに追加します。
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngD2a)
                    g_lngInpuNW = g_lngInpuNW + 1

                    lngNyuIndex = lngNyuIndex + 1
                    intTIndex = intTIndex + 1

                Else

                    If (ChangePage(g_strCsvD2(lngD2a)) = True And intTIndex = 0) Then
                        If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngD2a)
                        g_lngInpuNW = g_lngInpuNW + 1

                        lngNyuIndex = lngNyuIndex + 1
                        intTIndex = intTIndex + 1
                    Else
                        ' The row that ends the page is not counted, so the next page starts with
                        ' it; its key is already stored, so ChangePage reports no change there.
                        ' E.g. 70 same-key rows give pages of 31, 31 and 8.
                        intTIndex = 0
                        Exit For
                        '■5.ページ処理に基づいて、改ページレコード「（T1）」をCSVファイルに追加します．
                    End If
                End If

            Next

            ' Stops once every D2 row of the group is placed; with no D2 rows this is true after
            ' the first page.
            If lngNyuIndex = g_lngD2NW - g_lngD2BG Then
                Exit Do
            End If

            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            ' A T1 line separates pages; none follows the last page.
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1

        Loop

        '■5.ページ処理に基づいて、末尾改ページレコード「（T1＋D1）」をCSVファイルに追加します。
        For i = g_lngD1BG To g_lngD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            ' Each D1 line is repeated with its first "D1" removed and T1 put in front, e.g.
            ' "D1,abc" becomes "T1,abc".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        cnt = 1
        ' Scans only this group's output from g_lngInpuBG. Each H1 gets the group's page total and
        ' its own number, e.g. three pages end in ",3,1", ",3,2" and ",3,3"; an XML_ID line
        ' restarts the numbering.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                cnt = 1
            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & intPage & "," & cnt
                cnt = cnt + 1
            End If
        Next
        g_lngPageCount = g_lngPageCount + intPage

    End Sub

    ''' <summary>
    ''' 改ページのチェック
    ''' </summary>
    ''' <param name="strText">改ページが必要の判断したいText</param>
    ''' <returns>Boolean</returns>
    ''' <remarks>
    ''' 改ページの必要がある場合、Trueを返す
    ''' </remarks>

    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strOBJ001 As String
        Dim strOBJ002 As String
        Dim strOBJ003 As String
        Dim strOBJ004 As String
        Dim strOBJ005 As String
        Dim strOBJ006 As String

        ' The key is CCA_Split fields 2, 4, 5, 6, 7 and 8 of the D2 line.
        strOBJ001 = VALDARIX_COMFUNC.CCA_Split(strText, 2)
        strOBJ002 = VALDARIX_COMFUNC.CCA_Split(strText, 4)
        strOBJ003 = VALDARIX_COMFUNC.CCA_Split(strText, 5)
        strOBJ004 = VALDARIX_COMFUNC.CCA_Split(strText, 6)
        strOBJ005 = VALDARIX_COMFUNC.CCA_Split(strText, 7)
        strOBJ006 = VALDARIX_COMFUNC.CCA_Split(strText, 8)

        ' With no key stored, this row seeds it, so the first row after a reset never reports a
        ' change.
        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And g_strNenGatu = "" Then
            g_strNyuRyoku = strOBJ001
            g_strSabu = strOBJ002
            g_strSi = strOBJ003
            g_strSiye = strOBJ004
            g_strSyou = strOBJ005
            g_strNenGatu = strOBJ006
        End If

        ' Any differing field reports a break and stores this row's key, so the next row is
        ' compared against it.
        If strOBJ001 <> g_strNyuRyoku Or strOBJ002 <> g_strSabu Or strOBJ003 <> g_strSi Or strOBJ004 <> g_strSiye Or strOBJ005 <> g_strSyou Or strOBJ006 <> g_strNenGatu Then
            ChangePage = True
            g_strNyuRyoku = strOBJ001
            g_strSabu = strOBJ002
            g_strSi = strOBJ003
            g_strSiye = strOBJ004
            g_strSyou = strOBJ005
            g_strNenGatu = strOBJ006
        Else
            ChangePage = False
        End If
    End Function


    ''' <summary>
    '''  初期化
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Private Sub Inizialinfo()
        ' Resets positions, counts and the page total only; the key fields and g_strHead keep
        ' their values.
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        g_lngPageCount = 0
    End Sub
    '   変数の説明
    'g_strCsvD1()				 	   D1レコード１行分の情報
    'g_strCsvD2()				 	   D2レコード１行分の情報
    'g_strInputCsv()			   	 ファイル内容
    'g_lngInpuNW					 	  現在の挿入位置
    'g_lngInpuBG					 	  前回の挿入位置
    'g_lngD1NW								現在のD1レコード件数
    'g_lngD1BG								前回のD1レコード件数
    'g_lngD2NW								現在のD2レコード件数
    'g_lngD2BG							   前回のD2レコード件数


    ''' <summary>
    '''  フォームクロースの処理
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Public Sub PCST12InizialinfoP()

        ' Clears every module field and releases all three arrays, leaving no state for the next
        ' run.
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

        g_strPCST12Nm = ""

    End Sub
End Module
