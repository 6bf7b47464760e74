' Keeps one shared ODBC connection to the database file beside the executable and runs text
' queries on it, returning results as DataTables. OpenDB must succeed before RequestQuery can
' return data, because both RequestQuery and CloseDB check the open flag first. Callers then read
' single fields from the first row of a result with GetItemData. A runtime error in a query or a
' field read closes the shared connection, shows a message box and writes an error line through
' the log module, so later queries fail until OpenDB runs again.
Option Strict On
Option Explicit On

Module VALDARIX_DATABASE

    Private m_AdoCn As Odbc.OdbcConnection = Nothing              'ＤＢオブジェクト（クラス内でのみ）
    Private s_Command As New Odbc.OdbcCommand                     'Ｗｅｂサービス用コマンドオブジェクト
    Private sys_Adapter As New Odbc.OdbcDataAdapter
    ''' <summary>
    ''' Every entry point checks this flag: OpenDB returns early when it is True, and CloseDB and
    ''' RequestQuery stop at once while it is False.
    ''' </summary>
    Private m_bleOpenFlag As Boolean = False                        'DB接続状況（Ｏｐｅｎした場合Ｔｒｕｅ，ＣｌｏｓｅしてＦａｌｓｅ）
    Private m_strConectInfo As String                               '接続キーワード（ユーザＩＤ，パスワード，ドライバ固有情報）

#Region "デストラクタ"

    Private Sub Finalize()

        CloseDB()

    End Sub

#End Region

#Region "ＤＢ接続"

    ''' <summary>
    ''' DB接続。
    ''' </summary>
    ''' <param name="strUID">ユーザID</param>
    ''' <param name="strPwd">パスワード</param>
    ''' <param name="bleLock">トランザクション用プラメータ（現在使用していない）</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function OpenDB(ByVal strUID As String, ByVal strPwd As String, ByVal strDSN As String, Optional ByRef bleLock As Boolean = True) As Boolean

        On Error GoTo OPENDB_ERR

        ' A second call while the connection is open returns True without reconnecting.
        If m_bleOpenFlag = True Then
            Return True
        End If

        ' The database file must sit beside the executable, and it is opened through the Access
        ' ODBC driver.
        m_AdoCn = New Odbc.OdbcConnection("Driver={Microsoft Access Driver (*.mdb)};DBQ=" & Application.StartupPath & "\PrintCsv.mdb;PWD=" & "password")
        m_AdoCn.Open()
        m_bleOpenFlag = True

        Return True

' Reached when creating or opening the connection throws. The open flag stays False, so a later
' call tries to connect again.
OPENDB_ERR:

        MsgBox("NEL10E0005:DB接続に失敗しました。" & vbCrLf, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call VALDARIX_LOG.PrintLogEndErr("DB接続処理", "NEL10E0005", "DB接続に失敗しました。")
        Return False

    End Function

#End Region

#Region "ＤＢ分離"

    ''' <summary>
    ''' DB分離。
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub CloseDB()

        If m_bleOpenFlag = False Then
            Exit Sub
        End If

        m_AdoCn.Close()

        'オブジェクトをメモリから削除する
        m_AdoCn = Nothing
        m_bleOpenFlag = False

    End Sub

#End Region

#Region "ＳＥＬＥＣＴ分発行/コピー Ｆｑｕｅｒｙ"

    ''' <summary>
    ''' Ｆｑｕｅｒｙ発行用Web Serviceメソッド
    ''' </summary>
    ''' <param name="strQuery">ＳＱＬ文（ｓｅｌｅｃｔ分）</param>
    ''' <param name="dt">返し値</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function RequestQuery(ByVal strQuery As String, ByRef dt As DataTable) As Boolean


        On Error GoTo REQUESTQUERY_ERR

        ' With no open connection the call fails quietly, with no message or log line, and dt is
        ' left as the caller passed it.
        If m_bleOpenFlag = False Then
            Return False
        End If

        sys_Adapter.SelectCommand = New Odbc.OdbcCommand
        sys_Adapter.SelectCommand.CommandType = CommandType.Text
        sys_Adapter.SelectCommand.CommandText = strQuery
        sys_Adapter.SelectCommand.Connection = m_AdoCn
        s_Command.CommandType = CommandType.Text

        dt = New DataTable

        'コマンドを実行し、データセッ トを取得
        sys_Adapter.Fill(dt)

        'コマンドからすべてのパラメータをクリア
        sys_Adapter.SelectCommand.Parameters.Clear()

        Return True
REQUESTQUERY_ERR:

        ' Any failure during the fill closes the shared connection. Every later query then returns
        ' False until OpenDB runs again.
        Call CloseDB()
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call VALDARIX_LOG.PrintLogEndErr("DB実行処理", CStr(Err.Number), Err.Description)
        Return False

    End Function

#End Region

#Region "取出し処理"
    ''' <summary>
    ''' データテーブルから格納フィールドの取り出し処理(文字型)
    ''' </summary>
    ''' <param name="strItemName">転記元フィールド名</param>
    ''' <param name="varData">転記先</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetItemData(ByVal strItemName As String, ByRef varData As Object, ByVal dt As DataTable) As Short

        On Error GoTo GETITEMDATA_ERR

        ' Returns 1 only when the first row holds a non-null value. An empty table gives 0 with
        ' varData set to Nothing. A DBNull field gives 0 with varData set to an empty string. An
        ' unknown field name goes to the error path and returns -1 after the connection is closed.
        varData = Nothing

        If dt.Rows.Count = 0 Then
            Return 0
        End If

        varData = dt.Rows(0).Item(strItemName)

        If IsDBNull(varData) Then
            varData = String.Empty

            Return 0
        End If
        Return 1
GETITEMDATA_ERR:

        Call CloseDB()
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Call VALDARIX_LOG.PrintLogEndErr("DB実行処理", CStr(Err.Number), Err.Description)
        Return -1

    End Function

#End Region

End Module
