''' <summary>
''' Reads the input lines and keeps only those that start with 2, have E751 in field 2 and have J312
''' or J321 in field 3. From them it builds one output list of an XML_ID line, page header rows and
''' type 03 detail lines, and passes it to CCA_RecordChanage and CCA_AppendCSV. A page is keyed on
''' fields 3, 5, 6, 7, 8 and 14, stored in the g_strColum fields. A change in any of them opens a
''' new page; a change in field 3 also fetches a fresh header and restarts numbering at 1.
''' GetHeadInfo returns the header text and sets the report name and XML name fields that FuncPCSR05
''' reads, and page counts are logged per field-3 group.
''' </summary>
Module PCSR05

    Const E751 = "E751"                                            '国民健康保険
    Const J312 = "J312"                                            '国民健康保険養育給付
    Const J321 = "J321"                                            '国民健康保険未就学
    Dim g_strHead As String                                 'ヘッダー
    Dim g_strColum3 As String
    Dim g_strColum5 As String
    Dim g_strColum6 As String
    Dim g_strColum7 As String
    Dim g_strColum8 As String
    Dim g_strColum14 As String
    Dim g_strXmlNm As String                                'XML名称
    Dim g_strInputCsv() As String
    Dim g_lngInpuNW As Integer
    Dim g_lngInpuBG As Integer
    Dim g_lngHCount As Integer
    Dim PCSR05NM As String                          'ページ名

    '****************************************************************************************
    ' 機能      : PCSR05帳票の調整
    '
    ' 返り値:    True  : 成功      False : 失敗
    '
    ' 機能説明  : PCSR05帳票の調整する
    '
    ' 備考      :
    '
    ' 別途付献　: すべてのライン
    '****************************************************************************************
    Public Function FuncPCSR05(ByVal arr() As String, ByVal strArrMax As String) As Boolean
        ' From here any runtime error goes to ERR_, which releases the array, shows a message box,
        ' logs and returns False. This covers too few parts in strArrMax and a write beyond the
        ' last slot.
        On Error GoTo ERR_ 'ERRの場合
        g_strColum3 = ""
        g_strColum5 = ""
        g_strColum6 = ""
        g_strColum7 = ""
        g_strColum8 = ""
        g_strColum14 = ""
        g_lngInpuNW = 0
        g_lngInpuBG = 0
        Const strCSV As String = "XML_ID=""PCSR05"" XML_File="     'ヘッダー　設定
        Dim intNum As Integer
        intNum = 1
        g_lngHCount = 1
        Dim strArr() As String = Split(strArrMax, ",")
        ' The bound is the third comma-separated number in strArrMax, doubled, and ReDim adds one
        ' slot. Example: "a,b,25" gives bound 50, so slots 0 to 50. A non-numeric part gives Val 0
        ' and one slot.
        Dim lngArrMax As Integer = CInt(Val(strArr(2))) * 2
        ReDim g_strInputCsv(lngArrMax)

        Dim strLine As String                                     'データを取得する
        Dim strPCSR05_F_D01 As String                  'HEADER　タイプ
        Dim strData_F_D00 As String
        Dim strPCSR05_F_D04 As String                              '項目No4
        Dim strPCSR05_F_D05 As String                              '項目No5
        Dim strPCSR05_F_D06 As String                              '項目No6
        Dim strPCSR05_F_D07 As String                              '項目No7

        Dim strPCSR05_F_D014 As String                              '項目No14

        Dim i As Integer ' 出力用変数
        For i = 0 To UBound(arr)
            ' A line goes further only if its first character is 2; a line that starts with a
            ' space is skipped, because LTrim leaves nothing.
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
            ' The E751 test already passed above, so this only requires field 3 to be J312 or
            ' J321.
            If strData_F_D00 = E751 And (strS_F_D10 <> J312 And strS_F_D10 <> J321) Then
                Continue For
            End If
            ' All key fields are read up front because field 5 is also needed as GetHeadInfo's
            ' third key when the header is fetched.
            strPCSR05_F_D04 = CCA_Split(strLine, 5)                          '項目No5
            strPCSR05_F_D05 = CCA_Split(strLine, 6)                       '項目No6
            strPCSR05_F_D06 = CCA_Split(strLine, 7)                       '項目No7
            strPCSR05_F_D07 = CCA_Split(strLine, 8)                       '項目No8

            strPCSR05_F_D014 = CCA_Split(strLine, 14)                       '項目No14

            'ヘッダー情報の取得
            If g_lngInpuNW = 0 Then
                ' This call must come before the XML_ID line because it sets g_strXmlNm. If it
                ' returns Nothing, the XML_ID line is still written, and the array is then
                ' dropped.
                g_strHead = GetHeadInfo(strData_F_D00, strS_F_D10, strPCSR05_F_D04)       ' 帳票の制御情報を取得する

                g_strInputCsv(g_lngInpuNW) = strCSV & """" & g_strXmlNm & """"      'ページ情報出力
                g_lngInpuNW = g_lngInpuNW + 1

                'ヘッダー情報が存在されない場合にエラー
                If IsNothing(g_strHead) Or g_strHead = "" Then
                    g_strInputCsv = Nothing
                    Return False
                End If

                ' Slot 1 holds the header of page 1.
                g_strInputCsv(g_lngInpuNW) = g_strHead & "," & intNum ' (ヘッダー情報 + ページ)　出力
                g_lngInpuNW = g_lngInpuNW + 1
            End If

            ' Every filtered line is counted toward the page limit, even one whose type is not 03
            ' and is therefore not stored.
            g_lngInpuBG = g_lngInpuBG + 1 '明細行数　カウント

            ' These blocks seed any empty key from the current line before the comparison, so the
            ' first line never opens a page. A key that was empty takes the new value here too, so
            ' a change from empty to non-empty is not seen as a change.
            If g_strColum3 = "" Then
                g_strColum3 = strS_F_D10
            End If         ' 業務を取得する
            If g_strColum5 = "" Then
                g_strColum5 = strPCSR05_F_D04
            End If         '業務を取得する
            If g_strColum6 = "" Then
                g_strColum6 = strPCSR05_F_D05
            End If         ' 業務を取得する
            If g_strColum7 = "" Then
                g_strColum7 = strPCSR05_F_D06
            End If         '業務を取得する
            If g_strColum8 = "" Then
                g_strColum8 = strPCSR05_F_D07
            End If         '業務を取得する
            If g_strColum14 = "" Then
                g_strColum14 = strPCSR05_F_D014
            End If         '業務を取得する

            ' 業務が異なる場合
            If g_strColum3 <> strS_F_D10 _
                        Or g_strColum5 <> strPCSR05_F_D04 _
                        Or g_strColum6 <> strPCSR05_F_D05 _
                        Or g_strColum7 <> strPCSR05_F_D06 _
                        Or g_strColum8 <> strPCSR05_F_D07 _
                        Or g_strColum14 <> strPCSR05_F_D014 Then
                ' If field 3 changed, the page count of the finished group is logged, the header
                ' is fetched for the new value and numbering restarts at 1. Any other key change
                ' just moves to the next page number. Example: three pages under J312, then a J321
                ' line logs 3 and writes a header with page 1.
                If g_strColum3 <> strS_F_D10 Then
                    Call PrintLogPage("PCSR05", PCSR05NM, intNum)
                    ' 帳票の制御情報を取得する
                    g_strHead = GetHeadInfo(strData_F_D00, strS_F_D10, strPCSR05_F_D04)
                    If IsNothing(g_strHead) Or g_strHead = "" Then
                        g_strInputCsv = Nothing
                        Return False
                    End If
                    ' The refetch also replaces PCSR05NM and g_strXmlNm, while slot 0 keeps the
                    ' XML_ID line written for the first line.
                    intNum = 1
                Else
                    intNum = intNum + 1
                End If
                ' All six keys are stored so that the next line is compared against this one.
                g_strColum3 = strS_F_D10
                g_strColum5 = strPCSR05_F_D04
                g_strColum6 = strPCSR05_F_D05
                g_strColum7 = strPCSR05_F_D06
                g_strColum8 = strPCSR05_F_D07
                g_strColum14 = strPCSR05_F_D014
                g_strInputCsv(g_lngInpuNW) = g_strHead & "," & intNum ' (ヘッダー情報 + ページ)　出力
                g_lngInpuNW = g_lngInpuNW + 1
                ' The line that opened the page is its row 1, so the row-limit check below cannot
                ' also fire for it.
                g_lngInpuBG = 1

            End If

            '明細行数≧32の場合
            If g_lngInpuBG > 31 Then
                ' A page holds 31 detail rows. The 32nd line since the last page start makes the
                ' counter 32 and opens the next page, where it counts as row 1.
                intNum = intNum + 1
                g_strInputCsv(g_lngInpuNW) = g_strHead & "," & intNum ' (ヘッダー情報 + ページ)　出力
                g_lngInpuNW = g_lngInpuNW + 1
                g_lngInpuBG = 1 '明細行数　クリア
            End If

            ' Field 4 is the record type. It goes to CCA_ChangeLineFirst with the whole line, and
            ' InSertDataToArr keeps the result only for type 03.
            strPCSR05_F_D01 = CCA_Split(strLine, 4)
            InSertDataToArr(strPCSR05_F_D01, CCA_ChangeLineFirst(strPCSR05_F_D01, strLine))

        Next i

        ' If no line qualified, the array arrives here with every slot empty and intNum still 1.
        If Not CCA_RecordChanage(g_strInputCsv, 0, "PCSR05") Then
            g_strInputCsv = Nothing
            Return False
        End If

        If Not CCA_AppendCSV(g_strInputCsv, 0) Then
            g_strInputCsv = Nothing
            Return False
        End If 'CCA_AppendCSV								メモリの内容をCSVにする

        ' This logs only the last field-3 group; earlier groups were logged when field 3 changed.
        Call PrintLogPage("PCSR05", PCSR05NM, intNum)
        g_lngHCount = g_lngHCount + 1
        g_strInputCsv = Nothing                               '出力配列　メモリ解放
        Return True
ERR_:
        g_strInputCsv = Nothing                               '出力配列　メモリ解放
        ' The message box comes before the error log, so the run waits until it is dismissed.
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
        ' The date text is the era year from CCA_GetWaNendo for the current year, then the month,
        ' 月, the day and 日 作成. There is no zero padding, so day 5 gives 5 and not 05.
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
        strSQL = strSQL & "VALDARIX_02_REPORTNAME,"
        ' The two column names are joined with a comma and passed to GetPageInfo together with
        ' "03" as its fifth argument.
        strSQL = strSQL & "VALDARIX_02_XMLFILE"
        Dim strValue As String
        strValue = GetPageInfo(strSQL, strKOKANSIKIBETU, strNYURYOKUSIKIBETU, strTEKIYO, "03", "")       '帳票情報の取得

        ' An empty or Nothing result returns Nothing and leaves PCSR05NM and g_strXmlNm as they
        ' were.
        If IsNothing(strValue) Or strValue = "" Then
            Return Nothing
        End If
        ' Field 0 becomes the report name for the header and PrintLogPage, and field 1 becomes the
        ' XML name the caller quotes into slot 0.
        PCSR05NM = CCA_EditMojiForCSV_Proc1(CCA_Split(strValue, 0))
        g_strXmlNm = CCA_EditMojiForCSV_Proc1(CCA_Split(strValue, 1))

        ' The header row is H1, the quoted report name and the quoted date; the caller adds
        ' ",page".
        Dim strReturn As String = "H1,""" & PCSR05NM & """,""" & CCA_EditMojiForCSV_Proc1(strDATE) & """" 'ヘッダー情報
        Return strReturn
    End Function
    '****************************************************************************************
    ' 機能      : 出力処理を行う
    '
    ' 引数      : strPCSR05_F_D01 - IN -
    '****************************************************************************************
    Private Sub InSertDataToArr(ByVal strPCSR05_F_D01 As String, ByVal strText As String)
        ' Only type 03 lines are stored, each in the next free slot of g_strInputCsv.
        If strPCSR05_F_D01 = "03" Then
            g_strInputCsv(g_lngInpuNW) = strText
            g_lngInpuNW = g_lngInpuNW + 1
        End If
    End Sub


    ''' <summary>
    ''' Resets the header, the names, the counters and only the field-3 and field-6 keys. FuncPCSR05
    ''' clears all six keys itself when it starts.
    ''' </summary>
    Public Sub PCSR05InizialinfoP()
        g_strHead = ""                                    'フッダチェック
        g_strColum6 = ""
        g_strColum3 = ""
        g_strXmlNm = ""                                    'XML名称
        g_strInputCsv = Nothing                                     '置き場　設定
        g_lngInpuNW = 0                                     'nrのカウント宣言
        g_lngInpuBG = 0                                     'nrのカウント宣言
        g_lngHCount = 0                                     '同じページかどうかを判断する。
        PCSR05NM = ""
    End Sub
End Module
