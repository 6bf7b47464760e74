' Creates or refreshes a row of N1030_DATASBTTBL over ODBC and logs the outcome beside the
' executable. Main pins the thread culture, exits if another instance is running, then calls
' N1030_DBSetup. N1030_DBSetup builds a select, an update and an insert command on one connection
' and runs them in a single transaction. For each ServiceSBT entry, the select decides whether the
' update or the insert runs, so an existing key is overwritten rather than duplicated. Failures
' come back as a message string, which Main writes to the log only when it is non-empty.
Imports System.Data.Odbc
Imports System.Threading
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Module SELBELIA91

    ''' <summary>
    ''' One row's values: the key matched against N1030_DATASBT, its display name and the print-use
    ''' flag, copied into command parameters by SetParamToCmd.
    ''' </summary>
    Public Structure ServiceSBT
        Dim strDataBt As String        'データ区分
        Dim strDatasBtnm As String     'データ区分名
        Dim strPrintUserKbn As String  '帳票使用区分

        Public Sub New(ByVal DataBt As String, ByVal DatasBtnm As String, ByVal UserKbn As String)
            strDataBt = DataBt
            strDatasBtnm = DatasBtnm
            strPrintUserKbn = UserKbn
        End Sub
    End Structure

#Region "Win32API宣言"

    Private Declare Function WritePrivateProfileString _
        Lib "kernel32" _
        Alias "WritePrivateProfileStringA" _
        (ByVal lpApplicationName As String, _
         ByVal lpKeyName As String, _
         ByVal lpString As String, _
         ByVal lpFileName As String) As Integer

#End Region

#Region "共通変数"
    Private m_objADOCn As Object                    'ADO Connection Instance
    Private m_strDsnPath As String                  'DSN名称
#End Region

#Region "ログ"
    Private ReadOnly m_ErrLogFile As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SELBELIA91.log")
#End Region

#Region "変数定数"

    Private m_connString As String = "DSN=" & "N_DensoDB"   'DB接続文字列
    Private m_creDate As String = "2017/03/27 00:00:00"
    Private m_strDummy As String = "事業所訂正連絡票の機能拡充"

