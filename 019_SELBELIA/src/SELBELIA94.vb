' Runs once as a setup step. It stops if another process with the same name is already running,
' then clears its error log. It then finds the folder of the database behind the N_DensoDB ODBC
' data source, makes sure the INI file in that folder has a DownloadUse1 key, and inserts or
' updates three fixed rows in N1020_DENBSBTTBL inside one transaction. Main stores the folder in
' m_strDsnPath, and every INI read and write depends on it, so it must be set before
' IniFile_Update runs. Failures become one timestamped line in SELBELIA94.log next to the
' executable, and some INI failures end the process with End.
Option Explicit On

Imports System.Globalization
Imports System.Threading
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Data.Odbc

Module SELBELIA94

    ''' <summary>
    ''' Late-bound connection, opened only long enough to read DefaultDatabase for the DSN and then
    ''' closed; all table work goes through a separate OdbcConnection.
    ''' </summary>
    Private m_objADOCn As Object
#Region "WIN32 API宣言"
    '***** INIファイル書込み用API宣言 *****
    Private Declare Function WritePrivateProfileString Lib "kernel32" _
        Alias "WritePrivateProfileStringA" _
       (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
        ByVal lpString As String, ByVal lpFileName As String) As Integer

    '***** INIファイル読込み用API宣言 *****
    Private Declare Function GetPrivateProfileString Lib "kernel32" _
        Alias "GetPrivateProfileStringA" _
       (ByVal lpApplicationName As String, ByVal lpKeyName As String, _
        ByVal lpDefault As String, ByVal lpReturnedString As StringBuilder, _
        ByVal nSize As Integer, ByVal lpFileName As String) As Integer
#End Region '"WIN32 API宣言"

#Region "定数定義"
    '*****エラーログファイル*****
    Private ReadOnly m_ErrLogFile As String = System.IO.Path.Combine(System.AppDomain.CurrentDomain.BaseDirectory, "SELBELIA94.log")
#End Region '"定数定義"

#Region "変数"
    '*****連結文字列*****
    Private m_connString As String = "DSN=N_DensoDB"
