Imports Scripting
Imports System.Data
Imports System.IO
Imports System.Text

Partial Public Class VALDARIX_CLASS

    ''' <summary>
    ''' 明細書印刷システムメイン処理（分割印刷）
    ''' </summary>
    Public Function PrintCsvP(ByVal strCsvFile As String,
                              ByVal lngPrMode As Integer,
                              ByVal strPrtName As Object,
                              ByVal dblSingSize As Double,
                              ByVal dblListSize As Double) As Integer

        ' Split-mode run. The input is cut per identifier and large parts into chunks, and each
        ' chunk is grouped and written as in PrintCsvA. One XML and one print job then cover all
        ' chunks. Returns 0 or -1.
        On Error GoTo ERR_PrintCsvP

        ' Both totals collect across all chunks, so they start empty for each run.
        intPDcount = 0
        ' arrPXmlFile is filled with template names by InitialDataP after each chunk, and
        ' CreatXmlFileP later reads its first intPDcount entries, so the list and the count must
        ' start this run together at empty and zero.
        arrPXmlFile.Clear()

        ' Receives the part file names from FileCheckPartP in the order their identifiers first
        ' appear, and is then passed unchanged to PartFileSyoriP, which processes parts in that
        ' order.
        Dim arrFileName As New ArrayList

        '印刷モード
        VALDARIX_LOG.g_PrintMode = lngPrMode

        '処理開始メッセージ
        VALDARIX_LOG.PrintLogStart("明細書印刷処理システムP")

        'ファイルを物理削除処理
        If DeleteFile() = False Then
            ' Every step below shows and logs its own error before returning False, so this
            ' function only passes -1 up and skips all later steps, including the final Temp
            ' clear.
            Return -1
        End If

        'TEMPフォルダのクリア
        If DeleteTempFileP() = False Then
            ' Clearing Temp first means no part file or MidFile.csv from an earlier run can be
            ' read; FileCheckPartP then recreates every part file in that folder.
            Return -1
        End If

        '入力識別番号毎にファイルを分割
        If FileCheckPartP(strCsvFile, arrFileName) = False Then
            ' False here means an unlisted identifier, no type "2" line at all, or an exception
            ' while reading or writing; the part files stay in Temp until the next run clears
            ' them.
            Return -1
        End If

        '分割後のファイル処理
        If PartFileSyoriP(arrFileName, dblSingSize, dblListSize) = False Then
            ' Each chunk passes through SeltetiaFileCreateP, whose last step, InitialDataP, adds
            ' the chunk's templates to arrPXmlFile and intPDcount before the next chunk is read.
            Return -1
        End If

        'カプセル化ＸＭＬファイルを作成処理
        If CreatXmlFileP(arrPXmlFile, intPDcount) = False Then
            ' The capsule XML is written only once, after the last chunk, so it joins every
            ' template any chunk used with the output of all chunks.
            Return -1
        End If

        '印刷、プレビュー処理
        If PrintOrPreview(CInt(VALDARIX_LOG.g_PrintMode), strPrtName) = False Then
            ' g_PrintMode was set from lngPrMode at the start, so the same value picks printing or
            ' preview here; strPrtName is passed on as received.
            Return -1
        End If

        'TEMPフォルダのクリア
        If DeleteTempFileP() = False Then
            ' This clear runs only after a successful print or preview and removes the part files
            ' and MidFile.csv; VALDARIX_X.xml sits in FileS\Work and is not touched.
            Return -1
        End If

        '処理終了メッセージ
        VALDARIX_LOG.PrintLogEnd("明細書印刷処理システムP")

        ' Shared state is reset again on the success path so that nothing from this run is seen by
        ' a later call in the same process.
        intPDcount = 0
        arrPXmlFile.Clear()
        arrFileName = Nothing
        arrFileName = Nothing

        ' Unlike the Array.Clear calls below, which keep each array's length and zero its
        ' elements, this leaves arr_KeyValue as Nothing.
        arr_KeyValue = Nothing

        ' The three collections in VALDARIX_COMFUNC are emptied once here, after printing, and
        ' only when every step succeeded.
        VALDARIX_COMFUNC.save_SearchKey.Clear()
        VALDARIX_COMFUNC.save_CodeChange.Clear()
        VALDARIX_COMFUNC.save_SameCode.Clear()

        ' InitialDataP already cleared both arrays after the last chunk, so these calls repeat
        ' that reset at the end of the run.
        Array.Clear(arr_csv, 0, arr_csv.Length) '変数クリア
        Array.Clear(arr_ID, 0, arr_ID.Length) '変数クリア

        Return 0

ERR_PrintCsvP:

        ' Reached for any runtime error raised directly in this function; Err still holds it, so
        ' its number and description are shown and then logged under the split process name.
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("明細書印刷処理(PART)", "NEL10E9999", Err.Description)
        Return -1

    End Function

#Region "入力識別番号をチェック処理(用紙確定分割)"
    ''' <summary>
    ''' 入力識別番号をチェック処理
    ''' </summary>
    ''' <param name="strCsvFile"></param>
    ''' <param name="arrFileName"></param>
    Public Function FileCheckPartP(ByVal strCsvFile As String,
                                   ByRef arrFileName As ArrayList) As Boolean

        ' Reads the input once and copies each type "2" line to the part file for its identifier,
        ' adding each part file name to arrFileName the first time it is used. Returns True only
        ' when every type "2" line had one of the 19 known identifiers and at least one such line
        ' exists.
        Dim strOneLine As String = ""
        Dim strKeyCode As String = ""
        Dim strSikibetu As String
        Dim strJ121 As String
        Dim strJ131 As String
        Dim strJ221 As String
        Dim strJ311 As String
        Dim strJ411 As String
        Dim strJ611 As String
        Dim strL121 As String
        Dim strK121 As String
        Dim strK411 As String
        Dim strK611 As String
        Dim strJ141 As String
        Dim strK122 As String
        Dim strK221 As String
        Dim strJ312 As String
        Dim strJ321 As String
        Dim strK311 As String
        Dim strK321 As String
        Dim strJ421 As String
        Dim strK421 As String

        ' Every stream starts as Nothing so that Finally can tell which ones were opened, even if
        ' a constructor throws partway through the list.
        Dim swJ121 As StreamWriter = Nothing
        Dim swJ131 As StreamWriter = Nothing
        Dim swJ221 As StreamWriter = Nothing
        Dim swJ311 As StreamWriter = Nothing
        Dim swJ411 As StreamWriter = Nothing
        Dim swJ611 As StreamWriter = Nothing
        Dim swL121 As StreamWriter = Nothing
        Dim swK121 As StreamWriter = Nothing
        Dim swK411 As StreamWriter = Nothing
        Dim swK611 As StreamWriter = Nothing
        ' These nine writers share one declaration and are set to Nothing just below for the same
        ' Finally check.
        Dim swJ141, swK122, swK221, swJ312, swJ321, swK311, swK321, swJ421, swK421 As StreamWriter

        Dim srCsv As StreamReader = Nothing

        swJ141 = Nothing
        swK122 = Nothing
        swK221 = Nothing
        swJ312 = Nothing
        swJ321 = Nothing
        swK311 = Nothing
        swK321 = Nothing
        swJ421 = Nothing
        swK421 = Nothing

        ' These paths must match VALDARIX_TEMP_PATH and the VALDARIX_FILE_* names, because
        ' PartFileSyoriP rebuilds them from those constants.
        strJ121 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartJ121.csv"
        strJ131 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartJ131.csv"
        strJ221 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartJ221.csv"
        strJ311 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartJ311.csv"
        strJ411 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartJ411.csv"
        strJ611 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartJ611.csv"
        strL121 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartL121.csv"
        strK121 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartK121.csv"
        strK411 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartK411.csv"
        strK611 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartK611.csv"
        strJ141 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartJ141.csv"
        strK122 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartK122.csv"
        strK221 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartK221.csv"
        strJ312 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartJ312.csv"
        strJ321 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartJ321.csv"
        strK311 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartK311.csv"
        strK321 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartK321.csv"
        strJ421 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartJ421.csv"
        strK421 = System.Windows.Forms.Application.StartupPath & "\FileS\Work\Temp\PartK421.csv"

        ' The input and every part file use Shift_JIS, so lines pass through unchanged.
        ' MidFileCreateP uses the same encoding.
        Dim enc As Encoding = Encoding.GetEncoding("shift_jis")

        ' Any exception inside goes to Catch, and Finally runs on every exit from the block, so
        ' each opened stream is closed whatever the outcome.
        Try
            ' All 19 part files are created, even for identifiers that never occur. Only names in
            ' arrFileName are processed later, so unused files stay empty.
            swJ121 = New StreamWriter(strJ121, False, enc)
            swJ131 = New StreamWriter(strJ131, False, enc)
            swJ221 = New StreamWriter(strJ221, False, enc)
            swJ311 = New StreamWriter(strJ311, False, enc)
            swJ411 = New StreamWriter(strJ411, False, enc)
            swJ611 = New StreamWriter(strJ611, False, enc)
            swL121 = New StreamWriter(strL121, False, enc)
            swK121 = New StreamWriter(strK121, False, enc)
            swK411 = New StreamWriter(strK411, False, enc)
            swK611 = New StreamWriter(strK611, False, enc)
            swJ141 = New StreamWriter(strJ141, False, enc)
            swK122 = New StreamWriter(strK122, False, enc)
            swK221 = New StreamWriter(strK221, False, enc)
            swJ312 = New StreamWriter(strJ312, False, enc)
            swJ321 = New StreamWriter(strJ321, False, enc)
            swK311 = New StreamWriter(strK311, False, enc)
            swK321 = New StreamWriter(strK321, False, enc)
            swJ421 = New StreamWriter(strJ421, False, enc)
            swK421 = New StreamWriter(strK421, False, enc)

            ' The reader is opened after all writers, so a missing or unreadable input still
            ' leaves every part file created and emptied before the exception reaches Catch.
            srCsv = New StreamReader(strCsvFile, enc)

            '処理対象CSVファイル読込ループ開始
            Do Until srCsv.Peek() = -1
                ' ReadLine drops the line break and WriteLine adds the writer's own, so each
                ' copied line ends with the platform line break whatever the input used. Lines of
                ' any type other than "2" are read and dropped.
                strOneLine = srCsv.ReadLine 'レコードの読み込み

                'レコード種別が"2:内容データ"の場合
                strKeyCode = VALDARIX_COMFUNC.CCA_Split(strOneLine, 0)
                ' Only type "2" lines reach a part file, and the identifier is field 3.
                If strKeyCode = "2" Then
                    '入力識別番号
                    strSikibetu = VALDARIX_COMFUNC.CCA_Split(strOneLine, 3)

                    ' The identifier is compared in upper case. arrFileName keeps the order in
                    ' which identifiers first appear, which sets the part order and the template
                    ' order in the XML.
                    Select Case strSikibetu.ToUpper()
                        ' Each case writes the line, then adds the name only if missing, so
                        ' arrFileName never holds a duplicate and has at most 19 entries.
                        Case "J121"
                            swJ121.WriteLine(strOneLine)
                            '一覧用ファイル名セット
                            If arrFileName.Contains(VALDARIX_FILE_J121) = False Then arrFileName.Add(VALDARIX_FILE_J121)

                        Case "J131"
                            swJ131.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_J131) = False Then arrFileName.Add(VALDARIX_FILE_J131)

                        Case "J221"
                            swJ221.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_J221) = False Then arrFileName.Add(VALDARIX_FILE_J221)

                        Case "J311"
                            swJ311.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_J311) = False Then arrFileName.Add(VALDARIX_FILE_J311)

                        Case "J411"
                            swJ411.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_J411) = False Then arrFileName.Add(VALDARIX_FILE_J411)

                        Case "J611"
                            swJ611.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_J611) = False Then arrFileName.Add(VALDARIX_FILE_J611)

                        Case "L121"
                            swL121.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_L121) = False Then arrFileName.Add(VALDARIX_FILE_L121)

                        Case "K121"
                            swK121.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_K121) = False Then arrFileName.Add(VALDARIX_FILE_K121)

                        Case "K411"
                            swK411.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_K411) = False Then arrFileName.Add(VALDARIX_FILE_K411)

                        Case "K611"
                            swK611.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_K611) = False Then arrFileName.Add(VALDARIX_FILE_K611)

                        Case "J141"
                            swJ141.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_J141) = False Then arrFileName.Add(VALDARIX_FILE_J141)

                        Case "K122"
                            swK122.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_K122) = False Then arrFileName.Add(VALDARIX_FILE_K122)

                        Case "K221"
                            swK221.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_K221) = False Then arrFileName.Add(VALDARIX_FILE_K221)

                        Case "J312"
                            swJ312.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_J312) = False Then arrFileName.Add(VALDARIX_FILE_J312)

                        Case "J321"
                            swJ321.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_J321) = False Then arrFileName.Add(VALDARIX_FILE_J321)

                        Case "K311"
                            swK311.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_K311) = False Then arrFileName.Add(VALDARIX_FILE_K311)

                        Case "K321"
                            swK321.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_K321) = False Then arrFileName.Add(VALDARIX_FILE_K321)

                        Case "J421"
                            swJ421.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_J421) = False Then arrFileName.Add(VALDARIX_FILE_J421)

                        Case "K421"
                            swK421.WriteLine(strOneLine)
                            If arrFileName.Contains(VALDARIX_FILE_K421) = False Then arrFileName.Add(VALDARIX_FILE_K421)

                        ' An unlisted identifier stops the whole split. Exit Try still runs
                        ' Finally, which closes every file.
                        Case Else
                            '様式エラーのデータが存在する
                            MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number = NEL10E9999" & vbCrLf & "Err.Description = 条件に合至するデータは存在しません。",
                                   MsgBoxStyle.Critical, "明細書印刷システムエラー")
                            VALDARIX_LOG.PrintLogEndErr("ファイルの入力識別番号をチェック処理(PART)", "NEL10E9999",
                                                   "条件に合至するデータは存在しません。(様式エラーのデータ存在する)")
                            ' Lines written before this point stay in their part files, but
                            ' PrintCsvP stops on False, so they are never processed; the Temp
                            ' clear at the start of the next run removes them.
                            FileCheckPartP = False
                            Exit Try

                    End Select

                End If

            Loop

            ' An input without any type "2" line is also a failure.
            If arrFileName.Count = 0 Then

                ' The loop has finished, so every type "2" line had a known identifier; an empty
                ' list means there was none, which also covers an empty input file.
                MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number = NEL10E9999" & vbCrLf & "Err.Description = 条件に合至するデータは存在しません。",
                       MsgBoxStyle.Critical, "明細書印刷システムエラー")

                VALDARIX_LOG.PrintLogEndErr("ファイルの入力識別番号をチェック処理(PART)", "NEL10E9999",
                                       "条件に合至するデータは存在しません。")
                FileCheckPartP = False
                Exit Try

            End If
            ' Only reached after a full pass with no unknown identifier and at least one part.
            FileCheckPartP = True

        Catch ex As Exception
            ' Visual Basic fills Err from the exception caught here, so Err.Description carries
            ' its message.
            MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
                   MsgBoxStyle.Critical, "明細書印刷システムエラー")

            '処理終了メッセージ
            VALDARIX_LOG.PrintLogEndErr("ファイルの入力識別番号をチェック処理(PART)",
                                   "NEL10E9999",
                                   Err.Description)
            FileCheckPartP = False

        Finally

            '処理対象CSVファイル
            If Not srCsv Is Nothing Then
                ' The reader closes first; each writer is then flushed and closed so its lines are
                ' on disk before PartFileSyoriP reads the part files.
                srCsv.Close()
            End If

            ' If a writer constructor threw, only the writers opened before it are set, and only
            ' those are closed here.
            If Not swJ121 Is Nothing Then
                swJ121.Flush()
                swJ121.Close()
            End If
            If Not swJ131 Is Nothing Then
                swJ131.Flush()
                swJ131.Close()
            End If
            If Not swJ221 Is Nothing Then
                swJ221.Flush()
                swJ221.Close()
            End If
            If Not swJ311 Is Nothing Then
                swJ311.Flush()
                swJ311.Close()
            End If
            If Not swJ411 Is Nothing Then
                swJ411.Flush()
                swJ411.Close()
            End If
            If Not swJ611 Is Nothing Then
                swJ611.Flush()
                swJ611.Close()
            End If
            If Not swL121 Is Nothing Then
                swL121.Flush()
                swL121.Close()
            End If
            If Not swK121 Is Nothing Then
                swK121.Flush()
                swK121.Close()
            End If
            If Not swK411 Is Nothing Then
                swK411.Flush()
                swK411.Close()
            End If
            If Not swK611 Is Nothing Then
                swK611.Flush()
                swK611.Close()
            End If
            If Not swJ141 Is Nothing Then
                swJ141.Flush()
                swJ141.Close()
            End If
            If Not swK122 Is Nothing Then
                swK122.Flush()
                swK122.Close()
            End If
            If Not swK221 Is Nothing Then
                swK221.Flush()
                swK221.Close()
            End If
            If Not swJ312 Is Nothing Then
                swJ312.Flush()
                swJ312.Close()
            End If
            If Not swJ321 Is Nothing Then
                swJ321.Flush()
                swJ321.Close()
            End If
            If Not swK311 Is Nothing Then
                swK311.Flush()
                swK311.Close()
            End If
            If Not swK321 Is Nothing Then
                swK321.Flush()
                swK321.Close()
            End If
            If Not swJ421 Is Nothing Then
                swJ421.Flush()
                swJ421.Close()
            End If
            If Not swK421 Is Nothing Then
                swK421.Flush()
                swK421.Close()
            End If

        End Try

    End Function


