''' <summary>
''' Builds a statement CSV from rows that are already split into fields. Each row becomes a "D1"
''' detail line. When the office number in column 5 changes between consecutive rows, a subtotal
''' line for the previous office is inserted before the new row's line. After the last row, the
''' final office's subtotal and then a grand total are appended. The H1 and H2 headers and the
''' collected lines are passed to CCA_AppendCSV. The module-level arrays hold the state between
''' these steps; they are reset when FuncPCA8A1 starts and erased when it exits.
''' </summary>
Module PCA8A1


    Private g_strHead1 As String
    Private g_strHead2 As String
    ''' <summary>
    ''' Output lines in final order: details, office subtotals and the grand total, without the two
    ''' headers.
    ''' </summary>
    Private g_arr_strInputCsv() As String
    ''' <summary>
    ''' Office number of the group being collected; it is compared with each new row to find group
    ''' boundaries.
    ''' </summary>
    Private g_strOldJigyosyoNo As String
    ''' <summary>
    ''' Rows of the current office only; it is cleared when a new office starts.
    ''' </summary>
    Private g_arr_stuMeisaiData() As MeisaiData
    ''' <summary>
    ''' One subtotal per finished office; InSertMeisaiDataTotalInfo sums these for the grand total.
    ''' </summary>
    Private g_arr_stuJigyosyoData() As JigyosyoData


    ''' <summary>
    ''' Entry point: returns True only when every row is added and the file is appended; any failing
    ''' step erases the shared arrays and returns False. Rows are grouped by consecutive office
    ''' number, so rows of one office must be adjacent or that office gets several subtotals.
    ''' </summary>
    Public Function FuncPCA8A1(ByVal arrCsvFileArray() As Array) As Boolean
        On Error GoTo ERR_TRAP

        g_strHead1 = Nothing
        g_strHead2 = Nothing
        Dim strTodoufukenNo As String = Nothing
        Dim strUketukeYM As String = Nothing
        g_strOldJigyosyoNo = Nothing
        ' ReDim to -1 gives an empty array with UBound -1, so each later UBound+1 append starts at
        ' index 0.
        ReDim g_arr_strInputCsv(-1)
        ReDim g_arr_stuMeisaiData(-1)
        ReDim g_arr_stuJigyosyoData(-1)

        g_strHead1 = GetHeadInfo()
        Dim arr_strLineSplitData() As String = Nothing
        If IsNothing(g_strHead1) Or g_strHead1 = "" Then
            Erase arr_strLineSplitData
            Erase g_arr_stuMeisaiData
            Erase g_arr_stuJigyosyoData
            Erase g_arr_strInputCsv
            Return False
        End If
        ' Each element is treated as a string array of at least 16 fields (indexes 0–15 are read).
        For i As Integer = 0 To UBound(arrCsvFileArray)
            arr_strLineSplitData = arrCsvFileArray(i)
            ' Comparing a String with Nothing is also true for an empty string, so H2 comes from
            ' the first row, using columns 3 and 4, unless that header is empty.
            If g_strHead2 = Nothing Then
                strTodoufukenNo = arr_strLineSplitData(3)
                strUketukeYM = arr_strLineSplitData(4)
                g_strHead2 = GetHeadTwoInfo(strTodoufukenNo, strUketukeYM)
                If IsNothing(g_strHead2) Or g_strHead2 = "" Then
                    Erase arr_strLineSplitData
                    Erase g_arr_stuMeisaiData
                    Erase g_arr_stuJigyosyoData
                    Erase g_arr_strInputCsv
                    Return False
                End If
            End If
            ' A False here means the helper has already shown its own error message.
            If InSertDataToArr(arr_strLineSplitData) = False Then
                Erase arr_strLineSplitData
                Erase g_arr_stuMeisaiData
                Erase g_arr_stuJigyosyoData
                Erase g_arr_strInputCsv
                Return False
            End If
        Next i


        ' This must run before the grand total, because that total sums g_arr_stuJigyosyoData and
        ' the last office's subtotal is only added here.
        If InSertLastMeisaiDataTotalInfo() = False Then
            Erase arr_strLineSplitData
            Erase g_arr_stuMeisaiData
            Erase g_arr_stuJigyosyoData
            Erase g_arr_strInputCsv
            Return False
        End If

        If InSertMeisaiDataTotalInfo() = False Then
            Erase arr_strLineSplitData
            Erase g_arr_stuMeisaiData
            Erase g_arr_stuJigyosyoData
            Erase g_arr_strInputCsv
            Return False
        End If

        If CCA_AppendCSV(g_strHead1, g_strHead2, g_arr_strInputCsv) = False Then
            Erase arr_strLineSplitData
            Erase g_arr_stuMeisaiData
            Erase g_arr_stuJigyosyoData
            Erase g_arr_strInputCsv
            Return False
        End If
        Erase arr_strLineSplitData
        Erase g_arr_stuMeisaiData
        Erase g_arr_stuJigyosyoData
        Erase g_arr_strInputCsv
        Return True

' Reached on any runtime error raised directly in this function; errors inside the helpers are
' handled by their own traps.
ERR_TRAP:
        Erase arr_strLineSplitData
        Erase g_arr_stuMeisaiData
        Erase g_arr_stuJigyosyoData
        Erase g_arr_strInputCsv
        MsgBox("NEL20E9000:例外。" & vbCrLf & _
               "Err.Number=" & Err.Number & vbCrLf & _
               "Err.Description=" & Err.Description, _
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return False
    End Function

    ''' <summary>
    ''' The header is "H1," followed by the current local date as eight digits (yyyyMMdd) and a
    ''' trailing comma.
    ''' </summary>
    Private Function GetHeadInfo() As String

        Dim strHead1 As String = "H1," & Now.ToString("yyyyMMdd") & ","

        Return strHead1
    End Function

    ''' <summary>
    ''' Appends one detail line for a row. If the office number changed, it first appends the
    ''' subtotal of the rows collected so far. The subtotal is computed before the current row is
    ''' added, so it covers only the previous office.
    ''' </summary>
    Private Function InSertDataToArr(ByVal arr_strLineSplitData() As String) As Boolean
        On Error GoTo ERR_TRAP


        Dim stuMeisaiDataTemp As MeisaiData = Nothing

        stuMeisaiDataTemp.strJigyosyoNo = arr_strLineSplitData(5)
        stuMeisaiDataTemp.strSicyosonNo = arr_strLineSplitData(6)
        stuMeisaiDataTemp.strJyukyuSyaNo = arr_strLineSplitData(7)
        stuMeisaiDataTemp.strSimeiKana = arr_strLineSplitData(8)
        stuMeisaiDataTemp.strServiceYM = arr_strLineSplitData(9)
        ' The service type text is looked up from column 10 together with the service month in
        ' column 9. If the lookup gives Nothing or "", the label is a fixed prefix followed by the
        ' raw column-10 code.
        Dim strServiceSyurui As String = CCA_GetValue(arr_strLineSplitData(10), arr_strLineSplitData(9))
        If IsNothing(strServiceSyurui) Or strServiceSyurui = "" Then
            stuMeisaiDataTemp.strServiceSyurui = "サービス種類：" & arr_strLineSplitData(10)
        Else
            stuMeisaiDataTemp.strServiceSyurui = strServiceSyurui
        End If

        ' Column 4 is compared numerically with 201011. For example, "201104" formats column 11
        ' with argument 3, and "201009" uses argument 1.
        If arr_strLineSplitData(4) >= 201011 Then
            stuMeisaiDataTemp.strCfuRitu = CCA_RecordFormat(arr_strLineSplitData(11), 3)
        Else
            stuMeisaiDataTemp.strCfuRitu = CCA_RecordFormat(arr_strLineSplitData(11), 1)
        End If
        stuMeisaiDataTemp.strSohiyoGaku = arr_strLineSplitData(12)
        stuMeisaiDataTemp.strKeteGaku = arr_strLineSplitData(13)
        stuMeisaiDataTemp.strCyoseiGaku = arr_strLineSplitData(14)
        stuMeisaiDataTemp.strSeikyuGaku = arr_strLineSplitData(15)

        ' Twelve fields: D1, office, municipality, recipient, quoted kana name, service month,
        ' service type, rate, then four amounts (columns 12–15 unchanged).
        Dim strMeisaiLine As String = "D1," & stuMeisaiDataTemp.strJigyosyoNo & "," & stuMeisaiDataTemp.strSicyosonNo & "," & _
                                stuMeisaiDataTemp.strJyukyuSyaNo & ",""" & CCA_EditMojiForCSV_Proc1(stuMeisaiDataTemp.strSimeiKana) & """," & _
                                stuMeisaiDataTemp.strServiceYM & "," & CCA_EditMojiForCSV_Proc1(stuMeisaiDataTemp.strServiceSyurui) & "," & _
                                stuMeisaiDataTemp.strCfuRitu & "," & stuMeisaiDataTemp.strSohiyoGaku & "," & _
                                stuMeisaiDataTemp.strKeteGaku & "," & stuMeisaiDataTemp.strCyoseiGaku & "," & _
                                stuMeisaiDataTemp.strSeikyuGaku

        Dim stuJigyosyoDataTemp As JigyosyoData
        Dim strJigyosyoLine As String

        ' On the first row there is no previous office, so the first row defines the first group.
        If g_strOldJigyosyoNo = Nothing Then
            g_strOldJigyosyoNo = stuMeisaiDataTemp.strJigyosyoNo
        End If

        If g_strOldJigyosyoNo = stuMeisaiDataTemp.strJigyosyoNo Then
            ReDim Preserve g_arr_stuMeisaiData(UBound(g_arr_stuMeisaiData) + 1)
            g_arr_stuMeisaiData(UBound(g_arr_stuMeisaiData)) = stuMeisaiDataTemp
        Else
            g_strOldJigyosyoNo = stuMeisaiDataTemp.strJigyosyoNo
            ' A failure here leaves the office number already switched to the new one, but the
            ' function returns False and the run stops anyway.
            If MeisaiDataStatistics(g_arr_stuMeisaiData, stuJigyosyoDataTemp) = False Then
                Return False
            End If
            ReDim Preserve g_arr_stuJigyosyoData(UBound(g_arr_stuJigyosyoData) + 1)
            g_arr_stuJigyosyoData(UBound(g_arr_stuJigyosyoData)) = stuJigyosyoDataTemp
            ' Subtotal line aligned to the detail layout: five empty fields, the label in the
            ' service-type position, the quoted formatted count in the rate position, and the four
            ' summed amounts in the amount positions.
            strJigyosyoLine = "D1,,,,,,事業所計　件数,""" & CCA_RecordFormat(stuJigyosyoDataTemp.strCount, 2) & """," & _
                              stuJigyosyoDataTemp.strSohiyoGaku & "," & stuJigyosyoDataTemp.strKeteGaku & "," & _
                              stuJigyosyoDataTemp.strCyoseiGaku & "," & stuJigyosyoDataTemp.strSeikyuGaku

            ReDim Preserve g_arr_strInputCsv(UBound(g_arr_strInputCsv) + 1)
            g_arr_strInputCsv(UBound(g_arr_strInputCsv)) = strJigyosyoLine

            ' Starts the new group with only the current row.
            ReDim g_arr_stuMeisaiData(-1)
            ReDim Preserve g_arr_stuMeisaiData(UBound(g_arr_stuMeisaiData) + 1)
            g_arr_stuMeisaiData(UBound(g_arr_stuMeisaiData)) = stuMeisaiDataTemp
        End If

        ' The detail line goes after any subtotal just added, so a subtotal always comes before
        ' the first detail line of the next office.
        ReDim Preserve g_arr_strInputCsv(UBound(g_arr_strInputCsv) + 1)
        g_arr_strInputCsv(UBound(g_arr_strInputCsv)) = strMeisaiLine
        Return True

ERR_TRAP:
        MsgBox("NEL20E9000:例外。" & vbCrLf & _
               "Err.Number=" & Err.Number & vbCrLf & _
               "Err.Description=" & Err.Description, _
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return False

    End Function

    ''' <summary>
    ''' Produces "H2,&lt;prefecture field&gt;,&lt;reception month field&gt;" with no trailing comma.
    ''' </summary>
    Private Function GetHeadTwoInfo(ByVal strTodoufukenNo As String, ByVal strUketukeYM As String) As String
        Dim strhead2 As String = "H2," & strTodoufukenNo & "," & strUketukeYM & ""

        Return strhead2
    End Function

    ''' <summary>
    ''' Fills stuJigyosyoData with the office number taken from the first element, the signed count
    ''' from CountNumberStatistics and the four amount sums. Must not get an empty array, because
    ''' element 0 is read.
    ''' </summary>
    Private Function MeisaiDataStatistics(ByVal arr_stuMeisaiData() As MeisaiData, ByRef stuJigyosyoData As JigyosyoData) As Boolean
        On Error GoTo ERR_TRAP


        Dim lngCount As Long = Nothing
        Dim lngSohiyoGaku As Long = Nothing
        Dim lngKeteGaku As Long = Nothing
        Dim lngCyoseiGaku As Long = Nothing
        Dim lngSeikyuGaku As Long = Nothing

        ' The count is not the row count; see CountNumberStatistics for the +1/-1 rule.
        If CountNumberStatistics(arr_stuMeisaiData, lngCount) = False Then
            Return False
        End If

        ' Empty amounts are skipped. A non-numeric amount makes Long.Parse throw, which goes to
        ' the trap and returns False.
        For i As Integer = 0 To UBound(arr_stuMeisaiData)
            If arr_stuMeisaiData(i).strSohiyoGaku <> "" Then
                lngSohiyoGaku += Long.Parse(arr_stuMeisaiData(i).strSohiyoGaku)
            End If
            If arr_stuMeisaiData(i).strKeteGaku <> "" Then
                lngKeteGaku += Long.Parse(arr_stuMeisaiData(i).strKeteGaku)
            End If
            If arr_stuMeisaiData(i).strCyoseiGaku <> "" Then
                lngCyoseiGaku += Long.Parse(arr_stuMeisaiData(i).strCyoseiGaku)
            End If
            If arr_stuMeisaiData(i).strSeikyuGaku <> "" Then
                lngSeikyuGaku += Long.Parse(arr_stuMeisaiData(i).strSeikyuGaku)
            End If
        Next i

        stuJigyosyoData.strJigyosyoNo = arr_stuMeisaiData(0).strJigyosyoNo
        stuJigyosyoData.strCount = lngCount
        stuJigyosyoData.strSohiyoGaku = lngSohiyoGaku
        stuJigyosyoData.strKeteGaku = lngKeteGaku
        stuJigyosyoData.strCyoseiGaku = lngCyoseiGaku
        stuJigyosyoData.strSeikyuGaku = lngSeikyuGaku

        Return True
ERR_TRAP:

        MsgBox("NEL20E9000:例外。" & vbCrLf & _
               "Err.Number=" & Err.Number & vbCrLf & _
               "Err.Description=" & Err.Description, _
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return False
    End Function

    ''' <summary>
    ''' Appends one "合計" line: the sum of the subtotal counts and of each amount over all offices,
    ''' in the same column layout as the subtotals.
    ''' </summary>
    Private Function InSertMeisaiDataTotalInfo() As Boolean
        On Error GoTo ERR_TRAP
        ' An empty subtotal list means no rows were processed, so no total line is written and the
        ' call still succeeds.
        If IsNothing(g_arr_stuJigyosyoData) Or g_arr_stuJigyosyoData.Length = 0 Then
            Return True
        End If
        Dim lngCountHeikei As Long = Nothing
        Dim lngSohiyoGakuHeikei As Long = Nothing
        Dim lngKeteGakuHeikei As Long = Nothing
        Dim lngCyoseiGakuHeikei As Long = Nothing
        Dim lngSeikyuGakuHeikei As Long = Nothing

        For i As Integer = 0 To UBound(g_arr_stuJigyosyoData)
            If g_arr_stuJigyosyoData(i).strCount <> "" Then
                lngCountHeikei += Long.Parse(g_arr_stuJigyosyoData(i).strCount)
            End If
            If g_arr_stuJigyosyoData(i).strSohiyoGaku <> "" Then
                lngSohiyoGakuHeikei += Long.Parse(g_arr_stuJigyosyoData(i).strSohiyoGaku)
            End If
            If g_arr_stuJigyosyoData(i).strKeteGaku <> "" Then
                lngKeteGakuHeikei += Long.Parse(g_arr_stuJigyosyoData(i).strKeteGaku)
            End If
            If g_arr_stuJigyosyoData(i).strCyoseiGaku <> "" Then
                lngCyoseiGakuHeikei += Long.Parse(g_arr_stuJigyosyoData(i).strCyoseiGaku)
            End If
            If g_arr_stuJigyosyoData(i).strSeikyuGaku <> "" Then
                lngSeikyuGakuHeikei += Long.Parse(g_arr_stuJigyosyoData(i).strSeikyuGaku)
            End If
        Next i

        Dim strTotalInfo As String = "D1,,,,,,合計,""" & CCA_RecordFormat(lngCountHeikei.ToString, 2) & """," & lngSohiyoGakuHeikei & "," & lngKeteGakuHeikei & "," & lngCyoseiGakuHeikei & "," & lngSeikyuGakuHeikei

        ReDim Preserve g_arr_strInputCsv(UBound(g_arr_strInputCsv) + 1)
        g_arr_strInputCsv(UBound(g_arr_strInputCsv)) = strTotalInfo
        Return True
ERR_TRAP:

        MsgBox("NEL20E9000:例外。" & vbCrLf & _
               "Err.Number=" & Err.Number & vbCrLf & _
               "Err.Description=" & Err.Description, _
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return False
    End Function

    ''' <summary>
    ''' Closes the final office group, which the row loop never ends because no later row changes
    ''' the office number.
    ''' </summary>
    Private Function InSertLastMeisaiDataTotalInfo() As Boolean
        On Error GoTo ERR_TRAP
        Dim stuJigyosyoDataTemp As JigyosyoData = New JigyosyoData
        Dim strJigyosyoLine As String

        ' With no input rows, no subtotal is produced and True is returned.
        If IsNothing(g_arr_stuMeisaiData) Or g_arr_stuMeisaiData.Length = 0 Then
            Return True
        End If
        If MeisaiDataStatistics(g_arr_stuMeisaiData, stuJigyosyoDataTemp) = False Then
            Return False
        End If
        ' The subtotal is stored for the grand total and also written as a line, just like a group
        ' change inside InSertDataToArr.
        ReDim Preserve g_arr_stuJigyosyoData(UBound(g_arr_stuJigyosyoData) + 1)
        g_arr_stuJigyosyoData(UBound(g_arr_stuJigyosyoData)) = stuJigyosyoDataTemp
        strJigyosyoLine = "D1,,,,,,事業所計　件数,""" & CCA_RecordFormat(stuJigyosyoDataTemp.strCount, 2) & """," & _
                          stuJigyosyoDataTemp.strSohiyoGaku & "," & stuJigyosyoDataTemp.strKeteGaku & "," & _
                          stuJigyosyoDataTemp.strCyoseiGaku & "," & stuJigyosyoDataTemp.strSeikyuGaku

        ReDim Preserve g_arr_strInputCsv(UBound(g_arr_strInputCsv) + 1)
        g_arr_strInputCsv(UBound(g_arr_strInputCsv)) = strJigyosyoLine
        Return True
ERR_TRAP:

        MsgBox("NEL20E9000:例外。" & vbCrLf & _
               "Err.Number=" & Err.Number & vbCrLf & _
               "Err.Description=" & Err.Description, _
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return False
    End Function

    ''' <summary>
    ''' Splits the rows into runs of consecutive rows that share office, municipality, recipient and
    ''' service month. Each run adds +1 if any row has a nonzero column-13 amount and none has a
    ''' nonzero column-14 amount, -1 in the opposite case, and 0 if both or neither occur. Example:
    ''' A(col13=500), A(col14=100), B(col13=300) gives run A 0 and run B +1, so the count is 1.
    ''' </summary>
    Private Function CountNumberStatistics(ByVal arr_stuMeisaiData() As MeisaiData, ByRef intCount As Integer) As Boolean
        On Error GoTo ERR_TRAP
        Dim strJigyosyoNoTemp As String = Nothing '計算用事業所番号
        Dim strSicyosonNoTemp As String = Nothing '計算用市町村番号
        Dim strJyukyuSyaNoTemp As String = Nothing '計算用受給者番号
        Dim strServiceYMTemp As String = Nothing '計算用サービス提供年月
        Dim blnKeteFlg As Boolean = False
        Dim blnCyoseiFlg As Boolean = False

        intCount = 0
        '    計数統計部分処理
        For i As Integer = 0 To UBound(arr_stuMeisaiData)

            ' Only on the first row, when all four keys are still unset, does the current row
            ' become the run key.
            If strJigyosyoNoTemp = Nothing And strSicyosonNoTemp = Nothing And _
                strJyukyuSyaNoTemp = Nothing And strServiceYMTemp = Nothing Then
                strJigyosyoNoTemp = arr_stuMeisaiData(i).strJigyosyoNo
                strSicyosonNoTemp = arr_stuMeisaiData(i).strSicyosonNo
                strJyukyuSyaNoTemp = arr_stuMeisaiData(i).strJyukyuSyaNo
                strServiceYMTemp = arr_stuMeisaiData(i).strServiceYM
            End If


            If strJigyosyoNoTemp = arr_stuMeisaiData(i).strJigyosyoNo And _
                strSicyosonNoTemp = arr_stuMeisaiData(i).strSicyosonNo And _
                strJyukyuSyaNoTemp = arr_stuMeisaiData(i).strJyukyuSyaNo And _
                strServiceYMTemp = arr_stuMeisaiData(i).strServiceYM Then

                ' Only the literal "" and "0" count as zero here; a value such as "00" sets the
                ' flag.
                If arr_stuMeisaiData(i).strKeteGaku <> "" And arr_stuMeisaiData(i).strKeteGaku <> "0" Then
                    blnKeteFlg = True
                End If

                If arr_stuMeisaiData(i).strCyoseiGaku <> "" And arr_stuMeisaiData(i).strCyoseiGaku <> "0" Then
                    blnCyoseiFlg = True
                End If
            Else
                ' The key changed: the finished run is scored before the flags are reset for the
                ' run that starts on this row.
                If blnKeteFlg = True And blnCyoseiFlg = True Then
                    intCount += 0
                Else

                    If blnKeteFlg = True And blnCyoseiFlg = False Then
                        intCount += 1
                    Else

                        If blnKeteFlg = False And blnCyoseiFlg = True Then
                            intCount -= 1
                        Else
                            intCount += 0
                        End If

                    End If
                End If
                ' The current row starts the new run, so its own amounts set the fresh flags at
                ' once.
                strJigyosyoNoTemp = arr_stuMeisaiData(i).strJigyosyoNo
                strSicyosonNoTemp = arr_stuMeisaiData(i).strSicyosonNo
                strJyukyuSyaNoTemp = arr_stuMeisaiData(i).strJyukyuSyaNo
                strServiceYMTemp = arr_stuMeisaiData(i).strServiceYM
                blnKeteFlg = False
                blnCyoseiFlg = False
                If arr_stuMeisaiData(i).strKeteGaku <> "" And arr_stuMeisaiData(i).strKeteGaku <> "0" Then
                    blnKeteFlg = True
                End If

                If arr_stuMeisaiData(i).strCyoseiGaku <> "" And arr_stuMeisaiData(i).strCyoseiGaku <> "0" Then
                    blnCyoseiFlg = True
                End If
            End If
        Next i

        ' Scores the last run, which the loop leaves open; with an empty array no flag is set and
        ' the count stays 0.
        If blnKeteFlg = True And blnCyoseiFlg = True Then
            intCount += 0
        Else

            If blnKeteFlg = True And blnCyoseiFlg = False Then
                intCount += 1
            Else

                If blnKeteFlg = False And blnCyoseiFlg = True Then
                    intCount -= 1
                Else
                    intCount += 0
                End If

            End If
        End If

        Return True
ERR_TRAP:

        MsgBox("NEL20E9000:例外。" & vbCrLf & _
               "Err.Number=" & Err.Number & vbCrLf & _
               "Err.Description=" & Err.Description, _
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return False


    End Function
End Module
