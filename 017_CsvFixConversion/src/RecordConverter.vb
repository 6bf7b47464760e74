Module RecordConverter

    Dim inFileName As String            '区分用入力ファイル
    Dim defFileName As String           '定義ファイル
    Dim outFileName As String           '出力ファイル
    Dim errFileName As String           'エラーファイル
    Dim inFileNum As Short              '区分用入力ファイル
    Dim defFileNum As Short             '定義ファイル
    Dim outFileNum As Short             '出力ファイル
    Dim errFileNum As Short             'エラーファイル

    Dim SHUBETU As String			'種別
    Dim RENBAN As String			'連番
    Dim SIKIBETU As String		'識別子
    Dim DATASBT As String		'字種
    Dim RECDATA As String			'レコードデータ
    Dim OTHER As String			    '汎用領域
    Dim TEMPDATA As String			'1データ文字列
    Dim MOJI As String			    '1文字データ
    Dim INDATA As String          '入力データ
    Dim OUTDATA As String         '出力データ
    Dim RCODE As String           '復帰コード
    Dim RSCODE As String          '復帰詳細コード
    Dim DTCODE As String
    Dim imax As Integer           '入力データ件数
    Dim incnt As Integer          '入力データ件数
    Dim errcnt As Integer         'エラーカウント
    Dim lcnt As Integer           'レングス
    Dim mcnt As Integer           'マスタデータ項目件数
    Dim msize As Integer          'マスタデータサイズ
    Dim pcnt As Integer           'ポインタ
    Dim ccnt As Integer           'データポインタ
    Dim icnt As Integer           '項目ポインタ
    ''' <summary>
    ''' Items of the current record, indexed from 1, which INIT resets to Nothing before each
    ''' record. In pattern 2 slot 1 holds the record type and the later slots hold the parsed
    ''' fields. In both patterns each slot is then overwritten by its edited value, and slots 3 and
    ''' 4 supply the key written to the error log.
    ''' </summary>
    Dim CVDATA(255) As Object     '変換テーブル
    ''' <summary>
    ''' Item count per record kind, indexed 1 to 3 for the layouts loaded from rechd.def, recdt.def
    ''' and reced.def; index 0 is not used.
    ''' </summary>
    Dim RCCNT(3) As Integer		    'レコード毎項目数
    ''' <summary>
    ''' Rows are item numbers 1 to 20 and columns the record kind 1 to 3, so a layout can list at
    ''' most 20 items before an index error is raised.
    ''' </summary>
    Dim RCTYPE(20, 3) As Integer	'項目特性
    Dim RCSIZE(20, 3) As Integer	'項目サイズ
    Dim CVCNT(255) As Integer	    '項目カウンタ
    ''' <summary>
    ''' Type and size of each item of the detail-specific layout read by PS_Z_CV_DEFREAD_CVDATA,
    ''' indexed from 1. INIT zeroes both, so any index the definition file does not fill has type 0
    ''' and size 0.
    ''' </summary>
    Dim CVTYPE(255) As Integer	    '項目毎特性
    Dim CVSIZE(255) As Integer	    '項目毎サイズ
    Dim CVNAME(255) As String	    '項目名称
    Dim RCNAME(20, 3) As String         '項目名称
    Dim PRE_DATA As String		        '編集前データ
    Dim AFTER_DATA As String	        '編集後データ
    Dim KNJ_DATA As String		        '編集後データ
    Dim AFTER_DATA_SEND As Object     '編集後データ
    Dim BFDATA As Object	            '編集前データ
    ''' <summary>
    ''' Pattern from PS_Z_CV_MAIN: 1 reads fixed-length lines and writes comma-separated text, 2
    ''' reads comma-separated fields and writes fixed-length text. PREREAD and HENSYU_CVDATA_RENGO
    ''' branch on it.
    ''' </summary>
    Dim ptn As Integer
    ''' <summary>
    ''' Set by PS_Z_CV_STRREAD when it meets a line end where a field should begin;
    ''' PS_Z_CV_MAINREAD_CVDATA_RENGO then stops filling CVDATA for the record.
    ''' </summary>
    Dim REND As Boolean		            'レコード区切り
    Dim dtsbt As String
    Dim setfile As String

    ''' <summary>
    ''' Width to which pattern 2 output lines are padded with spaces when
    ''' ConverterState.ConvertPattern is 1.
    ''' </summary>
    Dim maxrec As Integer
    Dim Dummy As String
    Dim RETT As String

    Sub PS_Z_CV_FILEOPEN()

        ' FreeFile returns a number not yet open, so each call has to come after the FileOpen of
        ' the previous number, or two files would get the same number. The input is opened again
        ' from its start after PS_Z_CV_MAXCNT has read it through and closed it.
        inFileNum = FreeFile()
        FileOpen(inFileNum, inFileName, OpenMode.Input)
        outFileNum = FreeFile()
        FileOpen(outFileNum, outFileName, OpenMode.Output)
        errFileNum = FreeFile()
        FileOpen(errFileNum, errFileName, OpenMode.Output)

    End Sub

    Sub PS_Z_CV_FILECLOSE()

        ' Errors from each close are ignored so the remaining closes still run; error paths call
        ' this whether or not every file was opened.
        On Error Resume Next

        FileClose(inFileNum)
        FileClose(outFileNum)
        FileClose(errFileNum)

    End Sub

    Sub PS_Z_CV_MAXCNT()

        ' Reads the whole input once on its own file number to count lines into imax, and closes
        ' it before PS_Z_CV_FILEOPEN opens the file again.
        inFileNum = FreeFile()
        FileOpen(inFileNum, inFileName, OpenMode.Input)
        Do Until EOF(inFileNum)
            Dummy = LineInput(inFileNum)
            imax = imax + 1
        Loop
        FileClose(inFileNum)

    End Sub

    ''' <summary>
    ''' Runs one conversion. defFileName is joined directly in front of definition file names, so it
    ''' must carry its own trailing separator. zzg_MaxRec is the padded output width and cvptn the
    ''' pattern. The outcome is reported through ConverterState, not through a return value.
    ''' </summary>
    Sub PS_Z_CV_MAIN(ByRef infile, ByRef outfile, ByRef defFileName, ByRef zzg_MaxRec, ByRef cvptn)

        ' A runtime error here or in any called procedure ends the run at ErrorHandler. The only
        ' exceptions are FILECLOSE and the two editing functions, which handle their own errors.
        On Error GoTo ErrorHandler

        '処理区分に応じて初期設定
        ConverterState.ConvertPattern = 0
        ' Only pattern 2 pads its output. ConvertPattern becomes 1, and a width of zero or less is
        ' replaced by 2048, which also goes back to the caller through the ByRef argument.
        If cvptn = "2" Then
            If zzg_MaxRec > 0 Then
                ConverterState.ConvertPattern = 1
            Else
                ConverterState.ConvertPattern = 1
                zzg_MaxRec = 2048
            End If
        End If

        ' Dir returns an empty string when no normal file matches, so a missing input sets the
        ' message and returns before any file is opened.
        If Dir(infile, FileAttribute.Normal) = "" Then
            ConverterState.ERR_Msg = "入力ファイルを選択してください。"
            Exit Sub
        End If

        '定義ファイル指定既定値設定
        ConverterState.zzg_CvtdefPath = defFileName

        '処理パラメータ設定
        ptn = cvptn

        'ファイル指定変数へ設定
        inFileName = infile
        outFileName = outfile
        ' zzg_binPath is concatenated without a separator, and the log is overwritten on each run
        ' because FILEOPEN opens it for output.
        errFileName = ConverterState.zzg_binPath + "cv_err.log"

        'カウンタ初期化
        PS_Z_CV_MAXCNT()
        ' ProgressBar1_CNT counts completed records, and PS_Z_CV_ERREDIT writes it as the record
        ' number in each log line, so it must be reset before the loop.
        ConverterState.ProgressBar1_CNT = 0

        errcnt = 0

        'レコードレングス取得
        maxrec = zzg_MaxRec

        PS_Z_CV_FILEOPEN()
        ' The three fixed layouts are loaded after the files open; a missing or too short
        ' definition file raises an error that ErrorHandler reports.
        PS_Z_CV_PTNREAD_CVDATA_RENGO()

        ' Runs until end of input. SHUBETU is tested before INIT clears it, so the value compared
        ' is the one read for the previous record.
        Do While Not EOF(inFileNum) And SHUBETU <> "TR"

            PS_Z_CV_INIT()

            '　登録区分取得
            PS_Z_CV_PREREAD()

            Select Case ptn
                Case 1

                    ' In pattern 1 the first character of the fixed-length line picks the layout
                    ' column: 1 header, 2 detail, 3 trailer.
                    Select Case Left(RECDATA, 1)
                        Case "1"
                            PS_Z_CV_HENSYU_CVDATA_RENGO(1)
                            PS_Z_CV_DATAWRITE()
                        Case "2"
                            PS_Z_CV_HENSYU_CVDATA_RENGO(2)
                            PS_Z_CV_DATAWRITE()
                        Case "3"
                            PS_Z_CV_HENSYU_CVDATA_RENGO(3)
                            PS_Z_CV_DATAWRITE()
                            ' A trailer ends the run at once and lines after it are not read.
                            ' Files are closed before PS_Z_CV_ERRWRITE so the log is complete when
                            ' Notepad opens it.
                            PS_Z_CV_FILECLOSE()
                            PS_Z_CV_ERRWRITE()

                            Exit Sub
                        Case Else
                            ConverterState.ERR_Msg = "無効なレコードがあります。"
                            PS_Z_CV_FILECLOSE()
                            Exit Sub
                    End Select

                Case 2
                    ' Line feeds are removed from the type code so that one read together with the
                    ' code does not stop it matching.
                    SHUBETU = Replace(SHUBETU, vbLf, "")
                    Select Case SHUBETU
                        Case "1", 1
                            'メインヘッダー初期化
                            CVDATA(1) = "1"
                            PS_Z_CV_MAINREAD_CVDATA_RENGO()
                            PS_Z_CV_HENSYU_CVDATA_RENGO(1)
                            PS_Z_CV_DATAWRITE()
                        Case "2", 2
                            '明細初期化
                            CVDATA(1) = "2"
                            PS_Z_CV_MAINREAD_CVDATA_RENGO()
                            PS_Z_CV_HENSYU_CVDATA_RENGO(2)
                            PS_Z_CV_DATAWRITE()
                        ' Unlike pattern 1, a trailer here does not end the loop; reading goes on
                        ' to end of file.
                        Case "3", 3
                            'トレーラー初期化
                            CVDATA(1) = "3"
                            PS_Z_CV_MAINREAD_CVDATA_RENGO()
                            PS_Z_CV_HENSYU_CVDATA_RENGO(3)
                            PS_Z_CV_DATAWRITE()
                        Case Else
                            ConverterState.ERR_Msg = "無効なレコードがあります。"
                            PS_Z_CV_FILECLOSE()
                            Exit Sub
                    End Select

                ' A pattern other than 1 or 2 is only caught here, after the files are opened and
                ' the first record has been read.
                Case Else
                    ConverterState.ERR_Msg = "変換区分が誤っています。"
                    Exit Sub
            End Select

            'プログレスバーカウント
            ConverterState.ProgressBar1_CNT += 1
        Loop

        ' End of input. As with a pattern 1 trailer, the files are closed before the log is shown.
        PS_Z_CV_FILECLOSE()
        PS_Z_CV_ERRWRITE()

        Exit Sub

' Records the error number and text and closes the files; the error log is not shown on this path
' even if lines were written to it.
ErrorHandler:
        '例外が発生した時の処理
        ConverterState.ERR_CD = Err.Number
        ConverterState.ERR_Msg = ErrorToString()
        PS_Z_CV_FILECLOSE()
        Exit Sub

    End Sub

    Sub PS_Z_CV_INIT()

        ' Clears the item values and the detail layout so that no value from the previous record
        ' stays in a shorter one. CVDATA slots become Nothing, and CVTYPE and CVSIZE become zero.
        Array.Clear(CVDATA, 0, CVDATA.Length)
        Array.Clear(CVTYPE, 0, CVTYPE.Length)
        Array.Clear(CVSIZE, 0, CVSIZE.Length)

        OTHER = ""
        SHUBETU = ""
        OUTDATA = ""

    End Sub

    Sub PS_Z_CV_PREREAD()

        TEMPDATA = ""
        ' Pattern 1 takes the whole line. Pattern 2 reads only the first comma-delimited field,
        ' the type code, and leaves the file at the next field for PS_Z_CV_MAINREAD_CVDATA_RENGO.
        If ptn = 1 Then
            RECDATA = LineInput(inFileNum)
        Else
            Input(inFileNum, SHUBETU)
        End If

    End Sub

    Sub PS_Z_CV_PTNREAD_CVDATA_RENGO()

        Dim cnt1 As Short
        Dim defcode As Short
        Dim val As String
        Dim Arg As Object

        ' Column 1 of the RC tables holds rechd.def, column 2 recdt.def and column 3 reced.def,
        ' matching the record type digit that picks a layout.
        cnt1 = 1
        defFileName = ConverterState.zzg_CvtdefPath + "rechd.def"
        defFileNum = FreeFile()
        FileOpen(defFileNum, defFileName, OpenMode.Input)
        defcode = 1
        val = LineInput(defFileNum)
        Arg = Split(val, ",")
        ' The first line's fifth comma field is the item count. The loop then reads exactly that
        ' many lines, each giving name, type and size in fields 1 to 3 at rows 1 upward, so a
        ' count of 0 reads none and lines past the count are ignored.
        RCCNT(cnt1) = CInt(Arg(4))
        Do Until RCCNT(cnt1) < defcode
            val = LineInput(defFileNum)
            Arg = Split(val, ",")
            RCNAME(defcode, cnt1) = Arg(1)
            RCTYPE(defcode, cnt1) = CInt(Arg(2))
            RCSIZE(defcode, cnt1) = CInt(Arg(3))
            defcode = defcode + 1
        Loop
        FileClose(defFileNum)

        cnt1 = cnt1 + 1
        defFileName = ConverterState.zzg_CvtdefPath + "recdt.def"
        defFileNum = FreeFile()
        FileOpen(defFileNum, defFileName, OpenMode.Input)
        defcode = 1
        val = LineInput(defFileNum)
        Arg = Split(val, ",")
        RCCNT(cnt1) = CInt(Arg(4))
        Do Until RCCNT(cnt1) < defcode
            val = LineInput(defFileNum)
            Arg = Split(val, ",")
            RCNAME(defcode, cnt1) = Arg(1)
            RCTYPE(defcode, cnt1) = CInt(Arg(2))
            RCSIZE(defcode, cnt1) = CInt(Arg(3))
            defcode = defcode + 1
        Loop
        FileClose(defFileNum)

        cnt1 = cnt1 + 1
        defFileName = ConverterState.zzg_CvtdefPath + "reced.def"
        defFileNum = FreeFile()
        FileOpen(defFileNum, defFileName, OpenMode.Input)
        defcode = 1
        val = LineInput(defFileNum)
        Arg = Split(val, ",")
        RCCNT(cnt1) = CInt(Arg(4))
        Do Until RCCNT(cnt1) < defcode
            val = LineInput(defFileNum)
            Arg = Split(val, ",")
            RCNAME(defcode, cnt1) = Arg(1)
            RCTYPE(defcode, cnt1) = CInt(Arg(2))
            RCSIZE(defcode, cnt1) = CInt(Arg(3))
            defcode = defcode + 1
        Loop
        FileClose(defFileNum)

    End Sub

    Sub PS_Z_CV_DEFREAD_CVDATA()

        Dim defcode As Short
        Dim val As String
        Dim Arg As Object

        ' The name is the identifier followed by the data kind code, so identifier 1211 with kind
        ' D1 opens 1211D1.def in the definition folder. A missing file raises an error that ends
        ' the run in PS_Z_CV_MAIN.
        defFileName = ConverterState.zzg_CvtdefPath & SIKIBETU & DATASBT & ".def"
        defFileNum = FreeFile()
        FileOpen(defFileNum, defFileName, OpenMode.Input)
        val = LineInput(defFileNum)
        Arg = Split(val, ",")
        ' The header line gives a size in field 3 and the item count in field 4. mcnt bounds the
        ' editing loops, but the item lines below are read to end of file whatever mcnt says.
        msize = Arg(3)
        mcnt = Arg(4)
        defcode = 1
        Do Until EOF(defFileNum)

            val = LineInput(defFileNum)
            Arg = Split(val, ",")
            ' Item lines fill index 1 upward; the arrays end at 255, so more item lines than that
            ' raise an index error.
            CVCNT(defcode) = Arg(0)
            CVNAME(defcode) = Arg(1)
            CVTYPE(defcode) = Arg(2)
            CVSIZE(defcode) = Arg(3)

            defcode = defcode + 1
        Loop
        FileClose(defFileNum)

    End Sub

    Sub PS_Z_CV_MAINREAD_CVDATA_RENGO()

        Dim defcode As Short

        REND = False
        ' Fields go into slots 2 to 254 one at a time. Once REND is set, the remaining slots keep
        ' the Nothing that INIT gave them, and the editing function later fills those out to size.
        For defcode = 2 To 255

            If REND = False Then
                ' If no line end has been met after 253 fields, slot 255 takes the rest of the
                ' line unparsed.
                If defcode = 255 Then
                    CVDATA(defcode) = LineInput(inFileNum)
                Else
                    TEMPDATA = ""
                    PS_Z_CV_STRREAD()
                    CVDATA(defcode) = TEMPDATA
                End If
            End If
        Next

    End Sub

    Sub PS_Z_CV_HENSYU_CVDATA_RENGO(ByVal sbt As Integer)

        ' Cleared so that the 5311 check in PF_Z_CV_DATAEDIT_SEND applies only to items edited
        ' after a detail identifier has been read.
        SIKIBETU = ""

        ' Pattern 1 jumps to the label for the record kind; any other pattern runs the
        ' comma-separated-to-fixed branch below.
        Select Case ptn
            Case 1
                Select Case sbt
                    Case 1
                        GoTo Rechd
                    Case 2
                        GoTo recdt
                    Case 3
                        GoTo reced
                End Select

            Case Else
                Select Case sbt

                    ' Each item is replaced in CVDATA by its fixed-width form and appended to
                    ' OUTDATA without separators, so the line length is the sum of the item
                    ' widths.
                    Case 1
                        pcnt = 1
                        ccnt = 1

                        CVDATA(ccnt) = PF_Z_CV_DATAEDIT_RECV(CVDATA(ccnt), RCTYPE(ccnt, sbt), RCSIZE(ccnt, sbt), ccnt)
                        OUTDATA = CVDATA(ccnt)
                        ccnt = ccnt + 1
                        Do Until RCCNT(sbt) < ccnt

                            CVDATA(ccnt) = PF_Z_CV_DATAEDIT_RECV(CVDATA(ccnt), RCTYPE(ccnt, sbt), RCSIZE(ccnt, sbt), ccnt)
                            OUTDATA = OUTDATA & CVDATA(ccnt)
                            ccnt = ccnt + 1
                        Loop

                    Case 2
                        pcnt = 1
                        ccnt = 1

                        CVDATA(ccnt) = PF_Z_CV_DATAEDIT_RECV(CVDATA(ccnt), RCTYPE(ccnt, sbt), RCSIZE(ccnt, sbt), ccnt)
                        OUTDATA = CVDATA(ccnt)
                        ccnt = ccnt + 1
                        Do Until RCCNT(sbt) < ccnt

                            CVDATA(ccnt) = PF_Z_CV_DATAEDIT_RECV(CVDATA(ccnt), RCTYPE(ccnt, sbt), RCSIZE(ccnt, sbt), ccnt)
                            OUTDATA = OUTDATA & CVDATA(ccnt)
                            ccnt = ccnt + 1
                        Loop

                        'レコード識別子 + データ種別コード
                        SIKIBETU = StrConv(CVDATA(ccnt), vbUpperCase)
                        ' After the common loop, ccnt points one past the common items, at the
                        ' identifier. ccnt is not advanced past it, so the loop below edits the
                        ' identifier again as item 1 of the detail definition.
                        DATASBT = "D1"
                        ' For the 11x1 to 11x4 identifiers the data kind code is two fields after
                        ' the identifier; for the other listed identifiers it is the next field;
                        ' any other identifier uses D1.
                        Select Case SIKIBETU
                            Case "1111", "1131", "1141"
                                DATASBT = CVDATA(ccnt + 2)
                            Case "1112", "1132", "1142"
                                DATASBT = CVDATA(ccnt + 2)
                            Case "1113", "1133", "1143"
                                DATASBT = CVDATA(ccnt + 2)
                            Case "1114", "1134", "1144"
                                DATASBT = CVDATA(ccnt + 2)
                            Case "1121", "1122"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "1211"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "1511"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "1611"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "1711"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "1721"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "3311"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "3511"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "2111", "2131", "2141", "2142", "2151", "2152", _
                            "2161", "2162", "2171", "2181", "2191", "21A1", _
                            "21B1", "2163", "2182", "2192", "21A2", "2143", _
                            "2153", "2164", "2183", "2193", "21A3", "2132", _
                            "2144", "2154", "2165", "2172", "2173", "2174", _
                            "2175", "2176", "21B2", "21B3"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "21C1", "21D1", "2211", "2221", "2311", "3111", _
                            "3211", "3611", "3931", "3941", "21C2", "21D2"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "3A11", "3A21", "3B11", "4211", "4311", "4321", _
                            "4511", "4521", "6311", "6411"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "6511", "6521", "7411"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "3222"
                                DATASBT = CVDATA(ccnt + 1)
                            Case "3121", "3131", "2232", "3322", "3331", "3522"
                                DATASBT = CVDATA(ccnt + 1)
                            Case Else
                                DATASBT = "D1"
                        End Select

                        DATASBT = StrConv(DATASBT, vbUpperCase)
                        PS_Z_CV_DEFREAD_CVDATA()
                        icnt = 1
                        ' Edits mcnt + 2 items. Indexes the definition file did not fill have type
                        ' 0 and size 0 from INIT, and they edit to nothing, adding no characters.
                        Do Until icnt > mcnt + 2

                            CVDATA(ccnt) = PF_Z_CV_DATAEDIT_RECV(CVDATA(ccnt), CVTYPE(icnt), CVSIZE(icnt), ccnt)
                            OUTDATA = OUTDATA & CVDATA(ccnt)
                            icnt = icnt + 1
                            ccnt = ccnt + 1
                        Loop

                    Case 3
                        pcnt = 1
                        ccnt = 1

                        CVDATA(ccnt) = PF_Z_CV_DATAEDIT_RECV(CVDATA(ccnt), RCTYPE(ccnt, sbt), RCSIZE(ccnt, sbt), ccnt)
                        OUTDATA = CVDATA(ccnt)
                        ccnt = ccnt + 1
                        Do Until RCCNT(sbt) < ccnt

                            CVDATA(ccnt) = PF_Z_CV_DATAEDIT_RECV(CVDATA(ccnt), RCTYPE(ccnt, sbt), RCSIZE(ccnt, sbt), ccnt)
                            OUTDATA = OUTDATA & CVDATA(ccnt)
                            ccnt = ccnt + 1
                        Loop

                End Select

                ' Pads to maxrec with spaces; for example maxrec 2048 and a 300-character line
                ' gives 1748 spaces. A longer line is left as it is.
                If ConverterState.ConvertPattern = "1" Then
                    If maxrec > Len(OUTDATA) Then
                        OUTDATA = OUTDATA & Space(maxrec - Len(OUTDATA))
                    End If
                End If
        End Select

        Exit Sub

Rechd:
        ' pcnt is the 1-based character position in RECDATA and moves on by each item's size. For
        ' example, sizes 1 and 4 take character 1 and then characters 2 to 5, leaving pcnt at 6.
        ' Edited items are joined with commas.
        pcnt = 1
        ccnt = 1

        ' pcnt is passed as HCNT so that an error log line shows where the failing slice starts.
        CVDATA(ccnt) = PF_Z_CV_DATAEDIT_SEND(Mid(RECDATA, pcnt, RCSIZE(ccnt, sbt)), RCTYPE(ccnt, sbt), pcnt)
        OUTDATA = CVDATA(ccnt)
        pcnt = pcnt + RCSIZE(ccnt, sbt)
        ccnt = ccnt + 1
        Do Until RCCNT(sbt) < ccnt

            CVDATA(ccnt) = PF_Z_CV_DATAEDIT_SEND(Mid(RECDATA, pcnt, RCSIZE(ccnt, sbt)), RCTYPE(ccnt, sbt), pcnt)
            OUTDATA = OUTDATA & "," & CVDATA(ccnt)
            pcnt = pcnt + RCSIZE(ccnt, sbt)
            ccnt = ccnt + 1
        Loop

        Exit Sub

recdt:
        pcnt = 1
        ccnt = 1

        CVDATA(ccnt) = PF_Z_CV_DATAEDIT_SEND(Mid(RECDATA, pcnt, RCSIZE(ccnt, sbt)), RCTYPE(ccnt, sbt), pcnt)
        OUTDATA = CVDATA(ccnt)
        pcnt = pcnt + RCSIZE(ccnt, sbt)
        ccnt = ccnt + 1
        Do Until RCCNT(sbt) < ccnt

            CVDATA(ccnt) = PF_Z_CV_DATAEDIT_SEND(Mid(RECDATA, pcnt, RCSIZE(ccnt, sbt)), RCTYPE(ccnt, sbt), pcnt)
            OUTDATA = OUTDATA & "," & CVDATA(ccnt)
            pcnt = pcnt + RCSIZE(ccnt, sbt)
            ccnt = ccnt + 1
        Loop

        'レコード識別子 + データ種別コード
        SIKIBETU = StrConv(Mid(RECDATA, pcnt, 4), vbUpperCase)
        DATASBT = "D1"
        ' The data kind code is 2 characters at offset 8 from the identifier for the 11x1 to 11x4
        ' group, 1 character at offset 4 for 3A21 and 3B11, and 2 characters at offset 4 for the
        ' other listed identifiers. Any other identifier uses D1.
        Select Case SIKIBETU
            Case "1111", "1131", "1141", "1112", "1132", "1142", _
            "1113", "1133", "1143", "1114", "1134", "1144"
                DATASBT = Mid(RECDATA, pcnt + 8, 2)
            Case "1121", "1122"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "1211"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "1511"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "1611"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "1711"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "1721"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "3311"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "3511"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "2111", "2131", "2141", "2142", "2151", "2152", _
            "2161", "2162", "2171", "2181", "2191", "21A1", _
            "21B1", "2163", "2182", "2192", "21A2", "2143", _
            "2153", "2164", "2183", "2193", "21A3", "2132", _
            "2144", "2154", "2165", "2172", "2173", "2174", _
            "2175", "2176", "21B2", "21B3"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "21C1", "21D1", "2211", "2221", "2311", "3111", _
            "3211", "3611", "3931", "3941", "21C2", "21D2"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "3A11", "4211", "4311", "4321", "4511", "4521", _
            "6311", "6411"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "6511", "6521", "7411"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "3A21", "3B11"
                DATASBT = Mid(RECDATA, pcnt + 4, 1)
            Case "3222"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case "3121", "3131", "2232", "3322", "3331", "3522"
                DATASBT = Mid(RECDATA, pcnt + 4, 2)
            Case Else
                DATASBT = "D1"
        End Select

        DATASBT = StrConv(DATASBT, vbUpperCase)
        PS_Z_CV_DEFREAD_CVDATA()
        icnt = 1
        ' Edits mcnt items, unlike the mcnt + 2 of the pattern 2 branch; a slice that starts past
        ' the end of RECDATA gives an empty string.
        Do Until icnt > mcnt

            CVDATA(ccnt) = PF_Z_CV_DATAEDIT_SEND(Mid(RECDATA, pcnt, CVSIZE(icnt)), CVTYPE(icnt), pcnt)
            OUTDATA = OUTDATA & "," & CVDATA(ccnt)
            pcnt = pcnt + CVSIZE(icnt)
            icnt = icnt + 1
            ccnt = ccnt + 1
        Loop

        Exit Sub

reced:
        ' Trailer layout, column 3, sliced the same way as the header.
        pcnt = 1
        ccnt = 1

        CVDATA(ccnt) = PF_Z_CV_DATAEDIT_SEND(Mid(RECDATA, pcnt, RCSIZE(ccnt, sbt)), RCTYPE(ccnt, sbt), pcnt)
        OUTDATA = CVDATA(ccnt)
        pcnt = pcnt + RCSIZE(ccnt, sbt)
        ccnt = ccnt + 1
        Do Until RCCNT(sbt) < ccnt

            CVDATA(ccnt) = PF_Z_CV_DATAEDIT_SEND(Mid(RECDATA, pcnt, RCSIZE(ccnt, sbt)), RCTYPE(ccnt, sbt), pcnt)
            OUTDATA = OUTDATA & "," & CVDATA(ccnt)
            pcnt = pcnt + RCSIZE(ccnt, sbt)
            ccnt = ccnt + 1
        Loop

    End Sub

    Public Sub PS_Z_CV_DATAWRITE()

        ' PrintLine ends each record with a line break.
        PrintLine(outFileNum, OUTDATA)

    End Sub

    ''' <summary>
    ''' Turns one parsed field into fixed-width text by type. Type 1 gives zero-filled digits, type
    ''' 2 signed digits with the sign folded into the last character, type 3 space-filled half-width
    ''' text and type 4 space-filled full-width text converted by KanjiCodeConverter. Any other type
    ''' is only truncated. HDATA is ByRef, so the CVDATA slot passed in is edited in place as well
    ''' as returned.
    ''' </summary>
    Public Function PF_Z_CV_DATAEDIT_RECV(ByRef HDATA, ByRef HZOKUSEI, ByVal HKETA, ByRef HCNT)

        On Error GoTo ErrorHandler

        ' Only the numeric types are trimmed, so text keeps its spaces. Trim of Nothing gives an
        ' empty string, so an absent numeric field becomes zeros.
        If HZOKUSEI = "1" Or HZOKUSEI = "2" Then
            HDATA = Trim(HDATA)
        End If

        ' PRE_DATA keeps the value before cutting and filling, for PS_Z_CV_ERREDIT.
        PRE_DATA = HDATA
        ' For type 4 the definition size is halved to get a character count, so a size of 20
        ' allows 10 characters. HKETA is a copy, so the definition table keeps its size.
        If HZOKUSEI = "4" Then HKETA = HKETA \ 2
        ' A value longer than the size loses its trailing characters; for type 2 this happens
        ' before the sign is folded in.
        If Len(HDATA) > HKETA Then
            HDATA = Mid(HDATA, 1, HKETA)
        End If

        Select Case HZOKUSEI
            Case "1"
                If Len(HDATA) < HKETA Then
                    ' For example "123" with size 5 becomes "00123".
                    HDATA = New String("0", HKETA - Len(HDATA)) & HDATA
                End If
            Case "2"
                ' An empty value becomes 0 and a lone minus becomes -0, so each ends with a digit
                ' to fold.
                If Len(HDATA) = 0 Then
                    HDATA = "0"
                ElseIf HDATA = "-" Then
                    HDATA = HDATA & "0"
                End If

                lcnt = Len(HDATA) - 1

                If lcnt = 0 Then
                    Select Case Right(HDATA, 1)
                        Case "0"
                            HDATA = "{"
                        Case "1"
                            HDATA = "A"
                        Case "2"
                            HDATA = "B"
                        Case "3"
                            HDATA = "C"
                        Case "4"
                            HDATA = "D"
                        Case "5"
                            HDATA = "E"
                        Case "6"
                            HDATA = "F"
                        Case "7"
                            HDATA = "G"
                        Case "8"
                            HDATA = "H"
                        Case "9"
                            HDATA = "I"
                    End Select
                ElseIf Left(HDATA, 1) = "-" Then
                    Select Case Right(HDATA, 1)
                        Case "0"
                            HDATA = Mid(HDATA, 2, lcnt - 1) & "}"
                        Case "1"
                            HDATA = Mid(HDATA, 2, lcnt - 1) & "J"
                        Case "2"
                            HDATA = Mid(HDATA, 2, lcnt - 1) & "K"
                        Case "3"
                            HDATA = Mid(HDATA, 2, lcnt - 1) & "L"
                        Case "4"
                            HDATA = Mid(HDATA, 2, lcnt - 1) & "M"
                        Case "5"
                            HDATA = Mid(HDATA, 2, lcnt - 1) & "N"
                        Case "6"
                            HDATA = Mid(HDATA, 2, lcnt - 1) & "O"
                        Case "7"
                            HDATA = Mid(HDATA, 2, lcnt - 1) & "P"
                        Case "8"
                            HDATA = Mid(HDATA, 2, lcnt - 1) & "Q"
                        Case "9"
                            HDATA = Mid(HDATA, 2, lcnt - 1) & "R"
                    End Select
                Else
                    Select Case Right(HDATA, 1)
                        Case "0"
                            HDATA = Left(HDATA, lcnt) & "{"
                        Case "1"
                            HDATA = Left(HDATA, lcnt) & "A"
                        Case "2"
                            HDATA = Left(HDATA, lcnt) & "B"
                        Case "3"
                            HDATA = Left(HDATA, lcnt) & "C"
                        Case "4"
                            HDATA = Left(HDATA, lcnt) & "D"
                        Case "5"
                            HDATA = Left(HDATA, lcnt) & "E"
                        Case "6"
                            HDATA = Left(HDATA, lcnt) & "F"
                        Case "7"
                            HDATA = Left(HDATA, lcnt) & "G"
                        Case "8"
                            HDATA = Left(HDATA, lcnt) & "H"
                        Case "9"
                            HDATA = Left(HDATA, lcnt) & "I"
                    End Select
                End If

                ' Type 2 is zero-filled on the left to the field size, as type 1 is, and returns
                ' here, so AFTER_DATA is not set.
                If Len(HDATA) < HKETA Then
                    ' For example "12N" with size 5 becomes "0012N".
                    HDATA = New String("0", HKETA - Len(HDATA)) & HDATA
                End If
                Return HDATA

            Case "3"
                ' The space fill comes before the conversion to half-width characters.
                If Len(HDATA) < HKETA Then
                    HDATA = HDATA & Space(HKETA - Len(HDATA))
                End If
                HDATA = StrConv(HDATA, vbNarrow)

            Case "4"
                If Len(HDATA) < HKETA Then
                    HDATA = HDATA & Space(HKETA - Len(HDATA))
                End If
                ' Filled to the halved size and widened first, then passed to
                ' KanjiCodeConverter.pf_z_cvSjisToJis, whose output in KNJ_DATA becomes the value.
                HDATA = StrConv(HDATA, vbWide)
                KanjiCodeConverter.pf_z_cvSjisToJis(HDATA, KNJ_DATA)
                HDATA = KNJ_DATA

            Case Else
        End Select

        PF_Z_CV_DATAEDIT_RECV = HDATA
        ' AFTER_DATA keeps the edited value for the 変換 kind of error log line.
        AFTER_DATA = HDATA
        Exit Function

