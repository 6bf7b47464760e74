' Writes the run log for the statement-printing process. Each writer builds one comma-separated
' line that starts with the current date (yyyy/MM/dd) and 24-hour time (HH:mm). It appends the
' line to the same file under the executable's System\Log_PrintCsv folder, opening and closing the
' file on each call. PrintLogStart marks the start of a job and stores a millisecond tick count,
' and PrintLogEnd reads that value to report elapsed time, so the two must be called in that
' order. PrintLogPage records page counts, and PrintLogEndErr records failures for callers such as
' the database module.
Option Strict Off
Option Explicit On
Module VALDARIX_LOG
    '共通定数
    Public Const g_CSVINPUT_ERR As String = "ＣＳＶファイルへインポート処理"            'CSVファイルへインポート処理
    Public Const g_CSVTEMPF_ERR As String = "印刷用中間CSVファイルを出力処理"
    Public Const g_DBERR_ERR As String = "DB実行処理"
    Public Const g_CODECHANGE_ERR As String = "コード変換処理"
    Public Const g_DBLINK_ERR As String = "DB接続処理"
    Public Const g_DELETEFILE_ERR As String = "ファイルを物理削除処理"
    Public Const g_READFILE_ERR As String = "ファイルを読み込む処理"
    Public Const g_CSVREAD_ERR As String = "印刷対象CSVファイルを読み込む処理"
    Public Const g_XMLCREAT_ERR As String = "カプセル化ＸＭＬファイルを作成処理"
    Public Const g_PRINT_ERR As String = "印刷、プレビュー処理"
    Public Const g_KETASUCHANGE_ERR As String = "桁数変換処理"
    Public Const g_KYUHURITSUCHANGE_ERR As String = "給付率変換処理"
    Public Const g_CSVPRINT_ERR As String = "明細書印刷メイン処理"
    Public Const g_PARTPRINT_ERR As String = "明細書印刷処理(PART)"
    Public Const g_NDLCREATE_ERR As String = "印刷用ファイルCREATE（SELTETIA10_C.CSV）処理(PART)"
    Public Const g_FILEPART_ERR As String = "分割後のファイル処理(PART)"
    Public Const g_FILEREPATR_ERR As String = "ファイル再分割処理(PART)"
    Public Const g_CHOOSERR_ERR As String = "ファイルの入力識別番号をチェック処理(PART)"
    Public Const g_PXMLCREAT_ERR As String = "カプセル化ＸＭＬファイルを作成処理(PART)"
    Public Const g_DELETETEMP_ERR As String = "TEMPパス中でファイルを物理削除処理(PART)"
    Public Const g_NITIAL_ERR As String = "変数初期化処理(PART)"
    Public Const g_XMLCREATP_ERR As String = "カプセル化ＸＭＬファイルを作成処理(PART)"
    '変数EXCEL表示
    Public g_PrintMode As String
    '印刷処理開始時間、終了時間
    Public g_StartTime, g_EndTime As Integer
    'API function
    Public Declare Function timeGetTime Lib "winmm.dll" () As Integer
    'Private定数
    Private Const PRIVIEW As String = "プレビュー"
    ''' <summary>
    ''' PRIVIEW and PRINTER are the mode labels written in start lines. M_ERROR, START and ENDLOG
    ''' fill the third field, which tells error, start and end lines apart in the log.
    ''' </summary>
    Private Const PRINTER As String = "印刷"
    Private Const M_ERROR As String = "-- Error --"
    Private Const START As String = "-- Start --"
    Private Const ENDLOG As String = "--- End ---"

    '共通関数