#End Region

    ''' <summary>
    ''' 分割後のファイル処理
    ''' </summary>
    Public Function PartFileSyoriP(ByVal arrOrderFile As ArrayList,
                                   ByVal douSingSize As Double,
                                   ByVal douListSize As Double) As Boolean

        ' Maps each part file name to a splitting call and a size limit, and returns False at the
        ' first failing part without processing later ones. A name matching no case would be
        ' skipped, but FileCheckPartP only adds names taken from the same constants.
        Dim i As Integer
        ' Must name the same Temp folder FileCheckPartP wrote to, since each part path is this
        ' folder plus a VALDARIX_FILE_* name.
        Dim strTempPath As String = System.Windows.Forms.Application.StartupPath & "\\FileS\Work\Temp\"

        ' Failures inside MidFileCreateP and SeltetiaFileCreateP are handled there and come back
        ' as False; only errors raised in this loop itself reach the handler.
        On Error GoTo ERR_PartFileSyoriP

        ' Parts are processed in arrFileName order.
        For i = 0 To arrOrderFile.Count - 1

            ' J121, J131, J221, L121 and K121 use the single-sheet limit. J311 is never split,
            ' whatever its size. All others use the list limit.
            Select Case arrOrderFile(i).ToString()
                Case VALDARIX_FILE_J121
                    ' Example: with douSingSize 1,048,576, a 500,000-byte J121 part is processed
                    ' whole, and a larger one is cut into chunks by MidFileCreateP.
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_J121, douSingSize) = False Then Return False
                Case VALDARIX_FILE_J131
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_J131, douSingSize) = False Then Return False
                Case VALDARIX_FILE_J221
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_J221, douSingSize) = False Then Return False
                Case VALDARIX_FILE_L121
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_L121, douSingSize) = False Then Return False
                Case VALDARIX_FILE_K121
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_K121, douSingSize) = False Then Return False
                Case VALDARIX_FILE_J311
                    ' The part path goes straight to SeltetiaFileCreateP, so MidFile.csv is not
                    ' used for J311.
                    If SeltetiaFileCreateP(strTempPath & VALDARIX_FILE_J311) = False Then Return False
                Case VALDARIX_FILE_J411
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_J411, douListSize) = False Then Return False
                Case VALDARIX_FILE_J611
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_J611, douListSize) = False Then Return False
                Case VALDARIX_FILE_K411
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_K411, douListSize) = False Then Return False
                Case VALDARIX_FILE_K611
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_K611, douListSize) = False Then Return False
                Case VALDARIX_FILE_J141
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_J141, douListSize) = False Then Return False
                Case VALDARIX_FILE_K122
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_K122, douListSize) = False Then Return False
                Case VALDARIX_FILE_K221
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_K221, douListSize) = False Then Return False
                Case VALDARIX_FILE_J312
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_J312, douListSize) = False Then Return False
                Case VALDARIX_FILE_J321
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_J321, douListSize) = False Then Return False
                Case VALDARIX_FILE_K311
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_K311, douListSize) = False Then Return False
                Case VALDARIX_FILE_K321
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_K321, douListSize) = False Then Return False
                Case VALDARIX_FILE_J421
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_J421, douListSize) = False Then Return False
                Case VALDARIX_FILE_K421
                    If MidFileCreateP(strTempPath & VALDARIX_FILE_K421, douListSize) = False Then Return False
            End Select

        Next

        ' All parts succeeded, and each chunk has already added its output and its templates to
        ' the run totals.
        Return True

ERR_PartFileSyoriP:

        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("分割後のファイル処理(PART)", "NEL10E9999", Err.Description)
        Return False

    End Function

    ''' <summary>
    ''' ファイル再分割処理
    ''' </summary>
    Public Function MidFileCreateP(ByVal strCsvFile As String, ByVal dblSize As Double) As Boolean

        ' Cuts one part file into chunks near dblSize bytes, each new chunk starting at a line
        ' whose field 4 is "01", and runs SeltetiaFileCreateP on each chunk in file order; returns
        ' False at the first chunk that fails.
        Dim strOneLine As String
        Dim strMidFile As String
        Dim intByte As Integer
        ' dblTotal is the counted size of the current chunk so far, restarted at each cut.
        Dim dblTotal As Double
        ' Turns False once the reader has no more lines; the current line has already been written
        ' by then, so the loop ends after it.
        Dim blnLoop As Boolean = True
        strOneLine = ""
        dblTotal = 0
        Dim objFileInfo As FileInfo
        Dim enc As Encoding
        Dim srCsv As StreamReader = Nothing
        Dim swMid As StreamWriter = Nothing

        Try
            enc = Encoding.GetEncoding("shift_jis")
            ' MidFile.csv sits next to the part file and is overwritten for each chunk. Each chunk
            ' must therefore be fully processed before the next one is written.
            objFileInfo = My.Computer.FileSystem.GetFileInfo(strCsvFile)
            ' The chunk file is built from the part file's own folder, so it lands in Temp and is
            ' removed with the part files by DeleteTempFileP.
            strMidFile = objFileInfo.DirectoryName & "\MidFile.csv"

            ' A limit of 0 means none was set. A part at or under the limit is processed whole,
            ' for example a 900,000-byte part against a 1,048,576-byte limit.
            If dblSize = 0 Or objFileInfo.Length <= dblSize Then
                '分割不要
                If SeltetiaFileCreateP(strCsvFile) = False Then
                    ' Neither stream was opened on this path, so Finally has nothing to close.
                    MidFileCreateP = False
                    Exit Try
                End If
            Else
                ' From here both streams are open, and Finally closes them if anything throws.
                srCsv = New StreamReader(strCsvFile, enc)
                swMid = New StreamWriter(strMidFile, False, enc)

                ' The first line is read before the loop and each next line at its end, so the
                ' last line is written once before Peek stops the loop.
                strOneLine = srCsv.ReadLine()

                ' Each pass counts the current line, decides whether it opens a new chunk, writes
                ' it, and reads the next line if one remains.
                Do While blnLoop
                    ' Counts Encoding.Default bytes without line breaks, so a chunk on disk is
                    ' larger than dblTotal. For example, 100 lines of 98 bytes count as 9,800 but
                    ' take 10,000 bytes with CR LF.
                    intByte = Encoding.Default.GetBytes(strOneLine).Length
                    dblTotal += intByte

                    'サイズ超過かつレコード種別"01"で区切る
                    If dblTotal >= dblSize And VALDARIX_COMFUNC.CCA_Split(strOneLine, 4) = "01" Then
                        ' Worked example with dblSize 10,000 and lines of 3,000 counted bytes, all
                        ' with field 4 "01": the totals run 3,000, 6,000, 9,000, 12,000, so the
                        ' fourth line triggers the cut, lines one to three form the chunk, and
                        ' line four opens the next chunk with a total of 3,000. A line past the
                        ' limit whose field 4 is not "01" stays in the current chunk, and the
                        ' total keeps growing until an "01" line comes.
                        swMid.Flush()
                        swMid.Close()
                        swMid = Nothing

                        ' The finished chunk goes through the full read and output steps before
                        ' MidFile.csv is reused.
                        If SeltetiaFileCreateP(strMidFile) = False Then
                            MidFileCreateP = False
                            Exit Try
                        End If

                        ' Passing False for append truncates MidFile.csv, so the new chunk starts
                        ' empty after the previous one was fully processed.
                        swMid = New StreamWriter(strMidFile, False, enc)
                        ' The count restarts with the line that opens the new chunk.
                        dblTotal = intByte
                        swMid.WriteLine(strOneLine)
                    Else
                        swMid.WriteLine(strOneLine)
                    End If

                    ' Peek is checked before reading, so ReadLine is never called past the end and
                    ' the last line is not read twice.
                    If Not srCsv.Peek() = -1 Then
                        strOneLine = srCsv.ReadLine()
                    Else
                        blnLoop = False
                    End If
                Loop

                ' Processes the last chunk, which the loop never hands on.
                If swMid IsNot Nothing Then
                    ' On the normal path swMid is always set here, because the loop opens a new
                    ' writer after each cut and writes the triggering line into it; the last chunk
                    ' therefore holds at least one line.
                    swMid.Flush()
                    swMid.Close()
                    swMid = Nothing

                    If SeltetiaFileCreateP(strMidFile) = False Then
                        MidFileCreateP = False
                        Exit Try
                    End If
                End If
            End If

            ' Reached only when the whole-file call or every chunk, the last one included,
            ' succeeded.
            MidFileCreateP = True

        Catch ex As Exception
            MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
                   MsgBoxStyle.Critical, "明細書印刷システムエラー")
            VALDARIX_LOG.PrintLogEndErr("ファイル再分割処理(PART)", "NEL10E9999", Err.Description)
            MidFileCreateP = False

        Finally
            If srCsv IsNot Nothing Then
                ' The reader is closed on every path; the part file itself stays in Temp.
                srCsv.Close()
            End If
            ' Only set after an exception. The normal path has already closed and released it.
            If swMid IsNot Nothing Then
                swMid.Flush()
                swMid.Close()
            End If
        End Try

    End Function

    ''' <summary>
    ''' 印刷用ファイル作成処理
    ''' </summary>
    Public Function SeltetiaFileCreateP(ByVal strCsvFile As String) As Boolean

        ' Runs the per-chunk steps in a fixed order: read the file, check codes, set the database
        ' search keys, write the print CSV, then reset shared state. Each step runs only if the
        ' one before returned True.
        On Error GoTo ERR_SeltetiaFileCreateP

        'ファイルを読み込む処理
        If ReadFile(strCsvFile) = False Then
            Return False
        End If

        'コードチェック（情報チェック）
        If VALDARIX_COMFUNC.CCA_CodeChange_Information() = False Then
            ' The database is closed only after one of these two checks fails; a failure in
            ' ReadFile, CreatCsvFile or InitialDataP returns without this call.
            VALDARIX_DATABASE.CloseDB()
            Return False
        End If

        'DB検索キー設定
        If VALDARIX_COMFUNC.CCA_SetSearchkey() = False Then
            VALDARIX_DATABASE.CloseDB()
            Return False
        End If

        '印刷用中間CSVファイルを出力処理
        If CreatCsvFile() = False Then
            ' InitialDataP must follow CreatCsvFile, since it reads arr_ID and lngIdCount to
            ' collect this chunk's templates before clearing them; when CreatCsvFile fails the
            ' reset is skipped.
            Return False
        End If

        '変数初期化処理
        If InitialDataP() = False Then
            Return False
        End If

        Return True

ERR_SeltetiaFileCreateP:

        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("印刷用ファイルCREATE（SELTETIA10_C.CSV）処理(PART)", "NEL10E9999", Err.Description)
        Return False

    End Function

    ''' <summary>
    ''' TEMPパス中でファイルを物理削除処理
    ''' </summary>
    Public Function DeleteTempFileP() As Boolean

        On Error GoTo ERR_DeleteTempFileP

        ' Uses VALDARIX_TEMP_PATH, which must point to the folder that holds the part files and
        ' MidFile.csv.
        Dim strTempPath As String = System.Windows.Forms.Application.StartupPath & VALDARIX_TEMP_PATH

        ' A missing folder is created. A non-empty one is deleted with its contents and recreated,
        ' and an empty one is left as it is. A locked file makes the delete fail into the handler.
        If Not Directory.Exists(strTempPath) Then
            Directory.CreateDirectory(strTempPath)
        Else
            ' Or evaluates both listings even when the first is non-empty; either kind of entry
            ' triggers the rebuild.
            If Directory.GetDirectories(strTempPath).Length > 0 Or Directory.GetFiles(strTempPath).Length > 0 Then
                ' The recursive delete removes subfolders as well, and recreating the folder keeps
                ' it present for the StreamWriter calls in FileCheckPartP.
                Directory.Delete(strTempPath, True)
                Directory.CreateDirectory(strTempPath)
            End If
        End If

        Return True

