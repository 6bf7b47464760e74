' Applies a fixed set of schema and data changes to the database behind the N_EntryDB ODBC DSN,
' then ends. Main opens one shared ADO connection and runs the steps in order: it adds any missing
' columns to three tables, upserts eight rows of N9010_CODETBL and deletes twenty-five of its
' rows, stopping at any step that returns False. Each column step first reads the table's current
' column names through a separate OdbcConnection (GetColumnsSchema) and issues ALTER TABLE only
' for names it does not find. Each upsert chooses between UPDATE and INSERT by first selecting on
' the two-part key. Errors are written to Err.log through AP_end, and the process then ends.
Imports System.Data.Odbc
Imports ADODB
Imports ADOX

''' <summary>
''' 一覧表サブシステム　ＤＢ項目更新処理
''' </summary>
Module SELBELIA96

    ''// 実行された経過、エラー等が記入されるログファイル(製品ログファイル)。
    Private Const ERR_LOGNM As String = "Err.log"                                       '// ログファイル名

    ''' <summary>
    ''' Shared ADO connection: Main opens it, every ALTER, SELECT, INSERT, UPDATE and DELETE below
    ''' runs on it, and Main or an error handler closes it.
    ''' </summary>
    Private m_objADOCn As Connection
    ''' <summary>
    ''' The same DSN string serves the ADO connection and the ODBC connections used for column
    ''' checks, so both read and change the same database.
    ''' </summary>
    Private m_connString As String = "DSN=N_EntryDB"

    ''' <summary>
    ''' Positions of TABLE_NAME and COLUMN_NAME in an ODBC "Columns" schema row.
    ''' </summary>
    Private Const m_ColIndex_TableName As Integer = 2
    ''' <summary>
    ''' Both indexes are zero-based and follow the SELECT in GetColumnsSchema (NULL, NULL, table,
    ''' name), so changing that column order means changing these two together.
    ''' </summary>
    Private Const m_ColIndex_ColName As Integer = 3

    Public Sub Main()

        Dim cat As New Catalog

        ' From here on, any untrapped error jumps to Err_Renamed, which logs the message and ends
        ' the process.
        On Error GoTo Err_Renamed

        ' The second argument False ignores the user's regional overrides, and the Gregorian
        ' calendar makes dates format with Western years in this thread.
        Dim ci As New System.Globalization.CultureInfo("ja-JP", False)
        ci.DateTimeFormat.Calendar = New System.Globalization.GregorianCalendar()
        System.Threading.Thread.CurrentThread.CurrentCulture = ci

        ' The process list includes this process, so Length - 1 > 0 means another copy with the
        ' same name is running; this copy then ends at once without logging.
        If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length - 1 > 0 Then
            End
        End If

        ' Resume Next lets the open failure be caught by the Err.Number test below, which gives a
        ' DSN-specific message instead of the generic handler's text.
        On Error Resume Next
        m_objADOCn = New Connection
        m_objADOCn.Open(m_connString)
        ' A nonzero Err.Number is treated as True, so any error from Open ends the run here.
        If Err.Number Then
            AP_end("異常終了：ＯＤＢＣのＤＳＮ情報が取得できません。", 1)
            Exit Sub
        End If

        On Error GoTo Err_Renamed

        '//N9004_TEISEITBL
        If N9004_DBSetup_Alter() = False Then
            GoTo EndSub
        End If

        '//N9011_HIHGSIDOTBL
        If N9011_DBSetup_Alter() = False Then
            GoTo EndSub
        End If

        '//N9012_HIHGSTSTBL
        If N9012_DBSetup_Alter() = False Then
            GoTo EndSub
        End If

        '//N9010_CODETBL
        If N9010_DBSetup_InsUpd(4, 29, "短期医療院", "2A", CInt("0"), "", "20180416") = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_InsUpd(4, 30, "予短期医療院", "2B", CInt("0"), "", "20180416") = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_InsUpd(4, 55, "介護医療院", "55", CInt("0"), "", "20180416") = False Then
            GoTo EndSub
        End If

        If N9010_DBSetup_InsUpd(502, 27, "医療院短期", "2A", CInt("0"), "", "20180416") = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_InsUpd(502, 28, "医療院予短", "2B", CInt("0"), "", "20180416") = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_InsUpd(502, 61, "医療院明細", "61", CInt("0"), "", "20180416") = False Then
            GoTo EndSub
        End If

        If N9010_DBSetup_InsUpd(521, 29, "短期医療院", "2A", CInt("0"), "", "20180416") = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_InsUpd(521, 30, "予短期医療院", "2B", CInt("0"), "", "20180416") = False Then
            GoTo EndSub
        End If

        ' A DELETE that matches no row still succeeds, so these calls also pass on a rerun after
        ' the rows are gone.
        If N9010_DBSetup_Delete(521, 32) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 33) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 34) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 35) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 36) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 37) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 41) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 42) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 43) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 44) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 45) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 46) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 51) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 52) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 53) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 54) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 59) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 81) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 90) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 91) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 92) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 93) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 94) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 95) = False Then
            GoTo EndSub
        End If
        If N9010_DBSetup_Delete(521, 96) = False Then
            GoTo EndSub
        End If

