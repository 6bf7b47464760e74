' Makes sure an ODBC-reachable database has a report-type master table and a view over the
' transmission table that reads display names from it. Main runs once per process: it fixes the
' thread culture, stops if another copy is running, clears the error log, then opens an ADO
' connection through the N_DensoDB DSN. Inside one transaction it looks for the table and, only
' when it is absent, calls three helpers in turn: create the table, fill it from dataList, then
' create the view. Each helper rolls back the transaction itself on failure and returns False, so
' Main just closes the connection; any failure text ends up in Err.log.
Imports System.Data
Imports ADOX

Module SELBELIA83

    ''' <summary>
    ''' Connection shared by Main and every helper; it is late-bound as Object, so the helpers'
    ''' Execute and RollbackTrans calls are resolved at run time.
    ''' </summary>
    Private m_objADOCn As Object = Nothing
    ''' <summary>
    ''' The log sits beside the executable. Main deletes it at start-up, so after a run it exists
    ''' only if something failed.
    ''' </summary>
    Private LOGPATH As String = My.Application.Info.DirectoryPath & "\Err.log"
    ''' <summary>
    ''' Shared scratch buffer for SQL text; each helper clears it before building its own statement.
    ''' </summary>
    Private strSql As String = String.Empty

    ''' <summary>
    ''' One seed row for the master table: a three-character code (it fills the TEXT(3) key column)
    ''' and its display name (up to TEXT(60)).
    ''' </summary>
    Structure lstN2030Data
        Dim strDATASBT As String
        Dim strDATASBTNM As String

        Public Sub New(ByVal pDATASBT As String, _
                       ByVal pDATASBTNM As String)
            Me.strDATASBT = pDATASBT
            Me.strDATASBTNM = pDATASBTNM
        End Sub
    End Structure

    ''' <summary>
    ''' Seed data for N2030_PRTDATASBTTBL. The codes must be unique because N2030_DATASBT is the
    ''' primary key, and must match the IN list in N2030_PRTDATASBTTBL_Insert; a code added here and
    ''' not there is always inserted, never updated.
    ''' </summary>
    Private dataList() As lstN2030Data = { _
         New lstN2030Data("E01", "未登録エラーリスト（受給者異動連絡票）") _
        ,New lstN2030Data("E02", "受給者情報エラーリスト（兼訂正票）") _
        ,New lstN2030Data("E03", "受給者異動連絡票情報エラー一覧") _
        ,New lstN2030Data("E04", "未登録エラーリスト（事業所異動連絡票）") _
        ,New lstN2030Data("E05", "事業所情報エラーリスト（兼訂正票）") _
        ,New lstN2030Data("E06", "事業所異動連絡票情報エラー一覧") _
        ,New lstN2030Data("E07", "介護給付費過誤申立書チェックエラーリスト") _
        ,New lstN2030Data("E08", "償還連絡票チェックエラーリスト") _
        ,New lstN2030Data("E09", "償還明細書チェックエラーリスト") _
        ,New lstN2030Data("E10", "高額介護サービス費給付判定結果情報未登録エラーリスト") _
        ,New lstN2030Data("E11", "高額介護サービス費給付判定結果エラー一覧表") _
        ,New lstN2030Data("E12", "共同処理用受給者異動受付情報未登録エラーリスト") _
        ,New lstN2030Data("E13", "共同処理用受給者情報エラーリスト（兼訂正票）") _
        ,New lstN2030Data("E14", "共同処理用受給者異動連絡票情報エラー一覧表") _
        ,New lstN2030Data("E15", "給付実績交換未登録エラーリスト") _
        ,New lstN2030Data("E16", "給付実績交換エラーリスト") _
        ,New lstN2030Data("EP1", "支給申請書兼自己負担額証明書エラーリスト") _
        ,New lstN2030Data("EP2", "補正済自己負担額情報未登録エラーリスト") _
        ,New lstN2030Data("EP3", "補正済自己負担額情報エラーリスト") _
        ,New lstN2030Data("EP4", "支給申請書兼自己負担額証明書未登録エラーリスト") _
        ,New lstN2030Data("EP5", "支給申請書兼自己負担額証明書エラーリスト") _
        ,New lstN2030Data("EP6", "支給申請書証明書関連エラーリスト") _
        ,New lstN2030Data("EP7", "支給額計算結果連絡票情報未登録エラーリスト") _
        ,New lstN2030Data("EP8", "支給額計算結果連絡票情報エラーリスト") _
        ,New lstN2030Data("EP9", "支給額計算・連絡票生成処理エラーリスト") _
        ,New lstN2030Data("EPA", "給付実績情報未登録エラーリスト") _
        ,New lstN2030Data("EPB", "給付実績情報エラーリスト") _
    }


    ''' <summary>
    ''' メイン処理
    ''' </summary>
    Public Sub Main()

        ' The catalog is used only to list table names through the open connection.
        Dim objCatalog As New ADOX.Catalog
        Dim objTable As ADOX.Table
        Dim blnExistence As Boolean = False
        Dim blnSeikei As Boolean = False
        ' Any failure in this start-up block ends Main silently, because no log is available yet.
        Try
            '地域設定の新元号対応
            Dim ci As New System.Globalization.CultureInfo("ja-JP", False)
            ' Keeps ja-JP formatting but replaces its calendar with the Gregorian one, so dates on
            ' this thread format with Western years.
            ci.DateTimeFormat.Calendar = New System.Globalization.GregorianCalendar()
            System.Threading.Thread.CurrentThread.CurrentCulture = ci

            '二重起動チェック
            If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length - 1 > 0 Then
                End
            End If
            'エラーログファイル削除
            If Dir(LOGPATH) <> "" Then
                ' A log is written only from Main's later blocks and the helpers, so a missing
                ' file afterwards means no logged failure in this run.
                Kill(LOGPATH)
            End If

        Catch
            Exit Sub
        End Try

        ' If the DSN is missing or the open fails, the message is logged and Main exits before any
        ' transaction starts.
        Try
            '環境情報取得
            Dim strADOCon As String = "DSN=N_DensoDB"

            '-- ADO Connection オブジェクト生成
            m_objADOCn = New ADODB.Connection

            '-- コネクションオープン
            m_objADOCn.Open(strADOCon)
        Catch
            WriteErrLog("異常終了：ＯＤＢＣのＤＳＮ情報が取得できません。")
            Exit Sub
        End Try

        Try
            ' The create, seed and view steps all share this transaction, so a failure in any of
            ' them leaves no partly built table behind.
            m_objADOCn.BeginTrans()

            '帳票種別マスタの存在チェック
            objCatalog.ActiveConnection = m_objADOCn
            ' String.Equals is an ordinal, case-sensitive match, so the table name must be spelled
            ' exactly as shown.
            blnExistence = False

            ' The catalog's Tables collection can include views and system tables; only the exact
            ' name below counts.
            For Each objTable In objCatalog.Tables
                If String.Equals(objTable.Name, "N2030_PRTDATASBTTBL") Then
                    blnExistence = True
                    Exit For
                End If
            Next

            ' If the table already exists, all three steps are skipped and the run only commits an
            ' empty transaction, so rows and the view are not refreshed on later runs.
            If blnExistence = False Then
                '帳票種別マスタのテーブル作成
                blnSeikei = N2030_PRTDATASBTTBL_Create()
                ' A helper that returns False has already rolled back and logged, so Main only
                ' closes here and must not roll back a second time.
                If blnSeikei = False Then
                    m_objADOCn.Close()
                    Exit Sub
                End If

                '帳票種別マスタのレコード挿入
                blnSeikei = N2030_PRTDATASBTTBL_Insert()
                If blnSeikei = False Then
                    m_objADOCn.Close()
                    Exit Sub
                End If

                '帳票種別マスタの逆引用Ｑ作成
                blnSeikei = Q_N0010_DENSOTBLPRT_Create()
                If blnSeikei = False Then
                    m_objADOCn.Close()
                    Exit Sub
                End If

            End If

            ' Reached when the table existed or all three helpers returned True.
            m_objADOCn.CommitTrans()
            m_objADOCn.Close()

        Catch ex As Exception
            ' Catches failures outside the helpers (the catalog scan, the commit); rollback and
            ' close are each wrapped so a second error cannot hide the logged one.
            WriteErrLog("異常終了：" & ex.Message)
            Try
                m_objADOCn.RollbackTrans()
            Catch
            End Try
            Try
                m_objADOCn.Close()
            Catch
            End Try
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' エラーログ出力処理
    ''' </summary>
    Private Sub WriteErrLog(ByVal pStrMsg As String)

        ' FreeFile picks an unused file number, so the log does not clash with other open legacy
        ' file handles.
        Dim FileNum As Short = 0

        Try
            FileNum = FreeFile()

            ' OpenMode.Output replaces any earlier content, so if several messages are logged in
            ' one run only the last is kept; write errors are ignored.
            FileOpen(FileNum, LOGPATH, OpenMode.Output)
            PrintLine(FileNum, pStrMsg)
            FileClose(FileNum)

        Catch
        End Try

    End Sub

    ''' <summary>
    ''' 帳票種別マスタのテーブル作成
    ''' </summary>
    Private Function N2030_PRTDATASBTTBL_Create() As Boolean
        Try
            ' Assigning the function name sets the return value, so an early exception still
            ' returns False.
            N2030_PRTDATASBTTBL_Create = False

            strSql = ""
            strSql = strSql & "CREATE TABLE [N2030_PRTDATASBTTBL] ("
            strSql = strSql & "[N2030_DATASBT] TEXT(3) NOT NULL,"
            strSql = strSql & "[N2030_DATASBTNM] TEXT(60) ,"
            strSql = strSql & "[N2030_EXCELTEMP] TEXT(16) ,"
            strSql = strSql & "[N2030_PRINTUSEKBN] TEXT(1) ,"
            strSql = strSql & "[N2030_CONVUSEKBN] TEXT(1) ,"
            strSql = strSql & "[N2030_RECSIZE] LONG ,"
            strSql = strSql & "[N2030_SYSUSERID] TEXT(8) ,"
            strSql = strSql & "[N2030_SYSREGDATE] DATETIME ,"
            strSql = strSql & "[N2030_SYSUPDDATE] DATETIME ,"
            strSql = strSql & "[N2030_DUMMY] TEXT(20) ,"
            ' The primary key on N2030_DATASBT makes the view's join to this table match at most
            ' one row per code.
            strSql = strSql & "CONSTRAINT [PrimaryKey] PRIMARY KEY ([N2030_DATASBT]));"

            ' The DDL runs inside Main's open transaction.
            m_objADOCn.Execute(strSql)

            N2030_PRTDATASBTTBL_Create = True

        Catch ex As Exception
            ' Rolls back Main's transaction here, so callers must not roll back again after a
            ' False result.
            m_objADOCn.RollbackTrans()
            WriteErrLog("異常終了：" & ex.Message)
            N2030_PRTDATASBTTBL_Create = False
        End Try

    End Function

    ''' <summary>
    ''' 帳票種別マスタのレコード挿入
    ''' </summary>
    Private Function N2030_PRTDATASBTTBL_Insert() As Boolean

        ' A static cursor is needed so RecordCount gives a real count for the loop below.
        Dim objRecordset As ADODB.Recordset = New ADODB.Recordset
        Dim strdatalist As ArrayList = New ArrayList
        Dim i As Integer
        ' Stays False unless every statement succeeds.
        N2030_PRTDATASBTTBL_Insert = False

        Try
            strSql = ""
            ' Finds which seed codes already exist. When called right after the table is created,
            ' the result is empty and every entry becomes an INSERT.
            strSql = strSql & "SELECT N2030_DATASBT FROM N2030_PRTDATASBTTBL "
            strSql = strSql & "WHERE N2030_DATASBT in('E01','E02','E03','E04','E05','E06','E07', "
            strSql = strSql & "'E08','E09','E10','E11','E12','E13','E14','E15','E16','EP1','EP2',"
            strSql = strSql & "'EP3','EP4','EP5','EP6','EP7','EP8','EP9','EPA','EPB')"

            objRecordset.Open(strSql, m_objADOCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)
            ' Collects existing keys into strdatalist; the loop runs RecordCount times and moves
            ' forward one row each time.
            For i = 0 To objRecordset.RecordCount - 1
                strdatalist.Add(objRecordset.Fields("N2030_DATASBT").Value)
                objRecordset.MoveNext()
            Next
            objRecordset.Close()
            objRecordset = Nothing

            ' For each seed entry, an existing key gets an UPDATE and a new key gets an INSERT, so
            ' running this twice does not break the primary key. For example, if E03 already
            ' exists, only its name and fixed columns are rewritten.
            For i = 0 To dataList.Count() - 1
                If strdatalist.Contains(dataList(i).strDATASBT) Then
                    strSql = ""
                    strSql = strSql & "UPDATE N2030_PRTDATASBTTBL SET "
                    ' Values are pasted straight into the SQL text, so a name containing a single
                    ' quote would break the statement.
                    strSql = strSql & "N2030_DATASBTNM      = '" & dataList(i).strDATASBTNM & "', "
                    strSql = strSql & "N2030_EXCELTEMP      = '', "
                    strSql = strSql & "N2030_PRINTUSEKBN    = '0', "
                    strSql = strSql & "N2030_CONVUSEKBN     = '0', "
                    strSql = strSql & "N2030_RECSIZE        = 0, "
                    strSql = strSql & "N2030_SYSUSERID      = 'NAA01', "
                    strSql = strSql & "N2030_SYSREGDATE     = #2015/12/21 00:00:00#, "
                    strSql = strSql & "N2030_SYSUPDDATE     = #2015/12/21 00:00:00#, "
                    strSql = strSql & "N2030_DUMMY          = 'エラーリスト伝送時の帳票名表示不正対応' "
                    strSql = strSql & "WHERE N2030_DATASBT  = '" & dataList(i).strDATASBT & "'"
                Else
                    ' The column list and value list must stay in the same order; all rows get the
                    ' same fixed flags, zero record size, user ID and registration and update
                    ' timestamps.
                    strSql = ""
                    strSql = strSql & "INSERT INTO N2030_PRTDATASBTTBL ("
                    strSql = strSql & "N2030_DATASBT, "
                    strSql = strSql & "N2030_DATASBTNM, "
                    strSql = strSql & "N2030_EXCELTEMP, "
                    strSql = strSql & "N2030_PRINTUSEKBN, "
                    strSql = strSql & "N2030_CONVUSEKBN, "
                    strSql = strSql & "N2030_RECSIZE, "
                    strSql = strSql & "N2030_SYSUSERID, "
                    strSql = strSql & "N2030_SYSREGDATE, "
                    strSql = strSql & "N2030_SYSUPDDATE, "
                    strSql = strSql & "N2030_DUMMY"
                    strSql = strSql & ") VALUES ("
                    strSql = strSql & "'" & dataList(i).strDATASBT & "', "
                    strSql = strSql & "'" & dataList(i).strDATASBTNM & "', "
                    strSql = strSql & "'', "
                    strSql = strSql & "'0', "
                    strSql = strSql & "'0', "
                    strSql = strSql & "0, "
                    strSql = strSql & "'NAA01', "
                    strSql = strSql & "#2015/12/21 00:00:00#, "
                    strSql = strSql & "#2015/12/21 00:00:00#, "
                    strSql = strSql & "'エラーリスト伝送時の帳票名表示不正対応' "
                    strSql = strSql & ")"
                End If
                ' Each row runs as its own statement; the first failure jumps to the Catch, which
                ' rolls back every row written so far.
                m_objADOCn.Execute(strSql)

            Next i
            N2030_PRTDATASBTTBL_Insert = True

        Catch ex As Exception
            ' As in the create step, the rollback here ends Main's transaction.
            m_objADOCn.RollbackTrans()
            WriteErrLog("異常終了：" & ex.Message)
            N2030_PRTDATASBTTBL_Insert = False
        End Try

    End Function

    ''' <summary>
    ''' 帳票種別マスタの逆引用Ｑ作成
    ''' </summary>
    Private Function Q_N0010_DENSOTBLPRT_Create() As Boolean
        Try
            ' False is the default if the DDL below fails.
            Q_N0010_DENSOTBLPRT_Create = False

            strSql = ""
            ' Running CREATE VIEW when the view already exists fails, which rolls back the whole
            ' setup, including the new table.
            strSql = "CREATE VIEW Q_N0010_DENSOTBLPRT AS "
            strSql = strSql & "SELECT DISTINCTROW "
            strSql = strSql & "N0010_DENSOTBL.N0010_OWNNO, "
            strSql = strSql & "N0010_DENSOTBL.N0010_KAKUNO, "
            strSql = strSql & "N0010_DENSOTBL.N0010_SEIRNO, "
            strSql = strSql & "N0010_DENSOTBL.N0010_SRDATE, "
            strSql = strSql & "N0010_DENSOTBL.N0010_DENBNSBT, "
            strSql = strSql & "N1020_DENBSBTTBL.N1020_DENBNNM, "
            strSql = strSql & "N0010_DENSOTBL.N0010_DELETENO, "
            strSql = strSql & "N0010_DENSOTBL.N0010_ANSERKBN, "
            strSql = strSql & "N1090_ANSERTBL.N1090_ANSERINF, "
            strSql = strSql & "N0010_DENSOTBL.N0010_NEWMAILKBN, "
            strSql = strSql & "N0010_DENSOTBL.N0010_SUBJECT, "
            strSql = strSql & "N0010_DENSOTBL.N0010_DATE, "
            strSql = strSql & "N0010_DENSOTBL.N0010_FROM, "
            strSql = strSql & "N0010_DENSOTBL.N0010_TO, "
            strSql = strSql & "N0010_DENSOTBL.N0010_TEXTSUBJECT, "
            strSql = strSql & "N0010_DENSOTBL.N0010_TEXT, "
            strSql = strSql & "N0010_DENSOTBL.N0010_VERSION, "
            strSql = strSql & "N0010_DENSOTBL.N0010_FILENUM, "
            strSql = strSql & "N0010_DENSOTBL.N0010_ADDFILENM, "
            strSql = strSql & "N0010_DENSOTBL.N0010_DATASBT, "
            ' Picks the display name per transmission row: if no master row matched (the N2030 key
            ' is Null), the N1030 name is used; otherwise the N2030 name. A row with code E05
            ' therefore shows the name seeded above, and a code missing from the master table
            ' falls back to N1030.
            strSql = strSql & "IIF(ISNULL(N2030_PRTDATASBTTBL.N2030_DATASBT),N1030_DATASBTTBL.N1030_DATASBTNM, "
            strSql = strSql & "N2030_PRTDATASBTTBL.N2030_DATASBTNM) as N1030_DATASBTNM, "
            strSql = strSql & "N0010_DENSOTBL.N0010_NGERRORCD, "
            strSql = strSql & "N1040_ERRORCDTBL.N1040_NGERRORIF, "
            strSql = strSql & "N0010_DENSOTBL.N0010_SINSAYM, "
            strSql = strSql & "N0010_DENSOTBL.N0010_SINSAFILENUM, "
            strSql = strSql & "N0010_DENSOTBL.N0010_RECYCLEKBN, "
            strSql = strSql & "N0010_DENSOTBL.N0010_RECYCLEDATE, "
            strSql = strSql & "N0010_DENSOTBL.N0010_PARAMETER, "
            strSql = strSql & "N0010_DENSOTBL.N0010_IFURL "
            strSql = strSql & "FROM "
            ' The nested RIGHT JOINs keep every N0010_DENSOTBL row even when no answer or
            ' message-type match exists, and the LEFT JOINs add lookups without dropping rows; the
            ' parentheses are needed for this multi-join syntax.
            strSql = strSql & "(( "
            strSql = strSql & "(N1090_ANSERTBL "
            strSql = strSql & "RIGHT JOIN ("
            strSql = strSql & "N1020_DENBSBTTBL "
            strSql = strSql & "RIGHT JOIN N0010_DENSOTBL ON N1020_DENBSBTTBL.N1020_DENBNSBT = N0010_DENSOTBL.N0010_DENBNSBT "
            strSql = strSql & ") ON N1090_ANSERTBL.N1090_ANSERKBN = N0010_DENSOTBL.N0010_ANSERKBN "
            strSql = strSql & ") "
            strSql = strSql & "LEFT JOIN N1030_DATASBTTBL ON N0010_DENSOTBL.N0010_DATASBT = N1030_DATASBTTBL.N1030_DATASBT "
            strSql = strSql & ") "
            strSql = strSql & "LEFT JOIN N2030_PRTDATASBTTBL ON N0010_DENSOTBL.N0010_DATASBT = N2030_PRTDATASBTTBL.N2030_DATASBT "
            strSql = strSql & ") "
            ' The error-code lookup is also a LEFT JOIN, so rows with no matching error code still
            ' appear with a Null description.
            strSql = strSql & "LEFT JOIN N1040_ERRORCDTBL ON N0010_DENSOTBL.N0010_NGERRORCD = N1040_ERRORCDTBL.N1040_NGERRORCD; "

            m_objADOCn.Execute(strSql)

            Q_N0010_DENSOTBLPRT_Create = True

        Catch ex As Exception
            ' Rolls back the view, the table and the seed rows together, since all belong to the
            ' same transaction.
            m_objADOCn.RollbackTrans()
            WriteErrLog("異常終了：" & ex.Message)
            Q_N0010_DENSOTBLPRT_Create = False
        End Try

    End Function


End Module