' On an error the function returns without a value, so the caller stores Nothing and OUTDATA gains
' nothing for this item. The run goes on with the error recorded in ConverterState.
ErrorHandler:
        '例外が発生した時の処理
        ConverterState.ERR_CD = Err.Number
        ConverterState.ERR_Msg = ErrorToString()
        Exit Function

    End Function

    ''' <summary>
    ''' Turns one fixed-width slice into a comma-separated value by type. Type 1 is checked as
    ''' numeric and passed through, and type 2 has its folded sign unfolded into a number. Type 3 is
    ''' half-width text and type 4 converted, widened text, both in double quotes. Any other type
    ''' passes through unchanged. HCNT is the slice's start position and goes only to the error log.
    ''' </summary>
    Public Function PF_Z_CV_DATAEDIT_SEND(ByRef HDATA, ByRef HZOKUSEI, ByRef HCNT)

        Dim er_chk As Short

        On Error GoTo ErrorHandler

        ' lcnt is the number of characters before the last one, used by type 2 to separate the
        ' sign character.
        lcnt = Len(HDATA) - 1
        PRE_DATA = Left(HDATA, icnt)
        AFTER_DATA_SEND = HDATA

        er_chk = 0

        Select Case HZOKUSEI
            Case "1"
                ' A non-numeric value is logged but still written unchanged, because
                ' AFTER_DATA_SEND already holds it. A value starting with * in a 5311 detail is
                ' written as a quoted *.
                If IsNumeric(HDATA) Then
                    AFTER_DATA_SEND = HDATA
                Else
                    If SIKIBETU = "5311" And Left(HDATA, 1) = "*" Then
                        AFTER_DATA_SEND = """*"""
                    Else
                        PS_Z_CV_ERREDIT("数値", HCNT)
                    End If
                End If
            Case "2"
                If SIKIBETU = "5311" And Left(HDATA, 1) = "*" Then
                    AFTER_DATA_SEND = """*"""
                Else
                    ' er_chk marks that a failure from here on is a numeric conversion failure,
                    ' which the handler logs.
                    er_chk = 1
                    ' Reverses the folding in PF_Z_CV_DATAEDIT_RECV. For example "0012N" keeps
                    ' "0012", adds 5 with a minus and gives -125, and "00{" gives 0; CDbl drops
                    ' the leading zeros. Any other last character converts the whole slice, and a
                    ' slice that is not a number raises an error.
                    Select Case Right(HDATA, 1)
                        Case "{"
                            AFTER_DATA_SEND = CDbl(Left(HDATA, lcnt) & "0")
                        Case "}"
                            AFTER_DATA_SEND = CDbl("-" & Left(HDATA, lcnt) & "0")
                        Case "A"
                            AFTER_DATA_SEND = CDbl(Left(HDATA, lcnt) & "1")
                        Case "B"
                            AFTER_DATA_SEND = CDbl(Left(HDATA, lcnt) & "2")
                        Case "C"
                            AFTER_DATA_SEND = CDbl(Left(HDATA, lcnt) & "3")
                        Case "D"
                            AFTER_DATA_SEND = CDbl(Left(HDATA, lcnt) & "4")
                        Case "E"
                            AFTER_DATA_SEND = CDbl(Left(HDATA, lcnt) & "5")
                        Case "F"
                            AFTER_DATA_SEND = CDbl(Left(HDATA, lcnt) & "6")
                        Case "G"
                            AFTER_DATA_SEND = CDbl(Left(HDATA, lcnt) & "7")
                        Case "H"
                            AFTER_DATA_SEND = CDbl(Left(HDATA, lcnt) & "8")
                        Case "I"
                            AFTER_DATA_SEND = CDbl(Left(HDATA, lcnt) & "9")

                        Case "J"
                            AFTER_DATA_SEND = CDbl("-" & Left(HDATA, lcnt) & "1")
                        Case "K"
                            AFTER_DATA_SEND = CDbl("-" & Left(HDATA, lcnt) & "2")
                        Case "L"
                            AFTER_DATA_SEND = CDbl("-" & Left(HDATA, lcnt) & "3")
                        Case "M"
                            AFTER_DATA_SEND = CDbl("-" & Left(HDATA, lcnt) & "4")
                        Case "N"
                            AFTER_DATA_SEND = CDbl("-" & Left(HDATA, lcnt) & "5")
                        Case "O"
                            AFTER_DATA_SEND = CDbl("-" & Left(HDATA, lcnt) & "6")
                        Case "P"
                            AFTER_DATA_SEND = CDbl("-" & Left(HDATA, lcnt) & "7")
                        Case "Q"
                            AFTER_DATA_SEND = CDbl("-" & Left(HDATA, lcnt) & "8")
                        Case "R"
                            AFTER_DATA_SEND = CDbl("-" & Left(HDATA, lcnt) & "9")
                        Case Else
                            AFTER_DATA_SEND = CDbl(HDATA)
                    End Select
                End If

            Case "3"
                HDATA = StrConv(HDATA, vbNarrow)
                AFTER_DATA_SEND = """" & HDATA & """"

            Case "4"
                ' KanjiCodeConverter.pf_z_cvJisToSjis returns its result in KNJ_DATA, which is
                ' then widened, in the reverse order of the receive side.
                KanjiCodeConverter.pf_z_cvJisToSjis(HDATA, KNJ_DATA)

                HDATA = KNJ_DATA

                HDATA = StrConv(HDATA, vbWide)

                AFTER_DATA_SEND = """" & HDATA & """"

        End Select

        PF_Z_CV_DATAEDIT_SEND = AFTER_DATA_SEND
        Exit Function