' Normal exit path: the shared connection is closed and Return ends Main, which ends the program.
EndSub:
        m_objADOCn.Close()

        Return

Err_Renamed:

        Dim errMsg As String
        ' The message is read before the next On Error statement, because that statement clears
        ' Err.
        errMsg = Err.Description

        On Error Resume Next

        ' Under Resume Next, a failure in these two calls is ignored, so AP_end is still reached
        ' and the message is logged.
        m_objADOCn.RollbackTrans()
        m_objADOCn.Close()

        AP_end("異常終了：" & errMsg, 1)

        End
    End Sub

    ''' <summary>
    ''' //N9004_TEISEITBL
    ''' </summary>
    Private Function N9004_DBSetup_Alter() As Boolean

        Dim strSQL As String = String.Empty '//20180126
        Dim errMsg As String = String.Empty '//20180126

        On Error GoTo Err_Renamed

        Dim bNotFound As Boolean = False

        ' This connection is used only to read the column list. The ALTER statements go through
        ' the shared ADO connection.
        Using con = New OdbcConnection

            con.ConnectionString = m_connString
            con.Open()

            ' Column schema of the ODBC data source, read through a separate OdbcConnection on the
            ' same DSN. Only this table's columns are returned, in the rows of catalog, schema,
            ' table and column.
            Dim table = New DataTable

            '//テーブルのスキーマ情報を取得する。この場合列（フィールド）スキーマ
            table = GetColumnsSchema(con, "N9004_TEISEITBL")

            '//列名に指定の物が含まれていない場合
            bNotFound = True
            ' The column list is fetched once, before any ALTER, and each wanted name is checked
            ' against it once. A column added in this call therefore never needs to be found
            ' again.
            For Each row As DataRow In table.Rows
                ' A row matches only when both the table name and the column name are equal as
                ' strings.
                If row(m_ColIndex_TableName).ToString = "N9004_TEISEITBL" AndAlso row(m_ColIndex_ColName).ToString = "N9004_SANWARISTRYMD" Then
                    bNotFound = False
                    Exit For
                End If
            Next
            ' Example: if the list already holds N9004_SANWARISTRYMD, the loop sets bNotFound to
            ' False and no ALTER runs. If the list lacks it, the column is added as TEXT(8).
            If bNotFound = True Then
                strSQL = "ALTER TABLE N9004_TEISEITBL ADD " _
                    & "N9004_SANWARISTRYMD TEXT(8)"
                m_objADOCn.Execute(strSQL)
            End If

            '//列名に指定の物が含まれていない場合
            bNotFound = True
            For Each row As DataRow In table.Rows
                If row(m_ColIndex_TableName).ToString = "N9004_TEISEITBL" AndAlso row(m_ColIndex_ColName).ToString = "N9004_SANWARIENDYMD" Then
                    bNotFound = False
                    Exit For
                End If
            Next
            If bNotFound = True Then
                strSQL = "ALTER TABLE N9004_TEISEITBL ADD " _
                    & "N9004_SANWARIENDYMD TEXT(8)"
                m_objADOCn.Execute(strSQL)
            End If

            '//列名に指定の物が含まれていない場合
            bNotFound = True
            ' The postcode column is checked the same way but is added as TEXT(7), one character
            ' shorter than the two date-like columns.
            For Each row As DataRow In table.Rows
                If row(m_ColIndex_TableName).ToString = "N9004_TEISEITBL" AndAlso row(m_ColIndex_ColName).ToString = "N9004_POSTCODE" Then
                    bNotFound = False
                    Exit For
                End If
            Next
            If bNotFound = True Then
                strSQL = "ALTER TABLE N9004_TEISEITBL ADD " _
                    & "N9004_POSTCODE TEXT(7)"
                m_objADOCn.Execute(strSQL)
            End If

        End Using

        ' Reached only after all three checks and any needed ALTERs have run without error.
        Return True

Err_Renamed:

        errMsg = Err.Description

        On Error Resume Next

        ' Closing the shared connection here leaves nothing for Main's later steps, and End stops
        ' the process before any value is returned.
        m_objADOCn.Close()

        '//エラー処理
        AP_end("異常終了：" & errMsg, 1) '//20180126

        End

        Return False
    End Function

    ''' <summary>
    ''' //N9011_HIHGSIDOTBL
    ''' </summary>
    Private Function N9011_DBSetup_Alter() As Boolean

        Dim strSQL As String = String.Empty '//20180126
        Dim errMsg As String = String.Empty '//20180126

        On Error GoTo Err_Renamed

        Dim bNotFound As Boolean = False

        Using con = New OdbcConnection

            con.ConnectionString = m_connString
            con.Open()

            Dim table = New DataTable

            '//テーブルのスキーマ情報を取得する。この場合列（フィールド）スキーマ
            table = GetColumnsSchema(con, "N9011_HIHGSIDOTBL")

            '//列名に指定の物が含まれていない場合
            bNotFound = True
            ' Same scan-then-ALTER pattern as for N9004_TEISEITBL, using the N9011 table and its
            ' column prefix, with the same column types.
            For Each row As DataRow In table.Rows
                If row(m_ColIndex_TableName).ToString = "N9011_HIHGSIDOTBL" AndAlso row(m_ColIndex_ColName).ToString = "N9011_SANWARISTRYMD" Then
                    bNotFound = False
                    Exit For
                End If
            Next
            If bNotFound = True Then
                strSQL = "ALTER TABLE N9011_HIHGSIDOTBL ADD " _
                    & "N9011_SANWARISTRYMD TEXT(8)"
                m_objADOCn.Execute(strSQL)
            End If

            '//列名に指定の物が含まれていない場合
            bNotFound = True
            For Each row As DataRow In table.Rows
                If row(m_ColIndex_TableName).ToString = "N9011_HIHGSIDOTBL" AndAlso row(m_ColIndex_ColName).ToString = "N9011_SANWARIENDYMD" Then
                    bNotFound = False
                    Exit For
                End If
            Next
            If bNotFound = True Then
                strSQL = "ALTER TABLE N9011_HIHGSIDOTBL ADD " _
                    & "N9011_SANWARIENDYMD TEXT(8)"
                m_objADOCn.Execute(strSQL)
            End If

            '//列名に指定の物が含まれていない場合
            bNotFound = True
            For Each row As DataRow In table.Rows
                If row(m_ColIndex_TableName).ToString = "N9011_HIHGSIDOTBL" AndAlso row(m_ColIndex_ColName).ToString = "N9011_POSTCODE" Then
                    bNotFound = False
                    Exit For
                End If
            Next
            If bNotFound = True Then
                strSQL = "ALTER TABLE N9011_HIHGSIDOTBL ADD " _
                    & "N9011_POSTCODE TEXT(7)"
                m_objADOCn.Execute(strSQL)
            End If

        End Using

        Return True

