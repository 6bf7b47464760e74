Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text

''' <summary>
''' E72/E73 請求書の印刷。NAC41 がデータファイルを渡し、0（正常）か -1（異常）を受け取る。
''' </summary>
Public Class NEL40_CLASS

    ''' <summary>
    ''' The same native entry point as the A8A/BHA print. A nonzero return is failure, with the code
    ''' in ErrCode and the text in the ErrMassage buffer.
    ''' </summary>
    Declare Ansi Function ReportPrint Lib "ReportPrinter.dll" (<MarshalAs(UnmanagedType.LPStr)> ByVal XMLFile As String, <MarshalAs(UnmanagedType.LPStr)> ByVal CSVFile As String, ByVal PrintMode As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal PrintName As String, ByRef ErrCode As Integer, ByVal ErrMassage As System.Text.StringBuilder) As Integer

    ''' <summary>
    ''' 明細書印刷メイン処理：ヘッダのデータ種別と内容データ（レコード種別"2"）を読み、PCE721 で印刷用中間CSVを作り、テンプレートと共に印刷する
    ''' </summary>
    Public Function PrintCsv(ByVal strCsvFilePath As String,
                             ByVal lngPrintMode As Integer,
                             ByVal strPrintName As Object) As Integer

        Dim strAppPath As String = System.Windows.Forms.Application.StartupPath
        ' Starts empty at upper bound -1 and grows by one element per type "2" line.
        Dim arrCsvData(-1) As Array
        Dim objStreamReader As StreamReader = Nothing
        Dim strOneLine As String
        Dim intErrCode As Integer
        Dim strErrorMessage As New StringBuilder(1024)

        ' Errors in the reads, the delete or the print call all go to ERR_PrintCsv, which closes
        ' the reader and returns -1.
        On Error GoTo ERR_PrintCsv

        If Not File.Exists(strCsvFilePath) Then
            MsgBox("NEL40E0001:指定したCSVファイル「" & strCsvFilePath & "」が存在しません。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
            Return -1
        End If

        '前回の印刷用中間ファイルを削除
        If File.Exists(strAppPath & NEL40_CSV_FILE) Then
            ' CCA_AppendCSV appends to this file, so the previous run's output is removed first.
            File.Delete(strAppPath & NEL40_CSV_FILE)
        End If

        'コード変換情報の取得
        If CCA_CodeChange_Information() = False Then
            Return -1
        End If

        '内容データを項目に分けて格納
        objStreamReader = New StreamReader(strCsvFilePath, System.Text.Encoding.Default)
        Do While objStreamReader.Peek() >= 0
            strOneLine = objStreamReader.ReadLine()
            'ヘッダレコードのデータ種別（見出し1行目に使う）
            If Split(strOneLine, ",")(0) = "1" Then
                ' Field 4 of the type "1" record, with quotes removed and trimmed. A line with
                ' fewer than five fields raises and goes to ERR_PrintCsv. With no type "1" record,
                ' g_strDataSbt keeps the value it already had.
                NEL40_COMFUNC.g_strDataSbt = Trim(Replace(Split(strOneLine, ",")(4), """", ""))
            End If
            If Split(strOneLine, ",")(0) = "2" Then
                ReDim Preserve arrCsvData(UBound(arrCsvData) + 1)
                ' All quotes are removed and the line is split on every comma, so each element
                ' holds one line's fields.
                arrCsvData(UBound(arrCsvData)) = Split(Replace(strOneLine, """", ""), ",")
            End If
        Loop
        objStreamReader.Close()

        ' Runs only after the whole file is read, so g_strDataSbt already holds the header value
        ' even if the header is not the first line.
        If FuncPCE721(arrCsvData) = False Then
            Return -1
        End If

        '印刷、プレビュー処理
        If ReportPrint(strAppPath & "\System\PrintCsvXml\PCE721.xml", strAppPath & NEL40_CSV_FILE, lngPrintMode, strPrintName, intErrCode, strErrorMessage) <> 0 Then
            MsgBox("NEL40E9000:例外。" & vbCrLf & "Err.Number=" & intErrCode & vbCrLf & "Err.Description=" & strErrorMessage.ToString(), MsgBoxStyle.Critical, "明細書印刷システム")
            Return -1
        End If
        Return 0

ERR_PrintCsv:
        ' The reader is Nothing when the error came before the file was opened.
        If Not IsNothing(objStreamReader) Then
            objStreamReader.Close()
        End If
        MsgBox("NEL40E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        ' Every error path returns -1 to the caller after its message.
        Return -1
    End Function

End Class
