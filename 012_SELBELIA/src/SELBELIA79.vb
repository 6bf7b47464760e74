''' <summary>
''' Creates the N9009_CMFUTANTBL table and its index in the N_EntryDB database if they are missing,
''' then sets Disp_1811=1 under "Function Disp" in N_Entry.ini. Main stops at once if another
''' process with the same name is running. It deletes the old error log, opens the shared connection
''' m_objADOCn through the ODBC DSN and checks the ADOX catalog for the table. Only when the table
''' is absent does it call N9009_DBSetup_Create inside a transaction. Main must set m_objADOCn and
''' strFilePath before the other routines run, and every failure path writes its message to Err.log
''' through AP_end.
''' </summary>
Module SELBELIA79

    ''' <summary>
    ''' WriteErrLog opens this file in Output mode, which truncates it, so it holds only the last
    ''' message written.
    ''' </summary>
    Private Const ERR_LOGNM As String = "Err.log"       'エラーログファイル名

    Private m_objADOCn As ADODB.Connection

    Public Declare Function WritePrivateProfileString Lib "KERNEL32.DLL" _
       Alias "WritePrivateProfileStringA" _
       (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString _
       As String, ByVal lpFileName As String) As Integer

    ''' <summary>
    ''' Stays empty until Main derives it from the open connection, so N_Entry_Ini_Update must not
    ''' run before that.
    ''' </summary>
    Private strFilePath As String = String.Empty

    '	機能：1811国保増額対応
    '	引数：なし
    '	戻値：なし
    Sub Main()

        Const ACCESS_DB As String = "N_EntryDB"
        Const INI_FILE As String = "N_Entry.ini"

        Dim catAccess As New ADOX.Catalog

        On Error GoTo ERR_RTN

        Dim tbl As ADOX.Table
        Dim bOpenFlg As Boolean = False
        Dim flg As Boolean = False
        Dim bTrans As Boolean = False

        ' Sets the thread's culture to ja-JP with a Gregorian calendar, so date handling in this
        ' run does not depend on the machine's settings.
        Dim culture As New System.Globalization.CultureInfo("ja-JP", False)
        culture.DateTimeFormat.Calendar = New System.Globalization.GregorianCalendar()
        System.Threading.Thread.CurrentThread.CurrentCulture = culture

        '----------------------------------------------------------------
        ' 多重起動チェック
        '----------------------------------------------------------------
        If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length - 1 > 0 Then
            End
        End If
        ' Main deletes any log from an earlier run here, so an Err.log that exists after this run
        ' means this run failed.
        If (Dir(My.Application.Info.DirectoryPath & "\" & ERR_LOGNM)) <> "" Then    'エラーログファイル存在確認
            Kill(My.Application.Info.DirectoryPath & "\" & ERR_LOGNM)  'エラーログファイルが存在している場合は削除
        End If
        '----------------------------------------------------------------
        ' ＯＤＢＣ接続
        '----------------------------------------------------------------
        On Error Resume Next
        Dim ODBC_DSN As String = "DSN=" & ACCESS_DB

        '接続設定(MDBも同様)
        m_objADOCn = New ADODB.Connection
        ' Under On Error Resume Next a failed Open sets Err instead of jumping to ERR_RTN, so the
        ' check below can report the DSN problem.
        m_objADOCn.Open(ODBC_DSN)

        If Err.Number <> 0 Then
            Call AP_end("異常終了：ＯＤＢＣのＤＳＮ情報が取得できません。", 1) : Exit Sub
        End If

        '----------------------------------------------------------------
        ' オープン済フラグセット
        '----------------------------------------------------------------
        On Error GoTo ERR_RTN
        ' bOpenFlg and bTrans tell ERR_RTN what to undo: it rolls back only an open transaction
        ' and closes only an open connection.
        bOpenFlg = True


        ' For example, if DefaultDatabase is "C:\Data\N_EntryDB", removing the DSN name leaves
        ' "C:\Data\" and the path becomes "C:\Data\N_Entry.ini". Replace removes every occurrence
        ' of the name.
        strFilePath = m_objADOCn.DefaultDatabase.Replace(ACCESS_DB, "") & INI_FILE

        '----------------------------------------------------------------
        '   データベースオブジェクト設定
        '----------------------------------------------------------------
        catAccess.ActiveConnection = m_objADOCn
        flg = False

        '	対象テーブルがデータベース内に存在しているかチェック
        For Each tbl In catAccess.Tables
            ' String.Equals compares ordinally and with case, so the name must match exactly.
            If String.Equals(tbl.Name, "N9009_CMFUTANTBL") Then
                flg = True
                Exit For
            End If
        Next

        '   テーブルが存在しない時はテーブルの新規作成

        If flg = False Then

            '   トランザクションの開始
            Call m_objADOCn.BeginTrans()
            bTrans = True

            ' The Boolean result is ignored because on failure the function rolls back, closes,
            ' logs and ends the process itself, so control does not return here.
            Call N9009_DBSetup_Create()     '1811対応
            Call m_objADOCn.CommitTrans()   'コミット
            bTrans = False

        End If


        '----------------------------------------------------------------
        ' ＯＤＢクローズ
        '----------------------------------------------------------------
        Call m_objADOCn.Close()
        bOpenFlg = False

        ' Runs whether the table was just created or already existed, so running the program again
        ' rewrites the same flag.
        N_Entry_Ini_Update()
        Exit Sub
ERR_RTN:
        '----------------------------------------------------------------
        ' エラー処理
        '----------------------------------------------------------------
        Dim ERR_MSG As String
        ' The description is saved first because On Error Resume Next below clears Err.
        ERR_MSG = Err.Description

        '----------------------------------------------------------------
        ' ＲＯＬＬＢＡＣＫ
        '----------------------------------------------------------------
        On Error Resume Next
        If bTrans = True Then
            Call m_objADOCn.RollbackTrans()
        End If

        If bOpenFlg = True Then
            Call m_objADOCn.Close()
        End If
        Call AP_end("異常終了：" & ERR_MSG, 1)
        End

    End Sub

    '   機能：終了処理
    '   引数：string      メッセージ
    '   戻値：  なし
    Private Sub AP_end(ByVal strMsg As String, ByVal lngEndStatus As Integer)
        On Error GoTo ERR_RTN
        WriteErrLog(strMsg)    'エラーログ出力
        Exit Sub

ERR_RTN:

        End

    End Sub

    '	機能：エラーログ書出し
    '	引数：string   出力メッセージ
    '	戻値：なし
    Private Sub WriteErrLog(ByVal pStrMsg As String)
        On Error GoTo ERR_RTN
        Dim intFileNum As Short

        ' FreeFile returns a file number that is not in use, so this does not clash with other
        ' open files.
        intFileNum = FreeFile()
        FileOpen(intFileNum, My.Application.Info.DirectoryPath & "\" & ERR_LOGNM, OpenMode.Output)
        PrintLine(intFileNum, pStrMsg)
        FileClose(intFileNum)

ERR_RTN:
    End Sub

    Private Function N9009_DBSetup_Create() As Boolean
        '月末請求テーブル新規作成------------------------------------------------
        'N9009_CMFUTANTBL    請求データテーブル
        Dim strSQL As String = String.Empty
        Dim rs As New ADODB.Recordset

        On Error GoTo ERR_RTN

        ' Stays False unless both statements succeed; the error path ends the process instead of
        ' returning.
        N9009_DBSetup_Create = False

        strSQL = ""
        strSQL = strSQL & "CREATE TABLE N9009_CMFUTANTBL ( "
        strSQL = strSQL & "N9009_HOKENSYANO          TEXT(10)   NOT NULL, "
        strSQL = strSQL & "N9009_CREDATE             DATETIME   NOT NULL, "
        strSQL = strSQL & "N9009_RECSEQ              TEXT(4)    NOT NULL, "

        '   前期分(ヘッダー)
        strSQL = strSQL & "N9009_H1_SISETUHKNNO      TEXT(6)    NOT NULL,  "
        strSQL = strSQL & "N9009_H1_STRYM            TEXT(6)    NOT NULL, "
        strSQL = strSQL & "N9009_H1_ENDYM            TEXT(6)    NOT NULL, "
        strSQL = strSQL & "N9009_H1_SAKUSEIYMD       TEXT(8)    NOT NULL, "
        '   前期分(明細)
        strSQL = strSQL & "N9009_D1_KISAIHKNNO       TEXT(6)    NOT NULL, "
        strSQL = strSQL & "N9009_D1_HIHKNNO          TEXT(10)   NOT NULL, "
        strSQL = strSQL & "N9009_D1_HIHKNNAME        TEXT(25)   NOT NULL, "
        strSQL = strSQL & "N9009_D1_KINGAKU          LONG       NOT NULL, "
        strSQL = strSQL & "N9009_T1_GOUKEIKINGAKU    DOUBLE     NOT NULL, "

        '   システム項目
        strSQL = strSQL & "N9009_TRANSKBN            TEXT(1)    NOT NULL,"
        strSQL = strSQL & "N9009_TRANSDATE           DATETIME, "
        strSQL = strSQL & "N9009_SINSAYM             TEXT(6), "
        strSQL = strSQL & "N9009_MEDIAKBN            TEXT(1), "


        '   スーパー項目
        strSQL = strSQL & "N9009_SYSUSERID           TEXT(8)    NOT NULL,"
        strSQL = strSQL & "N9009_SYSREGDATE          DATETIME   NOT NULL,"
        strSQL = strSQL & "N9009_SYSUPDDATE          DATETIME   NOT NULL,"
        strSQL = strSQL & "N9009_DUMMY               TEXT(20), "


        '   プライマリキー
        strSQL = strSQL & "PRIMARY KEY ( N9009_HOKENSYANO, N9009_CREDATE, N9009_RECSEQ ) "
        strSQL = strSQL & "); "

        ' This runs inside the transaction Main began, and the error handler below relies on that
        ' transaction being open.
        m_objADOCn.Execute(strSQL)

        '   インデックス
        strSQL = ""
        strSQL = strSQL & "CREATE INDEX [N9009_TRANSKBN] "
        strSQL = strSQL & " ON [N9009_CMFUTANTBL] ([N9009_TRANSKBN]);"

        ' The index is created in a separate statement after the table exists. If it fails, the
        ' handler rolls back the CREATE TABLE along with it.
        m_objADOCn.Execute(strSQL)

        Return True
ERR_RTN:
        ' The handler calls RollbackTrans and Close without checking first, which matches the
        ' state Main leaves: a connection that is open and in a transaction.
        Dim ERR_MSG As String = Err.Description

        'ROLLBACK
        Call m_objADOCn.RollbackTrans()

        'ODBCデータベースクローズ
        Call m_objADOCn.Close()

        '終了メッセージ出力
        Call AP_end("異常終了：" & ERR_MSG, 1)

        N9009_DBSetup_Create = False

        End

    End Function

    Private Sub N_Entry_Ini_Update()

        Try

            ' WritePrivateProfileString returns zero on failure and creates the section and key if
            ' they are missing, so only a zero result counts as an error here.
            If WritePrivateProfileString("Function Disp", "Disp_1811", "1", strFilePath) = 0 Then '仮
                Call AP_end("異常終了：N_Entry.iniへの書き込みに失敗しました。", 1)
                End
            End If

        Catch ex As Exception

            m_objADOCn.RollbackTrans()

            'ODBCデータベースクローズ
            m_objADOCn.Close()
            Call AP_end("異常終了：N_Entry.iniへの書き込みに失敗しました。", 1)
            End

        End Try

    End Sub

End Module