Err_Renamed:

        errMsg = Err.Description

        On Error Resume Next

        ' As in the N9004 handler, the shared connection is closed, the message is logged and End
        ' stops the process.
        m_objADOCn.Close()

        '//エラー処理
        AP_end("異常終了：" & errMsg, 1) '//20180126

        End

        Return False
    End Function

    ''' <summary>
    ''' //N9012_HIHGSTSTBL
    ''' </summary>
    Private Function N9012_DBSetup_Alter() As Boolean

        Dim strSQL As String = String.Empty '//20180126
        Dim errMsg As String = String.Empty '//20180126

        On Error GoTo Err_Renamed

        Dim bNotFound As Boolean = False

        Using con = New OdbcConnection

            con.ConnectionString = m_connString
            con.Open()

            Dim table = New DataTable

            '//テーブルのスキーマ情報を取得する。この場合列（フィールド）スキーマ
            table = GetColumnsSchema(con, "N9012_HIHGSTSTBL")

            '//列名に指定の物が含まれていない場合
            bNotFound = True
            ' Same scan-then-ALTER pattern, applied to N9012_HIHGSTSTBL with its own column
            ' prefix.
            For Each row As DataRow In table.Rows
                If row(m_ColIndex_TableName).ToString = "N9012_HIHGSTSTBL" AndAlso row(m_ColIndex_ColName).ToString = "N9012_SANWARISTRYMD" Then
                    bNotFound = False
                    Exit For
                End If
            Next
            If bNotFound = True Then
                strSQL = "ALTER TABLE N9012_HIHGSTSTBL ADD " _
                    & "N9012_SANWARISTRYMD TEXT(8)"
                m_objADOCn.Execute(strSQL)
            End If

            '//列名に指定の物が含まれていない場合
            bNotFound = True
            For Each row As DataRow In table.Rows
                If row(m_ColIndex_TableName).ToString = "N9012_HIHGSTSTBL" AndAlso row(m_ColIndex_ColName).ToString = "N9012_SANWARIENDYMD" Then
                    bNotFound = False
                    Exit For
                End If
            Next
            If bNotFound = True Then
                strSQL = "ALTER TABLE N9012_HIHGSTSTBL ADD " _
                    & "N9012_SANWARIENDYMD TEXT(8)"
                m_objADOCn.Execute(strSQL)
            End If

            '//列名に指定の物が含まれていない場合
            bNotFound = True
            For Each row As DataRow In table.Rows
                If row(m_ColIndex_TableName).ToString = "N9012_HIHGSTSTBL" AndAlso row(m_ColIndex_ColName).ToString = "N9012_POSTCODE" Then
                    bNotFound = False
                    Exit For
                End If
            Next
            If bNotFound = True Then
                strSQL = "ALTER TABLE N9012_HIHGSTSTBL ADD " _
                    & "N9012_POSTCODE TEXT(7)"
                m_objADOCn.Execute(strSQL)
            End If

        End Using

        Return True

Err_Renamed:

        errMsg = Err.Description

        On Error Resume Next

        ' As in the other ALTER handlers, the connection is closed, the message is logged and End
        ' stops the process.
        m_objADOCn.Close()

        '//エラー処理
        AP_end("異常終了：" & errMsg, 1) '//20180126

        End

        Return False
    End Function

    ''' <summary>
    ''' 表の列スキーマ (OdbcConnection.GetSchema("Columns") と同じ並び: カタログ, スキーマ, 表名, 列名)。
    ''' Mono の System.Data は ODBC のスキーマ情報を持たず GetSchema が使えないため、データベース (SQLite) の pragma_table_info から読む。
    ''' </summary>
    Private Function GetColumnsSchema(ByVal con As OdbcConnection, ByVal strTableName As String) As DataTable
        Dim cmd As New OdbcCommand("SELECT NULL, NULL, ?, name FROM pragma_table_info(?)", con)
        cmd.Parameters.AddWithValue("TABLE_NAME", strTableName)
        cmd.Parameters.AddWithValue("TABLE_NAME2", strTableName)
        GetColumnsSchema = New DataTable
        ' Example: a table with columns A and B yields two rows, (NULL, NULL, table, "A") and
        ' (NULL, NULL, table, "B"). A table that does not exist yields no rows, so every wanted
        ' column counts as missing.
        Call New OdbcDataAdapter(cmd).Fill(GetColumnsSchema)
    End Function

    ''' <summary>
    ''' N9010_CODETBL　削除処理
    ''' </summary>
    Private Function N9010_DBSetup_Delete( _
                        ByVal codeKBN As Integer, _
                        ByVal codeItem As Integer _
                    ) As Boolean

        '//初期設定
        Dim strSQL As String = String.Empty, errMsg As String = String.Empty '//20180126
        Dim objADORs As New Recordset
        On Error GoTo Err_Renamed

        ' The result stays False unless the DELETE completes.
        N9010_DBSetup_Delete = False

        strSQL = ""
        strSQL = strSQL & "DELETE FROM N9010_CODETBL "
        ' Both keys are Integer parameters, so only their digits and any minus sign enter the SQL
        ' text.
        strSQL = strSQL & "WHERE N9010_CODEKBN = " & codeKBN & " "
        strSQL = strSQL & "AND N9010_CODEITEM = " & codeItem & " "

        '//削除実行
        m_objADOCn.Execute(strSQL)

        N9010_DBSetup_Delete = True

        Exit Function