ERR_DeleteTempFileP:

        DeleteTempFileP = False
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("TEMPパス中でファイルを物理削除処理(PART)", "NEL10E9999", Err.Description)

    End Function

    ''' <summary>
    ''' 変数初期化処理
    ''' </summary>
    Public Function InitialDataP() As Boolean

        On Error GoTo ERR_InitialDataP

        ' intPDcount counts distinct templates: it adds this chunk's slots and subtracts one for
        ' each template already listed. Chunk one with A and B gives 2, and chunk two with B and C
        ' gives 2 + 2 - 1 = 3 for A, B, C. A slot with an empty template name is not counted.
        intPDcount = intPDcount + lngIdCount

        Dim i As Integer
        ' Reads the first lngIdCount slots of arr_ID, so lngIdCount must not exceed arr_ID's
        ' length; with lngIdCount 0 the loop is skipped and intPDcount is unchanged.
        For i = 0 To lngIdCount - 1
            ' ArrayList.Contains compares strings by value, so a template name that recurs in
            ' later chunks is added only once.
            If arr_ID(i).VALDARIX_02_XMLFILE <> "" And Not arrPXmlFile.Contains(arr_ID(i).VALDARIX_02_XMLFILE) Then
                arrPXmlFile.Add(arr_ID(i).VALDARIX_02_XMLFILE)
            Else
                ' Each slot adds one to intPDcount above and each slot not added to the list takes
                ' it back here, so intPDcount stays equal to arrPXmlFile.Count when both started
                ' at zero and empty.
                intPDcount = intPDcount - 1
            End If
        Next

        ' Zeroes every slot so counts and IDs restart for the next chunk. arr_ID keeps any size it
        ' has grown to.
        Array.Clear(arr_csv, 0, arr_csv.Length)
        Array.Clear(arr_ID, 0, arr_ID.Length)
        ' Restarting the count with arr_ID cleared means no slot of this chunk can be counted
        ' again by the next one.
        lngIdCount = 0
        ' CreatXmlFileP sets strCapXmlFileName again before printing.
        strCapXmlFileName = ""

        ' Every generator's reset is called, not just those used in this chunk.
        VALDARIX_COMFUNC.PCRK01InizialinfoP()
        PCRK01.PCRK01InizialinfoP()
        PCRK02.PCRK02InizialinfoP()
        PCSR04.PCSR04InizialinfoP()
        PCSR05.PCSR05InizialinfoP()
        PCST52.PCST52InizialinfoP()
        PCST53.PCST53InizialinfoP()
        PCST29.PCST29InizialinfoP()
        PCSM01.PCSM01InizialinfoP()
        PCSR01.PCSR01InizialinfoP()
        PCST01.PCST01InizialinfoP()
        PCST02.PCST02InizialinfoP()
        PCST03.PCST03InizialinfoP()
        PCST04.PCST04InizialinfoP()
        PCST05.PCST05InizialinfoP()
        PCST06.PCST06InizialinfoP()
        PCST07.PCST07InizialinfoP()
        PCST08.PCST08InizialinfoP()
        PCST09.PCST09InizialinfoP()
        PCST10.PCST10InizialinfoP()
        PCST11.PCST11InizialinfoP()
        PCST12.PCST12InizialinfoP()
        PCST13.PCST13InizialinfoP()
        PCST14.PCST14InizialinfoP()
        PCST15.PCST15InizialinfoP()
        PCST16.PCST16InizialinfoP()
        PCST17.PCST17InizialinfoP()
        PCST18.PCST18InizialinfoP()
        PCST19.PCST19InizialinfoP()
        PCST21.PCST21InizialinfoP()
        PCST22.PCST22InizialinfoP()
        PCSM02.PCSM02InizialinfoP()
        PCSM03.PCSM03InizialinfoP()
        PCSM04.PCSM04InizialinfoP()
        PCSR02.PCSR02InizialinfoP()
        PCSR03.PCSR03InizialinfoP()
        PCST20.PCST20InizialinfoP()
        PCST50.PCST50InizialinfoP()
        PCST51.PCST51InizialinfoP()
        PCST23.PCST23InizialinfoP()
        PCST24.PCST24InizialinfoP()
        PCST25.PCST25InizialinfoP()
        PCST26.PCST26InizialinfoP()
        PCST27.PCST27InizialinfoP()
        PCST28.PCST28InizialinfoP()

        Return True

ERR_InitialDataP:

        InitialDataP = False
        MsgBox("NEL10E9999:例外。" & vbCrLf & "Err.Number=" & Err.Number & vbCrLf & "Err.Description=" & Err.Description,
               MsgBoxStyle.Critical, "明細書印刷システムエラー")
        VALDARIX_LOG.PrintLogEndErr("変数初期化処理(PART)", "NEL10E9999", Err.Description)

    End Function

    ''' <summary>
    ''' カプセル化ＸＭＬファイルを作成処理（分割印刷）
    ''' </summary>
    Public Function CreatXmlFileP(ByVal PIDname As ArrayList, ByVal Pcount As Integer) As Boolean

        ' Builds VALDARIX_X.xml from the first Pcount template files named in PIDname under one
        ' XML declaration and a CapsuleXML root, then copies every line of VALDARIX_C.csv after
        ' the closing tag.
        On Error GoTo ERR_CreatXmlFileP

        ' The Scripting FileSystemObject is used only for the folder and file existence checks.
        Dim objFso As New Scripting.FileSystemObject
        Dim strOneLine As String
        Dim FNum_W3 As Short
        ' FreeFile returns the lowest file number not in use, so it is called right before each
        ' FileOpen; two calls before opening would return the same number.
        Dim FNum_W As Short
        Dim FNum_SW As Short

        Dim strCsvFileName As String
        Dim strTemplateFilePath As String
        Dim strTemplateFile As String = ""

        ' Each entry of PIDname is a file name joined to this template folder.
        strTemplateFilePath = System.Windows.Forms.Application.StartupPath & "\\System\PrintCsvXml\"

        ' strCapXmlFileName first holds the output folder for the existence check and is then
        ' replaced by the full XML path.
        strCapXmlFileName = System.Windows.Forms.Application.StartupPath & "\FileS\Work"
        If objFso.FolderExists(strCapXmlFileName) = False Then
            MsgBox("NEL10E0010:カプセル化XML出力フォルダ「" & strCapXmlFileName & "」は存在しません。",
                   MsgBoxStyle.Critical, "明細書印刷システムエラー")
            VALDARIX_LOG.PrintLogEndErr("カプセル化ＸＭＬファイルを作成処理",
                                   "NEL10E0010",
                                   "カプセル化XML出力フォルダ「" & strCapXmlFileName & "」は存在しません。")
            Return False
        End If

        strCapXmlFileName = System.Windows.Forms.Application.StartupPath & "\FileS\Work\VALDARIX_X.xml"
        FNum_SW = FreeFile()
        ' Output mode creates the XML or empties an existing one, and LockReadWrite keeps other
        ' processes out until FileClose.
        FileOpen(FNum_SW, strCapXmlFileName, OpenMode.Output, OpenAccess.Default, OpenShare.LockReadWrite)

        Dim flgTempFile As Boolean
        Dim i As Integer
        Dim strXmlLine As String
        ' Pcount is the number of names read from PIDname and must not exceed PIDname.Count.
        For i = 0 To Pcount - 1

            ' InitialDataP never adds a blank name, so this branch is normally taken; a blank one
            ' would leave strTemplateFile empty from the reset below and fail the existence check.
            If Trim(PIDname(i).ToString()) <> "" Then
                strTemplateFile = strTemplateFilePath & PIDname(i).ToString()
            End If

            '処理対象XMLテンプレートのオープン
            If objFso.FileExists(strTemplateFile) = False Then
                ' The output XML is closed before returning so the partly written file is not left
                ' open.
                FileClose(FNum_SW)

                MsgBox("NEL10E0008:XMLテンプレートのオープンに失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
                VALDARIX_LOG.PrintLogEndErr("カプセル化ＸＭＬファイルを作成処理(PART)", "NEL10E0008", "XMLテンプレートのオープンに失敗しました。")
                Return False
            End If

            FNum_W = FreeFile()
            ' The template is opened with LockReadWrite, so a template held open elsewhere raises
            ' error 70 and goes to the handler.
            FileOpen(FNum_W, strTemplateFile, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)

            'XMLテンプレートの読込み
            strTemplateFile = ""
            ' strTemplateFile is cleared once its template opened; the error handler reads a
            ' non-empty value as a template open failure and an empty one as a CSV open failure.
            flgTempFile = False     'ルート要素出力フラグ（初期化）
            Do Until EOF(FNum_W)
                strOneLine = LineInput(FNum_W)

                strXmlLine = "<?xml"

                ' Same merge as CreatXmlFile: one declaration, with "<CapsuleXML>" after the first
                ' template's first line. Each template appears once, however many chunks used it.
                If i = 0 Or Trim(Left(strOneLine, 5)) <> strXmlLine Then
                    ' Example with two templates: every line of the first is copied, with the
                    ' CapsuleXML tag right after its first line, and every line of the second is
                    ' copied except one whose first five characters, trimmed, are "<?xml".
                    PrintLine(FNum_SW, strOneLine)
                End If

                ' Runs only during the first template and only once, so the root tag follows that
                ' template's first line whatever that line holds.
                If i = 0 And flgTempFile = False Then
                    strXmlLine = "<CapsuleXML>"
                    PrintLine(FNum_SW, strXmlLine)      'XML出力
                    flgTempFile = True                  'ルート要素出力フラグ
                End If

            Loop

            FileClose(FNum_W)

        Next

        strXmlLine = "</CapsuleXML>"

        ' Closes the root after the last template, before any CSV line is added.
        PrintLine(FNum_SW, strXmlLine)

        ' The CSV path is set before its FileOpen, which lets the handler name it when that open
        ' fails.
        strCsvFileName = System.Windows.Forms.Application.StartupPath & "\FileS\Work\VALDARIX_C.csv"

        FNum_W3 = FreeFile()
        ' VALDARIX_C.csv here holds the output of every chunk, and it follows "</CapsuleXML>" in the
        ' file.
        FileOpen(FNum_W3, strCsvFileName, OpenMode.Input, OpenAccess.Read, OpenShare.LockReadWrite)

        ' Each CSV line is copied as read, and PrintLine ends each with a line break.
        Do Until EOF(FNum_W3)
            strOneLine = LineInput(FNum_W3)
            PrintLine(FNum_SW, strOneLine)      'XML出力
        Loop

        FileClose(FNum_W3)
        ' Closing FNum_SW flushes and releases the XML before PrintCsvP moves on to printing.
        FileClose(FNum_SW)

        objFso = Nothing

        Return True

ERR_CreatXmlFileP:

        ' Setting the result first means every path through the handler returns False.
        CreatXmlFileP = False

        ' Error 70 is the Visual Basic permission-denied error, raised when FileOpen meets a file
        ' another process has locked.
        If Err.Number = 70 Then
            If strTemplateFile <> "" Then
                MsgBox("NEL10E0008:XMLテンプレートのオープンに失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
                VALDARIX_LOG.PrintLogEndErr("カプセル化ＸＭＬファイルを作成処理(PART)", "NEL10E0008", "XMLテンプレートのオープンに失敗しました｡")
            ElseIf strCsvFileName <> "" Then
                MsgBox("NEL10E0004:CSVファイル「" & strCsvFileName & "」のオープンに失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
                VALDARIX_LOG.PrintLogEndErr("カプセル化ＸＭＬファイルを作成処理(PART)", "NEL10E0008", "印刷用中間ファイルのオープンに失敗しました。")
            End If
        Else
            MsgBox("NEL10E0009:カプセル化XMLファイル作成処理に失敗しました。", MsgBoxStyle.Critical, "明細書印刷システムエラー")
            VALDARIX_LOG.PrintLogEndErr("カプセル化ＸＭＬファイルを作成処理(PART)", "NEL10E0009", "カプセル化XMLファイル作成処理に失敗しました。")
        End If

        FileClose(FNum_W)
        FileClose(FNum_W3)
        FileClose(FNum_SW)

    End Function

End Class
