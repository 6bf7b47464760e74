''' <summary>
''' Turns pre-split CSV rows into print records and passes them to NEL40_COMFUNC.CCA_AppendCSV for
''' output. FuncPCE721 walks the rows in order and starts a new PrintData at each row whose fourth
''' field is "01". It gives every row to InSertDataToArr, which keeps the row as the basic record or
''' turns qualifying rows into "D1" detail lines. GetHeadInfo and GetHeadTwoInfo build "H1" and "H2"
''' header lines. Each function catches runtime errors with a message box and returns False or
''' Nothing.
''' </summary>
Module PCE721
    Private arr_stuPrintData() As NEL40_COMFUNC.PrintData
    ''' <summary>
    ''' Each element must be a String array holding one row's fields. Detail rows join the group of
    ''' the latest "01" row before them. Returns True only when every row is stored and the write
    ''' succeeds.
    ''' </summary>
    Public Function FuncPCE721(ByVal arrCsvFileData() As System.Array) As Boolean
        On Error GoTo Err_stuB
        'DataReciever。CSVデータを共通エリアに格納する処理。

        '1.CSV Data を共通エリアCCAPrintDataに格納する処理。
        Dim stuPrintData As New NEL40_COMFUNC.PrintData
        Dim arr_strSplitCsvData() As String
        ' This local hides the module field of the same name. Bound -1 means empty, so the first
        ' ReDim Preserve creates index 0.
        Dim arr_stuPrintData(-1) As NEL40_COMFUNC.PrintData

        For ii As Integer = 0 To UBound(arrCsvFileData)

            arr_strSplitCsvData = arrCsvFileData(ii)

            '請求基ほん情報
            If arr_strSplitCsvData(3) = "01" Then
                ' The first "01" row finds no basic record and pushes nothing. Later "01" rows
                ' close the group built so far, so rows 01, D, 01, D give two records: one pushed
                ' here and one after the loop.
                If Not IsNothing(stuPrintData.arr_strKiHonRecord) Then
                    '配列を再定義、ﾃﾞｰﾀを格納。処理はここ。
                    ReDim Preserve arr_stuPrintData(UBound(arr_stuPrintData) + 1)
                    arr_stuPrintData(UBound(arr_stuPrintData)) = stuPrintData
                End If
                stuPrintData = New NEL40_COMFUNC.PrintData
            End If

            'ﾃﾞｰﾀを格納
            If Not InSertDataToArr(stuPrintData, arr_strSplitCsvData) Then
                arr_strSplitCsvData = Nothing
                arr_stuPrintData = Nothing
                Return False
            End If
        Next


        '配列を再定義、ﾃﾞｰﾀを格納。処理はここ。
        ReDim Preserve arr_stuPrintData(UBound(arr_stuPrintData) + 1)
        arr_stuPrintData(UBound(arr_stuPrintData)) = stuPrintData


        'ここでCSVに書き出す。処理はここ。
        If Not NEL40_COMFUNC.CCA_AppendCSV(arr_stuPrintData) Then
            arr_strSplitCsvData = Nothing
            arr_stuPrintData = Nothing
            Return False
        End If
        arr_strSplitCsvData = Nothing
        arr_stuPrintData = Nothing
        Return True
' Any runtime error comes here, such as a row too short for the field 3 check.
Err_stuB:
        arr_strSplitCsvData = Nothing
        arr_stuPrintData = Nothing
        MsgBox("NEL40E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & _
       "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return False
    End Function

    '============================================================================================================================
    '		1  見出し情報出力関数
    '           機能   ：１行目を出力する
    '============================================================================================================================
    Public Function GetHeadInfo(ByVal strDataSbt As String) As String
        ' Any code other than "E72" or "E73" gives an empty string. The date is today's date as
        ' eight digits.
        On Error GoTo Err_stuB
        Dim strDataHead1 As String = ""
        If strDataSbt = "E72" Then
            strDataHead1 = "H1,一次審査済介護給付費・訓練等給付費等請求書情報 ," & Now.ToString("yyyyMMdd") & ","
        ElseIf strDataSbt = "E73" Then
            strDataHead1 = "H1,一次審査済特例介護給付費・特例訓練等給付費請求書情報 ," & Now.ToString("yyyyMMdd") & ","
        End If
        Return strDataHead1
Err_stuB:
        MsgBox("NEL40E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & _
   "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return vbNullString
    End Function

    Private Function InSertDataToArr(ByRef stuPrintData As NEL40_COMFUNC.PrintData, _
                                     ByVal arr_strLineSplitData() As String) As Boolean
        On Error GoTo Err_stuB
        If arr_strLineSplitData(3) = "01" Then

            stuPrintData.arr_strKiHonRecord = arr_strLineSplitData
        Else
            '種類別計画費サービス内容のﾃﾞｰﾀを格納
            If arr_strLineSplitData(7) = "3" Then
                Dim stuMeisaiData As New NEL40_COMFUNC.MeisaiData
                stuMeisaiData.strServiceYM = arr_strLineSplitData(4)
                stuMeisaiData.strServiceCode = arr_strLineSplitData(8)
                stuMeisaiData.strKenSuu = arr_strLineSplitData(9)
                stuMeisaiData.strHiyoGoukei = arr_strLineSplitData(11)
                stuMeisaiData.strKyufuGaku = arr_strLineSplitData(12)
                '2019/10/31 ローカルサービスも、サービス名を取得しない
                If arr_strLineSplitData(8) = "01" Or _
                   arr_strLineSplitData(8) = "02" Or _
                   arr_strLineSplitData(8) = "03" Or _
                   arr_strLineSplitData(8) = "04" Or _
                   arr_strLineSplitData(8) = "05" Then

                    '居宅の場合は、空文字をセットする
                    stuMeisaiData.strServiceSyurui = ""
                Else

                    ' The lookup uses the service code and the year-month from field 4. An empty
                    ' or Nothing result falls back to a label holding the raw code.
                    Dim strServiceSyurui As String = NEL40_COMFUNC.CCA_GetValue(arr_strLineSplitData(8), arr_strLineSplitData(4))
                    If IsNothing(strServiceSyurui) _
                    Or strServiceSyurui = "" Then
                        '抽出結果がNothingで場合：サービス種類コードそのまま表示
                        stuMeisaiData.strServiceSyurui = "サービス種類：" & _
                                                        arr_strLineSplitData(8)
                    Else
                        'その他：サービス種類名称を表示
                        stuMeisaiData.strServiceSyurui = strServiceSyurui
                    End If
                End If

                ' For example, fields 8 "11", 9 "2", 11 "1000" and 12 "900" give
                ' "D1,11,<name>,2,1000,900". Only the name is edited for CSV.
                Dim strSyuGuuKaiZenData As String = "D1," & stuMeisaiData.strServiceCode & "," & NEL40_COMFUNC.CCA_EditMojiForCSV_Proc1(stuMeisaiData.strServiceSyurui) & _
                                                    "," & stuMeisaiData.strKenSuu & "," & stuMeisaiData.strHiyoGoukei & "," & stuMeisaiData.strKyufuGaku
                ' The detail array is Nothing in a new PrintData. The first line creates index 0,
                ' and later lines grow it by one in row order.
                If IsNothing(stuPrintData.arr_stuSyuGuuKaiZenData) Then
                    ReDim Preserve stuPrintData.arr_stuSyuGuuKaiZenData(0)
                    stuPrintData.arr_stuSyuGuuKaiZenData(0) = strSyuGuuKaiZenData
                Else
                    ReDim Preserve stuPrintData.arr_stuSyuGuuKaiZenData(UBound(stuPrintData.arr_stuSyuGuuKaiZenData) + 1)
                    stuPrintData.arr_stuSyuGuuKaiZenData(UBound(stuPrintData.arr_stuSyuGuuKaiZenData)) = strSyuGuuKaiZenData
                End If
            End If
        End If
        Return True
Err_stuB:
        MsgBox("NEL40E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & _
   "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return False
    End Function

    ''' <summary>
    ''' Reads up to index 26, so at least 27 fields are needed. Fields 5 and 4 are written in
    ''' swapped order.
    ''' </summary>
    Public Function GetHeadTwoInfo(ByVal arr_strKiHonRecord() As String) As String
        On Error GoTo Err_stuB
        Dim strDataHead As String
        strDataHead = "H2," & arr_strKiHonRecord(5) & "," & arr_strKiHonRecord(4) & "," & _
                      arr_strKiHonRecord(6) & "," & arr_strKiHonRecord(7) & "," & _
                      arr_strKiHonRecord(25) & ","

        ' Codes 1, 2, 3 and 6 become labels. Any other value is appended as is, so "4" gives a
        ' line ending ",4".
        If arr_strKiHonRecord(26) = "1" Then
            strDataHead = strDataHead & "正常"
        ElseIf arr_strKiHonRecord(26) = "2" Then
            strDataHead = strDataHead & "警告"
        ElseIf arr_strKiHonRecord(26) = "3" Then
            strDataHead = strDataHead & "返戻"
        ElseIf arr_strKiHonRecord(26) = "6" Then
            strDataHead = strDataHead & "警告（重度）"
        Else
            strDataHead = strDataHead & arr_strKiHonRecord(26)
        End If
        Return strDataHead
Err_stuB:
        MsgBox("NEL40E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & _
       "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return vbNullString
    End Function
End Module
