Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' B72 請求書の印刷。NAC41 がデータファイルを渡し、0（正常）か -1（異常）を受け取る。
''' </summary>
Public Class NEL30_CLASS

    ''' <summary>
    ''' 明細書印刷メイン処理：内容データ（レコード種別"2"）を読み、PCB721 で印刷用中間CSVを作り、テンプレートと共に印刷する
    ''' </summary>
    Public Function PrintCsv(ByVal strCsvFilePath As String,
                             ByVal lngPrintMode As Integer,
                             ByVal strPrintName As Object) As Integer

        ' Starts as an empty array (upper bound -1), so each accepted line can grow it by one with
        ' ReDim Preserve; every element is the String array of one line's fields.
        Dim arrCsvData(-1) As Array
        Dim objStreamReader As StreamReader = Nothing
        Dim strOneLine As String
        Dim intErrCode As Integer
        Dim strErrMsg As String = ""

        ' Any runtime error below, including one from the reader or from FuncPCB721, jumps to
        ' ERR_PrintCsv, which closes the reader if it was opened and returns -1.
        On Error GoTo ERR_PrintCsv

        If Not File.Exists(strCsvFilePath) Then
            MsgBox("NEL30E0001:指定したCSVファイル「" & strCsvFilePath & "」が存在しません。", vbCritical, "明細書印刷システムエラー")
            Return -1
        End If

        '前回の印刷用中間ファイルを削除
        If File.Exists(Application.StartupPath & NEL30_CSV_FILE) Then
            ' The intermediate file must start empty because CCA_AppendCSV opens it in append
            ' mode; a leftover file would be printed again together with the new data.
            File.Delete(Application.StartupPath & NEL30_CSV_FILE)
        End If

        'DB接続とコード変換情報の取得
        If NEL30_DATABASE.OpenDB("", "", "") = False Then
            Return -1
        End If
        If NEL30_COMFUNC.CCA_CodeChange_Information() = False Then
            NEL30_DATABASE.CloseDB()
            Return -1
        End If
        NEL30_DATABASE.CloseDB()

        '内容データを項目に分けて格納
        objStreamReader = New StreamReader(strCsvFilePath, System.Text.Encoding.Default)
        Do While objStreamReader.Peek() >= 0
            strOneLine = objStreamReader.ReadLine()
            ' The first field is compared before quotes are removed, so a line that begins "2",...
            ' is skipped; e.g. 2,"A" is kept and stored as the fields 2 and A.
            If Split(strOneLine, ",")(0) = "2" Then
                ReDim Preserve arrCsvData(UBound(arrCsvData) + 1)
                arrCsvData(UBound(arrCsvData)) = Split(Replace(strOneLine, """", ""), ",")
            End If
        Loop
        objStreamReader.Close()

        ' A False result returns -1 directly, without the ERR_PrintCsv message.
        If FuncPCB721(arrCsvData) = False Then
            Return -1
        End If

        '印刷、プレビュー処理
        NEL30_PRINT.ReportPrintCSV(Application.StartupPath & "\System\PrintCsvXml\PCB721.xml", Application.StartupPath & NEL30_CSV_FILE, lngPrintMode, strPrintName, intErrCode, strErrMsg)
        If intErrCode <> 0 Then
            Return -1
        End If
        Return 0

ERR_PrintCsv:
        If Not IsNothing(objStreamReader) Then
            objStreamReader.Close()
        End If
        MsgBox("NEL30E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, vbCritical, "明細書印刷システムエラー")
        Return -1
    End Function

End Class
