' Turns the kept records of a line array into the CSV lines of one print run. FuncPCSR03 filters
' the records and writes a header line each time a page starts, then adds detail rows through
' InSertDataToArr. It passes the finished buffer to CCA_RecordChanage and CCA_AppendCSV.
' GetHeadInfo looks up the report and XML names for each header. The module fields carry the
' buffer, its write position, the page row count and the last grouping keys between these calls,
' and PCSR03InizialinfoP clears them.
Option Explicit On
Option Strict Off
Module PCSR03
    Dim g_strHead As String
    Dim g_strColumn7 As String
    Dim g_strColum3 As String

    Dim g_strXmlNm As String
    Dim g_strInputCsv() As String
    Dim g_lngInpuNW As Integer
    Dim g_lngInpuBG As Integer
    Dim g_lngHCount As Integer

    Private Const E751 As String = "E751"
    Private Const J312 As String = "J312"
    Private Const J321 As String = "J321"
    Private PCSR03NM As String
    ''' <summary>
    ''' Returns False when a header lookup is empty, when a CSV step fails, or after a caught
    ''' exception, because the result is never set there. Every exit erases the buffer.
    ''' </summary>
    Public Function FuncPCSR03(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        On Error GoTo Err_Renamed
        '初期化
        g_strColumn7 = Nothing
        g_lngInpuNW = 0   '書込みPT
        g_lngInpuBG = 0   '書込みPT
        g_strColum3 = ""
        Dim strLine As String
        Dim strstr2() As String
        Dim strXML_ID As String
        Dim strPCSR03_F_H01 As String
        Dim strPCSR03_F_H02 As String
        Dim strPCSR03_F_D01 As String
        Dim intLoop As Integer
        Dim strColumn As String
        strstr2 = Split(strArrMax, ",")
        ' The buffer is sized once, to twice the second comma field of strArrMax, and never grows;
        ' for "5,8" the last index is 16. A write past it ends in the error handler.
        ReDim g_strInputCsv(Val(strstr2(1)) * 2)
        g_lngHCount = 1

        'Headの情報を逐次的に取得する
        strXML_ID = "XML_ID=""PCSR03"" XML_File="
        Dim intPageCount As Integer
        intPageCount = 1
        For intLoop = 0 To UBound(arr)
            strLine = arr(intLoop)
            ' A record is kept only if its first non-blank character is 2, field 2 is E751 and
            ' field 3 is J312 or J321.
            If Left(LTrim(strLine), 1) <> "2" Then
                Continue For
            End If
            strPCSR03_F_H01 = CCA_Split(strLine, 2)
            If strPCSR03_F_H01 <> E751 Then
                Continue For
            End If
            strPCSR03_F_H02 = CCA_Split(strLine, 3)
            If strPCSR03_F_H01 = E751 And strPCSR03_F_H02 <> J312 And strPCSR03_F_H02 <> J321 Then
                Continue For
            End If

            ' Only the first kept record writes the XML_ID line and the page-1 header, using the
            ' XML name that GetHeadInfo has just stored.
            If g_lngInpuNW = 0 Then
                Dim strKekkaNaisyoKbn As String

                strKekkaNaisyoKbn = CCA_Split(strLine, 5)
                g_strHead = GetHeadInfo(strPCSR03_F_H01, strPCSR03_F_H02, strKekkaNaisyoKbn)

                g_strInputCsv(g_lngInpuNW) = strXML_ID & """" & g_strXmlNm & """"
                g_lngInpuNW = g_lngInpuNW + 1

                If IsNothing(g_strHead) Or g_strHead = "" Then
                    FuncPCSR03 = False

                    Erase g_strInputCsv
                    Exit Function
                End If

                g_strInputCsv(g_lngInpuNW) = g_strHead & "," & intPageCount
                g_lngInpuNW = g_lngInpuNW + 1
            End If
            ' This counts every kept record on the page, including the ones InSertDataToArr drops
            ' because field 4 is not 02.
            g_lngInpuBG = g_lngInpuBG + 1
            If g_strColum3 = "" Then
                g_strColum3 = strPCSR03_F_H02
            End If
            strColumn = CCA_Split(strLine, 6)
            ' On the first record the key is Nothing, which equals "" here, so the key takes that
            ' record's value and no break is seen.
            If g_strColumn7 = "" Then
                g_strColumn7 = strColumn
            End If
            ' A change in field 6 alone moves to the next page number under the same header. A
            ' change in field 3 fetches a new header and restarts numbering at 1.
            If g_strColumn7 <> strColumn Or g_strColum3 <> strPCSR03_F_H02 Then
                If g_strColum3 <> strPCSR03_F_H02 Then
                    ' This is logged before GetHeadInfo runs, so the entry still carries the
                    ' previous group's name and page count.
                    PrintLogPage("PCSR03", PCSR03NM, intPageCount)
                    Dim strKekkaNaisyoKbn As String
                    strKekkaNaisyoKbn = CCA_Split(strLine, 5)
                    g_strHead = GetHeadInfo(strPCSR03_F_H01, strPCSR03_F_H02, strKekkaNaisyoKbn)
                    If IsNothing(g_strHead) Or g_strHead = "" Then
                        FuncPCSR03 = False

                        Erase g_strInputCsv
                        Exit Function
                    End If
                    intPageCount = 1
                    g_strColum3 = strPCSR03_F_H02
                    If g_strColumn7 <> strColumn Then
                        g_strColumn7 = strColumn
                    End If
                Else
                    intPageCount = intPageCount + 1
                    g_strColumn7 = strColumn
                End If

                g_strInputCsv(g_lngInpuNW) = g_strHead & "," & intPageCount
                g_lngInpuNW = g_lngInpuNW + 1
                g_lngInpuBG = 1
            End If
            ' A page holds at most 17 counted records. The 18th pushes the count to 18, so a
            ' header with the next page number goes in before that record.
            If g_lngInpuBG > 17 Then
                intPageCount = intPageCount + 1
                g_strInputCsv(g_lngInpuNW) = g_strHead & "," & intPageCount
                g_lngInpuNW = g_lngInpuNW + 1
                g_lngInpuBG = 1
            End If

            strPCSR03_F_D01 = CCA_Split(strLine, 4)

            '行データをCSVデータに行挿入する
            InSertDataToArr(strPCSR03_F_D01, CCA_ChangeLineFirst(strPCSR03_F_D01, strLine))
        Next

        ' Both helpers work on the whole buffer from index 0. A failure returns False and skips
        ' the final log entry.
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCSR03") Then
            FuncPCSR03 = False
            Erase g_strInputCsv

            Exit Function
        End If
        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            FuncPCSR03 = False

            Erase g_strInputCsv
            Exit Function
        End If
        PrintLogPage("PCSR03", PCSR03NM, intPageCount)
        g_lngHCount = g_lngHCount + 1
        Erase g_strInputCsv
        Return True
Err_Renamed:
        Erase g_strInputCsv
        MsgBox("NEL10E9999:例外。" & vbCrLf _
            & "Err.Number=" & Err.Number & vbCrLf _
            & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
    End Function
    ''' <summary>
    ''' Returns Nothing when the lookup is empty; the caller checks this after every lookup.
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
        f_strDATE(4) = "日 作成"
        strPageDate = String.Concat(f_strDATE)
        Dim strValueTmp As String

        strSelect = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"

        strValueTmp = GetPageInfo(strSelect, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "02", "")

        If IsNothing(strValueTmp) Or strValueTmp = "" Then
            GetHeadInfo = Nothing
            Exit Function
        End If

        ' These are set as side effects: PCSR03NM feeds the page log and g_strXmlNm feeds the
        ' XML_ID line.
        PCSR03NM = CCA_EditMojiForCSV_Proc1(CCA_Split(strValueTmp, 0))
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strValueTmp, 1))


        ' Callers append a comma and the page number.
        GetHeadInfo = "H1,""" & PCSR03NM & """,""" & CCA_EditMojiForCSV_Proc1(strPageDate) & """"
    End Function

    Private Sub InSertDataToArr(ByVal strPCSR03_F_D01 As String, ByVal strText As String)
        '項目データ１の入力
        Select Case strPCSR03_F_D01
            Case "02"
                g_strInputCsv(g_lngInpuNW) = strText
                g_lngInpuNW = g_lngInpuNW + 1
        End Select
    End Sub
    ''' <summary>
    ''' Also clears the header, XML name and report name, which FuncPCSR03 does not reset on entry.
    ''' </summary>
    Public Sub PCSR03InizialinfoP()

        '   初期化処理
        '   Page Break 判断より取得した値をクリア

        g_strHead = ""
        g_strColumn7 = ""
        g_strColum3 = ""

        g_strXmlNm = ""

        Erase g_strInputCsv

        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngHCount = 0
        PCSR03NM = ""
    End Sub
End Module
