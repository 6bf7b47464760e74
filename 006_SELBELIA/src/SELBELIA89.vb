''' <summary>
''' Prepares the personal-number exchange setup: it finds the folder behind the N_DensoDB data
''' source, writes fixed settings into two ini files there, creates the send, receive and work
''' folders, and upserts twenty rows into N1030_DATASBTTBL. Main runs these steps in that order and
''' stops early if another instance is running or the folder cannot be found. The ini and folder
''' steps combine their relative paths with m_strDsnPath, so that field must be set first. Ini and
''' folder failures log and end the process at once. Database errors come back as a message that
''' Main logs, and a fully successful run deletes the log file.
''' </summary>
Module SELBELIA89
    ''' <summary>
    ''' One row for N1030_DATASBTTBL: the data-type key, its display name and the print-use flag,
    ''' copied into command parameters by SetParamToCmd.
    ''' </summary>
    Public Structure ServiceSBT
        Public strDataBt As String
        Public strDatasBtnm As String
        Public strPrintUserKbn As String
        Public Sub New(DataBt As String, DatasBtnm As String, UserKbn As String)
            strDataBt = DataBt
            strDatasBtnm = DatasBtnm
            strPrintUserKbn = UserKbn
        End Sub
    End Structure

    ''' <summary>
    ''' The ANSI entry point, so keys and values are passed as ANSI strings. A return of 0 means the
    ''' write failed.
    ''' </summary>
    Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (
        ByVal lpApplicationName As String,
        ByVal lpKeyName As String,
        ByVal lpString As String,
        ByVal lpFileName As String) As Integer

    '''--------------------------------------------------------------
    ''' 定数定義関連
    '''--------------------------------------------------------------
    Private ReadOnly m_ErrLogFile As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SELBELIA89.log")
    ''' <summary>
    ''' Late-bound ADO connection, used only to read DefaultDatabase and then closed.
    ''' </summary>
    Private m_objADOCn As Object
    ''' <summary>
    ''' The same DSN serves both the ADO lookup in Main and the ODBC transaction in N1030_DBSetup.
    ''' </summary>
    Private m_connString As String = "DSN=N_DensoDB"
    ''' <summary>
    ''' Holds the directory part of DefaultDatabase. Every ini and folder path is built under it.
    ''' </summary>
    Private m_strDsnPath As String

    Public Sub Main()
        Dim ErrMsg As String = String.Empty
        Try
            ' カレントカルチャーの設定（ja-JP）
            Dim ci As New System.Globalization.CultureInfo("ja-JP", False)
            ' Pins the calendar to Gregorian so dates, including the log timestamp, are formatted
            ' with Western years.
            ci.DateTimeFormat.Calendar = New System.Globalization.GregorianCalendar()
            ' カルチャー（地域設定情報）
            System.Threading.Thread.CurrentThread.CurrentCulture = ci
            ' The name lookup also counts this process, so one is subtracted. Any remaining count
            ' means another instance is running, and End quits without logging.
            Dim procCnt As Integer = System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess().ProcessName).Length - 1
            ' 起動中の場合は終了
            If procCnt > 0 Then
                End
            End If
            ' ログファイルが存在する場合には削除
            If Dir(m_ErrLogFile, FileAttribute.Normal) <> "" Then
                ' Removes the previous run's log so the file only reflects this run.
                Kill(m_ErrLogFile)
            End If
            Try
                'ADODBのConnectionオブジェクトを生成し、DSNを読み込む
                m_objADOCn = New ADODB.ConnectionClass
                'ADODB接続用オープン
                m_objADOCn.Open(m_connString)
                'ODBC採取DSN名
                m_strDsnPath = m_objADOCn.DefaultDatabase
                '切断
                m_objADOCn.close()
            Catch ex As Exception
                ' Nothing has been written yet, so returning here leaves the ini files, folders
                ' and table untouched.
                WriteErrLog("異常終了：ＯＤＢＣのＤＳＮ情報が取得できません。")
                Return
            End Try
            ' Keeps everything before the last backslash, so a DefaultDatabase of X:\dir\db
            ' becomes X:\dir.
            m_strDsnPath = Left(m_strDsnPath, m_strDsnPath.LastIndexOf("\"))
            ' An empty folder would put the ini files and folders relative to the working
            ' directory, so the run stops here, with no log entry.
            If m_strDsnPath = "" Then
                Exit Sub
            End If
            ' Runs before the table setup; any ini or folder failure ends the process inside it,
            ' so the database is not touched.
            IniFile_Update()
            ' N1030_DATASBTTBL セットアップ
            Try
                ' Exceptions are caught here too, so a failure of any kind ends up as text in
                ' ErrMsg.
                ErrMsg = N1030_DBSetup()
            Catch e As Exception
                ErrMsg = e.Message
            End Try
            Try
                '成功するときにエラーログファイル不要
                If String.IsNullOrEmpty(ErrMsg) Then
                    ' An empty ErrMsg means every step succeeded. Earlier steps only log when they
                    ' also stop the run, so no useful log is lost here.
                    IO.File.Delete(m_ErrLogFile)
                Else
                    WriteErrLog(ErrMsg)
                End If
            Catch ex As Exception
            End Try
        Catch ex As Exception
            ' Inside a Catch, Err mirrors the caught exception, so Err.Description is that
            ' exception's message.
            WriteErrLog(String.Format("異常終了：{0}", Err.Description))
        End Try
    End Sub

    Private Sub WriteErrLog(ByVal pStrMsg As String)
        ' The writer is opened in overwrite mode, so each call replaces the file and only the last
        ' message survives.
        Using logSwr As New IO.StreamWriter(m_ErrLogFile)
            logSwr.Write(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss "))
            logSwr.Write(pStrMsg)
            logSwr.Flush()
            logSwr.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Writes the folder keys and display flags into N_Denso.ini and the download and registry keys
    ''' into N_DensoEx.ini, then creates the folders those keys name.
    ''' </summary>
    Private Sub IniFile_Update()
        ' オプション情報
        IniFile_Update_Proc("Option InformationPH", "UseInFileFolderPH", System.IO.Path.Combine(m_strDsnPath, "MyNumber\FileH\Send"), "N_Denso.ini")              ' 個人番号連携ファイル（障害児）送信フォルダ
        IniFile_Update_Proc("Option InformationPH", "UseOutFileFolderPH", System.IO.Path.Combine(m_strDsnPath, "MyNumber\FileH\Recv"), "N_Denso.ini")             ' 個人番号連携ファイル（障害児）受信フォルダ
        IniFile_Update_Proc("Option InformationPS", "UseInFileFolderPS", System.IO.Path.Combine(m_strDsnPath, "MyNumber\FileS\Send"), "N_Denso.ini")              ' 個人番号連携ファイル送信フォルダ
        IniFile_Update_Proc("Option InformationPS", "UseOutFileFolderPS", System.IO.Path.Combine(m_strDsnPath, "MyNumber\FileS\Recv"), "N_Denso.ini")             ' 個人番号連携ファイル受信フォルダ

        '印刷
        IniFile_Update_Proc("Display Flag", "TreePrintDispFlagPH", "1", "N_Denso.ini")            ' ツリー印刷選択表示フラグ
        IniFile_Update_Proc("Display Flag", "TreePrintDispFlagPS", "1", "N_Denso.ini")
        '昇順
        IniFile_Update_Proc("Display Flag", "NoboriDispFlagPH", "0", "N_Denso.ini")            ' 昇順・降順表示
        IniFile_Update_Proc("Display Flag", "NoboriDispFlagPS", "0", "N_Denso.ini")
        ' 適正化
        IniFile_Update_Proc("Display Flag", "TekiseiDispFlagPH", "0", "N_Denso.ini")           ' 適正化
        IniFile_Update_Proc("Display Flag", "TekiseiDispFlagPS", "0", "N_Denso.ini")
        ' 暗号化
        IniFile_Update_Proc("Display Flag", "EncDispFlagPH", "1", "N_Denso.ini")               ' 暗号化
        IniFile_Update_Proc("Display Flag", "EncDispFlagPS", "1", "N_Denso.ini")

        'AdobeReaderダウンロードを行わない
        IniFile_Update_Proc("NPA01 Information", "DownloadUse", "0", "N_DensoEx.ini")
        'レジストリのパスを設定する
        IniFile_Update_Proc("NPA01 Information", "RegistryPath", "Installer\Products\DD39058C736502848A4E074EF7BC228B", "N_DensoEx.ini")

        ' CreateDirectory also builds missing parent folders, so MyNumber and Download need no
        ' separate step.
        Folder_Create_Proc(System.IO.Path.Combine(m_strDsnPath, "Download\NPA01"))
        ' フォルダ作成(FileH)
        Folder_Create_Proc(System.IO.Path.Combine(m_strDsnPath, "MyNumber\FileH\Send"))
        Folder_Create_Proc(System.IO.Path.Combine(m_strDsnPath, "MyNumber\FileH\Recv"))
        Folder_Create_Proc(System.IO.Path.Combine(m_strDsnPath, "MyNumber\FileH\Work"))
        ' フォルダ作成(FileS)
        Folder_Create_Proc(System.IO.Path.Combine(m_strDsnPath, "MyNumber\FileS\Send"))
        Folder_Create_Proc(System.IO.Path.Combine(m_strDsnPath, "MyNumber\FileS\Recv"))
        Folder_Create_Proc(System.IO.Path.Combine(m_strDsnPath, "MyNumber\FileS\Work"))
    End Sub

    ' iniファイル書き込み処理
    Private Sub IniFile_Update_Proc(ByVal secName As String, ByVal keyName As String, ByVal value As String, ByVal fileName As String)
        ' Any failure here logs and ends the whole process, so the remaining keys, the folders and
        ' the database step are skipped.
        Try
            ' エラーの場合は終了
            If System.IO.File.Exists(System.IO.Path.Combine(m_strDsnPath, fileName)) = False Then
                ' WritePrivateProfileString would create a missing file, so existence is checked
                ' first and an absent ini is treated as fatal.
                WriteErrLog(String.Format("異常終了：{0}ファイルが存在しません。", fileName))
                End
            End If
            Dim rtn As Integer = WritePrivateProfileString(secName, keyName, value, System.IO.Path.Combine(m_strDsnPath, fileName))
            ' A zero return from the Win32 call signals failure, so the run is logged and ended.
            If rtn = 0 Then
                WriteErrLog(String.Format("異常終了：{0}への書き込みに失敗しました。", fileName))
                End
            End If
        Catch ex As Exception
            ' Placeholder 3 is a newline, which puts the error code and the reason on lines of
            ' their own.
            WriteErrLog(String.Format("異常終了：{0}への書き込みに失敗しました。{3} Code={1}{3} Reason={2}", fileName, Err.Number, Err.Description, vbNewLine))
            End
        End Try
    End Sub

    ' フォルダ作成
    Private Sub Folder_Create_Proc(ByVal filePath As String)
        Try
            ' Skipping an existing folder lets the setup be run again without errors.
            If System.IO.Directory.Exists(filePath) = True Then
                ' すでに存在する場合にはなにもしない
            Else
                ' フォルダがない場合に作成
                System.IO.Directory.CreateDirectory(filePath)
            End If
        Catch ex As Exception
            ' A folder failure logs the Err code and description and ends the process, like an ini
            ' failure does.
            WriteErrLog(String.Format("異常終了：フォルダ{0}の作成に失敗しました。{3} Code={1}{3} Reason={2}", filePath, Err.Number, Err.Description, vbNewLine))
            End
        End Try
    End Sub

    ''' <summary>
    ''' Upserts every row in Sbts inside one transaction and returns an empty string on success,
    ''' otherwise the exception message after rolling back.
    ''' </summary>
    Private Function N1030_DBSetup() As String
        Dim DlgMsg As String = String.Empty
        Dim cmdUpdate As Odbc.OdbcCommand
        Dim cmdInsert As Odbc.OdbcCommand
        Dim trans As Odbc.OdbcTransaction
        Dim rdr As Odbc.OdbcDataReader
        Dim cmdQuery As Odbc.OdbcCommand

        ' Twenty entries, indexed 0 to 19, all with print flag "0".
        Dim Sbts(20 - 1) As ServiceSBT
        Sbts(0) = New ServiceSBT("5J1", "個人番号異動連絡票情報", "0")
        Sbts(1) = New ServiceSBT("5J2", "個人番号訂正連絡票情報", "0")
        Sbts(2) = New ServiceSBT("5J3", "個人番号情報更新結果情報", "0")
        Sbts(3) = New ServiceSBT("5J4", "個人番号情報", "0")

        Sbts(4) = New ServiceSBT("B1F", "障害児支援個人番号異動連絡票情報", "0")
        Sbts(5) = New ServiceSBT("B2F", "障害児支援個人番号訂正連絡票情報", "0")
        Sbts(6) = New ServiceSBT("B3F", "障害児支援個人番号情報更新結果情報", "0")
        Sbts(7) = New ServiceSBT("B4F", "障害児支援個人番号台帳情報", "0")
        Sbts(8) = New ServiceSBT("BCH", "障害児支援個人番号台帳取込エラーリスト", "0")
        Sbts(9) = New ServiceSBT("BDJ", "障害児支援個人番号台帳受付点検エラーリスト", "0")
        Sbts(10) = New ServiceSBT("BMD", "障害児支援受給者・個人番号台帳突合結果リスト", "0")

        Sbts(11) = New ServiceSBT("E17", "個人番号異動連絡票情報未登録エラーリスト", "0")
        Sbts(12) = New ServiceSBT("E18", "個人番号訂正連絡票情報未登録エラーリスト", "0")
        Sbts(13) = New ServiceSBT("E1F", "個人番号異動連絡票情報", "0")
        Sbts(14) = New ServiceSBT("E2F", "個人番号訂正連絡票情報", "0")
        Sbts(15) = New ServiceSBT("E3F", "個人番号情報更新結果情報", "0")
        Sbts(16) = New ServiceSBT("E4F", "個人番号台帳情報", "0")
        Sbts(17) = New ServiceSBT("ECG", "個人番号台帳取込エラーリスト", "0")
        Sbts(18) = New ServiceSBT("EDI", "個人番号台帳受付点検エラーリスト", "0")
        Sbts(19) = New ServiceSBT("EMD", "受給者・個人番号台帳突合結果リスト", "0")


        Using odbcConn As New Odbc.OdbcConnection
            odbcConn.ConnectionString = m_connString

            ' Stays Nothing if Open or BeginTransaction throws. Rollback then fails, and the empty
            ' inner Catch swallows that.
            trans = Nothing

            cmdQuery = MakeCmdQuery(odbcConn)
            cmdUpdate = MakeCmdUpdate(odbcConn)
            cmdInsert = MakeCmdInsert(odbcConn)

            Try
                odbcConn.Open()
                trans = odbcConn.BeginTransaction
                ' ODBC requires each command on a connection with an open transaction to be
                ' enlisted in it.
                cmdQuery.Transaction = trans
                cmdUpdate.Transaction = trans
                cmdInsert.Transaction = trans

                ' Looks up each key and chooses an update or an insert: an existing B1F row is
                ' overwritten, a missing one is added.
                For Each sbt As ServiceSBT In Sbts
                    ' Set directly because the query has only DATASBT; SetParamToCmd would fail on
                    ' the names it lacks.
                    cmdQuery.Parameters("DATASBT").Value = sbt.strDataBt
                    rdr = cmdQuery.ExecuteReader
                    If rdr.HasRows Then
                        SetParamToCmd(cmdUpdate, sbt)
                        cmdUpdate.ExecuteNonQuery()
                    Else
                        SetParamToCmd(cmdInsert, sbt)
                        cmdInsert.ExecuteNonQuery()
                    End If
                    ' The reader must be closed before the next ExecuteReader or ExecuteNonQuery
                    ' on the same connection.
                    rdr.Close()
                Next

                ' Commits only after all twenty rows succeed, so a failure midway leaves the table
                ' as it was.
                trans.Commit()
                odbcConn.Close()

            Catch ex As Exception
                ' Returned to Main, which writes it to the log.
                DlgMsg = ex.Message
                Try
                    trans.Rollback()
                    odbcConn.Close()
                Catch ex2 As Exception

                End Try
            End Try
        End Using

        Return DlgMsg
    End Function

    Private Function MakeCmdQuery(odbcConn As Odbc.OdbcConnection) As Odbc.OdbcCommand
        Dim ret As Odbc.OdbcCommand
        ' Used only to test whether a key exists; HasRows is all that is read.
        ret = New Odbc.OdbcCommand("" _
                                + " SELECT " _
                                + "  *" _
                                + "  " _
                                + " FROM N1030_DATASBTTBL " _
                                + "" _
                                + " WHERE " _
                                + "       N1030_DATASBT = ?" _
                                , odbcConn)
        ' The parameter name lets Main's loop set the value by name.
        ret.Parameters.Add("DATASBT", Data.Odbc.OdbcType.Text)
        Return ret
    End Function

    ''' <summary>
    ''' Sets the values by name, so the same helper fits both the update and the insert even though
    ''' their markers come in a different order.
    ''' </summary>
    Private Sub SetParamToCmd(cmd As Odbc.OdbcCommand, sbt As ServiceSBT)
        cmd.Parameters("DATASBT").Value = sbt.strDataBt
        cmd.Parameters("DATASBTNM").Value = sbt.strDatasBtnm
        cmd.Parameters("PRINTUSEKBN").Value = sbt.strPrintUserKbn
    End Sub

    ''' <summary>
    ''' Overwrites the template, conversion flag, record size, user and both timestamps with the
    ''' same fixed values the insert uses, so an updated row matches a freshly inserted one.
    ''' </summary>
    Private Function MakeCmdUpdate(odbcConn As Odbc.OdbcConnection) As Odbc.OdbcCommand
        Dim ret As Odbc.OdbcCommand
        ret = New Odbc.OdbcCommand("" _
                                + " UPDATE N1030_DATASBTTBL " _
                                + "  SET N1030_EXCELTEMP= '', " _
                                + "  N1030_DATASBTNM= ?, " _
                                + "  N1030_PRINTUSEKBN= ?, " _
                                + "  N1030_CONVUSEKBN= '0', " _
                                + "  N1030_RECSIZE= 0, " _
                                + "  N1030_SYSUSERID= 'NAA01', " _
                                + "  N1030_SYSREGDATE= #2017/01/10 00:00:00#, " _
                                + "  N1030_SYSUPDDATE= #2017/01/10 00:00:00#, " _
                                + "  N1030_DUMMY= '番号制度対応' " _
                                + "  WHERE " _
                                + "" _
                                + "  N1030_DATASBT = ?" _
                                , odbcConn)

        ' ODBC binds ? markers by position, so these Add calls must follow the SQL order: name,
        ' print flag, then the key in WHERE.
        ret.Parameters.Add("DATASBTNM", Data.Odbc.OdbcType.Text)
        ret.Parameters.Add("PRINTUSEKBN", Data.Odbc.OdbcType.Text)
        ret.Parameters.Add("DATASBT", Data.Odbc.OdbcType.Text)

        Return ret
    End Function

    Private Function MakeCmdInsert(odbcConn As Odbc.OdbcConnection) As Odbc.OdbcCommand
        Dim ret As Odbc.OdbcCommand

        ret = New Odbc.OdbcCommand("" _
                                + " INSERT INTO N1030_DATASBTTBL( " _
                                + "  N1030_DATASBT, " _
                                + "  N1030_DATASBTNM, " _
                                + "  N1030_EXCELTEMP, " _
                                + "  N1030_PRINTUSEKBN, " _
                                + "  N1030_CONVUSEKBN, " _
                                + "  N1030_RECSIZE, " _
                                + "  N1030_SYSUSERID,  " _
                                + "  N1030_SYSREGDATE,  " _
                                + "  N1030_SYSUPDDATE,  " _
                                + "  N1030_DUMMY) " _
                                + "  VALUES(?,?,'',?,'0',0,'NAA01',#2017/01/10 00:00:00#,#2017/01/10 00:00:00#,'番号制度対応')" _
                                , odbcConn)

        ' Positions match VALUES: key, name, then print flag as the third marker, after the
        ' literal empty template.
        ret.Parameters.Add("DATASBT", Data.Odbc.OdbcType.Text)
        ret.Parameters.Add("DATASBTNM", Data.Odbc.OdbcType.Text)
        ret.Parameters.Add("PRINTUSEKBN", Data.Odbc.OdbcType.Text)


        Return ret
    End Function
End Module
