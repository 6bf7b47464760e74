Option Strict Off
Option Explicit On

''' <summary>
''' NEL30（請求書）の共通関数。PCB721 が使う構造体、コード変換と印刷用中間ファイルの出力。
''' </summary>
Module NEL30_COMFUNC

    ''' <summary>
    ''' サービス種類名称のコード番号（PrintCsv の VALDARIX_01_CODECHANGE）
    ''' </summary>
    Const NEL30_CODENO_SERVICE As String = "SV"

    ''' <summary>
    ''' 印刷用中間CSVファイル（起動フォルダ配下）
    ''' </summary>
    Public Const NEL30_CSV_FILE As String = "\FileS\Work\NEL30_C.csv"

    ''' <summary>
    ''' コード変換情報（CCA_CodeChange_Information が読み込み、CCA_GetValue が引く）
    ''' </summary>
    Private m_dtCodeChange As DataTable

    '明細データ（明細1行分）
    Public Structure MeisaiData
        ''' <summary>
        ''' Every field is a String and is written verbatim, in this declaration order, by
        ''' PrintMeisai.
        ''' </summary>
        Public strServiceCode As String     'サービス種類コード
        Public strServiceSyurui As String   'サービス種類名称
        Public strKenSuu As String          '件数
        Public strTanISuu As String         '単位数
        Public strHiYouGouKei As String     '費用合計
        Public strKyuuFuHi As String        '給付費
        Public strTaiSaKuHi As String       '特別対策費
        Public strFuTanKuGaku As String     '負担額
        Public strJoSeiGaku As String       '助成額
    End Structure

    '請求データ（基本レコードと種類別の明細）
    Public Structure PrintData
        ''' <summary>
        ''' Left as Nothing, the whole invoice is skipped by CCA_AppendCSV.
        ''' </summary>
        Public arr_strKiHonRecord() As String           '基本情報レコード
        ''' <summary>
        ''' Any of these three arrays may stay Nothing; PrintMeisai then writes no lines for that
        ''' kind.
        ''' </summary>
        Public arr_stuShiSeTuData() As MeisaiData       '支給量
        Public arr_stuShiKuHiData() As MeisaiData       '滞在費
        Public arr_stuSyuGuuKaiZenData() As MeisaiData  '種別変更前単位数
    End Structure

    'コード変換情報を PrintCsv.mdb から読み込む
    Public Function CCA_CodeChange_Information() As Boolean
        ' Only undeleted rows with code number "SV" are loaded, ordered by start date, so when
        ' periods overlap CCA_GetValue returns the row that starts earliest; m_dtCodeChange is the
        ' table handed to RequestQuery.
        Return NEL30_DATABASE.RequestQuery("SELECT VALDARIX_01_CODEVAL, VALDARIX_01_NAIYO, VALDARIX_01_TEKIYOSTRYMD, VALDARIX_01_TEKIYOENDYMD FROM VALDARIX_01_CODECHANGE" &
                                           " WHERE VALDARIX_01_DELFLG=0 AND VALDARIX_01_CODENO='" & NEL30_CODENO_SERVICE & "' ORDER BY VALDARIX_01_TEKIYOSTRYMD", m_dtCodeChange)
    End Function

    'サービス種類コードとサービス提供年月から名称を取得（該当なしは Nothing）
    Public Function CCA_GetValue(ByVal strKey As String, ByVal strYm As String) As String
        ' The result stays Nothing when no row matches, including when the table has no rows.
        CCA_GetValue = Nothing
        ' m_dtCodeChange must already have been loaded by CCA_CodeChange_Information.
        For Each Data As DataRow In m_dtCodeChange.Rows
            '適用開始年月以降で、終了年月が無いか終了年月以前のもの
            If Data("VALDARIX_01_CODEVAL").ToString = strKey And Val(strYm) >= Val(Left(Data("VALDARIX_01_TEKIYOSTRYMD").ToString, 6)) And
               (Data("VALDARIX_01_TEKIYOENDYMD").ToString = "" Or Val(strYm) <= Val(Left(Data("VALDARIX_01_TEKIYOENDYMD").ToString, 6))) Then
                Return Data("VALDARIX_01_NAIYO").ToString
            End If
        Next
    End Function

    '印刷用中間CSVファイルを出力（H1、請求毎に H2 と明細行 D1:支給量 D2:滞在費 D3:種別変更前単位数）
    Public Function CCA_AppendCSV(ByVal arr_stuPrintData() As PrintData) As Boolean
        Dim strHead2 As String

        Try
            ' True opens the file for appending; this relies on PrintCsv having deleted the
            ' previous file.
            Using objStreamWriter As New System.IO.StreamWriter(Application.StartupPath & NEL30_CSV_FILE, True, System.Text.Encoding.Default)
                objStreamWriter.WriteLine(GetHeadInfo())
                For Each stuPrintData As PrintData In arr_stuPrintData
                    '基本情報レコードの無いものは出力しない
                    If Not IsNothing(stuPrintData.arr_strKiHonRecord) Then
                        strHead2 = GetHeadTwoInfo(stuPrintData.arr_strKiHonRecord)
                        ' Returning False here leaves the lines already written in the file,
                        ' because Using still closes the writer.
                        If IsNothing(strHead2) Then
                            Return False
                        End If
                        objStreamWriter.WriteLine(strHead2)
                        ' For each invoice the details always follow its H2 line in the order D1,
                        ' D2, D3.
                        PrintMeisai(objStreamWriter, "D1", stuPrintData.arr_stuShiSeTuData)
                        PrintMeisai(objStreamWriter, "D2", stuPrintData.arr_stuShiKuHiData)
                        PrintMeisai(objStreamWriter, "D3", stuPrintData.arr_stuSyuGuuKaiZenData)
                    End If
                Next
            End Using
            Return True
        Catch ex As Exception
            ' The writer has already been disposed by Using when this runs; the exception text is
            ' not shown.
            MsgBox("NEL30E0007:印刷用中間ファイルの出力に失敗しました" & vbCrLf, vbCritical, "明細書印刷システムエラー")
            Return False
        End Try
    End Function

    '明細行の出力
    Private Sub PrintMeisai(ByVal objStreamWriter As System.IO.StreamWriter, ByVal strKind As String, ByVal arr_stuMeisaiData() As MeisaiData)
        ' A kind with no details writes nothing.
        If IsNothing(arr_stuMeisaiData) Then
            Return
        End If
        For Each stuMeisaiData As MeisaiData In arr_stuMeisaiData
            ' Values are joined without quoting, so a comma inside a value adds a column.
            objStreamWriter.WriteLine(strKind & "," & stuMeisaiData.strServiceCode & "," & stuMeisaiData.strServiceSyurui & "," &
                      stuMeisaiData.strKenSuu & "," & stuMeisaiData.strTanISuu & "," & stuMeisaiData.strHiYouGouKei & "," &
                      stuMeisaiData.strKyuuFuHi & "," & stuMeisaiData.strTaiSaKuHi & "," & stuMeisaiData.strFuTanKuGaku & "," & stuMeisaiData.strJoSeiGaku)
        Next
    End Sub

End Module