' On an error the function returns Nothing, which leaves an empty field in the output line; only
' failures after er_chk was set are logged as 数値.
ErrorHandler:
        '例外が発生した時の処理
        If er_chk = 1 Then
            PS_Z_CV_ERREDIT("数値", HCNT)
        End If
        ConverterState.ERR_CD = Err.Number
        ConverterState.ERR_Msg = ErrorToString()
        Exit Function

    End Function

    ''' <summary>
    ''' Writes one error log line with the kind, a key made of items 4 and 3, the record counter,
    ''' the position or item number ID, and the value before editing. The 変換 kind also adds → and
    ''' the edited value, but only when the two differ. Each line written raises errcnt, which
    ''' decides whether PS_Z_CV_ERRWRITE reports failure.
    ''' </summary>
    Sub PS_Z_CV_ERREDIT(ByRef kubun, ByRef ID)

        PRE_DATA = Trim(PRE_DATA)
        AFTER_DATA = Trim(AFTER_DATA)

        Dim rdata As String
        Dim errout As String

        ' Items 3 and 4 hold whatever CVDATA has for the current record at this point; slots not
        ' yet read or edited are still Nothing and add nothing to the key.
        rdata = CVDATA(4) & CVDATA(3)
        ' The counter is the number of records already completed, so the first record is logged as
        ' 0.
        errout = ConverterState.ProgressBar1_CNT

        Select Case kubun

            Case "桁落ち"
                errout = "桁落ち," & rdata & "," & errout & "," & ID & "," & PRE_DATA
                PrintLine(errFileNum, errout)
                errcnt = errcnt + 1

            Case "数値"
                errout = "数値," & rdata & "," & errout & "," & ID & "," & PRE_DATA
                PrintLine(errFileNum, errout)
                errcnt = errcnt + 1

            Case "変換"
                If PRE_DATA <> AFTER_DATA Then
                    errout = "変換," & rdata & "," & errout & "," & ID & "," & PRE_DATA & "," & "→" & "," & AFTER_DATA
                    PrintLine(errFileNum, errout)
                    errcnt = errcnt + 1
                End If

            Case Else

        End Select

    End Sub

    Sub PS_Z_CV_ERRWRITE()

        ' Runs only when lines were written. Callers close the files first so the log is complete
        ' when Notepad opens it.
        If errcnt <> 0 Then
            RETT = Shell("NOTEPAD.EXE """ & errFileName & """", AppWinStyle.NormalFocus)
            ConverterState.ERR_Msg = "編集に失敗しました。エラー情報を確認してください。"
        End If

    End Sub

    ''' <summary>
    ''' Reads one field of the current line, character by character, into TEMPDATA. A comma right
    ''' away is an empty field, CR or LF means the line has no more fields, a double quote starts a
    ''' quoted field and anything else an unquoted one. The delimiter that ends a field is consumed.
    ''' </summary>
    Sub PS_Z_CV_STRREAD()

        MOJI = ""
        MOJI = InputString(inFileNum, 1)
        Select Case MOJI
            Case ","
                Exit Sub
            ' A CR or LF that ends a non-empty field is consumed by the field readers without
            ' setting REND. With CRLF line ends, the LF that follows is what this method reads
            ' next and treats as the end of the record.
            Case vbLf, vbCr
                REND = True
                Exit Sub
            Case """"
                PS_Z_CV_STRREAD_WC()
            Case Else
                PS_Z_CV_STRREAD_NO()
        End Select

    End Sub

    ''' <summary>
    ''' Reads a quoted field; MOJI holds the opening quote on entry. MN is the character taken on
    ''' each pass and MOJI the one after it. KUGIRI flips one pass after MN was a quote, so it is
    ''' True between the quotes. While it is True, a quote followed by a comma, LF or CR ends the
    ''' field, and a doubled quote adds one quote to the value. For example "a""b" followed by a
    ''' comma yields a"b and consumes the comma.
    ''' </summary>
    Sub PS_Z_CV_STRREAD_WC()

        Dim ENDKUGIRI As Object
        Dim KUGIRI As Boolean
        Dim MN As String

        ENDKUGIRI = False
        Do Until ENDKUGIRI = True

            If MN = """" Then
                KUGIRI = Not KUGIRI
            End If

            MN = MOJI
            MOJI = ""
            MOJI = InputString(inFileNum, 1)

            If MN <> """" Then
                TEMPDATA = TEMPDATA + MN
            End If

            If MN = """" And KUGIRI Then
                If MOJI = "," Or MOJI = vbLf Or MOJI = vbCr Then
                    ENDKUGIRI = True
                ElseIf MOJI = """" And KUGIRI Then
                    TEMPDATA = TEMPDATA + MN
                End If
            End If
        Loop

    End Sub

    Sub PS_Z_CV_STRREAD_NO()

        Dim ENDKUGIRI As Object

        ENDKUGIRI = False
        ' Appends characters, starting with the one STRREAD already read, until a comma, LF or CR,
        ' which is consumed and not kept. Quotes get no special handling here, so an unquoted
        ' field cannot contain a comma.
        Do Until ENDKUGIRI = True
            TEMPDATA = TEMPDATA + MOJI
            MOJI = InputString(inFileNum, 1)
            If MOJI = "," Or MOJI = vbLf Or MOJI = vbCr Then
                ENDKUGIRI = True
            End If
        Loop

    End Sub
End Module
