' Registers version-history rows from SetUp.ini into the N9010_VERSIONTBL table through an ODBC
' data source. Main first fixes the thread culture, stops if another copy is running and clears
' the previous Err.log. It then reads the DSN name from the INI and opens the module-level
' connection. DBSetup_Insert uses that connection for a single transaction covering every entry.
' Each failure path passes its message to AP_end, which writes it through WriteErrLog to Err.log
' in the application folder.
Option Strict Off
Option Explicit On

Module NTUSUB_VERUP
    Private Const ERR_LOGNM As String = "Err.log"
    ''' <summary>
    ''' Late-bound ADO connection. Main opens it, and DBSetup_Insert runs the transaction, duplicate
    ''' checks and inserts on it.
    ''' </summary>
    Private m_objADOCn As Object

    Public Sub Main()
        Dim strWork As String
        Dim strODBCDsnName As String
        Dim cul1 As System.Globalization.CultureInfo

        Dim sb As New System.Text.StringBuilder("", 512)
        On Error GoTo StpErr

        '// カルチャー情報を変更、和暦を使用しない
        cul1 = New System.Globalization.CultureInfo("ja-JP", False)
        ' Keeps the ja-JP formats but replaces the Japanese era calendar with the Gregorian one.
        ' Today() strings later placed in SQL date literals therefore carry a Western year.
        cul1.DateTimeFormat.Calendar = New System.Globalization.GregorianCalendar()
        System.Threading.Thread.CurrentThread.CurrentCulture = cul1

        ' Ends at once if another process with this executable's name is running. This happens
        ' before Err.log is deleted, so a second copy leaves the first copy's log alone.
        If System.Diagnostics.Process.GetProcessesByName( _
          System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length _
            > 1 Then
            End
        End If

        ' Removes the previous run's log, so any Err.log present afterwards comes from this run.
        ' Dir returns an empty string when the file is absent.
        If Dir(My.Application.Info.DirectoryPath & "\" & ERR_LOGNM) <> "" Then
            Kill(My.Application.Info.DirectoryPath & "\" & ERR_LOGNM)
        End If

        ' A missing key yields the empty default. The connection string then becomes "DSN=", and
        ' the Open below fails and is logged.
        Call GetPrivateProfileString("Option Information", _
                                     "UseOdbcDsn", _
                                     "", _
                                     sb, _
                                     512, _
                                     My.Application.Info.DirectoryPath & NUT_INI.NUT01_CNSINI)

        strODBCDsnName = NullTrim(sb.ToString())

        ' DB AR_EXE Connectionオブジェクト作成
        On Error Resume Next

        Dim strObjADOCn1 As String
        strObjADOCn1 = "DSN=" & strODBCDsnName

        ' Errors from Open are caught inline under Resume Next so the provider's description can
        ' be logged. The StpErr handler is restored afterwards.
        m_objADOCn = New ADODB.Connection
        m_objADOCn.Open(strObjADOCn1)
        If Err.Number <> 0 Then
            strWork = Err.Description
            Call AP_end("異常終了：" & strWork, 1)
            Exit Sub
        End If

        On Error GoTo StpErr

        strWork = ""
        ' The Boolean result is not checked, because DBSetup_Insert rolls back and logs its own
        ' failures.
        Call DBSetup_Insert(strWork)

        Exit Sub
StpErr:
        strWork = Err.Description

        Call AP_end("異常終了：" & strWork, 1)
    End Sub
    '-----------------------------------------------------------------------
    Private Function DBSetup_Insert(ByRef pStrMsg As String) As Boolean
        ' Loops over sections EntryApp1..EntryAppN, with N taken from Count. Within each section
        ' it loops over Text1..TextM, with M taken from TextCount, and inserts one row per text
        ' line with N9010_SEQ set to the line number. Example: Count=2 and TextCount=3 in
        ' EntryApp1 give up to three rows for that application, with SEQ 1 to 3. All inserts share
        ' the transaction begun below, so an error anywhere leaves no partial rows.
        Dim lngCnt As Short
        Dim lngTxtCnt As Short
        Dim objRs As New ADODB.Recordset
        Dim strKey As String
        Dim strSQL As String
        Dim sb As New System.Text.StringBuilder("", 512)
        '////////////////////////////////////////////////////////////////

        On Error GoTo StpErr

        '   関数名 : DBSetup_Insert
        '   機能   : SetUpデータベースに情報を登録する
        '   返り値 : Boolean (True:=成功,False:=失敗)
        '   機能説明 : SetUp情報をINIファイルから読込む
        '            :

        DBSetup_Insert = False
        pStrMsg = ""
        m_objADOCn.BeginTrans()            '-- トランザクション開始 --

        Call GetPrivateProfileString("VersionTBL Information", _
                                     "Count", _
                                     "", _
                                     sb, _
                                     512, _
                                     My.Application.Info.DirectoryPath & NUT_INI.NUT01_CNSINI)

        NUT_INI.g_Cnt = NullTrim(sb.ToString())

        Dim ServerDate As String
        ' Converted to a string with the culture set in Main. Every row inserted in this run
        ' therefore gets the same N9010_INTRODATE.
        ServerDate = Today()

        If NUT_INI.g_Cnt > 0 Or NUT_INI.g_Cnt <> "" Then
            For lngCnt = 1 To NUT_INI.g_Cnt
                strKey = "EntryApp" & CStr(lngCnt)

                'Name:（実行モジュール）
                Call GetPrivateProfileString(strKey, _
                                             "Name", _
                                             "", _
                                             sb, _
                                             512, _
                                             My.Application.Info.DirectoryPath & NUT_INI.NUT01_CNSINI)

                ' sb is reused for every read. Each call overwrites the buffer, and NullTrim cuts
                ' the result at the first null character.
                NUT_INI.g_Name = NullTrim(sb.ToString())

                'Version:（バージョン(V01L001形式)）
                Call GetPrivateProfileString(strKey, _
                                             "Version", _
                                             "", _
                                             sb, _
                                             512, _
                                             My.Application.Info.DirectoryPath & NUT_INI.NUT01_CNSINI)

                NUT_INI.g_Ver = NullTrim(sb.ToString())

                'APPNAME:（アプリケーション名称[漢字]）
                Call GetPrivateProfileString(strKey, _
                                             "AppName", _
                                             "", _
                                             sb, _
                                             512, _
                                             My.Application.Info.DirectoryPath & NUT_INI.NUT01_CNSINI)

                NUT_INI.g_AppName = NullTrim(sb.ToString())

                'ReleaseDate:（リリース日）
                Call GetPrivateProfileString(strKey, _
                                             "ReleaseDate", _
                                             "", _
                                             sb, _
                                             512, _
                                             My.Application.Info.DirectoryPath & NUT_INI.NUT01_CNSINI)

                NUT_INI.g_RleDate = NullTrim(sb.ToString())

                'TextCount（説明文行数）
                Call GetPrivateProfileString(strKey, _
                                             "TextCount", _
                                             "", _
                                             sb, _
                                             512, _
                                             My.Application.Info.DirectoryPath & NUT_INI.NUT01_CNSINI)

                NUT_INI.g_TxtCnt = NullTrim(sb.ToString())

                'SysUserID（システムユーザーID）
                Call GetPrivateProfileString(strKey, _
                                             "SysUserID", _
                                             "", _
                                             sb, _
                                             512, _
                                             My.Application.Info.DirectoryPath & NUT_INI.NUT01_CNSINI)

                NUT_INI.g_SysUserID = NullTrim(sb.ToString())

                ' AndAlso stops on an empty TextCount before the numeric comparison runs. An entry
                ' without text lines therefore inserts nothing.
                If NUT_INI.g_TxtCnt <> "" AndAlso NUT_INI.g_TxtCnt > 0 Then
                    For lngTxtCnt = 1 To NUT_INI.g_TxtCnt
                        Dim StrKey2 As String
                        StrKey2 = "Text" & CStr(lngTxtCnt)

                        Call GetPrivateProfileString(strKey, _
                                                     StrKey2, _
                                                     "", _
                                                     sb, _
                                                     512, _
                                                     My.Application.Info.DirectoryPath & NUT_INI.NUT01_CNSINI)

                        NUT_INI.g_Txt = NullTrim(sb.ToString())

                        '-- 名称チェック --
                        objRs = New ADODB.Recordset

                        strSQL = ""
                        ' Looks for a row with the same application name, release date and
                        ' sequence number. Single quotes in the name are doubled so they stay
                        ' inside the SQL literal, and the release date is written as a #...# date
                        ' literal.
                        strSQL = strSQL & "SELECT * FROM N9010_VERSIONTBL "
                        strSQL = strSQL & "WHERE N9010_EXEDLLNAME = '" & Replace(NUT_INI.g_Name, "'", "''") & "'"
                        strSQL = strSQL & " AND   N9010_RELEASEDATE = #" & NUT_INI.g_RleDate & "#"
                        strSQL = strSQL & " AND   N9010_SEQ = " & lngTxtCnt

                        'Recordsetのオープン
                        Call objRs.Open(strSQL, m_objADOCn, ADODB.CursorTypeEnum.adOpenStatic, ADODB.LockTypeEnum.adLockUnspecified)

                        ' A match exits only the inner loop. That text line and the later lines of
                        ' the same entry are skipped, and the outer loop moves on to the next
                        ' EntryApp section. The True set here is replaced by the final result.
                        If Not objRs.EOF Then
                            Call objRs.Close()
                            objRs = Nothing
                            DBSetup_Insert = CBool(1)     '-- 既存データ存在 --
                            Exit For
                        End If

                        Call objRs.Close()
                        objRs = Nothing

                        strSQL = ""
                        strSQL = strSQL & "INSERT INTO N9010_VERSIONTBL ("
                        strSQL = strSQL & "N9010_EXEDLLNAME, "
                        strSQL = strSQL & "N9010_VERSION, "
                        strSQL = strSQL & "N9010_SEQ, "
                        strSQL = strSQL & "N9010_APPNAME, "
                        strSQL = strSQL & "N9010_RELEASEDATE, "
                        strSQL = strSQL & "N9010_INTRODATE, "
                        strSQL = strSQL & "N9010_TEXT, "
                        strSQL = strSQL & "N9010_YOBI1, "
                        strSQL = strSQL & "N9010_YOBI2, "
                        strSQL = strSQL & "N9010_YOBI3, "
                        strSQL = strSQL & "N9010_YOBI4, "
                        strSQL = strSQL & "N9010_YOBI5, "
                        strSQL = strSQL & "N9010_SYSUSERID, "
                        strSQL = strSQL & "N9010_SYSREGDATE, "
                        strSQL = strSQL & "N9010_SYSUPDDATE, "
                        strSQL = strSQL & "N9010_DUMMY"
                        strSQL = strSQL & ") VALUES ("
                        strSQL = strSQL & "'" & Replace(NUT_INI.g_Name, "'", "''") & "', "
                        strSQL = strSQL & "'" & Replace(NUT_INI.g_Ver, "'", "''") & "', "
                        strSQL = strSQL & "'" & lngTxtCnt & "', "
                        strSQL = strSQL & "'" & Replace(NUT_INI.g_AppName, "'", "''") & "', "
                        strSQL = strSQL & "'" & Replace(NUT_INI.g_RleDate, "'", "''") & "', "
                        ' INTRODATE takes the run date, while the registration and update dates
                        ' both take the INI release date. The spare YOBI columns and DUMMY get
                        ' empty strings.
                        strSQL = strSQL & "#" & ServerDate & "#, "
                        strSQL = strSQL & "'" & Replace(NUT_INI.g_Txt, "'", "''") & "', "
                        strSQL = strSQL & "'', "
                        strSQL = strSQL & "'', "
                        strSQL = strSQL & "'', "
                        strSQL = strSQL & "'', "
                        strSQL = strSQL & "'', "
                        strSQL = strSQL & "'" & Replace(NUT_INI.g_SysUserID, "'", "''") & "', "
                        strSQL = strSQL & "#" & NUT_INI.g_RleDate & "#, "
                        strSQL = strSQL & "#" & NUT_INI.g_RleDate & "#, "
                        strSQL = strSQL & "'' "
                        strSQL = strSQL & ")"

                        Call m_objADOCn.Execute(strSQL)
                    Next
                End If

            Next
        End If

        ' Reached only when every read, query and insert has succeeded.
        Call m_objADOCn.CommitTrans()    '-- コミットトランザクション --
        DBSetup_Insert = CBool(1)

        Exit Function
StpErr:
        Dim strWork As String
        strWork = Err.Description

        ' Resume Next stops a failing rollback from re-entering this handler, for example when
        ' BeginTrans itself failed.
        On Error Resume Next

        Call m_objADOCn.RollbackTrans()    '-- ロールバック トランザクション --

        Call AP_end("異常終了：" & strWork, 1)

        DBSetup_Insert = False

    End Function
    '-----------------------------------------------------------------------
    Private Sub AP_end(ByVal StrMsg As String, ByVal lngEndStatus As Integer)
        '////// ロギング
        On Error GoTo AP_end_Exit
        ' If writing the log raises an error, the process ends. Otherwise control returns to the
        ' caller, which stops its own work.
        Call WriteErrLog(StrMsg)
        Exit Sub
AP_end_exit:
        End
    End Sub
    '-------------------------------------------------------------------------
    Private Sub WriteErrLog(ByVal pStrMsg As String)
        'エラーログの出力
        Dim lngFileNum As Short     'FileOpen用

        On Error GoTo WriteErrLog_Err

        ' OpenMode.Output replaces any existing file, so the log holds only the latest message.
        ' Errors here fall to WriteErrLog_Err and are dropped.
        lngFileNum = FreeFile()
        FileOpen(lngFileNum, My.Application.Info.DirectoryPath & "\" & ERR_LOGNM, OpenMode.Output)
        PrintLine(lngFileNum, pStrMsg)
        FileClose(lngFileNum)

WriteErrLog_Exit:
        Exit Sub

WriteErrLog_Err:

    End Sub
    '-------------------------------------------------------------------------
    Public Function NullTrim(ByVal strBuff As String) As String
        ' Returns the text before the first Chr(0), or the whole string if there is none. For
        ' example, "ABC" & Chr(0) & "xx" gives "ABC". Unqualified calls in this module use this
        ' copy, which returns Nothing on an error instead of ending the process.
        Dim offset As Integer

        On Error GoTo NullTrimErr

        offset = InStr(strBuff, Chr(0))

        If offset = 0 Then
            NullTrim = strBuff
        Else
            NullTrim = Left(strBuff, offset - 1)
        End If

        Exit Function
        '-- Err
NullTrimErr:
        Exit Function


    End Function
End Module
