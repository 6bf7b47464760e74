' Keeps one module-level ODBC connection to a database file in the application's startup folder
' and runs text queries on it. OpenDB must succeed before RequestQuery, which loads a whole result
' set into a new DataTable. GetItemData then reads one column of that table's first row. Failures
' show a message box and come back as return values; nothing is raised.
Option Strict Off
Option Explicit On

Imports System.Data.Odbc
Module NEL30_DATABASE
    Private m_AdoCn As OdbcConnection = Nothing   'Class_Connection
    Private s_Command As New OdbcCommand
    Private sys_Adapter As New OdbcDataAdapter
    ''' <summary>
    ''' Set only after Open succeeds and cleared by CloseDB, so repeated OpenDB calls reuse the open
    ''' connection.
    ''' </summary>
    Private m_bleOpenFlag As Boolean = False    'DB接続するかどうかフラグ
    Private m_strConectInfo As String          'DB接続文字列

    Private Sub Finalize()
        '全てのデータベース接続を閉じる
        CloseDB()
    End Sub

    Public Function OpenDB(ByVal strUID As String, ByVal strPwd As String,
                            ByVal strDSN As String, Optional ByRef bleLock As Boolean = True) As Boolean
        On Error GoTo DB_OPEN_ERR

        '接続済の場合はそのまま終了
        If m_bleOpenFlag Then
            Return True
        End If

        'データベース接続
        m_AdoCn = New OdbcConnection("Driver={Microsoft Access Driver (*.mdb)};DBQ=" & Application.StartupPath & "\PrintCsv.mdb;PWD=password")
        ' If Open throws, the handler returns False with the flag still False, so CloseDB leaves
        ' this object alone.
        m_AdoCn.Open()

        m_bleOpenFlag = True

        Return True

DB_OPEN_ERR:
        MsgBox("NEL30E0005:DB接続に失敗しました。" & vbCrLf, vbCritical, "明細書印刷システムエラー")
        Return False
    End Function

    Public Sub CloseDB()
        '対象データベース接続を閉じる
        If Not m_bleOpenFlag Then
            Return
        End If
        m_AdoCn.Close()
        m_AdoCn = Nothing
        m_bleOpenFlag = False
        Return
    End Sub

    Public Function RequestQuery(ByVal strQuery As String, ByRef dt As DataTable) As Boolean
        On Error GoTo REQUEST_QUERY_ERR
        If Not m_bleOpenFlag Then
            '接続がされていない場合
            GoTo REQUEST_QUERY_ERR
        End If

        sys_Adapter.SelectCommand = New OdbcCommand
        sys_Adapter.SelectCommand.CommandType = CommandType.Text
        sys_Adapter.SelectCommand.CommandText = strQuery
        sys_Adapter.SelectCommand.Connection = m_AdoCn

        s_Command.CommandType = CommandType.Text

        ' dt is replaced on every call, so rows never pile onto an earlier table.
        dt = New DataTable

        sys_Adapter.Fill(dt)
        sys_Adapter.SelectCommand.Parameters.Clear()

        Return True

REQUEST_QUERY_ERR:
        MsgBox("NEL30E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, vbCritical, "明細書印刷システムエラー")
        Return False
    End Function

    Public Function GetItemData(ByVal strItemName As String,
                        ByRef objData As Object, ByVal dt As DataTable) As Short
        On Error GoTo GET_ITEM_ERR

        ' Returns 1 only for a non-null value in row 0. It returns 0 for no rows (objData stays
        ' Nothing) or for DBNull. It returns -1 after the dialog, for example when the column name
        ' is absent.
        objData = Nothing

        If dt.Rows.Count = 0 Then
            Return 0
        End If
        objData = dt.Rows(0).Item(strItemName)

        If IsDBNull(objData) = True Then
            Return 0
        End If
        Return 1

GET_ITEM_ERR:
        MsgBox("NEL30E9000:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description, vbCritical, "明細書印刷システムエラー")
        Return -1
    End Function

End Module