#End Region '"変数"


    ''' <summary>
    ''' Folder part of the DSN's DefaultDatabase, with no trailing backslash; the INI path is built
    ''' by combining it with the file name.
    ''' </summary>
    Private m_strDsnPath As String = String.Empty
    '-----------------------------------------------------------------------------------
    ' 機能      : メインメソッド
    '
    ' 返り値    : なし
    '
    ' 機能説明  : 
    '
    ' 備考      : 
    '-----------------------------------------------------------------------------------
    Public Sub Main()
        Dim strMsg As String = String.Empty

        '*****各種設定*****
        Try
            'カルチャ情報の設定
            Dim cultInfo As New CultureInfo("ja-JP", False)
            ' The custom formats "yyyy/MM/dd HH:mm:ss " used for the log and the SQL timestamps
            ' take their separators and calendar from this thread culture, so the Gregorian
            ' calendar fixes the year numbering.
            cultInfo.DateTimeFormat.Calendar = New GregorianCalendar
            'スレッドにカルチャ情報を設定
            Thread.CurrentThread.CurrentCulture = cultInfo

            '***** 2重起動のチェック *****
            Dim sameName As Process() = Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)
            ' The result includes the current process, so a length of 2 gives 1 > 0 and this
            ' instance ends with no log written.
            If sameName.Length - 1 > 0 Then
                'すでに同じプロセス名で起動している場合、
                'アプリケーションを終了する
                End
            End If

            '処理前にエラーログファイルの削除
            If Dir(m_ErrLogFile) <> "" Then Kill(m_ErrLogFile)

            'DSN情報が取得できるかをチェック
            Try
                ' Any failure here, whether the DSN is missing or the open or the property read
                ' fails, is caught below, logged and ends Main.
                m_objADOCn = New ADODB.Connection()
                m_objADOCn.Open(m_connString)
                ' For example, a DefaultDatabase of X:\dir\file is cut to X:\dir by the Left call
                ' that follows.
                m_strDsnPath = CStr(m_objADOCn.DefaultDatabase)

                m_objADOCn.close()

            Catch ex As Exception
                WriteErrLog("異常終了：ＯＤＢＣのＤＳＮ情報が取得できません。")
                Exit Sub
            End Try

            ' 1020.DBのパスをSetする
            m_strDsnPath = Left(m_strDsnPath, m_strDsnPath.LastIndexOf("\"))

            'DSN情報が取得できない場合、処理を終了する
            If m_strDsnPath = "" Then
                ' A DefaultDatabase ending directly after its first backslash also gives an empty
                ' folder and stops here.
                Exit Sub
            End If

            ' May end the whole process, not just return, when the INI file is missing or cannot
            ' be read or written.
            Call IniFile_Update()

            Try
                ' An empty return means every row was committed; a non-empty one is the message of
                ' the exception that forced a rollback.
                strMsg = N1020_DBSetup()
            Catch ex As Exception
                ' Exceptions that escape N1020_DBSetup, for example from building its commands,
                ' are reported the same way as its returned message.
                strMsg = ex.Message
            End Try

            Try
                ' On success the log deleted at startup is also removed here, so a leftover log
                ' file signals that the last run failed.
                If String.IsNullOrEmpty(strMsg) Then
                    System.IO.File.Delete(m_ErrLogFile)
                Else
                    WriteErrLog(strMsg)
                End If
            Catch ex As Exception

            End Try
        Catch ex As Exception
            ' Err.Description reflects the exception caught here, so the logged text matches
            ' ex.Message.
            WriteErrLog(String.Format("異常終了：{0}", Err.Description))
        End Try
    End Sub
    '-----------------------------------------------------------------------------------
    ' 機能      : エラーログファイルへのログ出力
    '
    ' 返り値    : なし
    '
    ' 機能説明  : 
    '
    ' 備考      : 
    '-----------------------------------------------------------------------------------
    Private Sub WriteErrLog(ByVal pStrMsg As String)

        ' The two-argument constructor overwrites rather than appends, so the file only ever holds
        ' the latest message, prefixed by a timestamp that ends in a space.
        Using writer As New System.IO.StreamWriter(m_ErrLogFile)
            writer.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "))
            writer.Write(pStrMsg)
            writer.Flush()
            writer.Close()
        End Using

    End Sub

#Region "IniFile関連"

    '-----------------------------------------------------------------------------------
    ' 機能      : INIファイル更新
    '
    ' 返り値    : なし
    '
    ' 機能説明  : INIファイルを更新する
    '
    ' 備考      : 
    '-----------------------------------------------------------------------------------
    Private Sub IniFile_Update()
        Dim intNcnt As Long
        intNcnt = 0

        ' The capacity is also passed as nSize, so the value read can be at most 511 characters
        ' plus its terminator.
        Dim sBuffer As New StringBuilder(512)

        '***** 変数宣言 *****
        Dim strIniFileName As String
        Dim strSecName As String
        Dim strKeyName As String
        Dim strReturnedString As String

        '***** 初期値設定 *****
        strIniFileName = "N_DensoEx.ini"    'iniファイル名
        strSecName = "NPA01 Information"
        strKeyName = "DownloadUse1"

        strReturnedString = String.Empty

        '***** iniファイル読込み *****
        Try

            ' The file must already exist; this code adds a missing key but never creates the INI
            ' file.
            If System.IO.File.Exists(System.IO.Path.Combine(m_strDsnPath, strIniFileName)) = False Then
                WriteErrLog(String.Format("異常終了：{0}ファイルが存在しません。", strIniFileName))
                End
            End If

            ' "NO KEY" is returned when the section or key is absent, which lets a missing key be
            ' told apart from an empty value.
            GetPrivateProfileString(strSecName, strKeyName, "NO KEY", _
                                          sBuffer, sBuffer.Capacity, _
                                           System.IO.Path.Combine(m_strDsnPath, strIniFileName))

            ' Strips everything from the first null character, so the comparison below sees only
            ' the value text.
            strReturnedString = NullTrim(sBuffer.ToString())

            ' An existing key keeps whatever value it has, even an empty one; only a missing key
            ' is written, with the value "1".
            If strReturnedString = "NO KEY" Then
                IniFile_Update_Proc(strSecName, strKeyName, "1", strIniFileName)
            End If

        Catch ex As Exception
            ' Argument {3} is vbCrLf, so Code and Reason each start on a new line of the log.
            WriteErrLog(String.Format("異常終了：{0}への読込は失敗しました。{3} Code={1}{3} Reason={2}", strIniFileName, Err.Number, Err.Description, vbCrLf))
            End
        End Try

        Return
    End Sub

    '-----------------------------------------------------------------------------------
    ' 機能      : INIファイルの更新時の呼出し処理用
    '
    ' 返り値    : なし
    '
    ' 機能説明  : INIファイル更新要求は率様々なため、
    '           ： 本処理に押し込めの上、「IniFile_Update_Proc」を呼びだす。
    '
    ' 備考      : 
    '-----------------------------------------------------------------------------------
    Private Sub IniFile_Update_Proc(ByVal secName As String, _
                                    ByVal keyName As String, _
                                    ByVal value As String, _
                                    ByVal fileName As String)
        '***** 変数宣言 *****
        Dim intReturn As Integer
        Dim intRetry As Integer

        intReturn = 0
        intRetry = 0

        Try
            ' Allows up to four attempts, for intRetry 0 to 3; the loop stops early as soon as a
            ' write reports 1.
            For intRetry = 0 To 3
                intReturn = WritePrivateProfileString( _
                                       secName, keyName, value, System.IO.Path.Combine(m_strDsnPath, fileName))


                ' Only the failure of the fourth attempt is logged and ends the process; earlier
                ' zero returns just retry.
                If intReturn = 0 And intRetry = 3 Then
                    WriteErrLog(String.Format("異常終了：{0}への書き込みに失敗しました。", fileName))
                    End
                ElseIf intReturn = 1 Then
                    '***** 書込み成功の場合 *****
                    Exit For
                End If
            Next intRetry

        Catch ex As Exception
            WriteErrLog(String.Format("異常終了：{0}への書き込みに失敗しました。{3} Code={1}{3} Reason={2}", fileName, Err.Number, Err.Description, vbCrLf))
            End
        End Try

        Return

    End Sub

#End Region

#Region "N1020_DBSetup"

    'サービス種別情報構造体の定義
    Structure ServiceSBT
        ''' <summary>
        ''' Every field is a string, including the counts and flags, because each one is bound to an
        ''' OdbcType.Text parameter.
        ''' </summary>
        Public strDenbnSbt As String        '電文種別
        Public strDenbnNm As String         '電文名称
        Public strSubJect As String         '件表
        Public strSndRcvKbn As String       '送受信区分
        Public strParameterKbn As String    'パラメータ転送区分
        Public strMailMakeSbt As String     'メール作成区分
        Public strReturnKbn As String       '帰還電文要求区分
        Public strFileTempSuu As String     '添付ファイル数
        Public strTempFileSize As String    '添付ファイル容量上限

        Sub New(DenbnSbt As String, DenbnNm As String, SubJect As String, SndRcvKbn As String, ParameterKbn As String, MailMakeSbt As String, ReturnKbn As String, FileTempSuu As String, TempFileSize As String)
            strDenbnSbt = DenbnSbt
            strDenbnNm = DenbnNm
            strSubJect = SubJect
            strSndRcvKbn = SndRcvKbn
            strParameterKbn = ParameterKbn
            strMailMakeSbt = MailMakeSbt
            strReturnKbn = ReturnKbn
            strFileTempSuu = FileTempSuu
            strTempFileSize = TempFileSize
        End Sub
    End Structure

    ''' <summary>
    ''' Each row is inserted or updated in one transaction, so either all three rows are written or,
    ''' after a rollback, none are.
    ''' </summary>
    Private Function N1020_DBSetup() As String
        Dim strErrMsg As String = String.Empty

        ' Three fixed rows keyed by type code 26, 66 and 86; each becomes an UPDATE if that code
        ' exists and an INSERT if not.
        Dim instSvrInfo() As ServiceSBT = {New ServiceSBT("26", _
                                           "データ送信電文(テスト)", _
                                            "Transmit DataSend", "1", "0", "0", "1", "1", "0"), _
                                           New ServiceSBT("66", _
                                           "交換情報電文(テスト)", _
                                            "Transmit Contact", "2", "0", "0", "0", "0", "0"), _
                                           New ServiceSBT("86", _
                                           "印刷情報電文(テスト)", _
                                            "Transmit Contact", "2", "0", "0", "0", "0", "0")}

        Using odbcConn As New OdbcConnection()

            'ODBC接続文字列設定
            odbcConn.ConnectionString = m_connString

            Dim odbcTrn As OdbcTransaction = Nothing
            ' The commands are built before the connection opens, so the timestamp embedded in the
            ' UPDATE and INSERT text is fixed here and shared by all three rows.
            Dim cmdQuery As OdbcCommand = MakeCmdQuery(odbcConn)
            Dim cmdUpdate As OdbcCommand = MakeCmdUpdate(odbcConn)
            Dim cmdInsert As OdbcCommand = MakeCmdInsert(odbcConn)

            Dim odbcReader As OdbcDataReader
            Try
                'ODBC接続オープン
                odbcConn.Open()
                'トランザクション開始
                odbcTrn = odbcConn.BeginTransaction()

                '全てのコマンドにトランザクション設定
                cmdQuery.Transaction = odbcTrn
                cmdUpdate.Transaction = odbcTrn
                cmdInsert.Transaction = odbcTrn

                ' Reuses the same three commands for each row; only their parameter values change
                ' between iterations.
                For Each sbt As ServiceSBT In instSvrInfo
                    'サービス種別テーブルの存在をチェック
                    cmdQuery.Parameters("DENBNSBT").Value = sbt.strDenbnSbt
                    odbcReader = cmdQuery.ExecuteReader()
                    ' HasRows only tests for a match; the selected columns are never read.
                    If odbcReader.HasRows Then
                        'データ存在する場合、UPDATE
                        SetParamToCmd(cmdUpdate, sbt)
                        cmdUpdate.ExecuteNonQuery()
                    Else
                        'データ存在しない場合、INSERT
                        SetParamToCmd(cmdInsert, sbt)
                        cmdInsert.ExecuteNonQuery()
                    End If

                    ' The reader is closed at the end of each pass so cmdQuery can run
                    ' ExecuteReader again for the next row.
                    odbcReader.Close()
                Next

                'コミット
                odbcTrn.Commit()
                odbcConn.Close()
                'コミットEND

            Catch ex As Exception
                '例外
                strErrMsg = ex.Message
                'ロールバック
                Try
                    ' If Open or BeginTransaction failed, odbcTrn is still Nothing; the empty
                    ' inner catch absorbs that and any close error, so the first exception's
                    ' message is returned.
                    odbcTrn.Rollback()
                    odbcConn.Close()
                Catch ex2 As Exception

                End Try
            End Try 'トランザクションTRY END
        End Using '接続オジェクトUsing END

        Return strErrMsg
    End Function

    ''' <summary>
    ''' ODBC binds "?" markers by position, so the one parameter added here fills the single WHERE
    ''' marker; its name is used only for lookup by name.
    ''' </summary>
    Private Function MakeCmdQuery(odbcConn As OdbcConnection) As OdbcCommand

        Dim strSelect As String = _
            " SELECT " & _
            "  *  " & _
            " FROM N1020_DENBSBTTBL " & _
            " WHERE " & _
            "       N1020_DENBNSBT = ?"

        Dim cmd As New OdbcCommand(strSelect, odbcConn)

        'WHERE条件設定
        cmd.Parameters.Add("DENBNSBT", OdbcType.Text)

        Return cmd
    End Function

    ''' <summary>
    ''' Sets values by name, so it works for both the UPDATE and the INSERT command, whose
    ''' parameters sit in different orders; cmdQuery lacks most of these names and is filled
    ''' directly instead.
    ''' </summary>
    Private Sub SetParamToCmd(cmd As OdbcCommand, sbt As ServiceSBT)
        'パラメータ値を設定する
        cmd.Parameters("DENBNSBT").Value = sbt.strDenbnSbt
        cmd.Parameters("DENBNNM").Value = sbt.strDenbnNm
        cmd.Parameters("SUBJECT").Value = sbt.strSubJect
        cmd.Parameters("SNDRCVKBN").Value = sbt.strSndRcvKbn
        cmd.Parameters("PARAMETERKBN").Value = sbt.strParameterKbn
        cmd.Parameters("MAILMAKESBT").Value = sbt.strMailMakeSbt
        cmd.Parameters("RETURNKBN").Value = sbt.strReturnKbn
        cmd.Parameters("FILETEMPSUU").Value = sbt.strFileTempSuu
        cmd.Parameters("TEMPFILESIZE").Value = sbt.strTempFileSize
    End Sub

    Private Function MakeCmdUpdate(odbcConn As OdbcConnection) As OdbcCommand
        ' The reserved columns, user id and update time are literals rather than parameters; the
        ' time is wrapped in # delimiters, and the format's trailing space lands just before the
        ' closing #.
        Dim strUpdate As String = _
             " UPDATE N1020_DENBSBTTBL  " & _
             " SET N1020_DENBNNM= ?,  " & _
             " N1020_SUBJECT= ?,  " & _
             " N1020_SNDRCVKBN= ?,  " & _
             " N1020_PARAMETERKBN= ?,  " & _
             " N1020_MAILMAKESBT= ?,  " & _
             " N1020_RETURNKBN= ?,  " & _
             " N1020_FILETEMPSUU= ?,  " & _
             " N1020_TEMPFILESIZE= ?,  " & _
             " N1020_YOBI1= '',  " & _
             " N1020_YOBI2= '',  " & _
             " N1020_YOBI3= '',  " & _
             " N1020_YOBI4= '',  " & _
             " N1020_YOBI5= '',  " & _
             " N1020_SYSUSERID= 'NAA01',  " & _
             " N1020_SYSUPDDATE= #" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss ") & "#,  " & _
             " N1020_DUMMY= ''  " & _
             " WHERE  " & _
             " N1020_DENBNSBT = ?"

        Dim odbcCmd As New OdbcCommand(strUpdate, odbcConn)
        'パラメーター設定
        odbcCmd.Parameters.Add("DENBNNM", OdbcType.Text)
        odbcCmd.Parameters.Add("SUBJECT", OdbcType.Text)
        odbcCmd.Parameters.Add("SNDRCVKBN", OdbcType.Text)
        odbcCmd.Parameters.Add("PARAMETERKBN", OdbcType.Text)
        odbcCmd.Parameters.Add("MAILMAKESBT", OdbcType.Text)
        odbcCmd.Parameters.Add("RETURNKBN", OdbcType.Text)
        odbcCmd.Parameters.Add("FILETEMPSUU", OdbcType.Text)
        odbcCmd.Parameters.Add("TEMPFILESIZE", OdbcType.Text)
        ' 条件
        odbcCmd.Parameters.Add("DENBNSBT", OdbcType.Text)

        Return odbcCmd
    End Function

    Private Function MakeCmdInsert(odbcConn As OdbcConnection) As OdbcCommand

        ' Nine markers come first, then literals; the registration and update times come from two
        ' separate DateTime.Now calls.
        Dim strInsert As String = _
        " INSERT INTO N1020_DENBSBTTBL( " & _
        "  N1020_DENBNSBT, " & _
        "  N1020_DENBNNM, " & _
        "  N1020_SUBJECT, " & _
        "  N1020_SNDRCVKBN, " & _
        "  N1020_PARAMETERKBN, " & _
        "  N1020_MAILMAKESBT, " & _
        "  N1020_RETURNKBN,  " & _
        "  N1020_FILETEMPSUU,  " & _
        "  N1020_TEMPFILESIZE,  " & _
        "  N1020_YOBI1,  " & _
        "  N1020_YOBI2,  " & _
        "  N1020_YOBI3,  " & _
        "  N1020_YOBI4,  " & _
        "  N1020_YOBI5,  " & _
        "  N1020_SYSUSERID,  " & _
        "  N1020_SYSREGDATE,  " & _
        "  N1020_SYSUPDDATE,  " & _
        "  N1020_DUMMY) " & _
        "  VALUES(?,?,?,?,?,?,?,?,?,'','','','','','NAA01',#" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss ") & "#,#" & DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss ") & "#,'')"

        ' Parameters are added in the INSERT column order, so DENBNSBT comes first here, unlike in
        ' the UPDATE command.
        Dim odbcCmd As New OdbcCommand(strInsert, odbcConn)
        'パラメーター設定
        odbcCmd.Parameters.Add("DENBNSBT", OdbcType.Text)
        odbcCmd.Parameters.Add("DENBNNM", OdbcType.Text)
        odbcCmd.Parameters.Add("SUBJECT", OdbcType.Text)
        odbcCmd.Parameters.Add("SNDRCVKBN", OdbcType.Text)
        odbcCmd.Parameters.Add("PARAMETERKBN", OdbcType.Text)
        odbcCmd.Parameters.Add("MAILMAKESBT", OdbcType.Text)
        odbcCmd.Parameters.Add("RETURNKBN", OdbcType.Text)
        odbcCmd.Parameters.Add("FILETEMPSUU", OdbcType.Text)
        odbcCmd.Parameters.Add("TEMPFILESIZE", OdbcType.Text)

        Return odbcCmd
    End Function


    ''' <summary>
    ''' InStr is 1-based, so for "1" followed by nulls the offset is 2 and Left keeps one character;
    ''' text without a null character is returned unchanged.
    ''' </summary>
    Private Function NullTrim(ByVal sBuff As String) As String
        Dim offset As Integer
        offset = InStr(sBuff, vbNullChar)
        If offset = 0 Then
            NullTrim = sBuff
        Else
            NullTrim = Left(sBuff, offset - 1)
        End If
    End Function
#End Region
End Module
