''' <summary>
''' Converts qualifying transaction lines into paged report rows in a shared output array, then
''' hands that array to the CSV record-change and append routines. FuncPCST25 filters the lines and
''' treats each "01" record as the start of a group. It buffers "01" rows in g_strCsvD1 and "02"
''' rows in g_strCsvD2, and calls Change whenever a new group begins and once more at the end.
''' Change runs PCST25_F_D02, which paginates the buffered group into g_strInputCsv, then moves the
''' group-start indexes so the next group is read from where this one ended. All state lives in
''' module fields, so the Inizialinfo reset at the start of FuncPCST25, and PCST25InizialinfoP for a
''' full reset, decide what carries over between calls.
''' </summary>
Module PCST25

    Dim g_strNyuRyoku As String
    Dim g_strSabu As String
    Dim g_strSi As String
    Dim g_strSiye As String
    Dim g_strSyou As String
    Dim g_strYousikiSyuBetu As String
    Dim g_strHead As String

    Dim g_strXmlNm As String

    Dim g_lngPageCount As Integer

    ''' <summary>
    ''' g_strInputCsv collects the finished output lines, while g_strCsvD1 and g_strCsvD2 buffer
    ''' "01" and "02" rows; each is filled from index 0 and grows by one slot via ReDim Preserve
    ''' once its presized capacity runs out.
    ''' </summary>
    Dim g_strInputCsv() As String
    Dim g_strCsvD1() As String
    Dim g_strCsvD2() As String
    ''' <summary>
    ''' Each NW field is the next free index of its array and each BG field the first index of the
    ''' group not yet paginated, so rows from BG to NW-1 are pending; Change moves every BG up to
    ''' its NW after a flush.
    ''' </summary>
    Dim g_lngInpuNW As Integer
    Dim g_lngInpuBG As Integer
    Dim g_lngD1BG As Integer
    Dim g_lngD2BG As Integer
    Dim g_intD1NW As Integer
    Dim g_intD2NW As Integer
    Dim lngTHCount As Integer

    Private Const B731 As String = "B731"
    Private Const K611 As String = "K611"
    Private Const C0501 As String = "0501"
    Dim g_strPcst25Nm As String

    Function FuncPCST25(ByVal arr() As String, strArrMax As String) As Boolean
        On Error GoTo ErrorHandler

        '初期設定情報
        Inizialinfo()

        Dim strKikan() As String
        Dim strTransaction As String
        Dim strKokansikibetu As String
        Dim strNyuryokusikibetu As String
        Dim strTekiyo As String

        ' strArrMax carries the presize counts as "D1,D2": for "3,10" the buffers get upper bounds
        ' 3 and 10 and the output array (3+10)*2 = 26; a non-numeric part gives Val 0, and the
        ' arrays still grow on demand.
        strKikan = Split(strArrMax, ",")

        ReDim g_strCsvD1(Val(strKikan(0)))
        ReDim g_strCsvD2(Val(strKikan(1)))
        ReDim g_strInputCsv((Val(strKikan(0)) + Val(strKikan(1))) * 2)

        Dim strText As String
        Dim strPCST25_F_D01 As String
        Dim i As Integer

        lngTHCount = 1

        Dim strStart As String
        strStart = "XML_ID=""PCST25"" XML_File="


        For i = 0 To UBound(arr)
            strTransaction = arr(i)

            ' Only lines whose first non-blank character is "2" and whose fields 2, 3 and item 9
            ' match the three constants are used; every other line is skipped without notice.
            If Left(LTrim(strTransaction), 1) = "2" Then
                strKokansikibetu = CCA_Split(strTransaction, 2)
                If strKokansikibetu = B731 Then
                    strNyuryokusikibetu = CCA_Split(strTransaction, 3)
                    If strNyuryokusikibetu = K611 Then
                        strTekiyo = CCA_GetItem(strTransaction, 9, True)
                        If strTekiyo = C0501 Then
                            strPCST25_F_D01 = CCA_Split(strTransaction, 4)
                            ' A new "01" row while rows are still pending closes the previous
                            ' group; Change must run before GetHeadInfo below, because
                            ' PCST25_F_D02 stamps the current g_strHead on every page of the group
                            ' being flushed.
                            If (g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG) And strPCST25_F_D01 = "01" Then
                                Change()
                            End If

                            If strPCST25_F_D01 = "01" Then

                                strText = CCA_Split(strTransaction, 5)
                                g_strHead = GetHeadInfo(strKokansikibetu, strNyuryokusikibetu, strText)

                                ' The XML_ID line is written only as the very first output line,
                                ' and only after GetHeadInfo has set g_strXmlNm from the page-info
                                ' lookup.
                                If g_lngInpuNW = 0 Then
                                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                                    End If
                                    g_strInputCsv(g_lngInpuNW) = strStart & """" & g_strXmlNm & """"
                                    g_lngInpuNW = g_lngInpuNW + 1

                                End If

                                If IsNothing(g_strHead) Or g_strHead = "" Then
                                    FuncPCST25 = False
                                    g_strCsvD1 = Nothing
                                    g_strCsvD2 = Nothing
                                    g_strInputCsv = Nothing
                                    Exit Function
                                End If


                            End If

                            ' Rows whose record code is neither "01" nor "02" reach this call but
                            ' are not stored by InSertDataToArr.
                            InSertDataToArr(strPCST25_F_D01, CCA_ChangeLineFirst(strPCST25_F_D01, strTransaction))

                        End If
                    End If

                End If
            End If

        Next

        ' Flushes the last group, which no following "01" row closed; with no pending rows nothing
        ' is paginated.
        If g_intD1NW > g_lngD1BG Or g_intD2NW > g_lngD2BG Then
            Change()
        End If

        ' Both CSV steps must succeed in this order; a failure in either returns False after
        ' releasing the three arrays, and the page log is not written.
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCST25") Then
            FuncPCST25 = False
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If

        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            FuncPCST25 = False
            g_strCsvD1 = Nothing
            g_strCsvD2 = Nothing
            g_strInputCsv = Nothing
            Exit Function
        End If

        Call PrintLogPage("PCST25", g_strPcst25Nm, CStr(g_lngPageCount))

        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing
        FuncPCST25 = True
        Exit Function

