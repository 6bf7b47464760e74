' Filters comma-separated report records down to one report type, form and summary code, buffers
' each group as basic rows (row number 01) and breakdown rows (02), and lays every group out as
' pages of lines in a module-level output array. FuncPCST19 drives the pass: each new 01 row
' closes the pending group through Change, which calls PCST19_F_D02 to write its pages and then
' moves the begin markers forward. ChangePage keeps the key fields of the current page in module
' fields, so breakdown rows start a new page when those fields change or 31 rows are reached. The
' finished array passes through three shared conversion and output routines, and every exit path
' releases the buffers.
Imports VALDARIX.VALDARIX_COMFUNC
Imports VALDARIX.VALDARIX_LOG

Module PCST19

    ''' <summary>
    ''' Key fields of the current page, taken from fields 2, 4, 5, 6, 7 and 8 of a breakdown row;
    ''' when all six are empty, ChangePage seeds them from the next row it sees.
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
    ''' Pages written during this call, summed over all groups and passed to the page log.
    ''' </summary>
    Private g_lngPageCount As Integer

    ''' <summary>
    ''' Output lines in final order; the D1 and D2 arrays hold the buffered 01 and 02 rows until
    ''' their group is flushed.
    ''' </summary>
    Private g_strInputCsv() As String
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String

    ''' <summary>
    ''' NW values are next write positions and BG values mark the first entry not yet flushed, so NW
    ''' &gt; BG means rows are waiting for PCST19_F_D02.
    ''' </summary>
    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer
    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer
    Private g_lngD1NW As Integer
    Private g_lngD2NW As Integer
    ''' <summary>
    ''' Group counter: set to 1 per call and raised by Change after each flushed group.
    ''' </summary>
    Private lngTHCount As Integer

    '---定数群
    Private Const E751 = "E751"
    Private Const J611 = "J611"
    Private Const C1901 = "1901"

    Dim g_strPcst19Nm As String


    ''' <summary>
    ''' Returns True once the CSV is appended and the page log written; False when no page
    ''' information is found, when a conversion or output step fails, or on a runtime error.
    ''' </summary>
    Public Function FuncPCST19(arr() As String, strArrMax As String) As Boolean


        ' Any runtime error jumps to L0, which releases the buffers, shows a message box, logs and
        ' returns False.
        On Error GoTo L0


        Dim strRecdata As String
        Dim strArrMaxDetail() As String

        Dim strXMLID As String
        Dim str1st As String
        Dim str2nd As String
        Dim str3rd As String
        Dim str4th As String
        Dim str5th As String

        Dim lngRowItem As Integer

        Inizialinfo()

        strArrMaxDetail = Split(strArrMax, ",")

        ' strArrMax gives the expected 01 and 02 row counts as upper bounds; for "3,10" D1 gets
        ' bounds 0..3, D2 0..10 and the output 0..26, and each write still grows its array when
        ' the bound is passed.
        ReDim g_strCsvD1(CInt(Val(strArrMaxDetail(0))))
        ReDim g_strCsvD2(CInt(Val(strArrMaxDetail(1))))
        ReDim g_strInputCsv(CInt((Val(strArrMaxDetail(0)) + Val(strArrMaxDetail(1))) * 2))

        lngTHCount = 1

        strXMLID = "XML_ID=""PCST19"" XML_File="

        For lngRowItem = 0 To UBound(arr)
            strRecdata = arr(lngRowItem)
            If Left(LTrim(strRecdata), 1) <> "2" Then
                'レコードの先頭<Field No.1>が2でない場合、次のデータ行を読む
                Continue For
            End If

            str1st = CCA_Split(strRecdata, 2)
            If str1st <> E751 Then
                '国官庁レポート識別<Field No.2>がE751でない場合、次のデータ行を読む
                Continue For
            End If

            str2nd = CCA_Split(strRecdata, 3)
            If str2nd <> J611 Then
                '様式番号<Field No.3>がJ611でない場合、次のデータ行を読む
                Continue For
            End If

            str3rd = CCA_GetItem(strRecdata, 9, True)
            If str3rd <> C1901 Then
                '摘要<Field No.9>が1901でない場合、次のデータ行を読む
                Continue For
            End If

            str4th = CCA_Split(strRecdata, 4)

            ' A new 01 row ends the previous group, so pending rows are laid out before the new
            ' header replaces g_strHead.
            If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) And str4th = "01" Then
                ' D行があり、かつ行番号<Filed No.4>が01の場合
                Call Change()
            End If

            If str4th = "01" Then
                ' 行番号<Filed No.4>が01の場合
                str5th = CCA_Split(strRecdata, 5)

                g_strHead = GetHeadInfo(str1st, str2nd, str5th)

                ' The XML_ID line is written once per call, at index 0, using the XML name just
                ' set by GetHeadInfo.
                If g_lngInpuNW = 0 Then
                    'タイトル情報が出力されていない場合、出力する
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)

                    g_strInputCsv(g_lngInpuNW) = strXMLID & """" & g_strXmlNm & """"
                    g_lngInpuNW = g_lngInpuNW + 1
                End If

                If IsNothing(g_strHead) Or g_strHead = "" Then
                    'ページ情報がない場合、処理を終了する
                    g_strCsvD1 = Nothing : g_strCsvD2 = Nothing : g_strInputCsv = Nothing
                    Return False
                End If
            End If

            ' Rows whose row number is neither 01 nor 02 are ignored by InSertDataToArr.
            Call InSertDataToArr(str4th, CCA_ChangeLineFirst(str4th, strRecdata))

        Next lngRowItem

        ' The last group has no following 01 row to trigger it, so it is flushed here.
        If (g_lngD1NW > g_lngD1BG Or g_lngD2NW > g_lngD2BG) = True Then
            ' D行がある場合
            Call Change()
        End If

        ' The three steps run in this order on the whole array; the first failure releases the
        ' buffers and returns False without logging pages.
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCST19") Then
            '連帳出力
            g_strCsvD1 = Nothing : g_strCsvD2 = Nothing : g_strInputCsv = Nothing
            Return False
        End If

        If Not CCA_KetasuChanage(g_strInputCsv, C1901) Then
            '指定桁数で出力を行う。String型へ型を変換
            g_strCsvD1 = Nothing : g_strCsvD2 = Nothing : g_strInputCsv = Nothing
            Return False
        End If

        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            '配列データ（g_strInputCsv)をＣＳＶファイル出力する
            g_strCsvD1 = Nothing : g_strCsvD2 = Nothing : g_strInputCsv = Nothing
            Return False
        End If

        Call PrintLogPage("PCST19", g_strPcst19Nm, g_lngPageCount)

        g_strCsvD1 = Nothing : g_strCsvD2 = Nothing : g_strInputCsv = Nothing
        Return True

        '９９９９（例外エラー）
