' Converts kept records into paged CSV lines for one report. FuncPCST26 buffers type 01 rows and
' type 02 rows separately, and each 01 row opens a group. When the next 01 row arrives, or the
' input ends, Change hands the group to PCST26_F_D02 and then moves the group markers forward.
' PCST26_F_D02 writes pages that each repeat the group's 01 rows. It splits the 02 rows using
' ChangePage and a per-page limit, then numbers the headers. The finished buffer goes to
' CCA_RecordChanage and CCA_AppendCSV.
Option Explicit On
Option Strict Off

Module PCST26
    ''' <summary>
    ''' These hold the keys of the last 02 row that ChangePage compared. When all are empty, no row
    ''' has been seen since the last clear.
    ''' </summary>
    Private g_strNyuRyoku As String
    Private g_strSabu As String
    Private g_strSi As String
    Private g_strSiye As String
    Private g_strSyou As String
    Private g_strYousikiSyuBetu As String

    Private g_strHead As String
    Private g_strXmlNm As String

    Private g_lngPageCount As Integer

    ''' <summary>
    ''' g_lngInpuNW is the next free index, and g_lngInpuBG is the first index of the group being
    ''' laid out.
    ''' </summary>
    Private g_strInputCsv() As String

    ''' <summary>
    ''' These buffers keep every row of the run. The BG fields mark where the current group starts,
    ''' and the NW fields mark where the next row goes.
    ''' </summary>
    Private g_strCsvD1() As String
    Private g_strCsvD2() As String

    Private g_lngInpuNW As Integer
    Private g_lngInpuBG As Integer

    Private g_lngD1BG As Integer
    Private g_lngD2BG As Integer

    Private g_intD1NW As Integer
    Private g_intD2NW As Integer

    Private lngTHCount As Integer

    Private Const B731 As String = "B731"
    Private Const K611 As String = "K611"
    Private Const C0601 As String = "0601"
    Private g_strPcst26Nm As String
    ''' <summary>
    ''' Returns False when the header is empty, when a CSV step fails, or after a caught exception,
    ''' because the result is never set there.
    ''' </summary>
    Public Function FuncPCST26(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        On Error GoTo Err_Renamed
        '初期化
        Inizialinfo()

        Dim strLine As String
        Dim strstr2() As String
        Dim strXML_ID As String
        Dim strPCST26_F_H01 As String
        Dim strPCST26_F_H02 As String
        Dim strPCST26_F_H05 As String
        Dim strPCST26_F_D01 As String
        Dim intLoop As Integer
        strstr2 = Split(strArrMax, ",")
        ReDim g_strCsvD1(Val(strstr2(0)))
        ReDim g_strCsvD2(Val(strstr2(1)))
        ' These are starting sizes only, and each write grows an array by one element when it is
        ' full. For "10,20" the output has indices 0 to 60.
        ReDim g_strInputCsv(Val(CStr(CDbl(strstr2(0)) + Val(strstr2(1)))) * 2)
        lngTHCount = 1

        'Headの情報を逐次的に取得する
        strXML_ID = "XML_ID=""PCST26"" XML_File="
        For intLoop = 0 To UBound(arr)

            strLine = arr(intLoop)
            ' A record is kept only if it starts with 2 after blanks, field 2 is B731, field 3 is
            ' K611 and item 9 is 0601.
            If Left(LTrim(strLine), 1) <> "2" Then
                Continue For
            End If
            strPCST26_F_H01 = CCA_Split(strLine, 2)
            If strPCST26_F_H01 <> B731 Then
                Continue For
            End If
            strPCST26_F_H02 = CCA_Split(strLine, 3)
            If strPCST26_F_H02 <> K611 Then
                Continue For
            End If
            strPCST26_F_H05 = CCA_GetItem(strLine, 9, True)
            If strPCST26_F_H05 <> C0601 Then
                Continue For
            End If

            strPCST26_F_D01 = CCA_Split(strLine, 4)

            ' A new 01 row first flushes the group opened by the previous one, if rows have been
            ' buffered since the last flush. This must run before g_strHead is refetched, because
            ' the old group is laid out with the old header.
            If g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG Then
                If strPCST26_F_D01 = "01" Then
                    '処理の入れ
                    Change()
                End If
            End If
            If strPCST26_F_D01 = "01" Then

                Dim strTEKIYO As String

                strTEKIYO = CCA_Split(strLine, 5)

                'Mark Headを取得
                g_strHead = GetHeadInfo(strPCST26_F_H01, strPCST26_F_H02, strTEKIYO)

                ' Written once, at index 0. The numbering pass restarts its count at this line.
                If g_lngInpuNW = 0 Then

                    '配列が足りない場合、拡張します。
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = strXML_ID & """" & g_strXmlNm & """"
                    g_lngInpuNW = g_lngInpuNW + 1

                End If

                If IsNothing(g_strHead) Or g_strHead = "" Then
                    FuncPCST26 = False

                    Erase g_strCsvD1
                    Erase g_strCsvD2

                    Erase g_strInputCsv
                    Exit Function
                End If
            End If

            '行データをCSVデータに行挿入する
            InSertDataToArr(strPCST26_F_D01, CCA_ChangeLineFirst(strPCST26_F_D01, strLine))
        Next

        ' The last group has no following 01 row, so it is flushed here.
        If g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG Then
            '処理の入れ
            Change()
        End If
        'グループキー項目が空のレコードを除去
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCST26") Then
            FuncPCST26 = False

            Erase g_strCsvD1
            Erase g_strCsvD2

            Erase g_strInputCsv
            Exit Function
        End If

        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            FuncPCST26 = False

            Erase g_strCsvD1
            Erase g_strCsvD2

            Erase g_strInputCsv
            Exit Function
        End If
        'ログの書き込み
        PrintLogPage("PCST26", g_strPcst26Nm, g_lngPageCount)
        Erase g_strCsvD1
        Erase g_strCsvD2

        Erase g_strInputCsv
        Return True
Err_Renamed:
        Erase g_strCsvD1
        Erase g_strCsvD2

        Erase g_strInputCsv
        MsgBox("NEL10E9999:例外。" & vbCrLf _
            & "Err.Number=" & Err.Number & vbCrLf _
            & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
    End Function
    ''' <summary>
    ''' The markers move only after PCST26_F_D02 has read the old ones. Clearing the keys makes the
    ''' next group's first 02 row set fresh keys instead of breaking a page.
    ''' </summary>
    Private Sub Change()
        PCST26_F_D02()
        g_lngD1BG = g_intD1NW
        g_lngD2BG = g_intD2NW
        g_lngInpuBG = g_lngInpuNW

        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strYousikiSyuBetu = ""
        lngTHCount = lngTHCount + 1
    End Sub

    ''' <summary>
    ''' Keyed on fields 2, 3 and 5 with the codes 01 and 0601. Also stores the report and XML names.
    ''' Page numbers are appended later by PCST26_F_D02.
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim f_strDATE(4) As String
        Dim strPageDate As String
        Dim strSelect As String
        '作成日付のセット
        f_strDATE(0) = CCA_GetWaNendo(DateAndTime.Year(Now))
        f_strDATE(1) = DateAndTime.Month(Now)
        f_strDATE(2) = "月"
        f_strDATE(3) = DateAndTime.Day(Now)
        f_strDATE(4) = "日作成"
        strPageDate = String.Concat(f_strDATE)
        Dim strValueTmp As String

        strSelect = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"

        strValueTmp = GetPageInfo(strSelect, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0601)

        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strValueTmp, 1))

        g_strPcst26Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(strValueTmp, 0))
        GetHeadInfo = "H1,""" & g_strPcst26Nm & """,""" & CCA_EditMojiForCSV_Proc1(strPageDate) & """"
    End Function

    ''' <summary>
    ''' Other row types are dropped.
    ''' </summary>
    Private Sub InSertDataToArr(ByVal strPCST26_F_D01 As String, ByVal strText As String)
        Select Case strPCST26_F_D01
            Case "01"
                '配列が足りない場合、拡張します
                If UBound(g_strCsvD1) < g_intD1NW Then
                    ReDim Preserve g_strCsvD1(g_intD1NW)
                End If
                g_strCsvD1(g_intD1NW) = strText
                g_intD1NW = g_intD1NW + 1
            Case "02"
                '配列が足りない場合、拡張します
                If UBound(g_strCsvD2) < g_intD2NW Then
                    ReDim Preserve g_strCsvD2(g_intD2NW)
                End If
                g_strCsvD2(g_intD2NW) = strText
                g_intD2NW = g_intD2NW + 1
        End Select
    End Sub
    ''' <summary>
    ''' Each Do pass writes one page: the header, all of the group's 01 rows, then 02 rows from
    ''' lngCount onward. A T1 line separates pages. A group with no 02 rows still gets one page.
    ''' </summary>
    Private Sub PCST26_F_D02()
        Dim lngLoop1 As Integer
        Dim lngCount As Integer
        Dim lngCountItem As Integer
        Dim lngPageCount As Integer
        lngCount = 0
        lngPageCount = 0
        Do
            'Headを書く
            '配列が足りない場合、拡張します。
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If

            g_strInputCsv(g_lngInpuNW) = g_strHead
            g_lngInpuNW = g_lngInpuNW + 1
            lngPageCount = lngPageCount + 1
            'ビープ判断箇所を書く
            For lngLoop1 = g_lngD1BG To g_intD1NW - 1
                '配列が足りない場合、拡張します。
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD1(lngLoop1)
                g_lngInpuNW = g_lngInpuNW + 1
            Next
            'ビープ判断項目を書く
            For lngLoop1 = g_lngD2BG + lngCount To g_intD2NW - 1
                '現在読み込みページと配列のページが一緒の場合
                If Not ChangePage(g_strCsvD2(lngLoop1)) And lngCountItem < 31 Then
                    '配列が足りない場合、拡張します。
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngLoop1)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngCount = lngCount + 1
                    lngCountItem = lngCountItem + 1
                Else
                    '現在読み込みページと配列のページが一緒ではない場合
                    If ChangePage(g_strCsvD2(lngLoop1)) And lngCountItem = 0 Then
                        '配列が足りない場合、拡張します。
                        If UBound(g_strInputCsv) < g_lngInpuNW Then
                            ReDim Preserve g_strInputCsv(g_lngInpuNW)
                        End If
                        g_strInputCsv(g_lngInpuNW) = g_strCsvD2(lngLoop1)
                        g_lngInpuNW = g_lngInpuNW + 1
                        lngCount = lngCount + 1
                        lngCountItem = lngCountItem + 1
                    Else
                        ' lngCount is unchanged here, so the row that ended this page starts the
                        ' next one.
                        lngCountItem = 0
                        Exit For
                    End If
                End If
            Next
            ' Ends once all the group's 02 rows are placed. For 45 rows with no key change, the
            ' pages hold 31 and 14.
            If lngCount = g_intD2NW - g_lngD2BG Then
                Exit Do
            End If
            '配列が足りない場合、拡張します。
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1"
            g_lngInpuNW = g_lngInpuNW + 1
        Loop
        'TBODYを書く
        For lngLoop1 = g_lngD1BG To g_intD1NW - 1

            '配列が足りない場合、拡張します。
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(lngLoop1), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        '適用条件判定
        Dim lngNum As Integer
        lngNum = 1
        ' Appends the group's page total and a running number to each H1 line of this group. With
        ' 3 pages the headers end in 3,1, 3,2 and 3,3.
        For lngLoop1 = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(lngLoop1), 6) = "XML_ID" Then
                lngNum = 1
            End If
            If Left(g_strInputCsv(lngLoop1), 2) = "H1" Then
                g_strInputCsv(lngLoop1) = g_strInputCsv(lngLoop1) & "," & lngPageCount & "," & lngNum
                lngNum = lngNum + 1
            End If
        Next lngLoop1
        ' This sum feeds the final log entry.
        g_lngPageCount = g_lngPageCount + lngPageCount

    End Sub
    ''' <summary>
    ''' Compares fields 2 and 4 to 8 and returns True when any of them differs, storing the new keys
    ''' at the same time. When all stored keys are empty, the row's keys are taken first and the
    ''' result is False.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean
        Dim strNew_strNyuRyoku As String
        Dim strNew_strSabu As String
        Dim strNew_strSi As String
        Dim strNew_strSiye As String
        Dim strNew_strSyou As String
        Dim strNew_strYousikiSyuBetu As String
        strNew_strNyuRyoku = CCA_Split(strText, 2)
        strNew_strSabu = CCA_Split(strText, 4)
        strNew_strSi = CCA_Split(strText, 5)
        strNew_strSiye = CCA_Split(strText, 6)
        strNew_strSyou = CCA_Split(strText, 7)
        strNew_strYousikiSyuBetu = CCA_Split(strText, 8)

        If g_strNyuRyoku = "" And g_strSabu = "" And g_strSi = "" And g_strSiye = "" And g_strSyou = "" And
             g_strYousikiSyuBetu = "" Then
            g_strNyuRyoku = strNew_strNyuRyoku
            g_strSabu = strNew_strSabu
            g_strSi = strNew_strSi
            g_strSiye = strNew_strSiye
            g_strSyou = strNew_strSyou
            g_strYousikiSyuBetu = strNew_strYousikiSyuBetu
        End If

        '入力対象項目１〜入力対象項目４及び通知書種別が異なっている場合
        If strNew_strNyuRyoku <> g_strNyuRyoku Or strNew_strSabu <> g_strSabu Or strNew_strSi <> g_strSi Or
            strNew_strSiye <> g_strSiye Or strNew_strSyou <> g_strSyou Or strNew_strYousikiSyuBetu <> g_strYousikiSyuBetu Then
            ChangePage = True
            g_strNyuRyoku = strNew_strNyuRyoku
            g_strSabu = strNew_strSabu
            g_strSi = strNew_strSi
            g_strSiye = strNew_strSiye
            g_strSyou = strNew_strSyou
            g_strYousikiSyuBetu = strNew_strYousikiSyuBetu
        Else
            ChangePage = False
        End If
    End Function
    Private Sub Inizialinfo()
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngD1BG = 0
        g_lngD2BG = 0
        g_intD1NW = 0
        g_intD2NW = 0
        g_lngPageCount = 0
    End Sub
    ''' <summary>
    ''' Also clears the keys, header, names and buffers, which Inizialinfo leaves in place.
    ''' </summary>
    Public Sub PCST26InizialinfoP()

        g_strNyuRyoku = ""
        g_strSabu = ""
        g_strSi = ""
        g_strSiye = ""
        g_strSyou = ""
        g_strYousikiSyuBetu = ""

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

        g_intD1NW = 0
        g_intD2NW = 0
        lngTHCount = 0
        g_strPcst26Nm = ""
    End Sub

End Module
