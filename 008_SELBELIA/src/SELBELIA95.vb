' Upserts eight fixed rows into the code table N9010_CODETBL over the ODBC DSN, then adds eight
' columns to N9006_SGSARVIDOTBL and N9008_SGSARVTSTBL when their column counts show the columns
' are missing, all in one ADODB transaction. Main prepares the culture, stops if another process
' of the same name is running, deletes the previous log, and calls EntryDBSetup. EntryDBSetup
' builds every statement through small SQL-returning helpers and returns an empty string on
' success or an error text on failure. Main then deletes the log on success or writes that text to
' it. The connection and log path are module-level state shared by these methods.
Option Explicit On

Imports System.IO
Imports System.Globalization
Imports System.Threading
Imports ADODB

Module SELBELIA95

    ''' <summary>
    ''' 障害支援区分サービス種類マスタ登録・更新
    ''' </summary>
    Private m_objADOCn As Connection                         'インスタンス取得
    ''' <summary>
    ''' The log sits beside the executable, and each run replaces it, because the StreamWriter below
    ''' is opened without append.
    ''' </summary>
    Private ReadOnly m_ErrLogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SELBELIA95.log")
    Private m_connString As String = "DSN=N_EntryDB"

    ''' <summary>
    ''' The empty or non-empty strMsg is the only success signal: empty deletes the log, anything
    ''' else is written to it.
    ''' </summary>
    Public Sub Main()

        Dim strMsg As String = String.Empty

        Try

            ' Japanese culture with a Gregorian calendar, so the timestamp in WriteErrLog is
            ' formatted with Western years and not the Japanese era calendar.
            Dim ci As New CultureInfo("ja-JP", False)
            ci.DateTimeFormat.Calendar = New GregorianCalendar()
            Thread.CurrentThread.CurrentCulture = ci

            ' 二重起動ならば終了
            If System.Diagnostics.Process.GetProcessesByName( _
                System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length - 1 > 0 Then
                End
            End If

            ' Dir returns an empty string when the file is missing, so Kill runs only on an
            ' existing log and a stale log from an earlier run never survives.
            If Dir(m_ErrLogFile) <> "" Then
                Kill(m_ErrLogFile)
            End If


            ' EntryDBSetup catches its own database errors, so this catch only turns anything that
            ' escapes it into the log message.
            Try
                strMsg = EntryDBSetup()

            Catch ex As Exception
                strMsg = ex.Message
            End Try

            Try
                ' Any failure while deleting or writing the log is swallowed, so Main finishes
                ' without reporting it.
                If String.IsNullOrEmpty(strMsg) = True Then
                    File.Delete(m_ErrLogFile)
                Else
                    WriteErrLog(strMsg)
                End If
            Catch ex As Exception
            End Try

        Catch ex As Exception
            ' Err.Description holds the text of the exception caught by the surrounding catch.
            WriteErrLog(String.Format("異常終了：{0}", Err.Description))

        End Try


    End Sub

    ''' <summary>
    ''' Writes one timestamp followed by the message, with no trailing newline, replacing the whole
    ''' file; I/O errors are ignored.
    ''' </summary>
    Private Sub WriteErrLog(ByVal pStrMsg As String)

        Try

            ' Writer インスタンス作成
            Using sw As New StreamWriter(m_ErrLogFile)

                sw.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "))
                sw.Write(pStrMsg)
                sw.Flush()
                sw.Close()

            End Using

        Catch ex As Exception
        End Try


    End Sub

#Region "障害支援区分サービス種類マスタ登録・更新"
    ''' <summary>
    ''' Values for one N9010_CODETBL row: the code kbn and item form the lookup key, and the
    ''' remaining fields fill the name, data, number, kbn name and update date columns.
    ''' </summary>
    Public Structure ServiceSBT
        Public intCodeKbn As Integer
        Public intCodeItem As Integer

        Public strCodeItemNm As String

        Public strCodeDate As String

        Public intCodeNum As Integer

        Public strCodeKbnNm As String

        Public strUPDYmd As String

        Public Sub New(ByVal CodeKbn As Integer, ByVal CodeItem As Integer, ByVal CodeItemNm As String, _
                       ByVal CodeDate As String, ByVal CodeNum As Integer, ByVal CodeKbnNm As String, ByVal UPDYmd As String)

            intCodeKbn = CodeKbn

            intCodeItem = CodeItem

            strCodeItemNm = CodeItemNm

            strCodeDate = CodeDate

            intCodeNum = CodeNum

            strCodeKbnNm = CodeKbnNm
            strUPDYmd = UPDYmd
        End Sub
    End Structure

#End Region

    ''' <summary>
    ''' Returns an empty string when everything commits, the DSN message when the connection cannot
    ''' be opened, or the exception message after a rollback.
    ''' </summary>
    Private Function EntryDBSetup() As String

        Dim strErr As String = String.Empty

        Dim strSql As String = String.Empty

        Dim strupdateSql As String = String.Empty

        Dim strInsertSql As String = String.Empty

#Region "障害支援区分サービス種類マスタ登録・更新"

        Dim strSQLS As String = String.Empty

        Dim strSelSql As String = String.Empty

        Dim strAlterSql As String = String.Empty
#End Region
        ' The same Recordset is reused for every query, so each Open is preceded by closing the
        ' previous result.
        Dim rstN9010 As New Recordset
        ' Dimension 7 gives eight elements, indexes 0 to 7: kbn 524 to 527, each with item 1 and
        ' item 2, and only item 1 carrying the kbn name.
        Dim bSvcSBT(7) As ServiceSBT

        bSvcSBT(0) = New ServiceSBT(524, 1, "無し", "1", 0, "運動器機能向上体制区分", "20170925")
        bSvcSBT(1) = New ServiceSBT(524, 2, "有り", "2", 0, "", "20170925")
        bSvcSBT(2) = New ServiceSBT(525, 1, "無し", "1", 0, "栄養マネジメント（改善）体制区分", "20170925")
        bSvcSBT(3) = New ServiceSBT(525, 2, "有り", "2", 0, "", "20170925")
        bSvcSBT(4) = New ServiceSBT(526, 1, "無し", "1", 0, "口腔機能向上体制区分", "20170925")
        bSvcSBT(5) = New ServiceSBT(526, 2, "有り", "2", 0, "", "20170925")
        bSvcSBT(6) = New ServiceSBT(527, 1, "無し", "1", 0, "事業所評価加算区分", "20170925")
        bSvcSBT(7) = New ServiceSBT(527, 2, "有り", "2", 0, "", "20170925")

        Try

            ' A connection failure returns before BeginTrans, so the catch below never has to roll
            ' back an unopened transaction.
            Try
                m_objADOCn = New Connection
                m_objADOCn.Open(m_connString)
            Catch
                strErr = "異常終了：ＯＤＢＣのＤＳＮ情報が取得できません。"
                Return strErr
            End Try

            ' The upserts and both ALTER statements share this transaction; an exception at any
            ' step reaches the catch and RollbackTrans.
            m_objADOCn.BeginTrans()
            For Each row As ServiceSBT In bSvcSBT
                ' Integer key fields are converted to the String parameters, so 524 and 1 become
                ' "524" and "1" in the WHERE clause.
                strSql = N9010_DBSetup_Sel(row.intCodeKbn, row.intCodeItem)
                rstN9010.Open(strSql, m_objADOCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)

                ' Not EOF means a row with that kbn and item already exists, so it is updated;
                ' otherwise it is inserted. Each pass is therefore one upsert.
                If rstN9010.EOF = False Then

                    rstN9010.Close()
                    strupdateSql = N9010_DBSetup_Upd(row.intCodeKbn, row.intCodeItem, row.strCodeItemNm, _
                                                                             row.strCodeDate, row.intCodeNum, row.strCodeKbnNm, row.strUPDYmd)
                    m_objADOCn.Execute(strupdateSql)

                Else
                    rstN9010.Close()
                    strInsertSql = N9010_DBSetup_Ins(row.intCodeKbn, row.intCodeItem, row.strCodeItemNm, _
                                                                             row.strCodeDate, row.intCodeNum, row.strCodeKbnNm, row.strUPDYmd)
                    m_objADOCn.Execute(strInsertSql)


                End If



            Next

            ' SELECT * is used only to count the table's columns. A result with 38 fields is below
            ' 39 and gets the ALTER, while 39 or more leaves the table unchanged, so repeated runs
            ' do not add the columns twice.
            strSelSql = N9006_DBSel_Alter()
            rstN9010.Open(strSelSql, m_objADOCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rstN9010.Fields.Count >= 39 Then
                rstN9010.Close()
            Else
                rstN9010.Close()
                strAlterSql = N9006_DBSetup_Alter()
                m_objADOCn.Execute(strAlterSql)
            End If

            ' The same check with a threshold of 40 for the N9008 table.
            strSelSql = N9008_DBSel_Alter()
            rstN9010.Open(strSelSql, m_objADOCn, CursorTypeEnum.adOpenStatic, LockTypeEnum.adLockUnspecified)
            If rstN9010.Fields.Count >= 40 Then
                rstN9010.Close()
            Else
                rstN9010.Close()
                strAlterSql = N9008_DBSetup_Alter()
                m_objADOCn.Execute(strAlterSql)
            End If

            rstN9010 = Nothing

            m_objADOCn.CommitTrans()
            m_objADOCn.Close()
        Catch ex As Exception
            ' The returned message is the original failure; errors from the rollback or close are
            ' ignored so they cannot replace it.
            strErr = ex.Message
            ' ロールバック
            Try
                m_objADOCn.RollbackTrans()
                m_objADOCn.Close()
            Catch ex2 As Exception
            End Try
        End Try
        Return strErr

    End Function

    ''' <summary>
    ''' Supplies the query whose field count decides whether N9006_DBSetup_Alter runs.
    ''' </summary>
    Private Function N9006_DBSel_Alter() As String

        Dim strSelSql As String = String.Empty

        strSelSql = "SELECT * FROM N9006_SGSARVIDOTBL"

        Return strSelSql

    End Function

    Private Function N9006_DBSetup_Alter() As String


        Dim strAlterSql As String = String.Empty

        ' Adds eight columns as four pairs, each pair a char(1) code and a char(20) name.
        strAlterSql = "ALTER TABLE N9006_SGSARVIDOTBL ADD N9006_UNDOKNKTSEICD char(1), N9006_UNDOKNKTSEINM char(20), N9006_EIYOMNGTSEICD char(1), N9006_EIYOMNGTSEINM char(20), N9006_KOKUKNKTSEICD char(1), N9006_KOKUKNKTSEINM char(20), N9006_JIGYOHYOKKSNCD char(1), N9006_JIGYOHYOKKSNNM char(20)"

        Return strAlterSql
    End Function

    Private Function N9008_DBSel_Alter() As String

        Dim strSelSql As String = String.Empty

        strSelSql = "SELECT * FROM N9008_SGSARVTSTBL"

        Return strSelSql

    End Function

    Private Function N9008_DBSetup_Alter() As String


        Dim strAlterSql As String = String.Empty

        ' Same four code/name pairs as the N9006 ALTER, with the N9008 prefix.
        strAlterSql = "ALTER TABLE N9008_SGSARVTSTBL ADD N9008_UNDOKNKTSEICD char(1), N9008_UNDOKNKTSEINM char(20), N9008_EIYOMNGTSEICD char(1), N9008_EIYOMNGTSEINM char(20), N9008_KOKUKNKTSEICD char(1), N9008_KOKUKNKTSEINM char(20), N9008_JIGYOHYOKKSNCD char(1), N9008_JIGYOHYOKKSNNM char(20)"

        Return strAlterSql

    End Function

