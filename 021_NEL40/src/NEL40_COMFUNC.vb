Option Strict Off
Option Explicit On

Imports System.Data.Odbc

''' <summary>
''' NEL40（E72/E73 請求書）の共通関数。PCE721 が使う構造体、コード変換、CSV 編集と印刷用中間ファイルの出力。
''' </summary>
Module NEL40_COMFUNC

    ''' <summary>
    ''' サービス種類名称のコード番号（PrintCsv の VALDARIX_01_CODECHANGE）
    ''' </summary>
    Const NEL40_CODENO_SERVICE As String = "SV"

    ''' <summary>
    ''' 印刷用中間CSVファイル（起動フォルダ配下）
    ''' </summary>
    Public Const NEL40_CSV_FILE As String = "\FileS\Work\NEL40_C.csv"

    ''' <summary>
    ''' データ種別（E72/E73）。NEL40_CLASS がヘッダレコードから設定し、見出し1行目に使う。
    ''' </summary>
    Public g_strDataSbt As String

    ''' <summary>
    ''' コード変換情報（CCA_CodeChange_Information が読み込み、CCA_GetValue が引く）
    ''' </summary>
    Private m_dtCodeChange As DataTable

    '明細データ（種類別計画費サービス内容）
    Public Structure MeisaiData
        Public strServiceYM As String       'サービス提供年月
        Public strServiceCode As String     'サービス種類コード
        Public strServiceSyurui As String   'サービス種類名称
        Public strKenSuu As String          '件数
        Public strHiyoGoukei As String      '費用合計
        Public strKyufuGaku As String       '給付額
    End Structure

    '請求データ（基本レコードと明細行）
    Public Structure PrintData
        Public arr_strKiHonRecord() As String           '基本情報レコード
        Public arr_stuSyuGuuKaiZenData() As String      '明細行（D1）
    End Structure

    'コード変換情報を PrintCsv.mdb から読み込む
    Public Function CCA_CodeChange_Information() As Boolean
        On Error GoTo L0

        ' A new table replaces any earlier load, so repeated calls do not duplicate rows.
        m_dtCodeChange = New DataTable
        Using cn As New OdbcConnection("Driver={Microsoft Access Driver (*.mdb)};DBQ=" & System.Windows.Forms.Application.StartupPath & "\PrintCsv.mdb;PWD=password")
            ' Only non-deleted rows of code number SV are read, in start date order, so
            ' CCA_GetValue finds the oldest matching range first.
            Dim da As New OdbcDataAdapter("SELECT VALDARIX_01_CODEVAL, VALDARIX_01_NAIYO, VALDARIX_01_TEKIYOSTRYMD, VALDARIX_01_TEKIYOENDYMD FROM VALDARIX_01_CODECHANGE" &
                                          " WHERE VALDARIX_01_DELFLG=0 AND VALDARIX_01_CODENO='" & NEL40_CODENO_SERVICE & "' ORDER BY VALDARIX_01_TEKIYOSTRYMD", cn)
            ' Fill opens and closes the connection itself, and the Using block disposes it on any
            ' exit.
            da.Fill(m_dtCodeChange)
        End Using
        Return True

' Any failure in the load lands here. m_dtCodeChange keeps whatever rows were read before the
' error.
L0:
        MsgBox("NEL40E0005:DB接続に失敗しました。" & vbCrLf, MsgBoxStyle.Critical, "明細書印刷システムエラー")
        Return False
    End Function

    'サービス種類コードとサービス提供年月から名称を取得（該当なしは Nothing）
    Public Function CCA_GetValue(ByVal strKey As String, ByVal strYm As String) As String
        ' CCA_CodeChange_Information must run first, because m_dtCodeChange is Nothing until then.
        ' For strYm "202404", a row starting 20210401 with an empty end matches, since
        ' Val("202104") <= 202404.
        CCA_GetValue = Nothing
        For Each Data As DataRow In m_dtCodeChange.Rows
            '適用開始年月以降で、終了年月が無いか終了年月以前のもの
            If Data("VALDARIX_01_CODEVAL").ToString = strKey And Val(strYm) >= Val(Left(Data("VALDARIX_01_TEKIYOSTRYMD").ToString, 6)) And
               (Data("VALDARIX_01_TEKIYOENDYMD").ToString = "" Or Val(strYm) <= Val(Left(Data("VALDARIX_01_TEKIYOENDYMD").ToString, 6))) Then
                ' The first match in start date order is returned, and Nothing is returned when no
                ' row matches.
                Return Data("VALDARIX_01_NAIYO").ToString
            End If
        Next
    End Function

    '２重引用符を2連続にし、先頭の”'”を2連続にする
    Public Function CCA_EditMojiForCSV_Proc1(ByVal strMoji As String) As String
        ' For example, 'ab"c becomes 'ab""c here and ''ab""c after the quote check.
        Dim strWrk As String = Replace(strMoji, """", """""")

        If Left(strMoji, 1) = "'" Then
            ' Right with Len - 1 drops the first character, which is the same leading quote in
            ' both strings because single quotes are not doubled above.
            strWrk = "''" & Right(strWrk, Len(strWrk) - 1)
        ElseIf Left(strMoji, 1) = "’" Then
            strWrk = "’’" & Right(strWrk, Len(strWrk) - 1)
        End If
        Return strWrk
    End Function

    '印刷用中間CSVファイルを出力（データ種別の H1、請求毎に H2 と明細行）
    Public Function CCA_AppendCSV(ByVal arr_stuPrintData() As PrintData) As Boolean
        Dim strHead2 As String

        Try
            ' The file is opened in append mode in the system code page. PrintCsv deletes it
            ' before each run.
            Using objStreamWriter As New System.IO.StreamWriter(System.Windows.Forms.Application.StartupPath & NEL40_CSV_FILE, True, System.Text.Encoding.Default)
                ' H1 is written once per call, before any group, from g_strDataSbt, which
                ' NEL40_CLASS sets while reading the data file.
                objStreamWriter.WriteLine(PCE721.GetHeadInfo(g_strDataSbt))
                ' A Nothing array raises in For Each, and the Catch reports it as an output
                ' failure.
                For Each stuPrintData As PrintData In arr_stuPrintData
                    '基本情報レコードの無いものは出力しない
                    If Not IsNothing(stuPrintData.arr_strKiHonRecord) Then
                        ' Built from the base information record, so each group's H2 matches the
                        ' entry it heads.
                        strHead2 = PCE721.GetHeadTwoInfo(stuPrintData.arr_strKiHonRecord)
                        If IsNothing(strHead2) Then
                            ' Returning inside Using still closes the writer. H1 and the groups
                            ' already written stay in the file, and no message is shown.
                            Return False
                        End If
                        objStreamWriter.WriteLine(strHead2)
                        ' An entry with no detail lines still gets its H2 line.
                        If Not IsNothing(stuPrintData.arr_stuSyuGuuKaiZenData) Then
                            For Each strLine As String In stuPrintData.arr_stuSyuGuuKaiZenData
                                objStreamWriter.WriteLine(strLine)
                            Next
                        End If
                    End If
                Next
            End Using
            ' True only after every entry with a base record has been written.
            Return True
        Catch ex As Exception
            ' Any open or write error gives this one message.
            MsgBox("NEL40E0007:印刷用中間ファイルの出力に失敗しました" & vbCrLf, MsgBoxStyle.Critical, "明細書印刷システムエラー")
            Return False
        End Try
    End Function

End Module
