' Refreshes one row of the N9010_VERSIONTBL version table over ODBC in a single batch run. Main
' fixes the thread culture, stops if another copy is running, and calls N9010_DBSetup, whose
' returned message decides whether the log file is deleted or written. N9010_DBSetup builds three
' parameterised commands through the MakeCmd functions, searches for the row matching the module's
' key fields, and if it exists deletes it and inserts the ServiceSBT rows through SetParamToCmd,
' all in one transaction. m_strSystemDate must be filled before SetParamToCmd runs, because that
' method converts the text back into a date.
Imports System.Data.Odbc
Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' バージョン管理テーブル登録バッチ
''' </summary>
Module SELBELIA92

#Region "変数宣言"
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias _
   "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Integer
    ''' <summary>
    ''' The log sits beside the executable and every run deletes it first, so it remains only after
    ''' a run that produced an error message.
    ''' </summary>
    Private ReadOnly m_ErrLogFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SELBELIA92.log")

    'オブジェクトの宣言
    Private m_connString As String = "DSN=N_DensoDB"
    ''' <summary>
    ''' These four values form the key bound to both the search and the delete commands.
    ''' </summary>
    Private m_strExeDllName As String = "NAA01.exe"
    Private m_strVersion As String = "4.8.0"
    Private m_strSeq As String = "1"
    Private m_strReleaseDate As String = "2017/01/10"
    ''' <summary>
    ''' N9010_DBSetup fills this with a short date string before any insert, and SetParamToCmd reads
    ''' it back with CDate.
    ''' </summary>
    Private m_strSystemDate As String = String.Empty

#End Region

#Region "構造体"
    ''' <summary>
    ''' Holds one row to insert; its fields feed the first seven insert parameters, and lngSeq goes
    ''' into the parameter declared as OdbcType.Int.
    ''' </summary>
    Public Structure ServiceSBT
        Public strExeDllName As String
        Public strVersion As String
        Public lngSeq As Long
        Public strAppName As String
        Public strReleaseDate As String
        Public strIntRoDate As String
        Public strText As String
        Public Sub New(ExeDllName As String, Version As String, Seq As Long, AppName As String, ReleaseDate As String, IntRoDate As String, Text As String)
            strExeDllName = ExeDllName
            strVersion = Version
            lngSeq = Seq
            strAppName = AppName
            strReleaseDate = ReleaseDate
            strIntRoDate = IntRoDate
            strText = Text
        End Sub
    End Structure