' Any runtime error releases the arrays, shows the error number and description, logs it and
' returns False.
ErrorHandler:
        g_strCsvD1 = Nothing
        g_strCsvD2 = Nothing
        g_strInputCsv = Nothing

        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")

        Call PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)

        FuncPCST25 = False

    End Function

    ''' <summary>
    ''' Paginates the pending group, then marks it consumed by setting each begin index to its
    ''' current end; clearing the six page-break keys makes ChangePage treat the next group's first
    ''' "02" row as a fresh start rather than a break.
    ''' </summary>
    Private Sub Change()
        PCST25_F_D02()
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
    ''' Looks up the report name and XML file name for the fixed code pair "01"/C0501, stores both
    ''' in module fields later used by FuncPCST25 and PrintLogPage, and returns the header row
    ''' H1,"name","date".
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strWareki As String
        Dim strKey2 As String
        Dim tmp As String

        ' The creation date comes from the current clock, with the year converted by
        ' CCA_GetWaNendo and month and day appended without padding.
        strWareki = String.Concat(CCA_GetWaNendo(CStr(Year(Now))), Month(Now), "月", Day(Now), "日作成")

        'XML№
        strKey2 = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"

        tmp = GetPageInfo(strKey2, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "01", C0501)

        ' 報告書名     
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(tmp, 1))
        g_strPcst25Nm = CCA_EditMojiForCSV_Proc1(CCA_Split(tmp, 0))

        GetHeadInfo = ("H1") & "," & """" & g_strPcst25Nm & """" & "," & """" & CCA_EditMojiForCSV_Proc1(strWareki) & """"

    End Function

    ''' <summary>
    ''' Appends one row to the buffer chosen by the record code; the array is enlarged by exactly
    ''' one slot only when the next index is past its upper bound.
    ''' </summary>
    Private Sub InSertDataToArr(ByVal strPCST25_F_D01 As String, ByVal strText As String)
        Select Case strPCST25_F_D01
            Case "01"
                If UBound(g_strCsvD1) < g_intD1NW Then
                    ReDim Preserve g_strCsvD1(g_intD1NW)
                End If
                g_strCsvD1(g_intD1NW) = strText
                g_intD1NW = g_intD1NW + 1
            Case "02"
                If UBound(g_strCsvD2) < g_intD2NW Then
                    ReDim Preserve g_strCsvD2(g_intD2NW)
                End If
                g_strCsvD2(g_intD2NW) = strText
                g_intD2NW = g_intD2NW + 1
        End Select
    End Sub

    ''' <summary>
    ''' Each page is the header, every "01" row of the group, then "02" rows until a key change or
    ''' 31 rows. Pages end with a bare "T1" line, and the last page ends instead with the "01" rows
    ''' repeated as "T1" rows. lngCJ counts "02" rows already written, so each new page resumes
    ''' right after them.
    ''' </summary>
    Private Sub PCST25_F_D02()

        Dim i As Integer
        Dim lngTCount As Integer
        Dim lngCJ As Integer
        Dim lngRowCount As Integer

        lngCJ = 0
        lngTCount = 0