#Region "ログ処理関数"
    ''' <summary>
    ''' LOGファイルのページ出力
    ''' </summary>
    ''' <param name="TyouhyouID">処理帳票ID</param>
    ''' <param name="TyouhyouNM">処理帳票名称</param>
    ''' <param name="PageCount">作成ページ数</param>
    ''' <remarks></remarks>
    Public Sub PrintLogPage(ByVal TyouhyouID As String, ByVal TyouhyouNM As String, ByVal PageCount As String)
        '作成年月日
        Dim Log_Date As String
        '時間
        Dim Log_Hour As String
        '帳票ＩＤ
        Dim Log_FormId As String
        '帳票名称
        Dim Log_FormNm As String
        'ログ内容
        Dim LogMessage As String
        '作成ページ数
        Dim LogPage As String
        'ログファイル
        Dim LogFileName As String
        'ファイル番号
        Dim filenum As Short

        Log_Date = Format(Now, "yyyy/MM/dd")
        Log_Hour = Format(Now, "HH:mm")
        Log_FormId = TyouhyouID
        Log_FormNm = TyouhyouNM
        LogPage = PageCount
        LogFileName = Application.StartupPath & "\System\Log_PrintCsv\VALDARIX_R.log"
        ' Five fields: date, time, form ID, form name, then the page count followed by a fixed
        ' completion suffix. PageCount is a string, so it is written exactly as passed.
        LogMessage = Log_Date & "," & Log_Hour & "," & Log_FormId & "," & Log_FormNm & "," & LogPage & "ページ出力しました。"

        ' FreeFile picks an unused file number. Append mode adds to the end of the file or creates
        ' it if it is missing. The file is closed at once, so no handle stays open between log
        ' calls.
        filenum = CShort(FreeFile())
        FileOpen(CInt(filenum), LogFileName, OpenMode.Append)
        PrintLine(CInt(filenum), LogMessage)
        FileClose(CInt(filenum))

    End Sub

    ''' <summary>
    ''' ログファイルＳＴＡＲＴ処理
    ''' </summary>
    ''' <param name="TyouhyouNM">処理帳票名称</param>
    ''' <remarks></remarks>
    Public Sub PrintLogStart(ByVal TyouhyouNM As String)

        '作成年月日
        Dim Log_Date As String
        '時間
        Dim Log_Hour As String
        '帳票名称
        Dim Log_FormNm As String
        'ログファイル
        Dim LogFileName As String
        'ログメッセージ
        Dim LogMessage As String
        'ファイル番号
        Dim filenum As Short

        Log_Date = Format(Now, "yyyy/MM/dd")
        Log_Hour = Format(Now, "HH:mm")
        Log_FormNm = TyouhyouNM
        LogFileName = Application.StartupPath & "\System\Log_PrintCsv\VALDARIX_R.log"
        ' A g_PrintMode of "1" is logged as preview. Any other value, including an empty or unset
        ' one, is logged as print.
        LogMessage = Log_Date & "," & Log_Hour & "," & START & "," & Log_FormNm & "出力処理,印刷モード=" & IIf(g_PrintMode = "1", PRIVIEW, PRINTER)

        filenum = CShort(FreeFile()) '帳票ＩＤの書き込み
        FileOpen(CInt(filenum), LogFileName, OpenMode.Append)
        PrintLine(CInt(filenum), LogMessage)
        ' The start tick is taken after this line is written, so writing the start line is not
        ' counted in the reported duration.
        FileClose(CInt(filenum))
        '開始時間の設定
        g_StartTime = timeGetTime()
    End Sub

    ''' <summary>
    ''' ログファイル END処理
    ''' </summary>
    ''' <param name="TyouhyouNM">処理帳票名称</param>
    ''' <remarks></remarks>
    Public Sub PrintLogEnd(ByVal TyouhyouNM As String)
        '作成年月日
        Dim Log_Date As String
        '時間
        Dim Log_Hour As String
        '帳票名称
        Dim Log_FormNm As String
        'ログファイル
        Dim LogFileName As String
        'ログメッセージ
        Dim LogMessage As String
        'ファイル番号
        Dim filenum As Short

        Log_Date = Format(Now, "yyyy/MM/dd")
        Log_Hour = Format(Now, "HH:mm")
        Log_FormNm = TyouhyouNM
        LogFileName = Application.StartupPath & "\System\Log_PrintCsv\VALDARIX_R.log"
        '終了時間の設定
        g_EndTime = timeGetTime()
        ' Elapsed time is measured from the last PrintLogStart tick. If Start never ran,
        ' g_StartTime is still 0 and the raw tick count is used as the start.
        LogMessage = Log_Date & "," & Log_Hour & "," & ENDLOG & "," & Log_FormNm & "出力処理,処理時間=" & GetKenyuJikan(g_StartTime, g_EndTime) & "で正常終了しました｡ "

        filenum = CShort(FreeFile()) '帳票ＩＤの書き込み
        FileOpen(CInt(filenum), LogFileName, OpenMode.Append)
        PrintLine(CInt(filenum), LogMessage)
        FileClose(CInt(filenum))

    End Sub

    ''' <summary>
    ''' エラーログ書込処理
    ''' </summary>
    ''' <param name="ErrKaSyou">エラー課所名</param>
    ''' <param name="ErrCode">エラーコード</param>
    ''' <param name="ErrName">エラー名称</param>
    ''' <remarks></remarks>
    Public Sub PrintLogEndErr(ByVal ErrKaSyou As String, ByVal ErrCode As String, ByVal ErrName As String)
        '作成年月日
        Dim Log_Date As String
        '時間
        Dim Log_Hour As String
        '帳票ＩＤ
        Dim Log_FormId As String
        'エラー課所名称
        Dim Log_FormNm As String
        'エラーコード
        Dim Log_ErrCode As String
        'エラー内容
        Dim Log_ErrNm As String
        'ログファイル
        Dim LogFileName As String
        'ログメッセージ
        Dim LogMessage As String
        'ファイル番号
        Dim filenum As Short

        Log_Date = Format(Now, "yyyy/MM/dd")
        Log_Hour = Format(Now, "HH:mm")
        Log_FormId = M_ERROR
        Log_FormNm = ErrKaSyou
        Log_ErrCode = ErrCode
        Log_ErrNm = ErrName
        LogFileName = Application.StartupPath & "\System\Log_PrintCsv\VALDARIX_R.log"
        ' Error lines put the error marker in the form-ID field, then the stage name. The code and
        ' message are joined by a space rather than a comma, so they share one field.
        LogMessage = Log_Date & "," & Log_Hour & "," & Log_FormId & "," & Log_FormNm & "," & Log_ErrCode & " " & Log_ErrNm
        filenum = CShort(FreeFile())
        FileOpen(CInt(filenum), LogFileName, OpenMode.Append)
        PrintLine(CInt(filenum), LogMessage)
        FileClose(CInt(filenum))

    End Sub

    ''' <summary>
    ''' 実施時間計算
    ''' </summary>
    ''' <param name="StartTime">処理開始時間</param>
    ''' <param name="EndTime">処理終了時間</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetKenyuJikan(ByVal StartTime As Integer, ByVal EndTime As Integer) As String
        Dim JisekiJikan As Integer
        Dim W_Time As Integer
        Dim W_Minutes As Integer
        Dim W_Second As Integer
        Dim KENYUJIKAN As String

        ' timeGetTime ticks are milliseconds, and integer division drops the fraction. Anything
        ' under a full second, including a zero or negative difference, is reported as one second.
        JisekiJikan = (EndTime - StartTime) \ 1000

        If JisekiJikan <= 0 Then JisekiJikan = 1
        '時間
        W_Time = JisekiJikan \ 3600
        '分
        W_Minutes = (JisekiJikan - (W_Time * 3600)) \ 60
        '秒
        W_Second = JisekiJikan - (W_Time * 3600) - (W_Minutes * 60)

        ' Each part is padded with a leading zero to two digits, so the example prints 01:02:05.
        ' Hours above 99 are printed with all their digits.
        KENYUJIKAN = IIf(W_Time <= 9, "0" & CStr(W_Time), W_Time) & ":" & _
                     IIf(W_Minutes <= 9, "0" & CStr(W_Minutes), W_Minutes) & ":" & _
                     IIf(W_Second <= 9, "0" & CStr(W_Second), W_Second)

        GetKenyuJikan = KENYUJIKAN

    End Function

#End Region
End Module
