' Groups split CSV records into per-statement PrintData units and builds the two header lines of
' the print CSV. FuncPCB721 walks the records in order. A record whose field 3 is "01" is a basic
' record that starts a new unit. InSertDataToArr files every other record into one of the current
' unit's three detail arrays. The finished array goes to CCA_AppendCSV, while GetHeadInfo and
' GetHeadTwoInfo produce the H1 and H2 lines, the latter from a unit's basic record.
Option Strict Off
Option Explicit On
Module PCB721

    ''' <summary>
    ''' Each element of arrCsvFileData is read as a string array with at least four fields. Returns
    ''' False when InSertDataToArr or CCA_AppendCSV fails or any runtime error occurs.
    ''' </summary>
    Public Function FuncPCB721(ByVal arrCsvFileData As Array()) As Boolean
        On Error GoTo PCB712_ERR

        'ＣＳＶデータを1レコード取得

        'それぞれのレコードの内容をチェック

        '１レコード内のデータを決められた構造体配列に格納

        '1レコードで起票データの取込終了！（起票1レコード＋関連サービス行レコード文を構造体に格納）

        Dim stuPrintData As New PrintData
        Dim arr_strLineSplitData() As String
        Dim arr_stuPrintData(-1) As PrintData
        Dim lng_cnt As Integer

        For lng_cnt = 0 To UBound(arrCsvFileData)

            '１レコード分のデータをコピー
            arr_strLineSplitData = arrCsvFileData(lng_cnt)

            ' Trace for the records 01, detail, detail, 01, detail: the first 01 finds no basic
            ' record yet, so nothing is stored. The second 01 stores the first unit at index 0,
            ' and the loop's end adds the last unit at index 1. Detail records before the first 01
            ' fall into a unit without a basic record and are dropped when that 01 resets it.
            If arr_strLineSplitData(3) = "01" Then
                If Not IsNothing(stuPrintData.arr_strKiHonRecord) Then

                    ReDim Preserve arr_stuPrintData(UBound(arr_stuPrintData) + 1)
                    arr_stuPrintData(UBound(arr_stuPrintData)) = stuPrintData

                End If

                ' Clears the unit so the basic record inserted next starts with empty detail
                ' arrays.
                stuPrintData = Nothing
            End If

            '起票データを配列に格納
            If InSertDataToArr(stuPrintData, arr_strLineSplitData) = False Then
                arr_strLineSplitData = Nothing
                arr_stuPrintData = Nothing
                Return False
            End If
        Next

        '最終項目の追加
        '１レコード分のデータを
        ReDim Preserve arr_stuPrintData(UBound(arr_stuPrintData) + 1)
        ' The last unit has no following 01 to flush it, so it is added here unconditionally. With
        ' no input records at all, this adds one empty unit.
        arr_stuPrintData(UBound(arr_stuPrintData)) = stuPrintData

        If CCA_AppendCSV(arr_stuPrintData) = False Then
            arr_strLineSplitData = Nothing
            arr_stuPrintData = Nothing
            Return False
        End If


        arr_strLineSplitData = Nothing
        arr_stuPrintData = Nothing

        Return True