NextPage:
        If UBound(g_strInputCsv) < g_lngInpuNW Then
            ReDim Preserve g_strInputCsv(g_lngInpuNW)
        End If
        g_strInputCsv(g_lngInpuNW) = g_strHead
        g_lngInpuNW = g_lngInpuNW + 1
        lngTCount = lngTCount + 1

        For i = g_lngD1BG To g_intD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            g_strInputCsv(g_lngInpuNW) = g_strCsvD1(i)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        ' ChangePage runs in both conditions; because the first call already stores the new key,
        ' the row that broke a page compares as unchanged when the next page starts with it, so it
        ' opens that page.
        For i = g_lngD2BG + lngCJ To g_intD2NW - 1
            If Not ChangePage(g_strCsvD2(i)) And lngRowCount < 31 Then
                If UBound(g_strInputCsv) < g_lngInpuNW Then
                    ReDim Preserve g_strInputCsv(g_lngInpuNW)
                End If
                g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                g_lngInpuNW = g_lngInpuNW + 1
                lngCJ = lngCJ + 1
                lngRowCount = lngRowCount + 1
            Else
                If ChangePage(g_strCsvD2(i)) And lngRowCount = 0 Then
                    If UBound(g_strInputCsv) < g_lngInpuNW Then
                        ReDim Preserve g_strInputCsv(g_lngInpuNW)
                    End If
                    g_strInputCsv(g_lngInpuNW) = g_strCsvD2(i)
                    g_lngInpuNW = g_lngInpuNW + 1
                    lngCJ = lngCJ + 1
                    lngRowCount = lngRowCount + 1
                Else
                    lngRowCount = 0
                    Exit For
                End If
            End If
        Next
        ' Once every "02" row of the group has been written the closing rows follow; a group with
        ' no "02" rows gets there after one page, since 0 = 0.
        If lngCJ = g_intD2NW - g_lngD2BG Then
            GoTo LastPage
        End If

        If UBound(g_strInputCsv) < g_lngInpuNW Then
            ReDim Preserve g_strInputCsv(g_lngInpuNW)
        End If
        g_strInputCsv(g_lngInpuNW) = "T1"
        g_lngInpuNW = g_lngInpuNW + 1

        GoTo NextPage

LastPage:
        For i = g_lngD1BG To g_intD1NW - 1
            If UBound(g_strInputCsv) < g_lngInpuNW Then
                ReDim Preserve g_strInputCsv(g_lngInpuNW)
            End If
            ' Replace removes only the first "D1", then "T1" is prefixed, so "D1,a,b" becomes
            ' "T1,a,b".
            g_strInputCsv(g_lngInpuNW) = "T1" & Replace(g_strCsvD1(i), "D1", "", 1, 1)
            g_lngInpuNW = g_lngInpuNW + 1
        Next

        Dim j As Integer
        j = 1
        ' Numbers this group's header rows: each H1 gets the page total and its own position, so
        ' three pages give ",3,1", ",3,2", ",3,3"; the counter restarts at an XML_ID line, which
        ' only the first group's range contains.
        For i = g_lngInpuBG To g_lngInpuNW - 1
            If Left(g_strInputCsv(i), 6) = "XML_ID" Then
                j = 1
            End If
            If Left(g_strInputCsv(i), 2) = "H1" Then
                g_strInputCsv(i) = g_strInputCsv(i) & "," & CStr(lngTCount) & "," & CStr(j)
                j = j + 1
            End If
        Next

        ' g_lngPageCount sums pages over all groups and is the count PrintLogPage reports.
        g_lngPageCount = g_lngPageCount + lngTCount

    End Sub

    ''' <summary>
    ''' Compares fields 2 and 4 through 8 of an "02" row with the stored keys; on any difference it
    ''' returns True and adopts the row's values, so asking about the same row again returns False.
    ''' </summary>
    Private Function ChangePage(ByVal strText As String) As Boolean

        Dim strnyw As String
        Dim strsabu As String
        Dim strsi As String
        Dim strsiye As String
        Dim strsyou As String
        Dim stryousikisyubetu As String

        strnyw = CCA_Split(strText, 2)
        strsabu = CCA_Split(strText, 4)
        strsi = CCA_Split(strText, 5)
        strsiye = CCA_Split(strText, 6)
        strsyou = CCA_Split(strText, 7)
        stryousikisyubetu = CCA_Split(strText, 8)
        ' All keys empty means a group has just started, so the first row's values are adopted and
        ' that row never counts as a break.
        If g_strNyuRyoku = "" And
            g_strSabu = "" And
            g_strSi = "" And
            g_strSiye = "" And
            g_strSyou = "" And
            g_strYousikiSyuBetu = "" Then

            g_strNyuRyoku = strnyw
            g_strSabu = strsabu
            g_strSi = strsi
            g_strSiye = strsiye
            g_strSyou = strsyou
            g_strYousikiSyuBetu = stryousikisyubetu
        End If
        If strnyw <> g_strNyuRyoku Or
        strsabu <> g_strSabu Or
        strsi <> g_strSi Or
        strsiye <> g_strSiye Or
        strsyou <> g_strSyou Or
        stryousikisyubetu <> g_strYousikiSyuBetu Then
            ChangePage = True
            g_strNyuRyoku = strnyw
            g_strSabu = strsabu
            g_strSi = strsi
            g_strSiye = strsiye
            g_strSyou = strsyou
            g_strYousikiSyuBetu = stryousikisyubetu
        Else
            ChangePage = False
        End If
    End Function

    ''' <summary>
    ''' Resets only the indexes and the page count; the page-break keys, header and names keep their
    ''' previous values.
    ''' </summary>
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
    ''' Full reset of every field, erasing the three arrays; unlike Inizialinfo it also clears the
    ''' page-break keys and the header and name strings.
    ''' </summary>
    Public Sub PCST25InizialinfoP()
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
        g_strPcst25Nm = ""
    End Sub
End Module