Err_Renamed:

        errMsg = Err.Description

        On Error Resume Next

        ' On failure, the shared connection is closed, the message is logged, and End stops the
        ' process instead of returning to Main.
        m_objADOCn.Close()

        '//エラー処理
        AP_end("異常終了：" & errMsg, 1) '//20180126

        N9010_DBSetup_Delete = False

        End

    End Function

    ''' <summary>
    ''' N9010_CODETBL　更新・登録処理
    ''' </summary>
    Private Function N9010_DBSetup_InsUpd( _
                        ByVal codeKBN As Integer, _
                        ByVal codeItem As Integer, _
                        ByVal codeItemNM As String, _
                        ByVal codeData As String, _
                        ByVal codeNum As Integer, _
                        ByVal codeKBNNM As String, _
                        ByVal codeUPDYMD As String _
                    ) As Boolean

        '//初期設定
        Dim strSQL As String = String.Empty, errMsg As String = String.Empty '//20180126
        Dim objADORs As New Recordset
        On Error GoTo Err_Renamed

        N9010_DBSetup_InsUpd = False

        strSQL = ""
        ' This SELECT only decides which statement is built below. Its rows are not read.
        strSQL = strSQL & "SELECT * FROM N9010_CODETBL "
        strSQL = strSQL & "WHERE N9010_CODEKBN = " & codeKBN & " "
        strSQL = strSQL & "AND N9010_CODEITEM = " & codeItem & " "

        '//データセット
        objADORs.Open(strSQL, m_objADOCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
        If objADORs.EOF = False Then
            ' The recordset is closed in both branches before the write statement runs on the same
            ' connection.
            objADORs.Close()
            objADORs = Nothing

            strSQL = ""
            strSQL = strSQL & "UPDATE N9010_CODETBL SET "
            ' The UPDATE also sets the two key columns, but to the values already required by its
            ' WHERE clause, so the key does not change.
            strSQL = strSQL & "N9010_CODEKBN       = " & codeKBN & ", "
            strSQL = strSQL & "N9010_CODEITEM      = " & codeItem & ", "
            ' Text values are wrapped in single quotes with each embedded quote doubled, so a'b is
            ' written as 'a''b'.
            strSQL = strSQL & "N9010_CODEITEMNM    = '" & Replace(codeItemNM, "'", "''") & "', "
            strSQL = strSQL & "N9010_CODEDATA      = '" & Replace(codeData, "'", "''") & "', "
            strSQL = strSQL & "N9010_CODENUM       = " & codeNum & ", "
            strSQL = strSQL & "N9010_CODEKBNNM     = '" & Replace(codeKBNNM, "'", "''") & "', "
            strSQL = strSQL & "N9010_CODEUPDYMD    = '" & Replace(codeUPDYMD, "'", "''") & "'  "
            strSQL = strSQL & "WHERE N9010_CODEKBN = " & codeKBN & " "
            strSQL = strSQL & "AND N9010_CODEITEM  = " & codeItem & ""
        Else
            objADORs.Close()
            objADORs = Nothing

            strSQL = ""
            ' The INSERT column list and the VALUES list below must stay in the same order. Text
            ' values are quoted and doubled as in the UPDATE branch.
            strSQL = strSQL & "INSERT INTO N9010_CODETBL ("
            strSQL = strSQL & "N9010_CODEKBN, "
            strSQL = strSQL & "N9010_CODEITEM, "
            strSQL = strSQL & "N9010_CODEITEMNM, "
            strSQL = strSQL & "N9010_CODEDATA, "
            strSQL = strSQL & "N9010_CODENUM, "
            strSQL = strSQL & "N9010_CODEKBNNM, "
            strSQL = strSQL & "N9010_CODEUPDYMD "
            strSQL = strSQL & ") VALUES ("
            strSQL = strSQL & "" & codeKBN & ", "
            strSQL = strSQL & "" & codeItem & ", '"
            strSQL = strSQL & "" & Replace(codeItemNM, "'", "''") & "', '"
            strSQL = strSQL & "" & Replace(codeData, "'", "''") & "', "
            strSQL = strSQL & "" & codeNum & ", '"
            strSQL = strSQL & "" & Replace(codeKBNNM, "'", "''") & "', '"
            strSQL = strSQL & "" & Replace(codeUPDYMD, "'", "''") & "')"
        End If

        '//更新・登録実行
        m_objADOCn.Execute(strSQL)

        N9010_DBSetup_InsUpd = True

        Exit Function

Err_Renamed:

        errMsg = Err.Description

        On Error Resume Next

        ' Same failure path as the other helpers: close the connection, log the message, then End.
        m_objADOCn.Close()

        '//エラー処理
        AP_end("異常終了：" & errMsg, 1) '//20180126

        N9010_DBSetup_InsUpd = False

        End

    End Function

    ''' <summary>
    ''' 異常終了時エラー表示並びにログ記入
    ''' </summary>
    ''' <param name="strMsg">エラーメッセージ</param>
    ''' <param name="lngEndStatus">終了ステータス</param>
    Private Sub AP_end(ByVal strMsg As String, ByVal lngEndStatus As Integer)

        ''// エラー内容をログエリアに記入する。
        On Error GoTo Err_Renamed

        ' Any error while logging sends control to the handler below, which ends the process.
        WriteErrLog(strMsg)

        Exit Sub

Err_Renamed:

        End

    End Sub

    Private Sub WriteErrLog(ByVal pStrMsg As String)

        On Error GoTo Err_Renamed

        Dim fp As Short

        ''/// ファイルオープン
        fp = FreeFile()
        ' OpenMode.Output creates Err.log in the application's directory or empties an existing
        ' one, so the file holds only the most recent message.
        FileOpen(fp, My.Application.Info.DirectoryPath & "\" & ERR_LOGNM, OpenMode.Output)
        ''/// ファイル入力
        PrintLine(fp, pStrMsg)
        ''/// ファイルクローズ
        FileClose(fp)

        Exit Sub

' Errors raised while writing the log stop here without being reported, so they never reach
' AP_end's handler.
Err_Renamed:

    End Sub

End Module
