''' <summary>
''' Reads the input lines and keeps only those that start with 2, have E751 in field 2 and have J311
''' in field 3. From them it builds an in-memory list of output rows: one XML_ID line, then page
''' header rows mixed with the detail lines of record type 02. That list then goes to
''' CCA_RecordChanage and CCA_AppendCSV. GetHeadInfo looks up the report name and the XML name and
''' stores them in module fields, which FuncPCSR01 reads right after the call. g_lngInpuNW is the
''' next free slot in g_strInputCsv and g_lngInpuBG counts detail rows on the current page;
''' PCSR01InizialinfoP clears this shared state.
''' </summary>
Module PCSR01

    Const E751 = "E751"                                      '国民健康保険
    Const J311 = "J311"                                      '国民健康保険一般
    Dim g_strHead As String                                 'ヘッダー
    Dim g_strColumn7 As String
    Dim g_strXmlNm As String                                'XML名称
    Dim g_strInputCsv() As String
    Dim g_lngInpuNW As Integer
    Dim g_lngInpuBG As Integer
    Dim g_lngHCount As Integer
    Dim PCSR01NM As String                          'ページ名

    '****************************************************************************************
    ' 機能      : PCSR01帳票の調整する
    '
    ' 返り値:    True  : 成功      False : 失敗
    '
    ' 機能説明  : PCSR01帳票の調整する
    '
    ' 備考      :
    '
    ' 別途付献　: すべてのライン
    '****************************************************************************************
    Public Function FuncPCSR01(ByVal arr() As String, ByVal strArrMax As String) As Boolean

        ' Any runtime error from here on jumps to ERR_, which discards the array and returns
        ' False. This includes a missing second part in strArrMax and a write past the last slot
        ' of g_strInputCsv.
        On Error GoTo ERR_ 'ERRの場合

        Dim strLine As String                                             'データを取得する
        ' In VB string comparison Nothing equals "", so the first qualifying line seeds this key
        ' further down.
        g_strColumn7 = Nothing
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        Dim strArr() As String = Split(strArrMax, ",")
        ' The array bound is twice the second comma-separated number in strArrMax, and ReDim gives
        ' one slot more than the bound. Example: "x,50" gives bound 100, so slots 0 to 100.
        ' Non-numeric text gives Val 0 and a single slot.
        Dim lngArrMax As Integer = CInt(Val(strArr(1))) * 2
        ReDim g_strInputCsv(lngArrMax)

        Const strCSV As String = "XML_ID=""PCSR01"" XML_File="            'ヘッダー　設定

        Dim strPCSR01_F_D01 As String                  'HEADER　タイプ
        Dim strData_F_D00 As String
        Dim strPCSR01_F_D04 As String                              '項目No4
        Dim strPCSR01_F_D06 As String                              '項目No6
        Dim intNum As Integer
        g_lngHCount = 1                                                  'データがあっても、なくても
        intNum = 1
        Dim i As Integer ' 出力用変数
        For i = 0 To UBound(arr)
            ' Only lines whose first character is 2 go further. A line that starts with a space is
            ' skipped as well, because LTrim of one space is empty.
            strLine = arr(i)

            '印刷を行うページのデータタイプの処理を実施する。
            If LTrim(Left(strLine, 1)) <> "2" Then
                Continue For
            End If

            'データ識別を取得
            strData_F_D00 = CCA_Split(strLine, 2)

            '処理対象のデータか
            If strData_F_D00 <> E751 Then
                Continue For
            End If

            '業務名
            Dim strS_F_D10 As String = CCA_Split(strLine, 3)
            If strS_F_D10 <> J311 Then
                Continue For
            End If
            'ヘッダー情報を取得する
            If g_lngInpuNW = 0 Then
                ' Field 5 is read only for the first qualifying line, where it becomes
                ' GetHeadInfo's third key; the field 5 of later lines is never looked at.
                strPCSR01_F_D04 = CCA_Split(strLine, 5)                      '項目No5(和暦の指定期パラメータ)
                ' 帳票の制御情報を取得する
                g_strHead = GetHeadInfo(strData_F_D00, strS_F_D10, strPCSR01_F_D04)

                ' GetHeadInfo must run first because it sets g_strXmlNm, which is quoted into slot
                ' 0 here. If GetHeadInfo returns Nothing, this slot is still written, and the
                ' whole array is then dropped just below.
                g_strInputCsv(g_lngInpuNW) = strCSV & """" & g_strXmlNm & """"      'ページ情報出力
                g_lngInpuNW = g_lngInpuNW + 1

                'ヘッダー情報が存在されない場合にエラー
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    g_strInputCsv = Nothing
                    Return False
                End If

                ' Slot 1 holds the header of page 1: the H1 row followed by ",1".
                g_strInputCsv(g_lngInpuNW) = g_strHead & "," & intNum ' (ヘッダー情報 + ページ)　出力
                g_lngInpuNW = g_lngInpuNW + 1
            End If

            ' This counts every line that passed the filters, even one that InSertDataToArr does
            ' not store because its record type is not 02.
            g_lngInpuBG = g_lngInpuBG + 1

            strPCSR01_F_D06 = CCA_Split(strLine, 6)

            If g_strColumn7 = "" Then
                g_strColumn7 = strPCSR01_F_D06
            End If

            '被保険者番号が異なる場合
            If g_strColumn7 <> strPCSR01_F_D06 Then
                ' A change in field 6 closes the current page. The page number goes up, a new
                ' header row is written, and the counter restarts at 1 for this line.
                intNum = intNum + 1
                g_strInputCsv(g_lngInpuNW) = g_strHead & "," & intNum ' (ヘッダー情報 + ページ)　出力
                g_lngInpuNW = g_lngInpuNW + 1

                g_lngInpuBG = 1
                g_strColumn7 = strPCSR01_F_D06
            End If

            '明細行数≧18の場合
            If g_lngInpuBG > 17 Then
                ' A page holds 17 detail rows. The 18th line pushes the counter to 18, opens the
                ' next page and counts there as row 1.
                intNum = intNum + 1
                g_strInputCsv(g_lngInpuNW) = g_strHead & "," & intNum ' (ヘッダー情報 + ページ)　出力
                g_lngInpuNW = g_lngInpuNW + 1
                g_lngInpuBG = 1
            End If
            ' Field 4 is the record type. It is passed to CCA_ChangeLineFirst together with the
            ' whole line, and InSertDataToArr keeps the result only for type 02.
            strPCSR01_F_D01 = CCA_Split(strLine, 4)
            InSertDataToArr(strPCSR01_F_D01, CCA_ChangeLineFirst(strPCSR01_F_D01, strLine))              '明細
        Next

        ' If no line qualified, the array arrives here with every slot empty and intNum still 1.
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCSR01") Then
            g_strInputCsv = Nothing
            FuncPCSR01 = False
            Exit Function
        End If

        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            g_strInputCsv = Nothing
            FuncPCSR01 = False
            Exit Function
        End If 'CCA_AppendCSV								メモリの内容をCSVにする

        '　ログを出力する
        Call PrintLogPage("PCSR01", PCSR01NM, intNum)
        g_lngHCount = g_lngHCount + 1
        ' The output array is released on every exit path: success, failure and error.
        g_strInputCsv = Nothing
        Return True
ERR_:
        g_strInputCsv = Nothing
        ' The message box comes before the error log, so the run waits here until it is dismissed.
        MsgBox("NEL10E9999:" & "例外" & vbCrLf _
               & "Err.Number=" & Err.Number & vbCrLf _
               & "Err.Description=" & Err.Description, vbCritical, "明細書印刷システムエラー")
        PrintLogEndErr("ＣＳＶファイルへインポート処理", "NEL10E9999", Err.Description)
        Return False
    End Function

    '****************************************************************************************
    ' 機能      : 帳票の制御情報を生成する。
    '
    ' 返り値    :  帳票の制御情報
    ' 機能説明  :  帳票の制御情報を生成する。
    '
    ' 備考      :
    '****************************************************************************************
    Private Function GetHeadInfo(ByVal strKOKANSIKIBETU As String, ByVal strNYURYOKUSIKIBETU As String, ByVal strTEKIYO As String) As String
        ' The print date is the era year from CCA_GetWaNendo for the current year, then the month,
        ' 月, the day and 日 作成. Numbers are not padded, so month 3 gives 3 and not 03.
        Dim crSysdat(4) As String
        crSysdat(0) = CCA_GetWaNendo(Year(Now))
        crSysdat(1) = Month(Now)
        crSysdat(2) = "月"
        crSysdat(3) = Day(Now)
        crSysdat(4) = "日 作成"
        Dim strDATE As String
        strDATE = String.Concat(crSysdat) ' システム日付(印刷日)を取得する

        Dim strSQL As String                                     'ＳＱＬ文の編集
        strSQL = ""
        ' strSQL is a comma-separated pair of column names. GetPageInfo gets "02" as its fifth
        ' argument here, where PCSR04 and PCSR05 pass "03".
        strSQL = strSQL & "VALDARIX_02_REPORTNAME,"
        strSQL = strSQL & "VALDARIX_02_XMLFILE"
        Dim strValue As String
        strValue = GetPageInfo(strSQL, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "02", "")       '帳票情報の取得

        ' An empty or Nothing result returns Nothing and leaves PCSR01NM and g_strXmlNm unchanged.
        If IsNothing(strValue) Or strValue = "" Then
            Return Nothing
        End If
        ' The caller depends on these two side effects. Field 0 becomes the report name that
        ' PrintLogPage logs, and field 1 becomes the XML name placed in the XML_ID line.
        PCSR01NM = CCA_EditMojiForCSV_Proc1(CCA_Split(strValue, 0))
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strValue, 1))

        ' The header row is H1, the quoted report name and the quoted date; callers add ",page"
        ' after it.
        Dim strReturn As String = "H1,""" & PCSR01NM & """,""" & CCA_EditMojiForCSV_Proc1(strDATE) & """" 'ヘッダー情報
        Return strReturn
    End Function
    '****************************************************************************************
    ' 機能      : 出力処理を行う
    '
    ' 引数      : strPCSR01_F_D01 - IN -
    '****************************************************************************************
    Private Sub InSertDataToArr(ByVal strPCSR01_F_D01 As String, ByVal strText As String)
        ' Only type 02 lines are stored. Other lines are dropped, but the caller still counts them
        ' toward the page's row limit.
        If strPCSR01_F_D01 = "02" Then
            g_strInputCsv(g_lngInpuNW) = strText
            g_lngInpuNW = g_lngInpuNW + 1
        End If
    End Sub


    ''' <summary>
    ''' Clears all module state. FuncPCSR01 itself resets only the field-6 key and the two counters
    ''' before its loop.
    ''' </summary>
    Public Sub PCSR01InizialinfoP()
        g_strHead = ""                                    'フッダチェック
        g_strColumn7 = ""
        g_strXmlNm = ""                                   'XML名称
        g_strInputCsv = Nothing                                     '置き場　設定
        g_lngInpuNW = 0                                     'nrのカウント宣言
        g_lngInpuBG = 0                                     'nrのカウント宣言
        g_lngHCount = 0                                     '同じページかどうかを判断する。
        PCSR01NM = ""
    End Sub
End Module
