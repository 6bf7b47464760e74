' Builds the output lines for one report from a batch of input rows. It keeps rows whose trimmed
' text starts with "2", whose field at index 2 is B731 and whose field at index 3 is K311 or K321.
' Consecutive rows are grouped into pages: each page opens with a header line from GetHeadInfo
' plus a page number, followed by the detail lines that InSertDataToArr appends. FuncPCSR02 drives
' the loop and shares module-level state with its helpers: the buffer g_strInputCsv, its write
' cursor g_lngInpuNW, the current header, and the report and XML names that GetHeadInfo stores.
Option Strict Off
Option Explicit On

Module PCSR02
    ''' <summary>
    ''' Header text for the current group; each page line written is this text plus "," and the page
    ''' number.
    ''' </summary>
    Private g_strHead As String                       'HEADレコード
    ''' <summary>
    ''' Field at index 6 of the previous matching row; a different value starts a new page under the
    ''' same header.
    ''' </summary>
    Private g_strColumn7 As String
    ''' <summary>
    ''' Field at index 3 of the previous matching row; a different value forces a new header lookup
    ''' and restarts page numbering at 1.
    ''' </summary>
    Private g_strColum3 As String
    Private g_strXmlNm As String                      'XMLファイル名
    ''' <summary>
    ''' Output lines in write order; g_lngInpuNW is the index of the next free slot.
    ''' </summary>
    Dim g_strInputCsv() As String                 'ＣＳＶファイルへ吐き出すデータを格納するバッファ
    Dim g_lngInpuNW As Integer                        '(POST)
    ''' <summary>
    ''' Number of matching rows on the current page; it goes back to 1 whenever a new page line is
    ''' written.
    ''' </summary>
    Dim g_lngInpuBG As Integer                        '(POST)
    Dim g_lngHCount As Integer                        'Hレコード件数

    Private Const B731 As String = "B731"
    Private Const K311 As String = "K311"
    Private Const K321 As String = "K321"

    Private PCSR02NM As String 'debug
    '--------------------------------------------------------------------------------
    '機能：データの１明細行全体を吟味して出力すべきかを調査する(PCSR02)
    '引数：arr     ：IN 吟味する行
    '戻値：True   :成功   False:失敗
    '備考：
    '--------------------------------------------------------------------------------
    Public Function FuncPCSR02(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        Dim strData As String                           '１レコードデータ（CSV）
        Dim strKOKANSIKIBETU As String                  'XMLファイル名の交換識別部品（固定値）
        Dim lngJ As Integer
        Dim strColumn1 As String                        '1列目データ
        Dim strColumn3 As String
        Dim strColumn6 As String
        Dim strColumn7 As String
        Dim lngI_AR As Integer
        '--------------------------------------------------------------------------------
        On Error GoTo Err_Renamed

        ' Only these four values are reset per call. g_strColumn7 starts as Nothing, which Visual
        ' Basic compares equal to "", so the first matching row adopts both keys without forcing a
        ' page break.
        g_strColumn7 = Nothing
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_strColum3 = ""
        Dim strSplt() As String
        strSplt = Split(strArrMax, ",")

        ' The buffer is sized once, to twice the second comma-separated value of strArrMax; for
        ' "5,40" that is ReDim (80), indices 0 to 80.
        ReDim g_strInputCsv(Val(strSplt(1)) * 2)

        g_lngHCount = 1
        strKOKANSIKIBETU = "XML_ID=""PCSR02"" XML_File="    'XMLファイルの交換識別部品を設定
        lngJ = 1
        For lngI_AR = 0 To UBound(arr)
            strData = arr(lngI_AR)
            If Left(LTrim(strData), 1) = "2" Then
                strColumn1 = CCA_Split(strData, 2)
                If strColumn1 = B731 Then
                    strColumn3 = CCA_Split(strData, 3)
                    If strColumn1 = B731 And (strColumn3 = K311 Or strColumn3 = K321) Then
                        ' Only the first matching row writes the XML identification line and the
                        ' first header line. GetHeadInfo must run first because it stores
                        ' g_strXmlNm, which the identification line uses.
                        If g_lngInpuNW = 0 Then
                            strColumn6 = CCA_Split(strData, 5)
                            g_strHead = GetHeadInfo(strColumn1, strColumn3, strColumn6)
                            g_strInputCsv(g_lngInpuNW) = strKOKANSIKIBETU & """" & g_strXmlNm & """"
                            g_lngInpuNW = g_lngInpuNW + 1
                            If IsNothing(g_strHead) = True Or g_strHead = "" Then
                                g_strInputCsv = Nothing
                                FuncPCSR02 = False                           '存在しないとき処理を抜ける
                                Exit Function
                            End If
                            g_strInputCsv(g_lngInpuNW) = g_strHead + "," + CStr(lngJ)
                            g_lngInpuNW = g_lngInpuNW + 1

                        End If
                        g_lngInpuBG = g_lngInpuBG + 1
                        If g_strColum3 = "" Then
                            g_strColum3 = strColumn3
                        End If
                        strColumn7 = CCA_Split(strData, 6)
                        If g_strColumn7 = "" Then
                            g_strColumn7 = strColumn7
                        End If
                        ' A change in field 3 means a fresh header and page number 1. A change in
                        ' field 6 alone keeps the header and advances the page number. Either way
                        ' a page line is written and the row count restarts at 1.
                        If g_strColumn7 <> strColumn7 Or g_strColum3 <> strColumn3 Then
                            If g_strColum3 <> strColumn3 Then
                                ' Logs the name and page count of the group just finished, before
                                ' GetHeadInfo replaces PCSR02NM.
                                PrintLogPage("PCSR02", PCSR02NM, CStr(lngJ))
                                strColumn6 = CCA_Split(strData, 5)
                                g_strHead = GetHeadInfo(strColumn1, strColumn3, strColumn6)
                                If IsNothing(g_strHead) = True Or g_strHead = "" Then
                                    g_strInputCsv = Nothing
                                    FuncPCSR02 = False                           '存在しないとき処理を抜ける
                                    Exit Function
                                End If
                                lngJ = 1
                                g_strColum3 = strColumn3
                                If g_strColumn7 <> strColumn7 Then g_strColumn7 = strColumn7
                            Else
                                lngJ = lngJ + 1
                                g_strColumn7 = strColumn7
                            End If
                            g_strInputCsv(g_lngInpuNW) = g_strHead + "," + CStr(lngJ)
                            g_lngInpuNW = g_lngInpuNW + 1
                            g_lngInpuBG = 1
                        End If

                        ' Caps a page at 17 rows. Rows 1 to 17 sit on page 1; the 18th pushes the
                        ' count to 18, so a line for page 2 is written and the count restarts at 1
                        ' before that row is added.
                        If g_lngInpuBG > 17 Then
                            lngJ = lngJ + 1
                            g_strInputCsv(g_lngInpuNW) = g_strHead + "," + CStr(lngJ)
                            g_lngInpuNW = g_lngInpuNW + 1
                            g_lngInpuBG = 1
                        End If
                        ' The field at index 4 selects the detail type. InSertDataToArr keeps only
                        ' "02", so a matching row of another type still counts toward the page
                        ' size but adds no detail line.
                        strColumn6 = CCA_Split(strData, 4)
                        Call InSertDataToArr(strColumn6, CCA_ChangeLineFirst(strColumn6, strData))
                    End If
                End If

            End If

        Next

        ' Post-processing and appending run once for the whole batch; either failing discards the
        ' buffer and returns False.
        If CCA_RecordChanage(g_strInputCsv, 0, "PCSR02") = False Then    'CCA_RecordChanageを呼び出す処理はプロジェクトにより異なる
            g_strInputCsv = Nothing
            FuncPCSR02 = False
            Exit Function
        End If
        If CCA_AppendCSV(g_strInputCsv, 0) = False Then
            g_strInputCsv = Nothing
            FuncPCSR02 = False                             'メソッドが失敗したとき
            Exit Function
        End If

        ' Logs the last group, which the loop never reached a group change for.
        PrintLogPage("PCSR02", PCSR02NM, CStr(lngJ))

        g_lngHCount = g_lngHCount + 1
        g_strInputCsv = Nothing
        FuncPCSR02 = True                                  '取得成功終了
        Exit Function
' Any runtime error in the function lands here: the buffer is dropped, a critical message box is
' shown, the error is logged and False is returned.
Err_Renamed:
        g_strInputCsv = Nothing
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & CStr(Err.Number) & vbCrLf & _
        "Err.Description=" & Err.Description, vbOKOnly + MsgBoxStyle.Critical, "明細書印刷システムエラー")

        '例外が発生した時の処理
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        FuncPCSR02 = False

    End Function

    ''' <summary>
    ''' Looks up the report name and XML file name for an item and input-ID pair and returns
    ''' "H1,"name","date"", leaving the page number to the caller.
    ''' </summary>
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        Dim strResult As String                         'SQL呼出し結果を格納する
        Dim strHead As String                           'ヘッダ部格納
        Dim strWareki As String                         '１和暦
        Dim strSql As String
        Dim strArView As String
        Dim strArWhr As String

        ' Creation-date text: the CCA_GetWaNendo result for the current year, then month, "月", day
        ' and "日 作成".
        strWareki = CCA_GetWaNendo(CStr(Year(Now))) & CStr(Month(Now)) & "月" & CStr(DateAndTime.Day(Now)) & "日 作成"
        '作成日を設定
        strSql = "VALDARIX_02_REPORTNAME,VALDARIX_02_XMLFILE"
        strArView = strKOKANSIKIBETU
        strArWhr = strNYURYOKUSIKIBETU
        strResult = GetPageInfo(strSql, strArView, strArWhr, strTEKIYO, "02", "")   'ユニークな情報に絞る
        ' An empty or Nothing result returns Nothing, which the caller treats as fatal and turns
        ' into False.
        If IsNothing(strResult) = True Or strResult = "" Then   'メソッドの戻り値がNothingまたは空白のとき（データ未登録のとき）
            GetHeadInfo = Nothing
            Exit Function
        End If

        ' Side effects: field 0 of the result becomes the report name used in the log, and field 1
        ' becomes the XML file name for the identification line.
        PCSR02NM = CCA_EditMojiForCSV_Proc1(CCA_Split(strResult, 0)) 'debug
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strResult, 1))
        strHead = "H1,""" & PCSR02NM _
            & """,""" & CCA_EditMojiForCSV_Proc1(strWareki) & """"

        GetHeadInfo = strHead
    End Function

    ''' <summary>
    ''' Appends a detail line only for type "02", at the current cursor; any other type is ignored.
    ''' </summary>
    Private Sub InSertDataToArr(ByVal strPCSR02_F_D01 As String, ByVal strText As String)
        Select Case strPCSR02_F_D01
            Case "02"

                g_strInputCsv(g_lngInpuNW) = strText
                g_lngInpuNW = g_lngInpuNW + 1

        End Select
    End Sub
    ''' <summary>
    ''' Resets all module state, including the header and names that FuncPCSR02 carries over from a
    ''' previous call.
    ''' </summary>
    Public Sub PCSR02InizialinfoP()
        g_strHead = ""
        g_strColumn7 = ""
        g_strColum3 = ""
        g_strXmlNm = ""
        g_strInputCsv = Nothing
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        g_lngHCount = 0
        PCSR02NM = ""
    End Sub
End Module