#End Region

    Public Sub Main()
        Dim strErrMessage As String = String.Empty
        Try
            ' With ja-JP and the Gregorian calendar, ToShortDateString and CDate in this thread
            ' use the same year/month/day pattern, so date text such as 2017/01/10 converts back
            ' to the same date.
            Dim cultureInfo As CultureInfo = New CultureInfo("ja-JP", False)
            cultureInfo.DateTimeFormat.Calendar = New GregorianCalendar()
            System.Threading.Thread.CurrentThread.CurrentCulture = cultureInfo

            ' The count includes this process, so subtracting one leaves the number of other
            ' copies; if any exist, End stops this run at once and writes no log.
            If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length - 1 > 0 Then
                End
            End If

            If Dir(m_ErrLogFile) <> "" Then
                Kill(m_ErrLogFile)
            End If
            ' An exception from the setup becomes the message, so the logging step below still
            ' runs.
            Try
                strErrMessage = N9010_DBSetup()
            Catch ex As Exception
                strErrMessage = ex.Message
            End Try
            ' An empty message means success and removes the log; any other message is written to
            ' it. Errors while touching the log are swallowed, so the batch does not end with an
            ' exception.
            Try
                If String.IsNullOrEmpty(strErrMessage) Then
                    File.Delete(m_ErrLogFile)
                Else
                    WriteErrLog(strErrMessage)
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            WriteErrLog(String.Format("異常終了：{0}", Err.Description))
        End Try

    End Sub

    ''' <summary>ログファイルへの書き込み</summary>
    Private Sub WriteErrLog(pStrMsg As String)
        ' A StreamWriter given only a path overwrites an existing file, so the log holds a single
        ' timestamped entry with no trailing newline.
        Using sw = New StreamWriter(m_ErrLogFile)
            sw.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "))
            sw.Write(pStrMsg)
            sw.Flush()
            sw.Close()
        End Using
    End Sub

    ''' <summary>「N9010_VERSIONTBL」データ登録</summary>
    Private Function N9010_DBSetup() As String
        Dim strErrMessage As String = String.Empty
        Dim odbcTrn As OdbcTransaction
        Dim odbcCmd As OdbcCommand
        Dim odbcCmdDel As OdbcCommand
        Dim odbcCmdIns As OdbcCommand
        Dim odbcDataReader As OdbcDataReader

        Dim systime As DateTime = DateTime.Now
        ' Only the date part is kept: a run at 15:30 on 2017/01/10 stores the text 2017/01/10,
        ' which CDate later turns into midnight of that day for both system date columns.
        m_strSystemDate = systime.ToShortDateString

        Dim SBT As New ServiceSBT("NAA01.exe", "4.8.0", 1, "伝送通信ソフト", "2016/12/09", "2016/11/29", "番号制度対応")

        ' Each element of this array is inserted, so adding entries here inserts more rows in the
        ' same transaction.
        Dim ServicesSBT() As ServiceSBT = {SBT}


        Using odbcCnn As New OdbcConnection
            odbcCnn.ConnectionString = m_connString

            odbcTrn = Nothing

            '各コマンドオブジェクト生成
            odbcCmd = MakeCmdQuery(odbcCnn)
            odbcCmdDel = MakeCmdDelete(odbcCnn)
            odbcCmdIns = MakeCmdInsert(odbcCnn)

            Try
                Try
                    ' If the connection cannot open, a fixed message is returned at once, before
                    ' any transaction exists.
                    odbcCnn.Open()
                Catch
                    strErrMessage = "異常終了：ＯＤＢＣのＤＳＮ情報が取得できません。"
                    Return strErrMessage
                End Try

                '-- トランザクション(ODBC)の開始
                odbcTrn = odbcCnn.BeginTransaction()

                '-- コマンドにトランザクションを設定（ODBC)
                odbcCmd.Transaction = odbcTrn
                ' Each command must carry the transaction, because OdbcCommand rejects execution
                ' on a connection with a pending transaction unless the command is enlisted in it.
                odbcCmdDel.Transaction = odbcTrn
                odbcCmdIns.Transaction = odbcTrn

                'バージョン管理テーブルを検索する(ODBC)
                odbcCmd.Parameters.Item("EXEDLLNAME").Value = m_strExeDllName
                odbcCmd.Parameters.Item("VERSION").Value = m_strVersion
                odbcCmd.Parameters.Item("SEQ").Value = m_strSeq
                odbcCmd.Parameters.Item("RELEASEDATE").Value = m_strReleaseDate

                ' The reader is used only to test for a matching row; its columns are never read.
                odbcDataReader = odbcCmd.ExecuteReader()

                ' The delete and insert run only when the search found the key; with no match the
                ' transaction commits with no changes.
                If odbcDataReader.HasRows Then

                    'バージョン管理テーブルを削除する
                    odbcCmdDel.Parameters.Item("EXEDLLNAME").Value = m_strExeDllName
                    odbcCmdDel.Parameters.Item("VERSION").Value = m_strVersion
                    odbcCmdDel.Parameters.Item("SEQ").Value = m_strSeq
                    odbcCmdDel.Parameters.Item("RELEASEDATE").Value = m_strReleaseDate

                    ' Deleting first lets the insert below write the row again under the same key.
                    odbcCmdDel.ExecuteNonQuery()

                    'バージョン管理テーブルへインサート
                    For Each objArrayService As ServiceSBT In ServicesSBT
                        SetParamToCmd(odbcCmdIns, objArrayService)
                        odbcCmdIns.ExecuteNonQuery()
                    Next
                End If

                odbcDataReader.Close()

                'コミット
                odbcTrn.Commit()
                odbcCnn.Close()

            Catch ex As Exception
                'ロールバック
                strErrMessage = ex.Message()
                ' Errors from rollback or close are ignored, so the message from the original
                ' exception is the one returned.
                Try
                    odbcTrn.Rollback()
                    odbcCnn.Close()
                Catch ex2 As Exception
                End Try

            End Try
        End Using

        ' Empty on success; otherwise the open-failure text or the exception message.
        Return strErrMessage

    End Function

    ''' <summary>バージョン管理テーブル検索クエリ</summary>
    Private Function MakeCmdQuery(ByVal odbcConn As OdbcConnection) As OdbcCommand
        ' ODBC binds the ? markers by position, not by name, so the Add order below must follow
        ' the order of the ? markers in the SQL. The names serve only for later lookups through
        ' Parameters.Item.
        Dim odbcCmd As OdbcCommand
        'SQL文の作成

        odbcCmd = New OdbcCommand(" SELECT * " & _
            "FROM N9010_VERSIONTBL WHERE" & _
            " N9010_EXEDLLNAME = ? AND" & _
            " N9010_VERSION = ? AND" & _
            " N9010_SEQ = ? AND" & _
            " N9010_RELEASEDATE = ?", odbcConn)
        'ODBCコマンドにパラメータを設定

        odbcCmd.Parameters.Add("EXEDLLNAME", OdbcType.Text)
        odbcCmd.Parameters.Add("VERSION", OdbcType.Text)
        odbcCmd.Parameters.Add("SEQ", OdbcType.Int)
        odbcCmd.Parameters.Add("RELEASEDATE", OdbcType.Text)

        Return odbcCmd

    End Function

    ''' <summary>バージョン管理テーブル登録パラメータ設定</summary>
    Private Sub SetParamToCmd(ByVal cmd As OdbcCommand, ByVal sbt As ServiceSBT)

        'フィールドに対するパラメータの値を設定
        cmd.Parameters.Item("EXEDLLNAME").Value = sbt.strExeDllName
        cmd.Parameters.Item("VERSION").Value = sbt.strVersion
        cmd.Parameters.Item("SEQ").Value = sbt.lngSeq
        cmd.Parameters.Item("APPNAME").Value = sbt.strAppName
        cmd.Parameters.Item("RELEASEDATE").Value = sbt.strReleaseDate
        cmd.Parameters.Item("INTRODATE").Value = sbt.strIntRoDate
        cmd.Parameters.Item("TEXT").Value = sbt.strText
        ' CDate parses with the culture set in Main, and the registration and update columns both
        ' receive the same date.
        cmd.Parameters.Item("SYSREGDATE").Value = CDate(m_strSystemDate)
        cmd.Parameters.Item("SYSUPDDATE").Value = CDate(m_strSystemDate)
    End Sub

    ''' <summary>バージョン管理テーブル削除クエリ</summary>
    Private Function MakeCmdDelete(ByVal odbcConn As OdbcConnection) As OdbcCommand
        ' Uses the same four key columns and parameter order as the search, so the same values
        ' delete exactly the rows the search matched.
        Dim odbcCmd As OdbcCommand

        'SQL文の作成
        odbcCmd = New OdbcCommand(" DELETE FROM N9010_VERSIONTBL  " & _
                                  " WHERE N9010_EXEDLLNAME = ? AND" & _
                                  " N9010_VERSION = ? AND" & _
                                  " N9010_SEQ = ? AND" & _
                                  " N9010_RELEASEDATE = ?" _
                                   , odbcConn)
        'ODBCコマンドにパラメータを設定

        odbcCmd.Parameters.Add("EXEDLLNAME", OdbcType.Text)
        odbcCmd.Parameters.Add("VERSION", OdbcType.Text)
        odbcCmd.Parameters.Add("SEQ", OdbcType.Int)
        odbcCmd.Parameters.Add("RELEASEDATE", OdbcType.Text)

        Return odbcCmd

    End Function

    ''' <summary>バージョン管理テーブル登録クエリ</summary>
    Private Function MakeCmdInsert(ByVal odbcConn As OdbcConnection) As OdbcCommand
        ' The five spare columns, the dummy column and the user id 'NAA01' are literals in the
        ' SQL, so only nine parameters exist: the seven leading values and the two dates that
        ' follow the user id.
        Dim odbcCmd As OdbcCommand

        'SQL文の作成
        odbcCmd = New OdbcCommand(" INSERT INTO N9010_VERSIONTBL( " & _
                              "  N9010_EXEDLLNAME, " & _
                              "  N9010_VERSION, " & _
                              "  N9010_SEQ, " & _
                              "  N9010_APPNAME, " & _
                              "  N9010_RELEASEDATE, " & _
                              "  N9010_INTRODATE, " & _
                              "  N9010_TEXT, " & _
                              "   N9010_YOBI1, " & _
                              "   N9010_YOBI2, " & _
                              "   N9010_YOBI3, " & _
                              "  N9010_YOBI4, " & _
                              "  N9010_YOBI5, " & _
                              "  N9010_SYSUSERID, " & _
                              "  N9010_SYSREGDATE, " & _
                              "  N9010_SYSUPDDATE, " & _
                              "  N9010_DUMMY) " & _
                              "  VALUES (?,?,?,?,?,?,?,'','','','','','NAA01', ?,?,'')", odbcConn)
        'ODBCコマンドにパラメータを設定

        odbcCmd.Parameters.Add("EXEDLLNAME", OdbcType.Text)
        odbcCmd.Parameters.Add("VERSION", OdbcType.Text)
        odbcCmd.Parameters.Add("SEQ", OdbcType.Int)
        odbcCmd.Parameters.Add("APPNAME", OdbcType.Text)
        odbcCmd.Parameters.Add("RELEASEDATE", OdbcType.Text)
        odbcCmd.Parameters.Add("INTRODATE", OdbcType.Text)
        odbcCmd.Parameters.Add("TEXT", OdbcType.Text)
        odbcCmd.Parameters.Add("SYSREGDATE", OdbcType.DateTime)
        odbcCmd.Parameters.Add("SYSUPDDATE", OdbcType.DateTime)

        Return odbcCmd

    End Function

End Module