#Region "障害支援区分サービス種類マスタ登録・更新SQL"

    ''' <summary>
    ''' 新規取得
    ''' </summary>
    ''' <param name="strCodeKbn">コード区分</param>
    ''' <param name="strCodeItem">コード項目</param>
    Private Function N9010_DBSetup_Sel(ByVal strCodeKbn As String, _
                            ByVal strCodeItem As String) As String

        Dim strSQLS As String = String.Empty


        ' The key values are concatenated unquoted as numbers; they come from Integer fields in
        ' EntryDBSetup.
        strSQLS = "SELECT * FROM N9010_CODETBL " & _
                  " WHERE N9010_CODEKBN =" & strCodeKbn & _
                  " AND N9010_CODEITEM =" & strCodeItem

        Return strSQLS

    End Function

    ''' <summary>
    ''' 更新
    ''' </summary>
    Private Function N9010_DBSetup_Upd(ByVal codeKBN As Integer, _
                                           ByVal codeItem As Integer, _
                                           ByVal codeItemNM As String, _
                                           ByVal codeData As String, _
                                           ByVal codeNum As Integer, _
                                           ByVal codeKBNNM As String, _
                                           ByVal codeUPDYMD As String) As String


        Dim strUpdSQL As String = String.Empty

        ' The key columns are set to the same values used in the WHERE clause, so the key never
        ' changes. String values have single quotes doubled, so O'X is written as 'O''X'.
        strUpdSQL = "UPDATE N9010_CODETBL SET " & _
                    " N9010_CODEKBN       = " & codeKBN & ", " & _
                    " N9010_CODEITEM      = " & codeItem & ", " & _
                    " N9010_CODEITEMNM    = '" & Replace(codeItemNM, "'", "''") & "', " & _
                    " N9010_CODEDATA      = '" & Replace(codeData, "'", "''") & "', " & _
                    " N9010_CODENUM       = " & codeNum & ", " & _
                    " N9010_CODEKBNNM     = '" & Replace(codeKBNNM, "'", "''") & "', " & _
                    " N9010_CODEUPDYMD    = '" & Replace(codeUPDYMD, "'", "''") & "' " & _
                    "  WHERE N9010_CODEKBN = " & codeKBN & " " & _
                    " AND N9010_CODEITEM  = " & codeItem & ""

        Return strUpdSQL

    End Function


    Private Function N9010_DBSetup_Ins(ByVal codeKBN As Integer, _
                                           ByVal codeItem As Integer, _
                                           ByVal codeItemNM As String, _
                                           ByVal codeData As String, _
                                           ByVal codeNum As Integer, _
                                           ByVal codeKBNNM As String, _
                                           ByVal codeUPDYMD As String) As String

        Dim strInsertSql As String = String.Empty

        ' The value list follows the column list order exactly, with numbers unquoted and strings
        ' quote-escaped as in the update.
        strInsertSql = "INSERT INTO N9010_CODETBL ( " & _
                       "N9010_CODEKBN, " & _
                       "N9010_CODEITEM, " & _
                       "N9010_CODEITEMNM, " & _
                       "N9010_CODEDATA, " & _
                       "N9010_CODENUM, " & _
                       "N9010_CODEKBNNM, " & _
                       "N9010_CODEUPDYMD" & _
                       " ) VALUES (" & _
                       codeKBN & "," & _
                       " " & codeItem & "," & _
                       " '" & Replace(codeItemNM, "'", "''") & "'," & _
                       " '" & Replace(codeData, "'", "''") & "'," & _
                       " " & codeNum & "," & _
                       " '" & Replace(codeKBNNM, "'", "''") & "'," & _
                       " '" & Replace(codeUPDYMD, "'", "''") & "')"

        Return strInsertSql

    End Function
#End Region

End Module
