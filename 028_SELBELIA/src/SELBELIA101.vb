' Seeds or refreshes the data-type master table N1030_DATASBTTBL over an ODBC connection, then
' exits. Main sets a Japanese culture with the Gregorian calendar, quits if another process of the
' same name is running, opens the module-level connection, and calls one of two upsert helpers for
' each code in a fixed list. Each helper looks the code up, then runs either an UPDATE or an
' INSERT built by string concatenation, with SqlStr doubling single quotes in text values. On any
' failure, AP_end writes the message to a log file beside the executable and the process ends. The
' connection field is the state the methods share, so it must be open before either helper runs.
Imports System.Windows
Imports Microsoft
Imports System.Globalization

Module SELBELIA101

    'エラーログ出力名
    Private Const ERR_LOGNM As String = "SELBELIA101.log"
    'DBアクセス
    Private m_objADOCn As ADODB.Connection
    'ODBC接続文字列
    Private m_connString As String = "DSN=N_DensoDB"

    ''' <summary>
    ''' Holds four values that the constructor fills in the order they are passed.
    ''' </summary>
    Public Structure lstD0030DataUpd
        Dim strKSKBTNO As String
        Dim strRECSBT As String
        Dim intITEMPOS As Integer
        Dim intYUKOSTRYMD As Integer

        Public Sub New(ByVal pKSKBTNO As String _
                        , ByVal pRECSBT As String _
                        , ByVal pITEMPOS As Integer _
                        , ByVal pYUKOSTRYMD As Integer _
                        )
            strKSKBTNO = pKSKBTNO
            strRECSBT = pRECSBT
            intITEMPOS = pITEMPOS
            intYUKOSTRYMD = pYUKOSTRYMD
        End Sub
    End Structure

    ''' <summary>
    ''' Setup must run in this order: the culture must be set before any SQL is built, and the
    ''' connection must be open before the first helper call. After that, the helper calls run one
    ''' by one, and each call commits its own statement.
    ''' </summary>
    Public Sub Main()

        Dim strErrMsg As String = String.Empty                      'ADO関数のエラーメッセージ
        Dim strErrMsg2 As String = String.Empty
        Dim strErr As String = String.Empty

        Dim appADOX As New ADOX.Catalog

        Dim flgDUS As Boolean = False

        'エラー発生時行番号への制御を移行
        On Error GoTo ERROR_EXIT

        '文字化け防止
        Dim ci As New CultureInfo("ja-JP", False)
        ' Date values below are joined into SQL text with the & operator, which formats them with
        ' the current culture. Fixing both the culture and the calendar here keeps that text in a
        ' stable form no matter how the machine's regional settings are configured.
        ci.DateTimeFormat.Calendar = New GregorianCalendar
        System.Threading.Thread.CurrentThread.CurrentCulture = ci

        ' The process count includes this process. For example, with two copies running the count
        ' is 2, and 2 - 1 = 1 > 0, so the new copy stops without touching the database.
        If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length - 1 > 0 Then
            End
        End If

        ' Errors do not jump here, so a failed Open leaves its code in Err.Number for the check
        ' below instead of going to the general handler.
        On Error Resume Next
        '１－（２）ＤＢオープン処理
        'ＤＢインスタンス生成
        m_objADOCn = New ADODB.Connection
        'ＤＢオープン
        m_objADOCn.Open(m_connString)
        'エラーの場合
        If Err.Number <> 0 Then
            ' AP_end only logs and returns. Exit Sub then ends the run without going through the
            ' close logic at ERROR_EXIT.
            AP_end("異常終了：ＯＤＢＣのＤＳＮ情報が取得できません。", 1)
            Exit Sub
        End If

        'エラー発生時行番号への制御を移行
        On Error GoTo ERROR_EXIT

        '請求・返戻のモニタリング結果である
        N1030_DBSetup_InsUpd("E13", "受給者異動連絡票情報（モニタリング情報）", "", "0", "0", "0", "NAA01", CDate("2018/3/31"), CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")

        N1030_DBSetup_InsUpd("E23", "受給者訂正連絡票情報（モニタリング情報）", "", "0", "0", "0", "NAA01", CDate("2018/3/31"), CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")

        N1030_DBSetup_InsUpd("E53", "受給者情報突合情報（モニタリング情報）", "", "0", "0", "0", "NAA01", CDate("2018/3/31"), CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")

        '請求・返戻のモニタリング結果である
        N1030_DBSetup_InsUpd("B13", "障害児支援受給者異動連絡票情報（モニタリング情報）", "", "0", "0", "0", "NAA01", CDate("2018/3/31"), CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")

        N1030_DBSetup_InsUpd("B23", "障害児支援受給者訂正連絡票情報（モニタリング情報）", "", "0", "0", "0", "NAA01", CDate("2018/3/31"), CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")

        N1030_DBSetup_InsUpd("B53", "障害児支援受給者情報突合情報（モニタリング情報）", "", "0", "0", "0", "NAA01", CDate("2018/3/31"), CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")

        ' Unlike the six codes above, these four pass "2" as the print-use value. The record-size
        ' argument "0" is placed in the SQL without quotes, so it must stay numeric text.
        N1030_DBSetup_InsUpd("B7M", "審査対象明細表", "", "2", "0", "0", "NAA01", CDate("2018/3/31"), CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd("B7N", "審査対象明細表情報", "", "2", "0", "0", "NAA01", CDate("2018/3/31"), CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")

        N1030_DBSetup_InsUpd("E7M", "審査対象明細表", "", "2", "0", "0", "NAA01", CDate("2018/3/31"), CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd("E7N", "審査対象明細表情報", "", "2", "0", "0", "NAA01", CDate("2018/3/31"), CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")

        '請求・返戻のモニタリング結果ではない
        N1030_DBSetup_InsUpd2("B71", "一次審査結果票情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        ' These codes go through the narrower helper. An existing row keeps its template, print,
        ' convert, record-size, user and registration values, and only the name, update date and
        ' last text column are rewritten.
        N1030_DBSetup_InsUpd2("B72", "一次審査済障害児通所給付費・入所給付費等請求書情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("B73", "一次審査済明細書等情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("B7A", "一次審査結果票", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("B7B", "返戻（予定）一覧表", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("BEA", "二次審査結果票情報取込エラーリスト", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("BEB", "二次審査結果一覧情報取込エラーリスト", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("BFA", "二次審査結果票情報受付点検エラーリスト", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("BFB", "二次審査結果一覧情報受付点検エラーリスト", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("E71", "一次審査結果票情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("E72", "一次審査済介護給付費・訓練等給付費等請求書情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("E73", "一次審査済特例介護給付費・特例訓練等給付費請求書情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("E74", "一次審査済サービス利用計画作成費請求書情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("E75", "一次審査済明細書等情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")

        N1030_DBSetup_InsUpd2("E7A", "一次審査結果票", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("E7B", "返戻（予定）一覧表", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("EEA", "二次審査結果票情報取込エラーリスト", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("EEB", "二次審査結果一覧情報取込エラーリスト", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("EFA", "二次審査結果票情報受付点検エラーリスト", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("EFB", "二次審査結果一覧情報受付点検エラーリスト", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("B7G", "返戻（予定）一覧表情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("E7G", "返戻（予定）一覧表情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("B74", "一次審査済障害児相談支援給付費請求書情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")
        N1030_DBSetup_InsUpd2("B75", "一次審査済特例障害児通所給付費等請求書情報", CDate("2018/3/31"), "障害者総合支援の審査基準の見直し対応")

        '1－（３）ＤＢクローズ処理
        m_objADOCn.Close()
        ' Leaves before the label so that a normal run does not fall into the error block.
        Exit Sub

' Only errors raised by Main's own statements reach this point. Each helper has a handler that
' ends the process before control can return here.
ERROR_EXIT:
        'エラーメッセージ
        strErrMsg = Err.Description
        '
        On Error Resume Next
        'DBクローズ
        m_objADOCn.Close()
        AP_end("異常終了：" & strErrMsg, 1)
        End

    End Sub

    '--------------------------------------------------
    '名称：N1030_DBSetup_InsUpd
    '機能：デフォルト処理____請求書ごと
    '--------------------------------------------------
    Private Function N1030_DBSetup_InsUpd(ByVal codeDATASBT As String _
                                         , ByVal codeDATASBTNM As String _
                                         , ByVal codeEXCELTEMP As String _
                                         , ByVal codePRINTUSEKBN As String _
                                         , ByVal codeCONVUSEKBN As String _
                                         , ByVal codeRECSIZE As String _
                                         , ByVal codeSYSUSERID As String _
                                         , ByVal codeSYSREGDATE As Date _
                                         , ByVal codeSYSUPDDATE As Date _
                                         , ByVal codeDUMMY As String _
                                         ) As Boolean

        ' Upserts one row keyed by codeDATASBT and writes all ten columns. Running the program
        ' again rewrites the same rows instead of adding duplicates, because the lookup decides
        ' between UPDATE and INSERT. The function never hands False back to a caller, because its
        ' error path ends the process.
        Dim strSQL As String = String.Empty
        Dim rsADORecordset As New ADODB.Recordset
        Dim strErrMsg As String = String.Empty                      'ADO関数のエラーメッセージ

        'エラー発生時行番号への制御を移行
        On Error GoTo ERROR_EXIT
        '
        N1030_DBSetup_InsUpd = False

        strSQL = ""
        strSQL = strSQL & "SELECT * FROM N1030_DATASBTTBL "
        ' The key is escaped so that a quote inside it cannot end the literal early.
        strSQL = strSQL & "WHERE N1030_DATASBT = '" & SqlStr(codeDATASBT) & "'"

        'レコードセットオープン（取得）
        rsADORecordset.Open(strSQL, m_objADOCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

        ' EOF is False when at least one row matched. That selects UPDATE; otherwise INSERT is
        ' used.
        If rsADORecordset.EOF = False Then

            ' The lookup recordset is closed before Execute, because it was opened only to test
            ' whether the row exists.
            rsADORecordset.Close()
            rsADORecordset = Nothing

            'SQL文生成
            strSQL = ""
            strSQL = strSQL & "UPDATE N1030_DATASBTTBL SET "
            strSQL = strSQL & "N1030_DATASBT       = '" & SqlStr(codeDATASBT) & "', "
            strSQL = strSQL & "N1030_DATASBTNM      = '" & SqlStr(codeDATASBTNM) & "', "
            strSQL = strSQL & "N1030_EXCELTEMP    = '" & SqlStr(codeEXCELTEMP) & "', "
            strSQL = strSQL & "N1030_PRINTUSEKBN      = '" & SqlStr(codePRINTUSEKBN) & "', "
            strSQL = strSQL & "N1030_CONVUSEKBN       = '" & SqlStr(codeCONVUSEKBN) & "', "
            ' This is the only unquoted value, so codeRECSIZE must be a bare number such as "0".
            ' It does not pass through SqlStr.
            strSQL = strSQL & "N1030_RECSIZE     = " & codeRECSIZE & ", "
            strSQL = strSQL & "N1030_SYSUSERID    = '" & SqlStr(codeSYSUSERID) & "', "
            ' Date-to-string conversion here depends on the culture set at the start of Main.
            strSQL = strSQL & "N1030_SYSREGDATE       = '" & codeSYSREGDATE & "', "
            strSQL = strSQL & "N1030_SYSUPDDATE     = '" & codeSYSUPDDATE & "', "
            strSQL = strSQL & "N1030_DUMMY    = '" & SqlStr(codeDUMMY) & "'  "
            ' Every row with this key receives the same values, so a key that appears more than
            ' once is updated in all of its rows.
            strSQL = strSQL & "WHERE N1030_DATASBT = '" & SqlStr(codeDATASBT) & "' "
        Else
            rsADORecordset.Close()
            rsADORecordset = Nothing
            'SQL文
            strSQL = ""
            strSQL = strSQL & "INSERT INTO N1030_DATASBTTBL ("
            strSQL = strSQL & "N1030_DATASBT, "
            strSQL = strSQL & "N1030_DATASBTNM, "
            strSQL = strSQL & "N1030_EXCELTEMP, "
            strSQL = strSQL & "N1030_PRINTUSEKBN, "
            strSQL = strSQL & "N1030_CONVUSEKBN, "
            strSQL = strSQL & "N1030_RECSIZE, "
            strSQL = strSQL & "N1030_SYSUSERID, "
            strSQL = strSQL & "N1030_SYSREGDATE, "
            strSQL = strSQL & "N1030_SYSUPDDATE, "
            strSQL = strSQL & "N1030_DUMMY "
            strSQL = strSQL & ") VALUES ('"
            strSQL = strSQL & SqlStr(codeDATASBT) & "', '"
            strSQL = strSQL & SqlStr(codeDATASBTNM) & "', '"
            strSQL = strSQL & SqlStr(codeEXCELTEMP) & "', '"
            strSQL = strSQL & SqlStr(codePRINTUSEKBN) & "', '"
            strSQL = strSQL & SqlStr(codeCONVUSEKBN) & "', "
            ' The record size again goes in without quotes, matching the UPDATE branch.
            strSQL = strSQL & codeRECSIZE & ", '"
            strSQL = strSQL & SqlStr(codeSYSUSERID) & "', '"
            strSQL = strSQL & codeSYSREGDATE & "', '"
            strSQL = strSQL & codeSYSUPDDATE & "', '"
            strSQL = strSQL & SqlStr(codeDUMMY) & "')"
        End If
        ' The same call runs whichever statement was built. A database error here jumps to
        ' ERROR_EXIT.
        m_objADOCn.Execute(strSQL)
        N1030_DBSetup_InsUpd = True
        Exit Function

' Resume Next below keeps a failing Close from jumping back into this handler. The process then
' ends after logging.
ERROR_EXIT:
        'エラーメッセージ
        strErrMsg = Err.Description
        '
        On Error Resume Next
        'DBクローズ
        m_objADOCn.Close()
        AP_end("異常終了：" & strErrMsg, 1)
        N1030_DBSetup_InsUpd = False
        End

    End Function

    '--------------------------------------------------
    '名称：N1030_DBSetup_InsUpd2
    '機能：デフォルト処理_____その他
    '--------------------------------------------------
    Private Function N1030_DBSetup_InsUpd2(ByVal codeDATASBT As String _
                                         , ByVal codeDATASBTNM As String _
                                         , ByVal codeSYSUPDDATE As Date _
                                         , ByVal codeDUMMY As String) As Boolean

        ' Same lookup-then-write pattern as N1030_DBSetup_InsUpd, but only the key, name, update
        ' date and last text column are written.
        Dim strSQL As String = String.Empty
        Dim rsADORecordset As New ADODB.Recordset
        Dim strErrMsg As String = String.Empty                      'ADO関数のエラーメッセージ

        'エラー発生時行番号への制御を移行
        On Error GoTo ERROR_EXIT
        '
        N1030_DBSetup_InsUpd2 = False

        strSQL = ""
        strSQL = strSQL & "SELECT * FROM N1030_DATASBTTBL "
        strSQL = strSQL & "WHERE N1030_DATASBT = '" & SqlStr(codeDATASBT) & "' "


        'レコードセットオープン（取得）
        rsADORecordset.Open(strSQL, m_objADOCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)


        If rsADORecordset.EOF = False Then
            'レコードセットクローズ
            rsADORecordset.Close()
            rsADORecordset = Nothing

            'SQL文生成
            strSQL = ""
            ' Columns not named here keep whatever values the existing row already holds.
            strSQL = strSQL & "UPDATE N1030_DATASBTTBL SET "
            strSQL = strSQL & "N1030_DATASBT       = '" & SqlStr(codeDATASBT) & "', "
            strSQL = strSQL & "N1030_DATASBTNM      = '" & SqlStr(codeDATASBTNM) & "', "
            strSQL = strSQL & "N1030_SYSUPDDATE     = '" & codeSYSUPDDATE & "', "
            strSQL = strSQL & "N1030_DUMMY    = '" & SqlStr(codeDUMMY) & "'  "
            strSQL = strSQL & "WHERE N1030_DATASBT = '" & SqlStr(codeDATASBT) & "' "
        Else
            'レコードセットクローズ
            rsADORecordset.Close()
            rsADORecordset = Nothing
            'SQL文生成
            strSQL = ""
            ' Columns left out of this list are filled by the table's own defaults when the row is
            ' created.
            strSQL = strSQL & "INSERT INTO N1030_DATASBTTBL ("
            strSQL = strSQL & "N1030_DATASBT, "
            strSQL = strSQL & "N1030_DATASBTNM, "
            strSQL = strSQL & "N1030_SYSUPDDATE, "
            strSQL = strSQL & "N1030_DUMMY "
            strSQL = strSQL & ") VALUES ('"
            strSQL = strSQL & SqlStr(codeDATASBT) & "', '"
            strSQL = strSQL & SqlStr(codeDATASBTNM) & "', '"
            strSQL = strSQL & codeSYSUPDDATE & "', '"
            strSQL = strSQL & SqlStr(codeDUMMY) & "')"
        End If
        m_objADOCn.Execute(strSQL)

        N1030_DBSetup_InsUpd2 = True

        Exit Function

' Resume Next comes first so that a failure in the rollback or close calls cannot re-enter this
' handler. The process always ends afterward.
ERROR_EXIT:
        'エラーメッセージ
        strErrMsg = Err.Description
        '
        On Error Resume Next
        'ロールバック
        m_objADOCn.RollbackTrans()
        'DBクローズ
        m_objADOCn.Close()

        AP_end("異常終了：" & strErrMsg, 1)
        N1030_DBSetup_InsUpd2 = False
        End

    End Function

    '--------------------------------------------------
    '名称：SqlStr
    '機能：SQL文字列リテラル用に単一引用符をエスケープする
    '--------------------------------------------------
    Private Function SqlStr(ByVal value As String) As String
        ' Doubling each quote keeps it inside a SQL string literal. For example, a'b becomes a''b,
        ' which the database reads back as a'b.
        Return Replace(value, "'", "''")
    End Function

    '-------------------------------------------------------------------------------
    '　機能 : 処理の終了を行う
    '
    '　戻値 : なし
    '-------------------------------------------------------------------------------
    Private Sub AP_end(ByVal strMsg As String _
                      , ByVal lngEndStatus As Integer)

        'エラー発生時行番号への制御を移行
        On Error GoTo ERROR_EXIT
        '
        'ログ書き込み

        WriteErrLog(strMsg)

        ' Skips the handler on success so that the caller continues running.
        Exit Sub

' A failure while logging ends the whole process at once.
ERROR_EXIT:
        End

    End Sub

    '---------------------------------------------------------------------------------------------------
    '　機能：　エラーログの出力を行う
    '　引数：　エラーメッセージ
    '　戻値：　なし
    '　機能説明：　エラーログを出力する
    '---------------------------------------------------------------------------------------------------
    Private Sub WriteErrLog(ByVal pStrMsg As String)

        Dim errFile As Short = 0

        'エラー制御
        On Error GoTo ERROR_EXIT

        'エラーログ出力処理

        errFile = CShort(FreeFile())
        ' FreeFile supplies a file number not already in use. Output mode truncates the file, so
        ' the log holds only the most recent message.
        FileOpen(errFile, My.Application.Info.DirectoryPath & "\" & ERR_LOGNM, OpenMode.Output)
        PrintLine(errFile, pStrMsg)
        FileClose(errFile)
        Exit Sub

' The handler is empty, so an error while opening or writing the log is dropped and control
' returns to the caller.
ERROR_EXIT:

    End Sub

End Module
