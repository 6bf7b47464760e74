Option Strict Off
Option Explicit On

Imports System.Data.Odbc

''' <summary>
''' NEL20（明細書一覧）の共通関数。PCA8A1 が使う構造体、コード変換、CSV 編集と印刷用中間ファイルの出力。
''' </summary>
Module NEL20_COMFUNC

    ''' <summary>
    ''' サービス種類名称のコード番号（PrintCsv の VALDARIX_01_CODECHANGE）
    ''' </summary>
    Const NEL20_CODENO_SERVICE As String = "SV"

    ''' <summary>
    ''' 印刷用中間CSVファイル（起動フォルダ配下）
    ''' </summary>
    Public Const NEL20_CSV_FILE As String = "\FileS\Work\NEL20_C.csv"

    ''' <summary>
    ''' コード変換情報（CCA_CodeChange_Information が読み込み、CCA_GetValue が引く）
    ''' </summary>
    Private m_dtCodeChange As DataTable

    '明細データ（1レコード分）
    Public Structure MeisaiData
        Public strJigyosyoNo As String      '事業所番号
        Public strSicyosonNo As String      '市町村番号
        Public strJyukyuSyaNo As String     '受給者証番号
        Public strSimeiKana As String       '氏名（カナ）
        Public strServiceYM As String       'サービス提供年月
        Public strServiceSyurui As String   'サービス種類
        Public strCfuRitu As String         '給付率
        Public strSohiyoGaku As String      '総費用額
        Public strKeteGaku As String        '決定額
        Public strCyoseiGaku As String      '調整額
        Public strSeikyuGaku As String      '請求額
    End Structure

    '事業所計データ
    Public Structure JigyosyoData
        Public strJigyosyoNo As String      '事業所番号
        Public strCount As String           '件数
        Public strSohiyoGaku As String      '総費用額
        Public strKeteGaku As String        '決定額
        Public strCyoseiGaku As String      '調整額
        Public strSeikyuGaku As String      '請求額
    End Structure

    'コード変換情報を PrintCsv.mdb から読み込む
    Public Function CCA_CodeChange_Information() As Boolean
        On Error GoTo L0

        ' A new table replaces any earlier load, so a second call does not add duplicate rows.
        m_dtCodeChange = New DataTable
        Using cn As New OdbcConnection("Driver={Microsoft Access Driver (*.mdb)};DBQ=" & System.Windows.Forms.Application.StartupPath & "\PrintCsv.mdb;PWD=password")
            ' Only non-deleted rows of code number SV are read. They are ordered by start date, so
            ' CCA_GetValue meets the oldest ranges first.
            Dim da As New OdbcDataAdapter("SELECT VALDARIX_01_CODEVAL, VALDARIX_01_NAIYO, VALDARIX_01_TEKIYOSTRYMD, VALDARIX_01_TEKIYOENDYMD FROM VALDARIX_01_CODECHANGE" &
                                          " WHERE VALDARIX_01_DELFLG=0 AND VALDARIX_01_CODENO='" & NEL20_CODENO_SERVICE & "' ORDER BY VALDARIX_01_TEKIYOSTRYMD", cn)
            ' Fill opens and closes the connection itself. The Using block disposes it even if
            ' Fill raises.
            da.Fill(m_dtCodeChange)
        End Using
        Return True

' Any error in the load, such as a missing database file or driver, lands here. m_dtCodeChange
' keeps whatever was loaded before the error.
L0:
        MsgBox("NEL20E0005:DB接続に失敗しました。" & vbCrLf, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return False
    End Function

    'サービス種類コードとサービス提供年月から名称を取得（該当なしは Nothing）
    Public Function CCA_GetValue(ByVal strKey As String, ByVal strYm As String) As String
        ' CCA_CodeChange_Information must have run first, because m_dtCodeChange is Nothing until
        ' then and the loop would raise.
        CCA_GetValue = Nothing
        ' And and Or evaluate every part. Take strKey "11" and strYm "202404" against a row with
        ' start 20210401 and an empty end: Val("202104") <= 202404 and the end is empty, so that
        ' row's name is returned.
        For Each Data As DataRow In m_dtCodeChange.Rows
            '適用開始年月以降で、終了年月が無いか終了年月以前のもの
            If Data("VALDARIX_01_CODEVAL").ToString = strKey And Val(strYm) >= Val(Left(Data("VALDARIX_01_TEKIYOSTRYMD").ToString, 6)) And
               (Data("VALDARIX_01_TEKIYOENDYMD").ToString = "" Or Val(strYm) <= Val(Left(Data("VALDARIX_01_TEKIYOENDYMD").ToString, 6))) Then
                ' The first matching row wins, which is the earliest start date among the
                ' overlapping ranges.
                Return Data("VALDARIX_01_NAIYO").ToString
            End If
        Next
    End Function

    '項目の編集（1:そのまま 2:0を表示しない 3:給付率（未設定または0は空欄））
    Public Function CCA_RecordFormat(ByVal strRecord As String, ByVal intFormat As Integer) As String
        ' Format 2 turns "000" into Nothing and leaves "120" as it is. Format 1 and any other
        ' number return the input unchanged. Val of non-numeric text is 0, so such text is also
        ' blanked by formats 2 and 3.
        Select Case intFormat
            Case 2
                If Val(strRecord) = 0 Then
                    Return Nothing
                End If
            Case 3
                If Val(strRecord) = 0 Then
                    Return Nothing
                End If
                ' Val drops leading zeros, so "090" gives "90". An empty string gives 0 and was
                ' already returned as Nothing above.
                Return CStr(Val(strRecord))
        End Select
        Return strRecord
    End Function

    '２重引用符を2連続にし、先頭の”'”を2連続にする
    Public Function CCA_EditMojiForCSV_Proc1(ByVal strMoji As String) As String
        ' For example, 'ab"c becomes 'ab""c here and ''ab""c after the check below.
        Dim strWrk As String = Replace(strMoji, """", """""")

        If Left(strMoji, 1) = "'" Then
            ' Right with Len - 1 drops the first character of strWrk. That character is the same
            ' quote mark as in strMoji, because a single quote is not doubled by the Replace
            ' above.
            strWrk = "''" & Right(strWrk, Len(strWrk) - 1)
        ElseIf Left(strMoji, 1) = "’" Then
            strWrk = "’’" & Right(strWrk, Len(strWrk) - 1)
        End If
        Return strWrk
    End Function

    '印刷用中間CSVファイルを出力（見出し2行と明細行）
    Public Function CCA_AppendCSV(ByVal strHead1 As String, ByVal strHead2 As String, ByVal strText() As String) As Boolean
        Try
            ' The file is opened in append mode, so repeated calls add to the same file. PrintCsv
            ' deletes it before each run. It is written in the system code page.
            Using objStreamWriter As New System.IO.StreamWriter(System.Windows.Forms.Application.StartupPath & NEL20_CSV_FILE, True, System.Text.Encoding.Default)
                objStreamWriter.WriteLine(strHead1)
                objStreamWriter.WriteLine(strHead2)
                ' An empty array writes only the two heading lines. Nothing makes UBound raise,
                ' which goes to the Catch.
                For i As Integer = 0 To UBound(strText)
                    objStreamWriter.WriteLine(strText(i))
                Next
            End Using
            Return True
        Catch ex As Exception
            ' Any write or open error gives this one message, and the caller gets False.
            MsgBox("NEL20E0007:印刷用中間ファイルの出力に失敗しました" & vbCrLf, MsgBoxStyle.Critical, "明細書印刷システムエラー")
            Return False
        End Try
    End Function

End Module