PCB712_ERR:
        arr_strLineSplitData = Nothing
        arr_stuPrintData = Nothing

        MsgBox("NEL30E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number _
               & vbCrLf & "Err.Description=" & Err.Description _
               , vbCritical, "明細書印刷システムエラー")
        Return False

    End Function

    Function GetHeadInfo() As String

        '１レコード目のタイトル行を作成
        Dim strFileLine As String
        ' Produces H1, then the current local date as eight digits, then a trailing comma.
        strFileLine = "H1," & Now.ToString("yyyyMMdd") & ","

        Return strFileLine

    End Function

    ''' <summary>
    ''' Fields 8 and 4 key the service-type lookup, and fields 9 onward carry the amounts. A row
    ''' whose field 7 is not 1, 2 or 3 is ignored and still returns True. Too few fields raise an
    ''' index error, which shows the dialog and returns False.
    ''' </summary>
    Private Function InSertDataToArr(ByRef stuPrintData As PrintData, ByVal arr_strLineSplitData() As String) As Boolean

        On Error GoTo CHECK_ERR

        Dim strServiceSyurui As String

        If arr_strLineSplitData(3) = "01" Then
            '基本情報を登録
            stuPrintData.arr_strKiHonRecord = arr_strLineSplitData

        Else
            Dim stuMeisaiData As MeisaiData

            ' Kind 1 copies all seven amount fields 9 to 15. Kinds 2 and 3 copy only 9, 11 and 12
            ' and blank the rest.
            If arr_strLineSplitData(7) = "1" Then
                '支給量データの場合
                stuMeisaiData.strServiceCode = arr_strLineSplitData(8)
                'サービス項目を取得する
                strServiceSyurui = CCA_GetValue(arr_strLineSplitData(8), arr_strLineSplitData(4))
                ' An unmatched code falls back to a visible label, e.g. code 11 becomes サービス種類：11.
                If IsNothing(strServiceSyurui) Or strServiceSyurui = "" Then
                    '該当データが無い場合未定義とする
                    stuMeisaiData.strServiceSyurui = "サービス種類：" & arr_strLineSplitData(8)
                Else
                    stuMeisaiData.strServiceSyurui = strServiceSyurui
                End If

                stuMeisaiData.strKenSuu = arr_strLineSplitData(9)
                stuMeisaiData.strTanISuu = arr_strLineSplitData(10)
                stuMeisaiData.strHiYouGouKei = arr_strLineSplitData(11)
                stuMeisaiData.strKyuuFuHi = arr_strLineSplitData(12)
                stuMeisaiData.strTaiSaKuHi = arr_strLineSplitData(13)
                stuMeisaiData.strFuTanKuGaku = arr_strLineSplitData(14)
                stuMeisaiData.strJoSeiGaku = arr_strLineSplitData(15)

                ' A Nothing array gets its first element through ReDim Preserve (0). Otherwise it
                ' grows by one, so rows keep their file order.
                If IsNothing(stuPrintData.arr_stuShiSeTuData) Then
                    ReDim Preserve stuPrintData.arr_stuShiSeTuData(0)
                    stuPrintData.arr_stuShiSeTuData(0) = stuMeisaiData


                Else
                    ReDim Preserve stuPrintData.arr_stuShiSeTuData(UBound(stuPrintData.arr_stuShiSeTuData) + 1)
                    stuPrintData.arr_stuShiSeTuData(UBound(stuPrintData.arr_stuShiSeTuData)) = stuMeisaiData


                End If

            ElseIf arr_strLineSplitData(7) = "2" Then
                '滞在費
                stuMeisaiData.strServiceCode = arr_strLineSplitData(8)
                'サービス項目を取得する
                strServiceSyurui = CCA_GetValue(arr_strLineSplitData(8), arr_strLineSplitData(4))
                If IsNothing(strServiceSyurui) Or strServiceSyurui = "" Then
                    '該当データが無い場合未定義とする
                    stuMeisaiData.strServiceSyurui = "サービス種類：" & arr_strLineSplitData(8)
                Else
                    stuMeisaiData.strServiceSyurui = strServiceSyurui
                End If

                stuMeisaiData.strKenSuu = arr_strLineSplitData(9)
                stuMeisaiData.strTanISuu = ""
                stuMeisaiData.strHiYouGouKei = arr_strLineSplitData(11)
                stuMeisaiData.strKyuuFuHi = arr_strLineSplitData(12)
                stuMeisaiData.strTaiSaKuHi = ""
                stuMeisaiData.strFuTanKuGaku = ""
                stuMeisaiData.strJoSeiGaku = ""

                If IsNothing(stuPrintData.arr_stuShiKuHiData) Then
                    ReDim Preserve stuPrintData.arr_stuShiKuHiData(0)
                    stuPrintData.arr_stuShiKuHiData(0) = stuMeisaiData


                Else
                    ReDim Preserve stuPrintData.arr_stuShiKuHiData(UBound(stuPrintData.arr_stuShiKuHiData) + 1)
                    stuPrintData.arr_stuShiKuHiData(UBound(stuPrintData.arr_stuShiKuHiData)) = stuMeisaiData

                End If

            ElseIf arr_strLineSplitData(7) = "3" Then
                '種別変更前単位数
                stuMeisaiData.strServiceCode = arr_strLineSplitData(8)
                'サービス項目を取得する
                strServiceSyurui = CCA_GetValue(arr_strLineSplitData(8), arr_strLineSplitData(4))
                If IsNothing(strServiceSyurui) Or strServiceSyurui = "" Then
                    '該当データが無い場合未定義とする
                    stuMeisaiData.strServiceSyurui = "サービス種類：" & arr_strLineSplitData(8)
                Else
                    stuMeisaiData.strServiceSyurui = strServiceSyurui
                End If

                stuMeisaiData.strKenSuu = arr_strLineSplitData(9)
                stuMeisaiData.strTanISuu = ""
                stuMeisaiData.strHiYouGouKei = arr_strLineSplitData(11)
                stuMeisaiData.strKyuuFuHi = arr_strLineSplitData(12)
                stuMeisaiData.strTaiSaKuHi = ""
                stuMeisaiData.strFuTanKuGaku = ""
                stuMeisaiData.strJoSeiGaku = ""

                If IsNothing(stuPrintData.arr_stuSyuGuuKaiZenData) Then
                    ReDim Preserve stuPrintData.arr_stuSyuGuuKaiZenData(0)
                    stuPrintData.arr_stuSyuGuuKaiZenData(0) = stuMeisaiData


                Else
                    ReDim Preserve stuPrintData.arr_stuSyuGuuKaiZenData(UBound(stuPrintData.arr_stuSyuGuuKaiZenData) + 1)
                    stuPrintData.arr_stuSyuGuuKaiZenData(UBound(stuPrintData.arr_stuSyuGuuKaiZenData)) = stuMeisaiData

                End If

            End If


        End If
        Return True

CHECK_ERR:
        MsgBox("NEL30E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number _
               & vbCrLf & "Err.Description=" & Err.Description _
               , vbCritical, "明細書印刷システムエラー")
        Return False

    End Function

    Public Function GetHeadTwoInfo(ByVal arr_strKiHonRecord() As String) As String
        On Error GoTo GET_HEADTWO_ERR

        ' The line holds H2, then fields 5, 4, 6, 7 and 25 of the basic record in that order, each
        ' followed by a comma, then the status text.
        Dim strFileLine As String

        '２レコード目のタイトル行を作成

        strFileLine = "H2," & arr_strKiHonRecord(5) & "," & arr_strKiHonRecord(4) & "," & arr_strKiHonRecord(6) _
            & "," & arr_strKiHonRecord(7) & "," & arr_strKiHonRecord(25) & ","

        ' Field 26 status codes 1, 2, 3 and 6 are spelled out, and any other value is copied as
        ' is. For example, 3 ends the line with 返戻.
        If arr_strKiHonRecord(26) = "1" Then
            strFileLine = strFileLine & "正常"

        ElseIf arr_strKiHonRecord(26) = "2" Then
            strFileLine = strFileLine & "警告"

        ElseIf arr_strKiHonRecord(26) = "3" Then
            strFileLine = strFileLine & "返戻"

        ElseIf arr_strKiHonRecord(26) = "6" Then 'ソフトリリース後改正対応 2013.4.2
            strFileLine = strFileLine & "警告（重度）"

        Else
            strFileLine = strFileLine & arr_strKiHonRecord(26)
        End If


        Return strFileLine

GET_HEADTWO_ERR:
        MsgBox("NEL30E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number _
               & vbCrLf & "Err.Description=" & Err.Description _
               , vbCritical, "明細書印刷システムエラー")
        ' Nothing tells the caller the line could not be built.
        GetHeadTwoInfo = Nothing
        Exit Function

    End Function

End Module