L0:
        g_strCsvD1 = Nothing : g_strCsvD2 = Nothing : g_strInputCsv = Nothing

        MsgBox("NEL10E9999:例外。" & vbCrLf & _
               "Err.Number=" & Err.Number & vbCrLf & _
               "Err.Description=" & Err.Description _
               , MsgBoxStyle.Critical _
               , "明細書印刷システムエラー")

        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function

    ''' <summary>
    ''' Writes the pending group, then moves each begin marker to its write position so the next
    ''' group starts empty.
    ''' </summary>
    Private Sub Change()


        Call PCST19_F_D02()
        g_lngD1BG = g_lngD1NW
        g_lngD2BG = g_lngD2NW
        g_lngInpuBG = g_lngInpuNW


        ' Clearing the page keys makes ChangePage seed them from the first breakdown row of the
        ' next group.
        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""

        lngTHCount += 1

    End Sub

    ''' <summary>
    ''' Returns "H1,"report name","date"", or Nothing when the page lookup finds nothing; also
    ''' stores the XML name and report name in module fields. For a month of 4 and day of 5 the date
    ''' is the era year text followed by "4月5日作成", with no zero padding.
    ''' </summary>
    Private Function GetHeadInfo(strKOKANSIKIBETU As String, strNYURYOKUSIKIBETU As String, strTEKIYO As String) As String

        Dim strPgName As String
        Dim strShoriDate As String
        Dim strWareki As String
        Dim arrstrShori(4) As String
        Dim strDoyro As String
        Dim strRet As String

        strWareki = CCA_GetWaNendo(CStr(Year(Now)))
        arrstrShori(0) = strWareki
        arrstrShori(1) = Month(Now)
        arrstrShori(2) = "月"
        arrstrShori(3) = Day(Now)
        arrstrShori(4) = "日作成"
        strShoriDate = String.Concat(arrstrShori)

        strDoyro = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"

        strRet = GetPageInfo(strDoyro, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C1901)

        If IsNothing(strRet) Or strRet = "" Then Return Nothing

        ' The lookup returns the values in the order requested in strDoyro, so field 0 is the
        ' report name and field 1 the XML file name.
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strRet, 1))
        g_strPcst19Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strRet, 0))
        strPgName = g_strPcst19Nm

        GetHeadInfo = "H1," & """" & strPgName & """" & "," & """" & CCA_EditMojiForCSV_Proc1(strShoriDate) & """"
    End Function

    ''' <summary>
    ''' Appends the text to D1 or D2 by row number, growing the array by one slot when it is full.
    ''' </summary>
    Private Sub InSertDataToArr(strPCST19_F_D01 As String, strText As String)

        Select Case strPCST19_F_D01
            Case "01"
                '基本行
                If UBound(g_strCsvD1) < g_lngD1NW Then ReDim Preserve g_strCsvD1(g_lngD1NW)
                g_strCsvD1(g_lngD1NW) = strText
                g_lngD1NW = g_lngD1NW + 1
            Case "02"
                '内訳行
                If UBound(g_strCsvD2) < g_lngD2NW Then ReDim Preserve g_strCsvD2(g_lngD2NW)
                g_strCsvD2(g_lngD2NW) = strText
                g_lngD2NW = g_lngD2NW + 1
        End Select

    End Sub

    'PCST19データ書き出し
    Private Sub PCST19_F_D02()

        ' Lays out the current group as pages: each page is the header, every 01 row of the group,
        ' then 02 rows until the page key changes or 31 rows are on the page. The loop ends when
        ' all 02 rows of the group are written, then the 01 rows are repeated as T1 rows and the
        ' H1 lines are numbered.
        Dim lngRowItem As Integer '行繰り返し用
        Dim lngColItem As Integer '列繰り返し用

        'データを配置する
        Dim lngPageNum As Integer 'ページ数
        Dim lngTempNW As Integer 'D2の書き込み位置（１ページ目から繰り越して書いているため、NW値ではとれない）
        Dim lngCount As Integer
        Dim lngItemCount As Integer
        ' Breakdown rows on the current page; it starts at 0 on each call and goes back to 0
        ' whenever a page is closed.
        Dim lngReturnCount As Integer

        lngItemCount = 0
        lngTempNW = 0
        lngPageNum = 0

        Do
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1

            lngPageNum = lngPageNum + 1     'ページ追加

            For lngCount = g_lngD1BG To g_lngD1NW - 1
                '基本行を書き込む
                If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngCount)
                g_lngInpuNW = g_lngInpuNW + 1
            Next

            ' lngTempNW counts the 02 rows already placed, so each page resumes at the first row
            ' not yet written.
            For lngCount = g_lngD2BG + lngTempNW To g_lngD2NW - 1
                ' When ChangePage reports a change it has already stored the new key, so the row
                ' that closes a page is not consumed and compares equal when the next page starts
                ' with it.
                If ChangePage(g_strCsvD2(lngCount)) = False And lngReturnCount < 31 Then
                    '内訳行を書き込む（31行まで）
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngCount)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngTempNW = lngTempNW + 1
                    lngReturnCount = lngReturnCount + 1
                ElseIf ChangePage(g_strCsvD2(lngCount)) = True And lngReturnCount = 0 Then
                    ' D2の１レコード目の場合、出力する
                    If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngCount)

                    g_lngInpuNW = g_lngInpuNW + 1
                    lngTempNW = lngTempNW + 1
                    lngReturnCount = lngReturnCount + 1
                Else
                    ' The page is full or the key changed; lngTempNW is not advanced, so this row
                    ' opens the next page.
                    lngReturnCount = 0
                    Exit For
                End If
            Next

            ' A group with no 02 rows exits after one page, since 0 = 0.
            If lngTempNW = g_lngD2NW - g_lngD2BG Then Exit Do

            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            ' A T1 line separates consecutive pages of one group.
            g_strInputCsv(g_lngInpuNW) = "T1" '見出し行
            g_lngInpuNW = g_lngInpuNW + 1

        Loop

        For lngCount = g_lngD1BG To g_lngD1NW - 1
            '最終の基本行を書き込む
            If UBound(g_strInputCsv) < g_lngInpuNW Then ReDim Preserve g_strInputCsv(g_lngInpuNW)
            ' The first "D1" in the row is removed and "T1" prefixed, e.g. "D1,abc" becomes
            ' "T1,abc".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngCount), "D1", "", 1, 1)

            g_lngInpuNW = g_lngInpuNW + 1
        Next

        ' Each H1 line of this group gets the group's page count and its own position; a group of
        ' three pages gets ",3,1", ",3,2" and ",3,3", and the position resets at an XML_ID line.
        lngColItem = 1
        For lngRowItem = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngRowItem), 6) = "XML_ID" Then
                '新しいページ
                lngColItem = 1
            End If
            If Left(g_strInputCsv(lngRowItem), 2) = "H1" Then
                'H1行に項目追加・第何項
                g_strInputCsv(lngRowItem) = g_strInputCsv(lngRowItem) & "," & lngPageNum & "," & lngColItem
                lngColItem = lngColItem + 1
            End If
        Next

        g_lngPageCount = g_lngPageCount + lngPageNum
    End Sub

    ''' <summary>
    ''' Returns True and stores the row's key fields when any of them differs from the stored page
    ''' key; otherwise returns False.
    ''' </summary>
    Private Function ChangePage(strText As String) As Boolean

        Dim str1st As String
        Dim str3rd As String
        Dim str4th As String
        Dim str5th As String
        Dim str6th As String
        Dim str7th As String

        '国官庁レポート識別<Field No.2> にてチェック
        str1st = CCA_Split(strText, 2)

        str3rd = CCA_Split(strText, 4) '付表番号<Field No.4>
        str4th = CCA_Split(strText, 5) '入力順別No.<Field No.5>
        str5th = CCA_Split(strText, 6) '項<Field No.6>
        str6th = CCA_Split(strText, 7) '目<Field No.7>
        str7th = CCA_Split(strText, 8) '作成日付<Field No.8>

        ' With no key stored, the row becomes the key, so the first row of a group never reports a
        ' change.
        If g_strNyuRyoku = "" And
           g_strSabu = "" And
           g_strSi = "" And
           g_strSiye = "" And
           g_strSyou = "" And
           g_strNenGatu = "" Then

            g_strNyuRyoku = str1st
            g_strSabu = str3rd
            g_strSi = str4th
            g_strSiye = str5th
            g_strSyou = str6th
            g_strNenGatu = str7th

        End If

        If str1st <> g_strNyuRyoku Or str3rd <> g_strSabu Or
            str4th <> g_strSi Or
            str5th <> g_strSiye Or
            str6th <> g_strSyou Or
            str7th <> g_strNenGatu Then

            ChangePage = True

            g_strNyuRyoku = str1st
            g_strSabu = str3rd
            g_strSi = str4th
            g_strSiye = str5th
            g_strSyou = str6th
            g_strNenGatu = str7th

        Else
            ChangePage = False
        End If

    End Function

    ''' <summary>
    ''' Resets positions and page count per call; the page keys, header and names are cleared only
    ''' by Change and PCST19InizialinfoP.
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
    ''' Clears all module state, including the page keys, header and names that Inizialinfo leaves
    ''' as they are.
    ''' </summary>
    Public Sub PCST19InizialinfoP()

        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strNenGatu = ""
        g_strHead = ""
        g_strXmlNm = ""
        g_lngPageCount = 0

        g_strInputCsv = Nothing : g_strCsvD1 = Nothing : g_strCsvD2 = Nothing
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_lngD1NW = 0
        g_lngD2NW = 0
        lngTHCount = 0

        g_strPcst19Nm = ""

    End Sub

End Module