#End Region

    Public Sub Main()

        Dim errorMessage As String = String.Empty

        Try

            'ロケール状態を作成時の状態に設定する
            Dim ci As New System.Globalization.CultureInfo("ja-JP", False)
            ci.DateTimeFormat.Calendar = New System.Globalization.GregorianCalendar()
            ' Japanese culture with the Gregorian calendar keeps the log timestamp format
            ' independent of the machine's regional settings.
            System.Threading.Thread.CurrentThread.CurrentCulture = ci

            '二重起動チェック
            If System.Diagnostics.Process.GetProcessesByName(System.Diagnostics.Process.GetCurrentProcess.ProcessName).Length - 1 > 0 Then
                End
            End If

            'ログファイルの削除
            If Dir$(m_ErrLogFile) <> "" Then Kill(m_ErrLogFile)

            ' Exceptions from setup become the message text, so both failure paths reach the
            ' logging branch below.
            Try
                errorMessage = N1030_DBSetup()
            Catch ex As Exception
                errorMessage = ex.Message
            End Try

            Try
                If String.IsNullOrEmpty(errorMessage) Then
                    IO.File.Delete(m_ErrLogFile)
                Else
                    WriteErrLog(errorMessage)
                End If

            Catch ex As Exception
            End Try

        Catch ex As Exception
            WriteErrLog(String.Format("異常終了：{0}", Err.Description))
        End Try
    End Sub

    ''' <summary>
    ''' StreamWriter opened without append mode overwrites the file, so the log holds only the
    ''' latest message, timestamp first, with no trailing newline.
    ''' </summary>
    Private Sub WriteErrLog(ByVal pStrMsg As String)
        'ログ出力
        Using logStream As StreamWriter = New StreamWriter(m_ErrLogFile)
            logStream.Write(Date.Now.ToString("yyyy/MM/dd HH:mm:ss "))
            logStream.Write(pStrMsg)
            logStream.Flush()
            logStream.Close()
        End Using
    End Sub

    ''' <summary>
    ''' Returns an empty string when every entry is committed, or the exception message after a
    ''' rollback; the caller uses that string as its success flag.
    ''' </summary>
    Private Function N1030_DBSetup() As String

        Dim strMsg As String = String.Empty
        Const conDatasBtnm As String = "事業所訂正連絡票情報"
        Dim cmdQuery As OdbcCommand
        Dim cmdUpdate As OdbcCommand
        Dim cmdInsert As OdbcCommand

        Dim objOdbcTran As OdbcTransaction

        ' One entry for now; further ServiceSBT values would be upserted in the same transaction
        ' without other changes.
        Dim serviceSbts() As ServiceSBT = {New ServiceSBT("522", conDatasBtnm, "0")}

        Using objOdbcConn As New OdbcConnection
            With objOdbcConn
                .ConnectionString = m_connString
            End With

            objOdbcTran = Nothing

            cmdQuery = MakeCmdQuery(objOdbcConn)
            cmdUpdate = MakeCmdUpdate(objOdbcConn)
            cmdInsert = MakeCmdInsert(objOdbcConn)
            Dim reader As OdbcDataReader

            Try
                objOdbcConn.Open()
                objOdbcTran = objOdbcConn.BeginTransaction

                cmdQuery.Transaction = objOdbcTran
                cmdUpdate.Transaction = objOdbcTran
                cmdInsert.Transaction = objOdbcTran

                For Each sbt As ServiceSBT In serviceSbts
                    cmdQuery.Parameters.Item("DATASBT").Value = sbt.strDataBt
                    reader = cmdQuery.ExecuteReader()
                    ' For example, if a row with key 522 exists, the update rewrites its name and
                    ' flags; otherwise the insert creates it with the same values.
                    If reader.HasRows Then
                        SetParamToCmd(cmdUpdate, sbt)
                        cmdUpdate.ExecuteNonQuery()
                    Else
                        SetParamToCmd(cmdInsert, sbt)
                        cmdInsert.ExecuteNonQuery()

                    End If
                    ' Closing the reader each pass lets the select run again for the next entry.
                    reader.Close()
                Next
                objOdbcTran.Commit()
                objOdbcConn.Close()

            Catch ex As Exception
                strMsg = ex.Message
                Try
                    ' If Open or BeginTransaction failed, the transaction is still Nothing and
                    ' this throws; the inner catch swallows it, keeping the original message as
                    ' the result.
                    objOdbcTran.Rollback()
                    objOdbcConn.Close()
                Catch ex2 As Exception
                End Try
            End Try

        End Using

        Return strMsg
    End Function

    Private Function MakeCmdQuery(ByVal odbcConn As OdbcConnection) As OdbcCommand

        Dim cmd As New OdbcCommand( _
                " SELECT" & _
                "   *" & _
                "   FROM N1030_DATASBTTBL " & _
                " WHERE" & _
                "        N1030_DATASBT = ?", odbcConn)

        With cmd
            ' ODBC binds ? markers by position, so parameters must be added in the order their
            ' markers appear.
            .Parameters.Add("DATASBT", OdbcType.Text)
        End With
        Return cmd

    End Function

    ''' <summary>
    ''' Sets parameters by name, so one helper fills both the update and the insert even though
    ''' their parameters are added in different orders.
    ''' </summary>
    Private Sub SetParamToCmd(ByVal cmd As OdbcCommand, ByVal sbt As ServiceSBT)
        cmd.Parameters.Item("DATASBT").Value = sbt.strDataBt
        cmd.Parameters.Item("DATASBTNM").Value = sbt.strDatasBtnm
        cmd.Parameters.Item("PRINTUSEKBN").Value = sbt.strPrintUserKbn
    End Sub

    ''' <summary>
    ''' Only the name and print-use flag are bound; the fixed flags, both timestamps and the dummy
    ''' text are written into the SQL text itself.
    ''' </summary>
    Private Function MakeCmdUpdate(ByVal odbcConn As OdbcConnection) As OdbcCommand

        Dim cmd As New OdbcCommand( _
                " UPDATE N1030_DATASBTTBL" & _
                "   SET N1030_EXCELTEMP= ''," & _
                "   N1030_DATASBTNM= ?," & _
                "   N1030_PRINTUSEKBN= ?," & _
                "   N1030_CONVUSEKBN= '0'," & _
                "   N1030_RECSIZE= 0," & _
                "   N1030_SYSUSERID= 'NAA01'," & _
                "   N1030_SYSREGDATE= #" & m_creDate & "#," & _
                "   N1030_SYSUPDDATE= #" & m_creDate & "#," & _
                "   N1030_DUMMY= '" & m_strDummy & "'" & _
            "   WHERE" & _
            "   N1030_DATASBT = ?", odbcConn)

        ' Order matches the markers: name, print-use flag, then the key in WHERE.
        With cmd
            .Parameters.Add("DATASBTNM", OdbcType.Text)
            .Parameters.Add("PRINTUSEKBN", OdbcType.Text)
            .Parameters.Add("DATASBT", OdbcType.Text)
        End With

        Return cmd

    End Function

    Private Function MakeCmdInsert(ByVal odbcConn As OdbcConnection) As OdbcCommand
        Dim cmd As New OdbcCommand( _
            " INSERT INTO N1030_DATASBTTBL" & _
            "(" & _
            "   N1030_DATASBT," & _
            "   N1030_DATASBTNM," & _
            "   N1030_EXCELTEMP," & _
            "   N1030_PRINTUSEKBN," & _
            "   N1030_CONVUSEKBN," & _
            "   N1030_RECSIZE," & _
            "   N1030_SYSUSERID, " & _
            "   N1030_SYSREGDATE, " & _
            "   N1030_SYSUPDDATE, " & _
            "   N1030_DUMMY" & _
            ")" & _
            "   VALUES(?,?,'',?,'0',0,'NAA01',#" & m_creDate & "#,#" & m_creDate & "#,'" & m_strDummy & "')", _
                odbcConn)

        ' Order matches VALUES: key, name, then the print-use flag after the empty template
        ' column.
        With cmd
            .Parameters.Add("DATASBT", OdbcType.Text)
            .Parameters.Add("DATASBTNM", OdbcType.Text)
            .Parameters.Add("PRINTUSEKBN", OdbcType.Text)
        End With

        Return cmd

    End Function

End Module
