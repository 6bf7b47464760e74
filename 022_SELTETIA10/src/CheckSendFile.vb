' Validates a comma-separated submission file line by line and writes a paged error list when any
' check fails. ExecCheckSendFile reads each non-blank line into mstrLine and hands it to mfncMain.
' mfncMain first lets mfncChkRec classify the line by its first item as a control, data or end
' record, keep track of which of the three have been seen since the last control record, and keep
' record numbers consecutive; it then runs the checks for that record type. Data records are
' checked against rule rows that mfncSelectCHECK loads from D0030_CHECK for the line's exchange
' ID, record subtype and base date, and mfncChkDataRecItem applies those rules one at a time.
' Every failed check goes through mfncOutData, which opens the error file on the first error,
' buffers the rows, and flushes them sorted by line number whenever the control record's data type
' changes and once more at the end.
Option Strict Off
Option Explicit On


''' <summary>
''' ExecCheckSendFile is the only public member, and the ProgId attribute names the class for COM
''' clients. All other members share the module-level fields below, so every run starts by resetting
''' them in msubInitializeData.
''' </summary>
<System.Runtime.InteropServices.ProgId("CheckSendFile_NET.CheckSendFile")> Public Class CheckSendFile

    '制御レコードの項目構成
    Private Structure CTRL_REC
        ''' <summary>
        ''' Fields from strRecSyubetu to strYobi hold item indexes 0 to 10 of the control line in
        ''' file order, as mfncChkRec fills them.
        ''' </summary>
        Dim strRecSyubetu As String   'レコード種別
        Dim strRecNo As String        'レコード番号
        Dim strVolNo As String        'ボリューム通番
        Dim strRecCnt As String       'レコード件数
        Dim strDataSbt As String      'データ種別
        Dim strShichosonNo As String  '市町村番号
        Dim strJigyoshoNo As String   '事業所番号
        Dim strTodoufukenNo As String '都道府県番号
        Dim strBaitaiKbn As String    '媒体区分
        Dim strSyoritaisyouYM As String  '処理対象年月
        Dim strYobi As String         '予備

        ''' <summary>
        ''' blnFind stays True while a block is open. An end record closes the block, and the next
        ''' control record refills the structure. mfncChkDataRecFind, mfncChkEndRecFind and
        ''' mfncChkRecCnt test this flag to decide whether there is a block to report on.
        ''' </summary>
        Dim blnFind As Boolean        '制御レコードが読取り成功した場合
        ''' <summary>
        ''' The control line's number and text are kept so that errors found only on later lines are
        ''' reported against the control record's own line. These are missing data records, a
        ''' missing end record and a record-count mismatch.
        ''' </summary>
        Dim lngLineCnt As Integer     '読込み行数(制御レコードの時)
        Dim strLine As String         '読込み行(制御レコードの時)
    End Structure
    Private mCtrlRec As CTRL_REC
    'データレコードの項目構成
    Private Structure DATA_REC
        Dim strRecSyubetu As String   'レコード種別
        Dim strRecNo As String        'レコード番号

        Dim blnFind As Boolean        'データレコードが読取り成功した場合
        ''' <summary>
        ''' Counts the data records read since the last control record, including those whose record
        ''' number failed. mfncChkRecCnt compares this count with the control record's record count.
        ''' </summary>
        Dim lngCnt As Integer         'データレコードの件数
    End Structure
    Private mDataRec As DATA_REC

    '終端レコードの項目構成
    Private Structure END_REC
        Dim strRecSyubetu As String   'レコード種別
        Dim strRecNo As String        'レコード番号
        ''' <summary>
        ''' An end record does not reset this flag; only the next control record does. So at end of
        ''' file a True value means the last block was closed.
        ''' </summary>
        Dim blnFind As Boolean        '終端レコードが読取り成功した場合
    End Structure
    Private mEndRec As END_REC

    'キー（事業所地方税・保険料）テーブルの項目構成
    Private Structure D0020_KSKBTNO
        ''' <summary>
        ''' One row of D0020_KSKBTNO for an exchange ID. mfncChkDataRec uses strDataSbt,
        ''' strRecSbtPos and strKjnDatePos; the other fields are only copied.
        ''' </summary>
        Dim strKSkbtNo As String
        Dim strKSkbtNoNm As String
        Dim strDataSbt As String
        ''' <summary>
        ''' strRecSbtPos is one position of the record subtype item. strKjnDatePos is a comma list
        ''' with one base-date position per subtype, read by subtype number, or a single position
        ''' when the record has no subtype.
        ''' </summary>
        Dim strRecSbtPos As String
        Dim strKjnDatePos As String
        Dim strYobi1 As String
        Dim strYobi2 As String
        Dim strYobi3 As String
        Dim strUserID As String
        Dim strRegDate As String
        Dim strUpdDate As String
    End Structure
    Private mKSkbtNo As D0020_KSKBTNO


    'チェックテーブルの項目構成
    Private Structure D0030_CHECK
        ''' <summary>
        ''' One rule row of D0030_CHECK, describing the checks for one item of one record layout.
        ''' Positions such as strItemPos, strCaseChkPos and the entries of strCompareChk count the
        ''' exchange ID item as position 1, because the code reads item pos + KOUKAN_NO - 1.
        ''' </summary>
        Dim strKSkbtNo As String
        Dim strRecSbt As String
        Dim strItemPos As String
        Dim strYukoStrYMD As String
        Dim strYukoEndYMD As String
        Dim strItemNm As String
        Dim strZeroNullFlg As String
        Dim strZeroNullReigai As String
        Dim strHissuChk As String
        ''' <summary>
        ''' strCaseChkCD and strCaseChkCDReigai are comma lists of values. The required-field checks
        ''' of kinds 2 to 5 compare them with the item at strCaseChkPos.
        ''' </summary>
        Dim strCaseChkPos As String
        Dim strCaseChkCD As String
        Dim strCaseChkCDReigai As String
        ''' <summary>
        ''' strHissuChk2 lists condition kinds. For each entry, gfncGetStr takes the matching entry
        ''' of strCaseChk2Pos, strCaseChk2CD and strCaseChk2Fugo by the same index, and each of
        ''' those holds parallel comma lists of positions, values and equal/not-equal flags.
        ''' </summary>
        Dim strHissuChk2 As String
        Dim strCaseChk2Pos As String
        Dim strCaseChk2CD As String
        Dim strCaseChk2Fugo As String
        Dim strKetaChkMin As String
        Dim strKetaChkMax As String
        Dim strZokuseiChk As String
        Dim strMinusFlg As String
        Dim strHaniChkMin As String
        Dim strHaniChkMax As String
        Dim strHaniChkReigai As String
        Dim strCdChk As String
        Dim strDateChk As String
        Dim strCompareChk As String
        Dim strKetsvccdChk As String
        Dim strRFTNGakuChk As String
        Dim strYobi1 As String
        Dim strYobi2 As String
        Dim strYobi3 As String
        Dim strYobi4 As String
        Dim strYobi5 As String
        Dim strUserID As String
        Dim strRegDate As String
        Dim strUpdDate As String
    End Structure
    ''' <summary>
    ''' The rule currently being applied. mfncChkDataRecItem reads only this field, so
    ''' mfncChkDataRec copies each loaded rule into it before each call.
    ''' </summary>
    Private mCheck As D0030_CHECK
    ''' <summary>
    ''' Rules for the current data line, in the order the query returned them. Only the first
    ''' entries, up to the rule count counted in mfncChkDataRec, are applied.
    ''' </summary>
    Private mCheckDummy() As D0030_CHECK


    ''' <summary>
    ''' Shared result of mfncSelectCHECK, which mfncChkDataRec then iterates. It is closed in
    ''' mfncChkDataRec after loading, or inside mfncSelectCHECK when that returns 1.
    ''' </summary>
    Private mdbsRs As New DataTable  'データレコードrecordset

    Private mstrCurRecSyubetu As String  '処理中のレコード種別
    ''' <summary>
    ''' The expected record number. mfncChkRec increments it once per non-blank line, and a control
    ''' record overwrites it with its own number. Data and end records must therefore continue from
    ''' the control number without gaps.
    ''' </summary>
    Private mlngRecNoCnt As Integer      'レコード番号のカウント
    Private mlngDataCnt As Integer        'レコード件数
    ''' <summary>
    ''' Counts every physical line, blank or not, so error rows carry the real file line number.
    ''' mlngDataCnt counts only non-blank lines.
    ''' </summary>
    Private mlngLineCnt As Integer        '読込行数
    ''' <summary>
    ''' The number of distinct file lines with at least one error. mfncOutData counts it while
    ''' writing buffered rows, and it appears in the final log line.
    ''' </summary>
    Private mlngChkErrLineCnt As Integer  'エラー行数（件数）

    Private mstrChkFile As String        'チェック元のファイル名
    Private mstrPath_ChkFile As String        'チェック元のファイル名（フルパス）
    Private mstrErrListFile As String    'エラーリストのファイル名
    Private mstrPath_ErrListFile As String    'エラーリストのファイル名（フルパス）

    ''' <summary>
    ''' Limits the missing-control error 007 to one report until the next control record clears the
    ''' flag.
    ''' </summary>
    Private mblnCtrlErrFlg As Boolean    '制御レコードを１度でもチェックでエラーをみつけた場合
    ''' <summary>
    ''' Once a record number in a block fails, later data and end records of that block get code 010
    ''' and skip their content checks. The next control record clears the flag.
    ''' </summary>
    Private mblnRecNoErrFlg As Boolean   'レコード番号のエラーの場合
    ''' <summary>
    ''' Set when the control record's data type is empty or unknown. mfncMain then skips the checks
    ''' of data and end records in that block.
    ''' </summary>
    Private mblnDataSbtErrFlg As Boolean  'データ種別のエラーの場合(制御レコードのみ)
    ''' <summary>
    ''' True from the moment the error file is opened and the list table created. ExecCheckSendFile
    ''' uses it to choose return value 9 and to close the file on failure.
    ''' </summary>
    Private mblnOutDataFlg As Boolean    'エラーが１つでもある場合

    Private mstrLine As String           '読込バッファ
    ''' <summary>
    ''' File number of the error list. It is meaningful only while mblnOutDataFlg is True.
    ''' </summary>
    Private mintDataFileNo As Short
    ''' <summary>
    ''' Data type of the control record whose error rows are currently buffered. When this differs
    ''' from the current control record's data type, mfncOutData flushes the buffer.
    ''' </summary>
    Private mstrDataSbtBak As String
    Private mintPageCnt As Short
    ''' <summary>
    ''' Page header row without its page number; mfncOutData appends the number for each page.
    ''' </summary>
    Private mstrHeader As String

    ''' <summary>
    ''' Buffered error rows with their line numbers, kept so each flush can print them sorted by
    ''' line even when one line produced several reports out of order.
    ''' </summary>
    Private mListData As New DataTable
    '制御レコードの項目構成の初期値
    Private mCtrlRecInit As CTRL_REC
    'データレコードの項目構成の初期値
    Private mDataRecInit As DATA_REC
    '終端レコードの項目構成の初期値
    Private mEndRecInit As END_REC
    '属性チェックを"KES"とする旧チェック項目（交換情報識別番号＋レコード種別＋項目位置）
    Private mMDBOld() As String = {"A1A1005", "A1B1005", "A2A1007", "A2B1007", "B1110028", "B1110032", _
                                   "B1A1005", "B1B1005", "B2110030", "B2110034", "B2A1007", "B2B1007", _
                                   "B5110031", "B5110035", "B821009", "BA11003", "C1A1005", "C1B1005", _
                                   "C2A1007", "C2B1007", "D111027", "D111037", "D111047", "D111057", _
                                   "D111019", "D1110119", "E1110028", "E1110032", "E2110030", "E2110034", _
                                   "E5110031", "E5110035", "E821009", "EA11003", "FK1123", "G111027", _
                                   "G111037", "G111047", "G111057", "G111019", "G1110119"}

    Const LISTNAME As String = "簡易チェックエラーリスト"

    ''' <summary>
    ''' Returned to the caller through pstrTemplateFile only when an error list was written.
    ''' </summary>
    Const TEMPLATEFILE As String = "SELTETIA10.XML"

    'レコード種別の定数
    Const REC_SYUBETU_CTRL As String = "1"
    ''' <summary>
    ''' Record type values found in item 0. mfncMain reports code 002 for an empty or "0" type and
    ''' 006 for any other value outside these three.
    ''' </summary>
    Const REC_SYUBETU_DATA As String = "2"
    Const REC_SYUBETU_END As String = "3"

    'レコード種別の配列添え字
    Const REC_SYUBETU As Integer = 0
    ''' <summary>
    ''' Item indexes: REC_SYUBETU and REC_NO are the record type and record number of every record,
    ''' and KOUKAN_NO is the exchange ID of a data record. KOUKAN_NO also serves as the offset that
    ''' turns table positions into item indexes.
    ''' </summary>
    Const REC_NO As Integer = 1
    Const KOUKAN_NO As Integer = 2

    '項目名
    Const RECNO_NAME As String = "レコード番号"
    Const RECSYUBETU_NAME As String = "レコード種別"
    Const VOLNO_NAME As String = "ボリューム通番"
    Const RECCNT_NAME As String = "レコード件数"
    Const DATASYUBETU_NAME As String = "データ種別"
    Const SHICHOSONNO_NAME As String = "市町村番号"
    Const JIGYOSYONO_NAME As String = "事業所番号"
    Const TODOUFUKENNO_NAME As String = "都道府県番号"
    Const BAITAIKBN_NAME As String = "媒体区分"
    Const SYORITAISYOUYM_NAME As String = "処理対象年月"
    Const YOBI_NAME As String = "予備"
    Const KOUKANNO_NAME As String = "交換情報識別番号"
    Const RECSBT_NAME As String = "レコード種別コード"

    ''' <summary>
    ''' Checks one file and returns 0 when no error was found, 9 when an error list was written, or
    ''' -1 when the run failed. pstrChkFile is the file to read, and pstrErrListFile is the full
    ''' path of the error list to create. pstrTemplateFile receives TEMPLATEFILE or an empty string.
    ''' </summary>
    Public Function ExecCheckSendFile(ByRef pstrChkFile As String, ByRef pstrErrListFile As String, ByRef pstrTemplateFile As String) As Integer
        On Error GoTo ExecCheckSendFile_Err

        Dim lngRtn As Short
        Dim lngDataFileNo As Short

        ' The result stays -1 on every early exit, including a failed start log and any step that
        ' returns failure.
        ExecCheckSendFile = -1
        '各種変数の初期化
        Call msubInitializeData()
        ' Initialization must come first, because it clears gstrAppPath and the path fields set
        ' here. The bare file name is the text after the last backslash. For "C:\a\b.csv" the last
        ' backslash is at position 5 of 10 characters, so Right keeps 5 characters, "b.csv". With
        ' no backslash, the whole path is kept.
        mstrPath_ChkFile = pstrChkFile
        mstrChkFile = Right(mstrPath_ChkFile, Len(mstrPath_ChkFile) - InStrRev(mstrPath_ChkFile, "\"))
        mstrPath_ErrListFile = pstrErrListFile
        mstrErrListFile = Right(mstrPath_ErrListFile, Len(mstrPath_ErrListFile) - InStrRev(mstrPath_ErrListFile, "\"))
        Dim intAppPathLen As Integer
        ' The application folder is the part of the error-list path before "\FileS\Work\",
        ' compared in upper case. For "D:\App\FileS\Work\e.csv" the match starts at position 7,
        ' which gives "D:\App". When the marker is missing the length is -1, and gstrAppPath keeps
        ' the empty value set during initialization.
        intAppPathLen = InStrRev(UCase(mstrPath_ErrListFile), UCase("\FileS\Work\")) - 1
        If intAppPathLen > 0 Then
            gstrAppPath = Left(mstrPath_ErrListFile, intAppPathLen)
        End If

        'バッチ処理開始ログ
        If gfncStartBat() = False Then
            Exit Function
        End If

        '読取りファイルをオープン
        lngDataFileNo = FreeFile()
        ' Opened for reading only. The handle is closed on the normal path before the result is
        ' chosen, and in the close label on failure.
        FileOpen(lngDataFileNo, mstrPath_ChkFile, OpenMode.Input, OpenAccess.Read)

        'ファイルの最後まで読み込むまでループ
        Do Until EOF(lngDataFileNo) = True
            'バッファのクリア
            mstrLine = ""
            '文字列の取得
            mstrLine = LineInput(lngDataFileNo)
            '行数のカウント
            mlngLineCnt = mlngLineCnt + 1
            'ブランク行や途中で出てくる改行の為の処理（ブランク行はカウントジャマ）
            If Trim(mstrLine) <> "" Then
                ' Blank or whitespace-only lines still advance mlngLineCnt, but they are neither
                ' counted here nor checked, and they do not advance the expected record number.
                mlngDataCnt = mlngDataCnt + 1
                '実際のチェック
                If mfncMain() = False Then
                    ' A False from mfncMain means an output, database or runtime step failed, not
                    ' a check error, so the run stops with -1.
                    GoTo ExecCheckSendFile_Close
                End If
            End If
        Loop

        '====================================================
        '以下は、レコード種別の揃ってるかどうかのチェック
        '====================================================
        '終端レコードがまだ見つかってない場合
        If mEndRec.blnFind = False Then
            '制御レコード見つけられなかったチェック
            lngRtn = mfncChkCtrlRecFind()
            ' At end of file the state describes the last block. If an end record closed it,
            ' mCtrlRec was reset but mEndRec.blnFind stayed True, so this branch is skipped.
            ' Otherwise the missing-control error is reported when no control record was ever
            ' found, as for an empty file.
            If lngRtn = -1 Then
                GoTo ExecCheckSendFile_Close
            End If
        End If

        'データレコードが1件もない場合
        lngRtn = mfncChkDataRecFind()
        ' These three calls report missing data records, a missing end record and a record-count
        ' mismatch for a final block that a control record opened but no end record closed. Each
        ' does nothing when mCtrlRec.blnFind is False.
        If lngRtn = -1 Then
            GoTo ExecCheckSendFile_Close
        End If

        '終端レコードが1件もない場合
        lngRtn = mfncChkEndRecFind()
        If lngRtn = -1 Then
            GoTo ExecCheckSendFile_Close
        End If

        'レコード件数のチェック
        lngRtn = mfncChkRecCnt()
        If lngRtn = -1 Then
            GoTo ExecCheckSendFile_Close
        End If
        FileClose(lngDataFileNo)

        If mblnOutDataFlg = True Then
            ' The final call with record type 2 writes the remaining buffered rows and the closing
            ' E row, and then closes the error file.
            If Not mfncOutData(mlngLineCnt, "", "", "", "", 2) Then
                GoTo ExecCheckSendFile_Close
            End If
            pstrTemplateFile = TEMPLATEFILE
            '戻り値（取込・チェックのステータス）をVBからの戻り値で返す
            ExecCheckSendFile = 9
        Else
            pstrTemplateFile = ""
            '戻り値（取込・チェックのステータス）をVBからの戻り値で返す
            ExecCheckSendFile = 0
        End If
        'ログ出力
        Call gsubOutLog("I", "CheckSendFile", "対象ファイル：" & mstrChkFile & " （総件数：" & CStr(mlngDataCnt) & "、エラー件数：" & CStr(mlngChkErrLineCnt) & "）", False)
        'バッチ処理終了ログ
        Call gsubEndBat()
        ' After the end-of-batch log, a True gblnAbEndFlg overrides the chosen result with -1.
        If gblnAbEndFlg = True Then
            ExecCheckSendFile = -1
            Exit Function
        End If
        Exit Function

' Runtime errors are logged here and then fall through into the close label, which closes the
' input file and, if any error row was produced, the error file.
ExecCheckSendFile_Err:
        Call gsubErrProc("CheckSendFile", Err.Description, "")
ExecCheckSendFile_Close:
        If lngDataFileNo <> 0 Then FileClose(lngDataFileNo)
        If mblnOutDataFlg = True Then FileClose(mintDataFileNo)
    End Function

    'データ類初期化
    Private Sub msubInitializeData()
        ' Resets the module fields and shared globals so that a reused instance starts clean. The
        ' *Init structures filled here are blank templates that later code assigns to reset the
        ' block state.
        On Error GoTo msubInitializeData_Err

        ' Clears the shared connection, log and path globals. ExecCheckSendFile may set
        ' gstrAppPath again right after this call.
        gstrProvider = ""
        gstrDataSource = ""
        gstrLogPath = ""
        gstrAppPath = ""
        gblnAbEndFlg = False

        With mCtrlRecInit
            .strRecSyubetu = ""          'レコード種別
            .strRecNo = ""               'レコード番号
            .strVolNo = ""               'ボリューム通番
            .strRecCnt = ""              'レコード件数
            .strDataSbt = ""             'データ種別
            .strShichosonNo = ""         '市町村番号
            .strJigyoshoNo = ""          '事業所番号
            .strTodoufukenNo = ""        '都道府県番号
            .strBaitaiKbn = ""           '媒体区分
            .strSyoritaisyouYM = ""      '処理対象年月
            .strYobi = ""                '予備
            .blnFind = False             '制御レコードが読取り成功した場合
            .lngLineCnt = 0              '読込み行数(制御レコードの時)
            .strLine = ""                '読込み行(制御レコードの時
        End With
        ' Structures are value types, so this assignment copies the blank template, and later
        ' edits of mCtrlRec leave mCtrlRecInit blank for the next reset.
        mCtrlRec = mCtrlRecInit

        'データレコードの項目構成の初期値
        With mDataRecInit
            .strRecSyubetu = ""          'レコード種別
            .strRecNo = ""               'レコード番号
            .blnFind = False             'データレコードの読取り成功した場合
            .lngCnt = 0                  'データレコードの件数
        End With
        mDataRec = mDataRecInit

        '終端レコードの項目構成の初期値
        With mEndRecInit

            .strRecSyubetu = ""          'レコード種別
            .strRecNo = ""               'レコード番号
            .blnFind = False             '終端レコードが読取り成功した場合
        End With
        mEndRec = mEndRecInit

        'キーテーブルの項目の初期値
        With mKSkbtNo
            .strKSkbtNo = ""
            .strKSkbtNoNm = ""
            .strDataSbt = ""
            .strRecSbtPos = ""
            .strKjnDatePos = ""
            .strYobi1 = ""
            .strYobi2 = ""
            .strYobi3 = ""
            .strUserID = ""
            .strRegDate = ""
            .strUpdDate = ""
        End With

        With mCheck
            .strKSkbtNo = ""
            .strRecSbt = ""
            .strItemPos = ""
            .strYukoStrYMD = ""
            .strYukoEndYMD = ""
            .strItemNm = ""
            .strZeroNullFlg = ""
            .strZeroNullReigai = ""
            .strHissuChk = ""
            .strCaseChkPos = ""
            .strCaseChkCD = ""
            .strCaseChkCDReigai = ""
            .strHissuChk2 = ""
            .strCaseChk2Pos = ""
            .strCaseChk2CD = ""
            .strCaseChk2Fugo = ""
            .strKetaChkMin = ""
            .strKetaChkMax = ""
            .strZokuseiChk = ""
            .strMinusFlg = ""
            .strHaniChkMin = ""
            .strHaniChkMax = ""
            .strHaniChkReigai = ""
            .strCdChk = ""
            .strDateChk = ""
            .strCompareChk = ""
            .strKetsvccdChk = ""
            .strRFTNGakuChk = ""
            .strYobi1 = ""
            .strYobi2 = ""
            .strYobi3 = ""
            .strYobi4 = ""
            .strYobi5 = ""
            .strUserID = ""
            .strRegDate = ""
            .strUpdDate = ""
        End With

        ' mCheckDummy starts as a one-element array holding a blank rule, so it is valid before
        ' the first data line resizes it.
        ReDim mCheckDummy(0)
        mCheckDummy(0) = mCheck

        'レコード種別
        mstrCurRecSyubetu = ""
        'レコードのカウント
        mlngRecNoCnt = 0
        'データの件数
        mlngDataCnt = 0
        'ファイルの行数
        mlngLineCnt = 0
        'チェックでエラーのあった行数
        mlngChkErrLineCnt = 0
        'チェック元のファイル名
        mstrChkFile = ""
        'チェック元のファイル名（フルパス）
        mstrPath_ChkFile = ""
        'エラーリストのファイル名
        mstrErrListFile = ""
        'エラーリストのファイル名（フルパス）
        mstrPath_ErrListFile = ""
        'チェックエラーになった場合
        mblnCtrlErrFlg = False
        'レコード番号が不正の場合
        mblnRecNoErrFlg = False
        'データ種別が不正の場合（制御レコードのみ）
        mblnDataSbtErrFlg = False
        'エラーが１つでもある場合
        mblnOutDataFlg = False
        '読込んだ１行
        mstrLine = ""
        'エラーリストのファイル番号
        mintDataFileNo = 0
        ' The error-list state is cleared here. The remembered data type, page count and header
        ' are rebuilt when the first error opens the list.
        mstrDataSbtBak = ""
        mintPageCnt = 0
        mstrHeader = ""

        Exit Sub

msubInitializeData_Err:
        Call gsubErrProc("msubInitializeData", Err.Description, "")
    End Sub

    '実際のチェック
    Private Function mfncMain() As Boolean
        ' Checks the line in mstrLine and returns False only when processing must stop. First
        ' mfncChkRec updates the block state and record numbering, then the check for the record
        ' type runs.
        On Error GoTo mfncMain_Err

        Dim intRet As Short

        mfncMain = False

        'レコードのチェック（制御、データ、終端レコード）
        intRet = mfncChkRec()
        ' Results 0 and 5 go on to the type checks. Result 1 (no open control record) and result 4
        ' (record number error, already reported) skip the rest of this line but keep reading. -1
        ' and any other value stop the run.
        Select Case intRet
            Case 0
            Case 1
                '制御レコードが1件もみつからない場合
                mfncMain = True
                Exit Function
            Case 4 'レコード番号の重複、連続性のエラーの場合
                mfncMain = True
                Exit Function
            Case 5 '該当するレコードがない場合
            Case Else
                Exit Function
        End Select

        '各レコードのチェック
        Select Case mstrCurRecSyubetu
            ' An empty or "0" record type gets here only after mfncChkRec returned 5, which means
            ' a block is open. The line is reported once with code 002 against the record type.
            Case "", "0" 'レコード種別がない場合、末尾タブを含めてレコード種別がない場合など
                'レコード種別のチェック
                If Not mfncOutData(mlngLineCnt, mstrCurRecSyubetu, RECSYUBETU_NAME, "002", mstrLine, 1) Then
                    Exit Function
                End If
            Case REC_SYUBETU_CTRL
                '本来の制御レコードチェック
                If Not mfncChkCtrlRec() Then
                    Exit Function
                End If
            ' Data and end records are not checked further when the block's control data type
            ' failed, because mfncChkDataRec compares each key row's data type with that of the
            ' control record.
            Case REC_SYUBETU_DATA
                'データ種別レコードがエラーでない場合
                If mblnDataSbtErrFlg = False Then
                    '本来のデータ種別レコードチェック
                    If Not mfncChkDataRec() Then
                        Exit Function
                    End If
                End If
            Case REC_SYUBETU_END
                'データ種別レコードがエラーでない場合
                If mblnDataSbtErrFlg = False Then
                    '本来の終端レコードチェック
                    If Not mfncChkEndRec Then
                        Exit Function
                    End If
                End If
                '次レコード準備用に初期化
                mCtrlRec = mCtrlRecInit
                mDataRec = mDataRecInit
            ' Any other record type is reported with 006 and, like the empty case, does not stop
            ' the run.
            Case Else
                'レコード種別が０～３以外の場合
                If Not mfncOutData(mlngLineCnt, mstrCurRecSyubetu, RECSYUBETU_NAME, "006", mstrLine) Then
                    Exit Function
                End If
        End Select

        mfncMain = True
        Exit Function

mfncMain_Err:
        Call gsubErrProc("mfncMain", Err.Description, "")
    End Function

    'レコードのチェック
    Private Function mfncChkRec() As Short
        ' Classifies the line by item 0 and updates the block state. It returns 0 to continue, 1
        ' when no control record is open, 4 after a record number error, 5 for an unknown record
        ' type inside a block, and -1 on failure.
        On Error GoTo mfncChkRec_Err

        '戻り値が０：正常、１：制御レコードなし、４：レコード番号エラー、５：該当するレコード種別なし、-1：エラー
        mfncChkRec = -1

        '読込み行数をカウント
        mlngRecNoCnt = mlngRecNoCnt + 1

        '1件目の項目を取得
        mstrCurRecSyubetu = gfncGetItem(mstrLine, REC_SYUBETU, False)

        Select Case mstrCurRecSyubetu
            Case REC_SYUBETU_CTRL
                'エラーフラグの初期化
                mblnCtrlErrFlg = False   '制御レコードのエラーフラグ
                mblnRecNoErrFlg = False  'レコード番号が不正の場合
                mblnDataSbtErrFlg = False  'データ種別のエラーフラグ(制御レコードのみ)

                'データレコードの読取り済みチェック
                If mfncChkDataRecFind() = -1 Then
                    Exit Function
                End If

                '終端レコードの読取り済みチェック
                If mfncChkEndRecFind() = -1 Then
                    Exit Function
                End If
                'レコード件数のチェック
                If mfncChkRecCnt() = -1 Then
                    Exit Function
                End If

                '項目を取得
                With mCtrlRec
                    .strRecSyubetu = mstrCurRecSyubetu
                    .strRecNo = gfncGetItem(mstrLine, REC_NO, False)
                    .strVolNo = gfncGetItem(mstrLine, 2, False)                           'ボリューム通番
                    .strRecCnt = gfncGetItem(mstrLine, 3, False)                          'レコード件数
                    .strDataSbt = gfncGetItem(mstrLine, 4, False)                         'データ種別
                    .strShichosonNo = gfncGetItem(mstrLine, 5, False)                     '市町村番号
                    .strJigyoshoNo = gfncGetItem(mstrLine, 6, False)                      '事業所番号
                    .strTodoufukenNo = gfncGetItem(mstrLine, 7, False)                    '都道府県番号
                    .strBaitaiKbn = gfncGetItem(mstrLine, 8, False)                       '媒体区分
                    .strSyoritaisyouYM = gfncGetItem(mstrLine, 9, False)                  '処理対象年月
                    .strYobi = gfncGetItem(mstrLine, 10, False)                           '予備
                    '制御レコードのフラグ
                    .blnFind = True
                    ' The line number and text are kept for the reports that mfncChkDataRecFind,
                    ' mfncChkEndRecFind and mfncChkRecCnt may make later about this block.
                    .lngLineCnt = mlngLineCnt   '読込み行数(制御レコードの時)
                    .strLine = mstrLine '読込み行(制御レコードの時)
                End With

                'データレコードの項目を初期化
                mDataRec = mDataRecInit
                '終端レコードの項目を初期化
                mEndRec = mEndRecInit

                'レコード番号のエラーチェック(重複)
                Select Case mfncChkRecNo(mCtrlRec.strRecSyubetu, mCtrlRec.strRecNo)
                    ' For a control record, mfncChkRecNo only validates the number and stores it
                    ' as the counter. Any failure sets mblnRecNoErrFlg, so every later data and
                    ' end record of the block is reported with 010.
                    Case -1
                        'SQL実行エラーの場合
                        Exit Function
                    Case 4, 3, 2, 1
                        'レコード番号なし等、数値以外、重複の場合
                        mblnRecNoErrFlg = True
                        mfncChkRec = 4
                        Exit Function
                    Case Else
                End Select

            Case REC_SYUBETU_DATA
                'データレコードの項目を取得
                With mDataRec
                    ' The count grows before the control check, so data records read before any
                    ' control record are counted too. That count is discarded when the next
                    ' control record resets mDataRec.
                    .strRecSyubetu = mstrCurRecSyubetu
                    .strRecNo = gfncGetItem(mstrLine, REC_NO, False)
                    .blnFind = True

                    '件数をカウント
                    .lngCnt = .lngCnt + 1
                End With

                '制御レコードの読取り済みチェック
                Select Case mfncChkCtrlRecFind()
                    Case -1
                        Exit Function
                    ' Result 1 means this line is skipped. The 007 report is made at most once
                    ' until a control record is found.
                    Case 1
                        '制御レコードがまだみつかってない場合(次のレコードに進む)
                        mfncChkRec = 1
                        Exit Function
                    Case Else
                End Select

                'レコード番号のエラーがある場合は行わない。
                If mblnRecNoErrFlg = True Then
                    'レコード番号
                    If mfncOutData(mlngLineCnt, mDataRec.strRecNo, RECNO_NAME, "010", mstrLine) = False Then
                        Exit Function
                    End If
                    ' Once the sequence is broken, later records are not compared with the counter
                    ' again. Each gets 010, and its content checks are skipped.
                    mfncChkRec = 4
                    Exit Function
                End If

                'レコード番号のチェック(重複)
                Select Case mfncChkRecNo(mDataRec.strRecSyubetu, mDataRec.strRecNo)
                    Case -1
                        'SQL実行エラーの場合
                        Exit Function
                    Case 4, 3, 2, 1
                        'レコード番号なし、数値以外、重複の場合
                        mblnRecNoErrFlg = True
                        mfncChkRec = 4
                        Exit Function
                    Case Else
                End Select
            Case REC_SYUBETU_END
                '終端レコードの項目を取得
                With mEndRec
                    .strRecSyubetu = mstrCurRecSyubetu
                    .strRecNo = gfncGetItem(mstrLine, REC_NO, False)
                    ' An end record goes through the same open-block check as a data record, and
                    ' it also closes the block. Missing data records and the record count are
                    ' checked here against the control line, and the block state is cleared
                    ' afterwards: here on a number error, or in mfncMain otherwise.
                    .blnFind = True
                End With

                '制御レコードの読取り済みチェック
                Select Case mfncChkCtrlRecFind()
                    Case -1
                        Exit Function
                    Case 1
                        '制御レコードがまだみつかってない場合(次のレコードに進む)
                        mfncChkRec = 1
                        Exit Function
                    Case Else
                End Select

                'データレコードの読取り済みチェック
                If mfncChkDataRecFind() = -1 Then
                    Exit Function
                End If
                'レコード件数のチェック
                If mfncChkRecCnt() = -1 Then
                    Exit Function
                End If

                'レコード番号のエラーがある場合は行わない。
                If mblnRecNoErrFlg = True Then
                    'レコード番号
                    If mfncOutData(mlngLineCnt, mEndRec.strRecNo, RECNO_NAME, "010", mstrLine) = False Then
                        Exit Function
                    End If
                    '次レコード準備用に初期化
                    mCtrlRec = mCtrlRecInit
                    mDataRec = mDataRecInit
                    ' mfncMain returns early on result 4, so the block reset it normally performs
                    ' after an end record is done here instead. The same applies in the
                    ' number-error branch below.
                    mfncChkRec = 4
                    Exit Function
                End If

                'レコード番号のチェック(重複)
                Select Case mfncChkRecNo(mEndRec.strRecSyubetu, mEndRec.strRecNo)
                    Case -1
                        'SQL実行エラーの場合
                        Exit Function
                    Case 4, 3, 2, 1
                        'レコード番号なし等、数値以外、重複の場合
                        mblnRecNoErrFlg = True
                        '次レコード準備用に初期化
                        mCtrlRec = mCtrlRecInit
                        mDataRec = mDataRecInit
                        mfncChkRec = 4
                        Exit Function
                End Select
            Case Else
                '制御レコードの読取り済みチェック
                Select Case mfncChkCtrlRecFind()
                    Case -1
                        Exit Function
                    Case 1
                        '制御レコードがまだみつかってない場合(次のレコードに進む)
                        mfncChkRec = 1
                        Exit Function
                    Case Else
                End Select

                '該当するレコードなし
                mfncChkRec = 5
                Exit Function
        End Select

        ' Reached only for a control, data or end record whose number fits the sequence.
        mfncChkRec = 0
        Exit Function

mfncChkRec_Err:
        Call gsubErrProc("mfncChkRec", Err.Description, "")
    End Function

    'レコード種別ごとのチェックを行う。
    '===================================================
    '制御レコードのチェック
    Private Function mfncChkCtrlRec() As Boolean
        ' Validates the control record stored in mCtrlRec and writes one row per failed field;
        ' more than 11 items gives 001. Each field is checked on its own, so one line can collect
        ' several errors. The function returns False only when writing a row fails.
        On Error GoTo mfncChkCtrlRec_Err

        Dim blnYMBlank As Boolean
        Dim intSetCnt As Short      '設定ありと判定した項目の数（事業所、都道府県、市町村のブランクのチェック用）
        Dim blnJigyoshoZero As Boolean         '数字項目の事業所番号がゼロの場合

        mfncChkCtrlRec = False

        With mCtrlRec
            '項目数のチェック
            If gfncGetCsvColCnt(mstrLine) > 11 Then
                '項目数エラーの場合
                If Not mfncOutData(mlngLineCnt, .strRecNo, RECNO_NAME, "001", mstrLine) Then
                    Exit Function
                End If
            End If

            'ボリューム通番のチェック (必須・数値チェック・長さ・ゼロ以外)
            If .strVolNo = "" Then
                '必須エラーの場合
                If Not mfncOutData(mlngLineCnt, .strVolNo, VOLNO_NAME, "002", mstrLine) Then
                    Exit Function
                End If
            Else
                ' Volume number: required, at most 3 bytes, numeric, and equal to zero. So "0" and
                ' "000" pass, and "001" gets 006. Lengths are byte lengths from gfncLenB
                ' throughout.
                If gfncLenB(.strVolNo) > 3 Then
                    '長さエラーの場合
                    If Not mfncOutData(mlngLineCnt, .strVolNo, VOLNO_NAME, "003", mstrLine) Then
                        Exit Function
                    End If
                Else
                    If gfncChkNum(.strVolNo, "") = False Then
                        '数値エラーの場合
                        If Not mfncOutData(mlngLineCnt, .strVolNo, VOLNO_NAME, "004", mstrLine) Then
                            Exit Function
                        End If
                    Else
                        If CDbl(.strVolNo) <> 0 Then
                            'ゼロ以外エラーの場合
                            If Not mfncOutData(mlngLineCnt, .strVolNo, VOLNO_NAME, "006", mstrLine) Then
                                Exit Function
                            End If
                        End If
                    End If
                End If
            End If

            'データ種別のチェック (必須・事業所番号種別チェック)
            If .strDataSbt = "" Then
                '必須エラーの場合
                If Not mfncOutData(mlngLineCnt, .strDataSbt, DATASYUBETU_NAME, "002", mstrLine) Then
                    Exit Function
                End If
                ' An empty or unknown data type also sets mblnDataSbtErrFlg, which stops the
                ' content checks of this block's data and end records.
                mblnDataSbtErrFlg = True   'データ種別エラーフラグをたてる
            Else
                ' A data type counts as known when gfncGetDATASBTNM returns a non-empty name for
                ' it.
                If gfncGetDATASBTNM(.strDataSbt) = "" Then
                    '事業所番号種別になかったデータ種別の場合
                    If Not mfncOutData(mlngLineCnt, .strDataSbt, DATASYUBETU_NAME, "006", mstrLine) Then
                        Exit Function
                    End If
                    mblnDataSbtErrFlg = True   'データ種別エラーフラグをたてる
                End If
            End If

            '市町村番号のチェック
            If .strShichosonNo = "" Then
                ';ブランクチェックの為の処理
            Else
                ' Municipality, office and prefecture numbers: each field holding a value above
                ' zero, or an invalid value, adds 1 to intSetCnt. Exactly one of the three must be
                ' set, otherwise all three get 013. A numeric zero counts as not set, so "000000"
                ' acts like a blank. A municipality number and a prefecture number together give
                ' 2; three blanks give 0.
                If gfncLenB(.strShichosonNo) > 6 Then
                    '長さエラーの場合
                    intSetCnt = intSetCnt + 1
                    If Not mfncOutData(mlngLineCnt, .strShichosonNo, SHICHOSONNO_NAME, "003", mstrLine) Then
                        Exit Function
                    End If
                Else
                    If gfncChkNum(.strShichosonNo, "") = False Then
                        '数値エラーの場合
                        intSetCnt = intSetCnt + 1
                        If Not mfncOutData(mlngLineCnt, .strShichosonNo, SHICHOSONNO_NAME, "004", mstrLine) Then
                            Exit Function
                        End If
                    Else
                        If CDbl(.strShichosonNo) > 0 Then
                            intSetCnt = intSetCnt + 1
                            If gfncLenB(.strShichosonNo) <> 6 Then
                                '長さエラーの場合
                                If Not mfncOutData(mlngLineCnt, .strShichosonNo, SHICHOSONNO_NAME, "003", mstrLine) Then
                                    Exit Function
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            '事業所番号のチェック
            blnJigyoshoZero = False
            ' An office number that is numerically zero is treated as blank, the same way as a
            ' zero municipality number.
            If IsNumeric(.strJigyoshoNo) Then
                If CDbl(.strJigyoshoNo) = 0 Then
                    blnJigyoshoZero = True
                End If
            End If

            If .strJigyoshoNo.Equals(String.Empty) OrElse blnJigyoshoZero Then
                ';ブランクチェックの為の処理
            Else
                If gfncLenB(.strJigyoshoNo) > 10 Then
                    '長さエラーの場合
                    intSetCnt = intSetCnt + 1
                    If Not mfncOutData(mlngLineCnt, .strJigyoshoNo, JIGYOSYONO_NAME, "003", mstrLine) Then
                        Exit Function
                    End If
                Else
                    ' An office number of up to 10 bytes must pass gfncChkKes. If it is above
                    ' zero, it must also be exactly 10 bytes.
                    If gfncChkKes(.strJigyoshoNo) = False Then
                        '全桁数字チェックエラーの場合
                        intSetCnt = intSetCnt + 1
                        If Not mfncOutData(mlngLineCnt, .strJigyoshoNo, JIGYOSYONO_NAME, "006", mstrLine) Then
                            Exit Function
                        End If
                    Else
                        If CDbl(.strJigyoshoNo) > 0 Then
                            intSetCnt = intSetCnt + 1
                            If (gfncLenB(.strJigyoshoNo) <> 10) Then
                                '長さエラーの場合
                                If Not mfncOutData(mlngLineCnt, .strJigyoshoNo, JIGYOSYONO_NAME, "003", mstrLine) Then
                                    Exit Function
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            '都道府県番号のチェック
            If .strTodoufukenNo = "" Then
                ';ブランクチェックの為の処理
            Else
                If gfncLenB(.strTodoufukenNo) > 2 Then
                    '長さエラーの場合
                    intSetCnt = intSetCnt + 1
                    If Not mfncOutData(mlngLineCnt, .strTodoufukenNo, TODOUFUKENNO_NAME, "003", mstrLine) Then
                        Exit Function
                    End If
                Else
                    If gfncChkNum(.strTodoufukenNo, "") = False Then
                        '数値エラーの場合
                        intSetCnt = intSetCnt + 1
                        If Not mfncOutData(mlngLineCnt, .strTodoufukenNo, TODOUFUKENNO_NAME, "004", mstrLine) Then
                            Exit Function
                        End If
                    Else
                        ' A positive prefecture number must be 2 bytes and between 1 and 47. "5"
                        ' fails the length with 003, "48" fails the range with 006, and "00"
                        ' counts as not set.
                        If CDbl(.strTodoufukenNo) > 0 Then
                            intSetCnt = intSetCnt + 1
                            If gfncLenB(.strTodoufukenNo) <> 2 Then
                                '長さエラーの場合
                                If Not mfncOutData(mlngLineCnt, .strTodoufukenNo, TODOUFUKENNO_NAME, "003", mstrLine) Then
                                    Exit Function
                                End If
                            Else
                                If CDbl(.strTodoufukenNo) < 1 Or CDbl(.strTodoufukenNo) > 47 Then
                                    '範囲外エラーの場合
                                    If Not mfncOutData(mlngLineCnt, .strTodoufukenNo, TODOUFUKENNO_NAME, "006", mstrLine) Then
                                        Exit Function
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            '事業所番号、都道府県番号、市町村番号のブランクチェック
            If intSetCnt <> 1 Then
                'ブランクエラーの場合
                If Not mfncOutData(mlngLineCnt, .strShichosonNo, SHICHOSONNO_NAME, "013", mstrLine) Then
                    Exit Function
                End If
                If Not mfncOutData(mlngLineCnt, .strJigyoshoNo, JIGYOSYONO_NAME, "013", mstrLine) Then
                    Exit Function
                End If
                If Not mfncOutData(mlngLineCnt, .strTodoufukenNo, TODOUFUKENNO_NAME, "013", mstrLine) Then
                    Exit Function
                End If
            End If

            '媒体区分のチェック
            If .strBaitaiKbn = "" Then
                '必須エラーの場合
                If Not mfncOutData(mlngLineCnt, .strBaitaiKbn, BAITAIKBN_NAME, "002", mstrLine) Then
                    Exit Function
                End If
            Else
                ' Media type is required and must equal "1".
                If .strBaitaiKbn <> "1" Then
                    '値エラーの場合
                    If Not mfncOutData(mlngLineCnt, .strBaitaiKbn, BAITAIKBN_NAME, "006", mstrLine) Then
                        Exit Function
                    End If
                End If
            End If

            '処理対象年月のチェック
            blnYMBlank = False
            ' The target year-month counts as missing when it is blank, or when it is a numeric
            ' value of up to 6 bytes equal to zero; then only 002 is reported. Otherwise it must
            ' be 6 bytes and pass gfncChkDate, or it gets 003 or 015.
            If .strSyoritaisyouYM = "" Then
                blnYMBlank = True
            Else
                If gfncLenB(.strSyoritaisyouYM) <= 6 And gfncChkNum(.strSyoritaisyouYM, "") = True Then
                    If CDbl(.strSyoritaisyouYM) = 0 Then
                        blnYMBlank = True
                    End If
                End If
            End If

            If blnYMBlank Then
                '必須エラーの場合
                If Not mfncOutData(mlngLineCnt, .strSyoritaisyouYM, SYORITAISYOUYM_NAME, "002", mstrLine) Then
                    Exit Function
                End If
            Else
                If gfncLenB(.strSyoritaisyouYM) <> 6 Then
                    '長さのエラーの場合
                    If Not mfncOutData(mlngLineCnt, .strSyoritaisyouYM, SYORITAISYOUYM_NAME, "003", mstrLine) Then
                        Exit Function
                    End If
                Else
                    If gfncChkDate(.strSyoritaisyouYM) = False Then
                        '日付エラーの場合
                        If Not mfncOutData(mlngLineCnt, .strSyoritaisyouYM, SYORITAISYOUYM_NAME, "015", mstrLine) Then
                            Exit Function
                        End If
                    End If
                End If
            End If

        End With

        mfncChkCtrlRec = True
        Exit Function

mfncChkCtrlRec_Err:
        Call gsubErrProc("mfncChkCtrlRec", Err.Description, "")
    End Function

    ' チェックテーブルを検索し、該当行の影響を受けるデータ項目すべてのチェック項目を
    ' 取得する。
    Private Function mfncChkDataRec() As Boolean
        ' Loads the rules for the current data line and applies them. It returns True after a
        ' check error so that the run continues, and False only when a query, output or runtime
        ' step fails. Errors in the exchange ID or the record subtype end the line's checks early,
        ' because the rules cannot be chosen without them.
        On Error GoTo mfncChkDataRec_Err

        Dim intRet As Short
        Dim strKoukanNo As String
        Dim strKjnDatePos As String
        Dim strRecSbt As String
        Dim strKjnDate As String
        Dim i As Short

        mfncChkDataRec = False

        'データレコードの項目を取得
        strKoukanNo = gfncGetItem(mstrLine, KOUKAN_NO, False)
        ' Item 2 is the exchange ID. Without it no key row or rules can be found, so the line ends
        ' after the 002 report.
        If strKoukanNo = "" Then
            '必須エラー
            If mfncOutData(mlngLineCnt, strKoukanNo, KOUKANNO_NAME, "002", mstrLine) = False Then
                Exit Function
            End If
            mfncChkDataRec = True
            Exit Function
        End If

        'キー（事業所地方税・保険料）テーブルの読込み
        intRet = mfncGetKSKBTNO(strKoukanNo, mKSkbtNo)
        ' The key row is looked up with LIKE, and only the first returned row is used. Result 1
        ' means no row matched, which is reported with 006.
        If intRet = -1 Then
            '読込み失敗
            Exit Function
        ElseIf intRet = 1 Then
            '該当データなし（＝コードエラー）
            If mfncOutData(mlngLineCnt, strKoukanNo, KOUKANNO_NAME, "006", mstrLine) = False Then
                Exit Function
            End If
            mfncChkDataRec = True
            Exit Function
        Else
        End If

        'データ種別がキーテーブルのデータ種別と異なる場合
        If mKSkbtNo.strDataSbt <> mCtrlRec.strDataSbt Then
            ' A key row whose data type differs from the control record's gets 012, but its rules
            ' are still applied to the line.
            If mfncOutData(mlngLineCnt, strKoukanNo, KOUKANNO_NAME, "012", mstrLine) = False Then
                Exit Function
            End If
        End If

        'レコード種別の位置が設定されていない場合
        If mKSkbtNo.strRecSbtPos = "" Then
            '全柱が同一レコード種別
            strRecSbt = "00"
        Else
            'レコード種別の読込
            strRecSbt = gfncGetItem(mstrLine, CInt(mKSkbtNo.strRecSbtPos) + KOUKAN_NO - 1, False)
            ' With no subtype position, every line of this exchange ID uses subtype "00".
            ' Otherwise the subtype is read from item pos + KOUKAN_NO - 1, so position 2 reads
            ' item 3. It must be non-empty, at most 2 bytes and numeric; each failure is reported
            ' with 006 and ends the line.
            If strRecSbt = "" Then
                '必須エラー
                If mfncOutData(mlngLineCnt, strRecSbt, RECSBT_NAME, "006", mstrLine) = False Then
                    Exit Function
                End If
                mfncChkDataRec = True
                Exit Function
            End If
            If gfncLenB(strRecSbt) > 2 Then
                '長さエラー
                If mfncOutData(mlngLineCnt, strRecSbt, RECSBT_NAME, "006", mstrLine) = False Then
                    Exit Function
                End If
                mfncChkDataRec = True
                Exit Function
            End If
            If gfncChkNum(strRecSbt, "") = False Then
                '数値エラー
                If mfncOutData(mlngLineCnt, strRecSbt, RECSBT_NAME, "006", mstrLine) = False Then
                    Exit Function
                End If
                mfncChkDataRec = True
                Exit Function
            End If
            '交換情報識別番号にかかる全てのレコード種別上限チェック
            i = gfncGetCsvColCnt(mKSkbtNo.strKjnDatePos)
            ' The subtype must lie between 1 and the number of entries in the base-date position
            ' list. With "5,7,9", subtypes 1 to 3 pass and 4 fails. A non-empty list counted as
            ' zero items is taken as one entry; a list counted as zero otherwise lets every
            ' subtype fail.
            If mKSkbtNo.strKjnDatePos <> "" And i = 0 Then
                i = 1
            End If
            If CShort(strRecSbt) < 1 Or CShort(strRecSbt) > i Then
                If mfncOutData(mlngLineCnt, strRecSbt, RECSBT_NAME, "006", mstrLine) = False Then
                    Exit Function
                End If
                mfncChkDataRec = True
                Exit Function
            End If
        End If

        'キー（事業所地方税・保険料）テーブルの該当レコードの基準年月の読込み
        If mKSkbtNo.strKjnDatePos = "" Then
            ' With no base-date position the base date is "99999999". As the upper bound in the
            ' rule query, it lets every start date qualify, so the newest rule set is chosen.
            strKjnDate = "99999999"
        Else
            If strRecSbt = "00" Then
                '全柱が同一レコード種別
                strKjnDatePos = mKSkbtNo.strKjnDatePos
            Else
                '該当レコード種別の基準年月項目の位置を取得
                strKjnDatePos = gfncGetItem(mKSkbtNo.strKjnDatePos, CInt(strRecSbt) - 1, False)
            End If
            '基準年月の取得
            If strKjnDatePos = "" Then
                '該当レコード種別に該当のデータなし
                strKjnDate = "99999999"
            Else
                ' For subtype "02" with list "5,7,9", the position is "7", and the base date is
                ' read from item 7 + 1 = 8. Only its first 6 characters are kept and "01" is
                ' appended to form a full date. Anything that gfncChkDate rejects falls back to
                ' "99999999".
                strKjnDate = gfncGetItem(mstrLine, CInt(strKjnDatePos) + KOUKAN_NO - 1, False)
                '年月に日付"01"を付加する
                strKjnDate = Left(strKjnDate, 6) & "01"
                '日付として不正な場合
                If gfncChkDate(strKjnDate) = False Then
                    strKjnDate = "99999999"
                End If
            End If
        End If

        ' For these exchange IDs, item 4 decides the base date. A value of "3" gives "10000000",
        ' so only rule sets starting at or below that value qualify. Otherwise, a base date that
        ' sorts below "19000101" as text is replaced by "99999999".
        If strKoukanNo = "A2B1" Or strKoukanNo = "B2B1" Or strKoukanNo = "B221" Or strKoukanNo = "B271" Or strKoukanNo = "E221" Or strKoukanNo = "E271" Then
            Dim strSbt As String  'データレコードの種別
            strSbt = gfncGetItem(mstrLine, 4, False)
            If strSbt = "3" Then
                strKjnDate = "10000000"
            Else
                If strKjnDate < "19000101" Then
                    '1900/01/01未満の場合は99999999で検索する
                    strKjnDate = "99999999"
                End If
            End If
        End If

        'チェックテーブルの読込み
        intRet = mfncSelectCHECK(strKoukanNo, strRecSbt, strKjnDate)
        ' When no rule set applies at the base date, the lookup is retried once with "99999999". A
        ' second miss is logged, reported with 006 on the subtype only when the record has a
        ' subtype position, and ends the line without failing the run.
        If intRet = -1 Then
            Exit Function
        End If
        If intRet = 1 And strKjnDate <> "99999999" Then
            'チェックデータがない場合、基準日付を99999999にして再度処理する
            strKjnDate = "99999999"
            intRet = mfncSelectCHECK(strKoukanNo, strRecSbt, strKjnDate)
            If intRet = -1 Then
                Exit Function
            End If
        End If

        If intRet = 1 Then
            Call gsubOutLog("I", "mfncChkDataRec", "チェック内容レコードが存在しません（Line=" & CStr(mlngLineCnt) & ": Data=" & mstrLine & "）", False)
            If Trim(mKSkbtNo.strRecSbtPos) <> "" Then
                'レコード種別
                If mfncOutData(mlngLineCnt, strRecSbt, RECSBT_NAME, "006", mstrLine) = False Then
                    Exit Function
                End If
            End If
            mfncChkDataRec = True
            Exit Function
        Else
        End If

        '該当レコードの各項目チェック
        i = 0  '0から始まる
        'レコードセットループ
        For Each r As DataRow In mdbsRs.Rows
            'カウンタ
            ReDim Preserve mCheckDummy(i)
            ' mCheckDummy grows by one element per rule row and keeps the earlier entries, so the
            ' rules stay in the query's ITEMPOS order.
            If mfncGetCHECK_Next(mCheckDummy(i), r) = False Then
                Exit Function
            End If
            i = i + 1
        Next r
        ' Closed here, after loading, because the rows now live in mCheckDummy. A line may then
        ' have at most rule count + 2 items: with 10 rules, 12 items pass and 13 give 001 against
        ' the record number, while the rule loop still runs.
        Call gsubCloseRs(mdbsRs)
        'レコードの項目数がチェックテーブルの項目数を超える場合
        If i + 2 < gfncGetCsvColCnt(mstrLine) Then
            'レコード番号
            If mfncOutData(mlngLineCnt, mDataRec.strRecNo, RECNO_NAME, "001", mstrLine) = False Then
                Exit Function
            End If
        End If
        Dim x As Integer
        For x = 0 To i - 1
            mCheck = mCheckDummy(x)
            ' Rules are applied in order. A result of 1 (a check error already reported) moves on
            ' to the next rule, so a line can collect one error per item; only -1 stops the run.
            intRet = mfncChkDataRecItem(strKjnDate)
            If intRet = -1 Then
                Exit Function
            End If
        Next x

        mfncChkDataRec = True
        Exit Function

mfncChkDataRec_Err:
        Call gsubErrProc("mfncChkDataRec", Err.Description, "")
    End Function

    '同一レコード種別内のチェック項目をチェック
    Private Function mfncChkDataRecItem(ByVal pstrKjnDate As String) As Short
        ' Applies the rule in mCheck to one item of the current line. It returns 0 when every
        ' check passes, 1 after reporting the first failing check, or -1 on failure. The checks
        ' run in a fixed order: required conditions, length, attribute, range, code list, date,
        ' comparison, master lookup, then amount. The first failure ends the rule, so later checks
        ' of the same item are skipped.
        On Error GoTo mfncChkDataRecItem_Err

        Dim strData As String
        Dim strDataChk As String
        Dim strDataSrc As String
        Dim strDatCaseChk As String
        Dim intCntColum As Short
        Dim blnFlag As Boolean
        Dim i As Short
        Dim blnChk As Boolean
        Dim strItemFrom As String
        Dim strItemTo As String
        Dim strChkNum As String
        Dim strJYOSTKYMD As String = String.Empty
        Dim strFugo As String
        Dim strchk2 As String
        Dim intCnt2 As Short
        Dim intCnt3 As Short
        Dim strRFtnKbn As String

        '戻り値（エラーの場合は-1、チェックエラーの場合は1、正常の場合は0）
        mfncChkDataRecItem = -1

        'データレコードの項目内容の取得
        strData = gfncGetItem(mstrLine, CShort(mCheck.strItemPos) + KOUKAN_NO - 1, False)
        ' strData keeps the raw value for the error row, while strDataChk is the value the checks
        ' use. The zero-as-blank rule below can empty only strDataChk.
        strDataChk = strData

        'ゼロ＝ブランク処理
        If mCheck.strZeroNullFlg = "1" And IsNumeric(strData) Then
            ' A numeric zero counts as blank only when all of these hold: flag "1" is set, a
            ' maximum length is given, the value fits that length, it differs from the exception
            ' value, and it has no surrounding spaces. With a maximum of 3, "000" becomes blank,
            ' while " 0" and "0000" are kept as they are.
            blnFlag = True
            If mCheck.strKetaChkMax = "" Then
                blnFlag = False
            Else
                '項目の長さエラー
                If gfncLenB(strData) > CDbl(mCheck.strKetaChkMax) Then
                    blnFlag = False
                Else
                    'ゼロ＝ブランク処理の除外値
                    If strData = mCheck.strZeroNullReigai Then
                        blnFlag = False
                    Else
                        If gfncLenB(strData) <> gfncLenB(Trim(strData)) Then
                            blnFlag = False
                        End If
                    End If
                End If
            End If
            'ゼロ変更処理
            If blnFlag And CDbl(strData) = 0 Then
                'ゼロＯＫ
                strDataChk = ""
            End If
        End If

        '必須チェック
        Select Case mCheck.strHissuChk
            ' Kind 1: the item is always required.
            Case "1"           '全ケース空白チェック
                If strDataChk = "" Then
                    '必須エラー
                    If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "002", mstrLine) = False Then
                        Exit Function
                    End If
                    mfncChkDataRecItem = 1
                    Exit Function
                End If
            ' Kinds 2 to 5 depend on the item at strCaseChkPos. When that item equals one of the
            ' strCaseChkCD values, this item is required, except for kind 4, which only marks the
            ' case as matched. For example, codes "1,2" with case value "2" and a blank item give
            ' 002.
            Case "2", "3", "4", "5"
                'ブランクチェックのcaseにあてはまるかどうか
                blnFlag = False
                strDatCaseChk = gfncGetItem(mstrLine, CShort(mCheck.strCaseChkPos) + KOUKAN_NO - 1, False)
                intCntColum = gfncGetCsvColCnt(mCheck.strCaseChkCD)
                If intCntColum = 0 Then
                    intCntColum = 1
                End If

                For i = 1 To intCntColum
                    If strDatCaseChk = gfncGetItem(mCheck.strCaseChkCD, i - 1, False) Then
                        If mCheck.strHissuChk <> "4" And strDataChk = "" Then
                            '必須エラー
                            If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "002", mstrLine) = False Then
                                Exit Function
                            End If
                            mfncChkDataRecItem = 1
                            Exit Function
                        End If
                        blnFlag = True
                        Exit For
                    Else
                    End If
                Next

                '必須(2)、必須(5)はケース外が適用されない
                If blnFlag = False Then
                    ' Outside the listed cases, kinds 3 and 4 require the item to be blank and
                    ' report 014 otherwise. Kind 3 still lets "0" pass for a NUM item without the
                    ' zero-as-blank flag. Kinds 2 and 5 accept any value here.
                    If mCheck.strHissuChk <> "2" And mCheck.strHissuChk <> "5" Then
                        If strDataChk <> "" Then
                            '数字で全てゼロもエラーにしないイレギュラーパターンを除く場合
                            If Not (mCheck.strHissuChk = "3" And mCheck.strZokuseiChk = "NUM" And _
                                    mCheck.strZeroNullFlg = "" And strDataChk = "0") Then
                                'ケース外
                                If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "014", mstrLine) = False Then
                                    Exit Function
                                End If
                                mfncChkDataRecItem = 1
                                Exit Function
                            End If
                        End If
                    End If
                Else
                End If
                '(5)の場合ケース範囲外項目上記基本ケースに入っていない場合のみエラー
                If blnFlag = False And mCheck.strHissuChk = "5" And mCheck.strCaseChkCDReigai <> "" And strDataChk <> "" Then
                    ' Kind 5 outside the cases, with an exception list set and a value present:
                    ' the case value must appear in strCaseChkCDReigai, otherwise the item gets
                    ' 014.
                    intCntColum = gfncGetCsvColCnt(mCheck.strCaseChkCDReigai)
                    If intCntColum = 0 Then
                        intCntColum = 1
                    End If
                    For i = 1 To intCntColum
                        If strDatCaseChk = gfncGetItem(mCheck.strCaseChkCDReigai, i - 1, False) Then
                            blnFlag = True
                            Exit For
                        End If
                    Next
                    If blnFlag = False Then
                        'ケース外
                        If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "014", mstrLine) = False Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
                End If
            ' Kind 9: the item must always be blank.
            Case "9"
                '常に非必須チェック
                If strDataChk <> "" Then
                    'ケース外
                    If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "014", mstrLine) = False Then
                        Exit Function
                    End If
                    mfncChkDataRecItem = 1
                    Exit Function
                End If
            Case Else
                '上記以外はチェックなし
        End Select

        'ブランク条件(hissu2)
        If mCheck.strHissuChk2 <> "" Then
            ' Each strHissuChk2 entry is a condition over one or more items. Every listed item
            ' must equal its value where the matching flag is "1", and differ from it otherwise.
            ' When the condition holds, kinds 1 and 2 require the item and kind 3 requires it to
            ' be blank. When it does not hold, only kind 2 acts, and it requires the item to be
            ' blank. Entries of other kinds are ignored.
            intCntColum = gfncGetCsvColCnt(mCheck.strHissuChk2)
            If intCntColum = 0 Then
                intCntColum = 1
            End If
            For i = 1 To intCntColum
                strchk2 = gfncGetItem(mCheck.strHissuChk2, i - 1, False)
                If strchk2 = "1" Or strchk2 = "2" Or strchk2 = "3" Then
                    strItemFrom = gfncGetStr(mCheck.strCaseChk2Pos, i)
                    strItemTo = gfncGetStr(mCheck.strCaseChk2CD, i)
                    strFugo = gfncGetStr(mCheck.strCaseChk2Fugo, i)
                    blnFlag = True
                    intCnt2 = gfncGetCsvColCnt(strItemFrom)
                    If intCnt2 = 0 Then
                        intCnt2 = 1
                    End If
                    For intCnt3 = 1 To intCnt2
                        ' Positions from strItemFrom are turned into item indexes the same way as
                        ' every other rule position. The loop stops at the first item that breaks
                        ' the condition.
                        strDatCaseChk = gfncGetItem(mstrLine, CShort(gfncGetItem(strItemFrom, intCnt3 - 1, False)) + KOUKAN_NO - 1, False)
                        If gfncGetItem(strFugo, intCnt3 - 1, False) = "1" Then
                            If strDatCaseChk <> gfncGetItem(strItemTo, intCnt3 - 1, False) Then
                                blnFlag = False
                                Exit For
                            End If
                        Else
                            If strDatCaseChk = gfncGetItem(strItemTo, intCnt3 - 1, False) Then
                                blnFlag = False
                                Exit For
                            End If
                        End If
                    Next
                    If blnFlag Then
                        Select Case gfncGetItem(mCheck.strHissuChk2, i - 1, False)
                            Case "1", "2"
                                If strDataChk = "" Then
                                    '必須エラー
                                    If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "002", mstrLine) = False Then
                                        Exit Function
                                    End If
                                    mfncChkDataRecItem = 1
                                    Exit Function
                                Else
                                    'エラーがでない場合
                                End If
                            Case Else
                                If strDataChk <> "" Then
                                    '全ケースブランク
                                    If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "014", mstrLine) = False Then
                                        Exit Function
                                    End If
                                    mfncChkDataRecItem = 1
                                    Exit Function
                                End If
                        End Select
                    Else
                        If gfncGetItem(mCheck.strHissuChk2, i - 1, False) = "2" And strDataChk <> "" Then
                            '全ケースブランク
                            If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "014", mstrLine) = False Then
                                Exit Function
                            End If
                            mfncChkDataRecItem = 1
                            Exit Function
                        End If
                    End If
                End If
            Next
        End If

        'ケタ数
        If strDataChk <> "" And mCheck.strKetaChkMin <> "" And mCheck.strKetaChkMax <> "" Then
            ' The byte length of the checked value must lie within both limits. The check is
            ' skipped when either limit is empty or the value counts as blank.
            If gfncLenB(strDataChk) < CInt(mCheck.strKetaChkMin) Or gfncLenB(strDataChk) > CInt(mCheck.strKetaChkMax) Then
                'ケタ数エラー
                If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "003", mstrLine) = False Then
                    Exit Function
                End If
                mfncChkDataRecItem = 1
                Exit Function
            End If
        End If

        '属性チェック
        If strDataChk <> "" Then
            ' Attribute checks: NUM passes strMinusFlg on to gfncChkNum. KES and SES failures are
            ' reported as 006, and the other attribute failures as 004.
            Select Case mCheck.strZokuseiChk
                Case "NUM"
                    '数字チェック
                    If gfncChkNum(strDataChk, mCheck.strMinusFlg) = False Then
                        '属性エラー
                        If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "004", mstrLine) = False Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    Else
                    End If
                Case "ANK"
                    '半角英数記号
                    If gfncChkAnk(strDataChk) = False Then
                        '属性エラー
                        If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "004", mstrLine) = False Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    Else
                    End If
                Case "KNJ"
                    '漢字チェック
                    If gfncChkKnj(strDataChk) = False Then
                        '属性エラー
                        If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "004", mstrLine) = False Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    Else
                    End If
                Case "KES"
                    '全桁数字チェック
                    If gfncChkKes(strDataChk) = False Then
                        '全桁数字チェックエラー
                        If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "006", mstrLine) = False Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    Else
                    End If
                Case "SES"
                    'チェックセット
                    If gfncChkSes(strDataChk) = False Then
                        '全桁数字チェックエラー
                        If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "006", mstrLine) = False Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    Else
                    End If
                Case "KKC"
                    '漢字チェック
                    If gfncChkKnj(strDataChk) = False Then
                        '属性エラー
                        If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "004", mstrLine) = False Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
                    ' KKC also reads item 4 as a date. When that item is present and passes
                    ' gfncChkDate, gfncChkKesKKC must accept the value for that date, otherwise
                    ' the item gets 003.
                    strJYOSTKYMD = gfncGetItem(mstrLine, 4, False)
                    If strJYOSTKYMD <> "" Then
                        If gfncChkDate(strJYOSTKYMD) Then
                            If gfncChkKesKKC(strDataChk, strJYOSTKYMD) = False Then
                                '桁数チェックエラーの場合
                                If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "003", mstrLine) = False Then
                                    Exit Function
                                End If
                                mfncChkDataRecItem = 1
                                Exit Function
                            End If
                        End If
                    End If
                Case Else
                    '上記以外はチェックなし
            End Select
        End If

        '範囲（上限下限）
        If strDataChk <> "" And mCheck.strHaniChkMin <> "" And mCheck.strHaniChkMax <> "" Then
            ' The value must be numeric and within the limits, or equal the exception value. With
            ' limits 1 to 12 and exception 99, "99" passes, while "13" and "A" give 005.
            If Not gfncChkNum(strDataChk, "") Then
                blnChk = False
            Else
                If CDbl(strDataChk) < CDbl(mCheck.strHaniChkMin) Or CDbl(strDataChk) > CDbl(mCheck.strHaniChkMax) Then
                    blnChk = False
                    If Not mCheck.strHaniChkReigai = "" Then
                        If CDbl(strDataChk) = CDbl(mCheck.strHaniChkReigai) Then
                            blnChk = True
                        End If
                    End If
                Else
                    blnChk = True
                End If
            End If
            If blnChk = False Then
                '範囲外エラー
                If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "005", mstrLine) = False Then
                    Exit Function
                End If
                mfncChkDataRecItem = 1
                Exit Function
            End If
        End If

        'コードチェック
        If strDataChk <> "" And mCheck.strCdChk <> "" Then
            ' The value must match one entry of the code list exactly as text. With "01,02", the
            ' value "1" fails.
            blnChk = False
            intCntColum = gfncGetCsvColCnt(mCheck.strCdChk)
            If intCntColum = 0 Then
                intCntColum = 1
            End If
            For i = 1 To intCntColum
                If strDataChk = gfncGetItem(mCheck.strCdChk, i - 1, False) Then
                    blnChk = True
                    Exit For
                End If
            Next

            If Not blnChk Then
                'コード値エラー
                If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "006", mstrLine) = False Then
                    Exit Function
                End If
                mfncChkDataRecItem = 1
                Exit Function
            End If
        End If

        '日付
        If strDataChk <> "" And mCheck.strDateChk <> "" Then
            Select Case mCheck.strDateChk
                ' Kind 1 checks only the first 6 characters as a year-month, and kind 2 checks the
                ' whole value. Other kinds are not checked.
                Case "1"           'YYYYMM
                    If gfncChkDate(Left(strDataChk, 6)) = False Then
                        '日付エラー
                        If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "015", mstrLine) = False Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
                Case "2"           'YYYYMMDD
                    If gfncChkDate(strDataChk) = False Then
                        '日付エラー
                        If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "015", mstrLine) = False Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
            End Select
        End If

        '比較
        If strDataChk <> "" And mCheck.strCompareChk <> "" Then
            ' The item must not be less than any of the listed fields, and an empty field counts
            ' as 0. Val reads a non-numeric value as 0; that field's own attribute check reports it.
            intCntColum = gfncGetCsvColCnt(mCheck.strCompareChk)
            If intCntColum = 0 Then
                intCntColum = 1
            End If
            For i = 1 To intCntColum
                strChkNum = gfncGetItem(mCheck.strCompareChk, i - 1, False)
                strDataSrc = gfncGetItem(mstrLine, CShort(strChkNum) + KOUKAN_NO - 1, False)
                If strDataChk = String.Empty Or strDataChk = Nothing Then
                    strDataChk = "0"
                End If
                If strDataSrc = String.Empty Or strDataSrc = Nothing Then
                    strDataSrc = "0"
                End If

                ' The loop stops at the first listed item that is larger, so a rule reports at
                ' most one comparison error.
                If Val(strDataChk) < Val(strDataSrc) Then
                    'ほかのデータ未満
                    If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "016", mstrLine) = False Then
                        Exit Function
                    End If
                    mfncChkDataRecItem = 1
                    Exit Function
                End If
            Next
        End If

        '関連コードのマスタチェック
        If strDataChk <> "" And mCheck.strKetsvccdChk <> "" Then
            Select Case mCheck.strKetsvccdChk
                Case "1", "2"
                    ' Kinds 1 and 2 look the value up in the master for the line's base date. A
                    ' value that is absent there, or has expired, gets 006.
                    Select Case mfncChkKetsvccd(mCheck.strKetsvccdChk, strDataChk, pstrKjnDate)
                        Case -1
                            Exit Function
                        Case 1
                            'マスタにない値を入れていた場合
                            If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "006", mstrLine) = False Then
                                Exit Function
                            End If
                            mfncChkDataRecItem = 1
                            Exit Function
                    End Select
            End Select
        End If

        '給付額チェック
        If strDataChk <> "" And mCheck.strRFTNGakuChk <> "" Then
            ' The category is read from another item of the same line. For categories 01, 02, 03
            ' and 99, mfncChkRFtnGaku requires the amount to be zero, otherwise the item gets 005.
            strRFtnKbn = gfncGetItem(mstrLine, CShort(mCheck.strRFTNGakuChk) + KOUKAN_NO - 1, False)
            Select Case mfncChkRFtnGaku(strRFtnKbn, CInt(strDataChk))
                Case -1
                    Exit Function
                Case 1
                    If mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "005", mstrLine) = False Then
                        Exit Function
                    End If
                    mfncChkDataRecItem = 1
                    Exit Function
            End Select
        End If

        'エラーがない場合は正常で戻す
        mfncChkDataRecItem = 0
        Exit Function

mfncChkDataRecItem_Err:
        Call gsubErrProc("mfncChkDataRecItem", Err.Description, "")
    End Function

    ''' <summary>
    ''' Checks only the end record's item count. Just the record type and record number are allowed,
    ''' so a third item gives 001.
    ''' </summary>
    Private Function mfncChkEndRec() As Boolean
        On Error GoTo mfncChkEndRec_Err

        mfncChkEndRec = False

        '項目数のチェック
        If gfncGetCsvColCnt(mstrLine) > 2 Then
            '項目数エラーの場合
            If mfncOutData(mlngLineCnt, mEndRec.strRecNo, RECNO_NAME, "001", mstrLine) = False Then
                Exit Function
            End If
        End If

        mfncChkEndRec = True
        Exit Function

mfncChkEndRec_Err:
        Call gsubErrProc("mfncChkEndRec", Err.Description, "")
    End Function

    'エラー内容の出力
    Private Function mfncOutData(ByRef plngErrLineNo As Integer, ByRef pstrErrItem As String, ByRef pstrErrItemName As String, ByRef pstrErrCode As String, ByRef pstrErrData As String, Optional ByRef pintRecType As Short = 1) As Boolean
        ' Adds one error row to the buffer, or, with pintRecType 2, finishes the list. Rows are
        ' held in mListData and written sorted by line number when the control record's data type
        ' differs from the buffered one, and on the final call. Returns False only on a runtime
        ' error.
        On Error GoTo mfncOutData_Err

        Dim strData As String
        Dim drListData As DataRow
        Dim i As Integer

        mfncOutData = False

        ' The first error opens the list. It creates the two-column table, opens the output file
        ' with writes locked to others, writes the M row, and builds the first page header.
        If mblnOutDataFlg = False Then
            mblnOutDataFlg = True
            mListData = New DataTable
            'テーブルの定義設定
            Dim objDataColumn As New DataColumn()
            'column作成
            With objDataColumn
                .DataType = System.Type.GetType("System.Int64")
                .AutoIncrement = False
                .ColumnName = "ErrLine"
                .ReadOnly = False
            End With
            'カラムコレクションに登録
            mListData.Columns.Add(objDataColumn)
            'column作成
            objDataColumn = New DataColumn()
            With objDataColumn
                .DataType = System.Type.GetType("System.String")
                .AutoIncrement = False
                .ColumnName = "ListData"
                .ReadOnly = False
            End With
            'カラムコレクションに登録
            mListData.Columns.Add(objDataColumn)

            mintPageCnt = 0

            ' Remembers the data type of the block that produced the first error, so the rows
            ' buffered from now on print under its header.
            mstrDataSbtBak = mCtrlRec.strDataSbt

            mintDataFileNo = FreeFile()
            FileOpen(mintDataFileNo, mstrPath_ErrListFile, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)

            strData = ""
            strData = gfncEditItemStr(Trim("M")) & ","
            strData = strData & "簡易チェックエラーリスト,"
            strData = strData & gfncEditItemStr(Trim(mstrPath_ChkFile)) & ","
            strData = strData & gfncEditItemStr(Trim(mstrPath_ErrListFile))
            PrintLine(mintDataFileNo, strData)

            mstrHeader = ""
            mstrHeader = gfncEditItemStr(Trim("H1")) & ","

            If Trim(mCtrlRec.strDataSbt) = "" Then
                mstrHeader = mstrHeader & gfncEditItemStr("") & ","
            Else
                mstrHeader = mstrHeader & gfncEditItemStr(mCtrlRec.strDataSbt & ":" & Trim(gfncGetDATASBTNM(mCtrlRec.strDataSbt))) & ","
            End If

            mstrHeader = mstrHeader & gfncEditItemStr(Trim(mstrChkFile)) & ","

            Dim objCultureInfo As System.Globalization.CultureInfo
            ' CultureInfoオブジェクトの作成
            objCultureInfo = New System.Globalization.CultureInfo("ja-JP")
            ' Calendarの指定
            objCultureInfo.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar()

            mstrHeader = mstrHeader & gfncEditItemStr(Trim(System.DateTime.Now.ToString("gy年M月d日", objCultureInfo))) & ","
        End If

        ' The flush happens before the new row is added. Rows already buffered therefore print
        ' under the header of the data type they were found under, and the header is then rebuilt
        ' for the new data type.
        If mCtrlRec.strDataSbt <> mstrDataSbtBak Or pintRecType = 2 Then
            mstrDataSbtBak = mCtrlRec.strDataSbt
            Dim dv As DataView
            dv = mListData.DefaultView

            'ソートする
            dv.Sort = "ErrLine Asc"
            Dim intLineCnt As Integer = 0
            Dim intLineCnt_ChkData As Integer = 0
            Dim intErrCntLine As Integer = 0
            Dim intRowCnt_Next As Integer

            intRowCnt_Next = dv.Count
            For i = 0 To intRowCnt_Next - 1

                intErrCntLine = intErrCntLine + 1
                intLineCnt = intLineCnt + 1
                ' Each page holds 18 rows, because the counter wraps from 19 back to 1. With 40
                ' rows, headers come before rows 1, 19 and 37. Page numbers continue across
                ' flushes, and each flush starts on a new page.
                If intLineCnt = 19 Then
                    intLineCnt = 1
                End If

                If intLineCnt = 1 Then
                    'ページ数のカウント
                    mintPageCnt = mintPageCnt + 1
                    strData = ""
                    strData = mstrHeader & mintPageCnt
                    PrintLine(mintDataFileNo, strData)
                End If

                strData = ""
                strData = dv(i).Item("ListData")
                PrintLine(mintDataFileNo, strData)

                ' Rows are sorted by line, so rows for the same line sit together and each
                ' distinct line is counted once. The intErrCntLine = 1 test makes the first row
                ' count even when its line number is 0, which equals the starting value of
                ' intLineCnt_ChkData.
                If intErrCntLine = 1 Or dv(i).Item("ErrLine") <> intLineCnt_ChkData Then
                    mlngChkErrLineCnt = mlngChkErrLineCnt + 1
                    intLineCnt_ChkData = dv(i).Item("ErrLine")
                End If
            Next
            ' The buffer is cleared so the same rows are not written again by the next flush.
            mListData.Clear()

            'ヘッダの生成
            mstrHeader = ""
            mstrHeader = gfncEditItemStr(Trim("H1")) & ","

            If Trim(mCtrlRec.strDataSbt) = "" Then
                mstrHeader = mstrHeader & gfncEditItemStr("") & ","
            Else
                mstrHeader = mstrHeader & gfncEditItemStr(mCtrlRec.strDataSbt & ":" & Trim(gfncGetDATASBTNM(mCtrlRec.strDataSbt))) & ","
            End If

            mstrHeader = mstrHeader & gfncEditItemStr(Trim(mstrChkFile)) & ","
            ' CultureInfoオブジェクトの作成

            Dim objCultureInfo1 As System.Globalization.CultureInfo
            objCultureInfo1 = New System.Globalization.CultureInfo("ja-JP")
            ' Calendarの指定
            objCultureInfo1.DateTimeFormat.Calendar = New System.Globalization.JapaneseCalendar()

            mstrHeader = mstrHeader & gfncEditItemStr(Trim(System.DateTime.Now.ToString("gy年M月d日", objCultureInfo1))) & ","
        End If

        'データ
        If pintRecType = 1 Then

            strData = ""
            strData = gfncEditItemStr("D1") & ","

            If plngErrLineNo = 0 Then
                strData = strData & gfncEditItemStr("－") & ","
            Else
                strData = strData & gfncEditItemStr(Trim(gfncMid(CStr(plngErrLineNo), 1, 8))) & ","
            End If

            ' Each field is cut to a fixed width with gfncMid, while the "－" placeholders are
            ' left-padded with spaces instead. The code column prints the message returned by
            ' gfncGetERRNAIYO, not the code itself.
            If pstrErrItem = "－" Then
                strData = strData & gfncEditItemStr(Space(9) & "－") & ","
            Else
                strData = strData & gfncEditItemStr(gfncMid(pstrErrItem, 1, 20)) & ","
            End If

            If pstrErrItemName = "－" Then
                strData = strData & gfncEditItemStr(Space(14) & "－") & ","
            Else
                strData = strData & gfncEditItemStr(Trim(gfncMid(pstrErrItemName, 1, 60))) & ","
            End If

            If pstrErrCode = "－" Then
                strData = strData & gfncEditItemStr(Space(29) & "－") & ","
            Else
                strData = strData & gfncEditItemStr(Trim(gfncMid(gfncGetERRNAIYO(pstrErrCode), 1, 60))) & ","
            End If

            If pstrErrData = "－" Then
                strData = strData & gfncEditItemStr(Space(29) & "－")
            Else
                strData = strData & gfncEditItemStr(gfncMid(pstrErrData, 1, 60))
            End If

            drListData = mListData.NewRow()
            drListData("ErrLine") = plngErrLineNo
            drListData("ListData") = strData
            mListData.Rows.Add(drListData)
        End If

        ' The final call writes the E row after the flush above and closes the file, so no further
        ' rows can be added.
        If pintRecType = 2 Then
            '--------------------------------------
            '最終行（Ｅ行）の追加と書き込み用ファイルのクローズ処理
            '--------------------------------------
            strData = ""
            strData = gfncEditItemStr("E")
            PrintLine(mintDataFileNo, strData)
            FileClose(mintDataFileNo)

            mListData.Dispose()
        End If

        mfncOutData = True
        Exit Function

mfncOutData_Err:
        Call gsubErrProc("mfncOutData", Err.Description, "")
    End Function

    'キー（事業所地方税・保険料）テーブルの読込み
    Private Function mfncGetKSKBTNO(ByRef pstrKSkbtNo As String, ByRef pKSKBTNO As D0020_KSKBTNO) As Short
        ' Reads the key row for an exchange ID into pKSKBTNO. It returns 0 when found, 1 when no
        ' row matches, and -1 on a query or runtime error. The ID is matched with LIKE through
        ' gfncEditCol, and only the first returned row is used.
        On Error GoTo mfncGetKSKBTNO_Err

        Dim Db As New DataTable
        Dim strSql As String

        mfncGetKSKBTNO = -1

        'ＳＱＬ文の編集
        strSql = "SELECT * FROM D0020_KSKBTNO"
        strSql = strSql & " WHERE KSKBTNO LIKE " & gfncEditCol(pstrKSkbtNo)

        If Not gfncQuery(strSql, Db) Then
            Call gsubCloseRs(Db)

            Call gsubErrProc("mfncGetKSKBTNO", "ＤＢエラーが発生しました(pstrKSkbtNo=" & pstrKSkbtNo & ")", "")
            Exit Function
        Else
            If Db.Rows.Count = 0 Then
                Call gsubCloseRs(Db)

                mfncGetKSKBTNO = 1
                Exit Function
            Else
                'データ取得
                With pKSKBTNO
                    .strKSkbtNo = gfncConvNull(Db.Rows(0)("KSKBTNO"), True)
                    .strKSkbtNoNm = gfncConvNull(Db.Rows(0)("KSKBTNONM"), True)
                    .strDataSbt = gfncConvNull(Db.Rows(0)("DATASBT"), True)
                    .strRecSbtPos = gfncConvNull(Db.Rows(0)("RECSBTPOS"), True)
                    .strKjnDatePos = gfncConvNull(Db.Rows(0)("KJNDATEPOS"), True)
                    .strYobi1 = gfncConvNull(Db.Rows(0)("YOBI1"), True)
                    .strYobi2 = gfncConvNull(Db.Rows(0)("YOBI2"), True)
                    .strYobi3 = gfncConvNull(Db.Rows(0)("YOBI3"), True)
                    .strUserID = gfncConvNull(Db.Rows(0)("USERID"), True)
                    .strRegDate = gfncConvNull(Db.Rows(0)("REGDATE"), True)
                    .strUpdDate = gfncConvNull(Db.Rows(0)("UPDDATE"), True)
                End With
                mfncGetKSKBTNO = 0
            End If
        End If

        Call gsubCloseRs(Db)

        Exit Function

mfncGetKSKBTNO_Err:
        Call gsubErrProc("mfncGetKSKBTNO", Err.Description & ":pstrKSkbtNo=" & pstrKSkbtNo, "")
    End Function

    'チェックテーブルを該当の年月で取得する
    Private Function mfncSelectCHECK(ByRef pstrKSkbtNo As String, ByRef pstrRecSbt As String, ByRef pstrKjnDate As String) As Short
        ' Loads into mdbsRs the rule rows for an exchange ID and subtype whose start date is the
        ' latest one not after pstrKjnDate, ordered by item position. Returns 0 when rows were
        ' loaded, 1 when none apply, and -1 on failure.
        On Error GoTo mfncSelectCHECK_Err

        Dim strSql As String
        Dim strYukoEndYMD As String

        mfncSelectCHECK = -1

        'ＳＱＬ文の編集
        strSql = "SELECT * FROM D0030_CHECK WHERE "
        strSql = strSql & "KSKBTNO = " & gfncEditCol(pstrKSkbtNo) & " AND "
        strSql = strSql & "RECSBT = " & gfncEditCol(pstrRecSbt) & " AND "
        strSql = strSql & "YUKOSTRYMD = (SELECT MAX(YUKOSTRYMD) FROM D0030_CHECK WHERE "
        strSql = strSql & "KSKBTNO = " & gfncEditCol(pstrKSkbtNo) & " AND "
        strSql = strSql & "RECSBT = " & gfncEditCol(pstrRecSbt) & " AND "
        ' The base date is inserted as an unquoted literal. The subquery keeps only the single
        ' newest start date, so rows of older rule sets for the same item are not returned.
        strSql = strSql & "YUKOSTRYMD <= " & pstrKjnDate & ")"
        strSql = strSql & " ORDER BY ITEMPOS"

        If Not gfncQuery(strSql, mdbsRs) Then
            Call gsubErrProc("mfncSelectCHECK", "ＤＢエラーが発生しました(pstrKSkbtNo=" & pstrKSkbtNo & " " & "pstrRecSbt=" & pstrRecSbt & " " & "pstrKjnDate=" & pstrKjnDate & ")", "")
            Exit Function
        Else
            If mdbsRs.Rows.Count = 0 Then

                Call gsubCloseRs(mdbsRs)

                mfncSelectCHECK = 1
                Exit Function
            Else
                '適用終了日を取得して、条件に満たない場合はエラーとする。
                strYukoEndYMD = gfncConvNull(mdbsRs.Rows(0)("YUKOENDYMD"), True)
                ' The end date of the first row decides for the whole set. A non-empty end date
                ' that sorts below the base date as text means the set has expired, and that is
                ' returned as 1, just like no rows.
                If Trim(strYukoEndYMD) <> "" And strYukoEndYMD < pstrKjnDate Then
                    Call gsubCloseRs(mdbsRs)

                    mfncSelectCHECK = 1
                    Exit Function
                End If
            End If
        End If
        mfncSelectCHECK = 0
        Exit Function

mfncSelectCHECK_Err:
        Call gsubErrProc("mfncSelectCHECK", Err.Description & ":pstrKSkbtNo=" & pstrKSkbtNo & " " & "pstrRecSbt=" & pstrRecSbt & " " & "pstrKjnDate=" & pstrKjnDate, "")
    End Function

    'チェックテーブルから該当レコードの各項目データの読込み
    Private Function mfncGetCHECK_Next(ByRef pCheck As D0030_CHECK, ByRef drCheck As DataRow) As Boolean
        ' Copies one D0030_CHECK row into pCheck, converting null columns through gfncConvNull.
        On Error GoTo mfncGetCHECK_Next_Err

        Dim checkCd As String = String.Empty

        mfncGetCHECK_Next = False

        'データ取得
        With pCheck
            .strKSkbtNo = gfncConvNull(drCheck("KSKBTNO"), True)
            .strRecSbt = gfncConvNull(drCheck("RECSBT"), True)
            .strItemPos = gfncConvNull(drCheck("ITEMPOS"), True)
            .strYukoStrYMD = gfncConvNull(drCheck("YUKOSTRYMD"), True)
            .strYukoEndYMD = gfncConvNull(drCheck("YUKOENDYMD"), True)
            .strItemNm = gfncConvNull(drCheck("ITEMNM"), True)
            .strZeroNullFlg = gfncConvNull(drCheck("ZERONULLFLG"), True)
            .strZeroNullReigai = gfncConvNull(drCheck("ZERONULLREIGAI"), True)
            .strHissuChk = gfncConvNull(drCheck("HISSUCHK"), True)
            .strCaseChkPos = gfncConvNull(drCheck("CASECHKPOS"), True)
            .strCaseChkCD = gfncConvNull(drCheck("CASECHKCD"), True)
            .strCaseChkCDReigai = gfncConvNull(drCheck("CASECHKCDREIGAI"), True)
            .strHissuChk2 = gfncConvNull(drCheck("HISSUCHK2"), True)
            .strCaseChk2Pos = gfncConvNull(drCheck("CASECHK2POS"), True)
            .strCaseChk2CD = gfncConvNull(drCheck("CASECHK2CD"), True)
            .strCaseChk2Fugo = gfncConvNull(drCheck("CASECHK2FUGO"), True)
            .strKetaChkMin = gfncConvNull(drCheck("KETACHKMIN"), True)
            .strKetaChkMax = gfncConvNull(drCheck("KETACHKMAX"), True)

            ' The key joins the exchange ID, subtype and item position as text. When it equals an
            ' entry of mMDBOld and the row's start date is below 20160401, the attribute check is
            ' set to KES regardless of the ZOKUSEICHK column.
            checkCd = gfncConvNull(drCheck("KSKBTNO"), True) & _
                            gfncConvNull(drCheck("RECSBT"), True) & _
                            gfncConvNull(drCheck("ITEMPOS"), True)

            If Array.IndexOf(mMDBOld, checkCd) > -1 AndAlso _
                Convert.ToInt32(drCheck("YUKOSTRYMD")) < 20160401 Then
                .strZokuseiChk = "KES"
            Else
                .strZokuseiChk = gfncConvNull(drCheck("ZOKUSEICHK"), True)
            End If

            .strMinusFlg = gfncConvNull(drCheck("MINUSFLG"), True)
            .strHaniChkMin = gfncConvNull(drCheck("HANICHKMIN"), True)
            .strHaniChkMax = gfncConvNull(drCheck("HANICHKMAX"), True)
            .strHaniChkReigai = gfncConvNull(drCheck("HANICHKREIGAI"), True)
            .strCdChk = gfncConvNull(drCheck("CDCHK"), True)
            .strDateChk = gfncConvNull(drCheck("DATECHK"), True)
            .strCompareChk = gfncConvNull(drCheck("COMPARECHK"), True)
            .strKetsvccdChk = gfncConvNull(drCheck("KETSVCCDCHK"), True)
            .strRFTNGakuChk = gfncConvNull(drCheck("RFTNGAKUCHK"), True)
            .strYobi1 = gfncConvNull(drCheck("YOBI1"), True)
            .strYobi2 = gfncConvNull(drCheck("YOBI2"), True)
            .strYobi3 = gfncConvNull(drCheck("YOBI3"), True)
            .strYobi4 = gfncConvNull(drCheck("YOBI4"), True)
            .strYobi5 = gfncConvNull(drCheck("YOBI5"), True)
            .strUserID = gfncConvNull(drCheck("USERID"), True)
            .strRegDate = gfncConvNull(drCheck("REGDATE"), True)
            .strUpdDate = gfncConvNull(drCheck("UPDDATE"), True)
        End With

        mfncGetCHECK_Next = True
        Exit Function

mfncGetCHECK_Next_Err:
        Call gsubErrProc("mfncGetCHECK_Next", Err.Description, "")
    End Function

    '制御レコードの読取り済みチェック
    Private Function mfncChkCtrlRecFind() As Short
        ' Returns 0 when a control record opens the current block, 1 otherwise, and -1 on failure.
        ' The 007 row carries no line number. Because only control records clear mblnCtrlErrFlg,
        ' records that follow a closed block report 007 once more and are then skipped without
        ' further reports.
        On Error GoTo mfncChkCtrlRecFind_Err

        mfncChkCtrlRecFind = -1
        If mCtrlRec.blnFind = False Then
            '制御レコードのエラーがなかった場合
            If mblnCtrlErrFlg = False Then
                '(データレコードが１行目にある場合にエラーをだす)
                If mfncOutData(0, "－", "－", "007", "－") = False Then
                    Exit Function
                End If
                'エラーフラグをたてる
                mblnCtrlErrFlg = True
            End If
            mfncChkCtrlRecFind = 1
        Else
            '制御レコードを読込んでいる場合
            mfncChkCtrlRecFind = 0 '読込み成功
        End If
        Exit Function

mfncChkCtrlRecFind_Err:
        Call gsubErrProc("mfncChkCtrlRecFind", Err.Description, "")
    End Function

    'データレコードの読取り済みチェック
    Private Function mfncChkDataRecFind() As Short
        ' Reports 008 against the control line when a block is open but has no data record yet.
        ' Returns 1 after reporting, 0 otherwise (including when no block is open), and -1 on
        ' failure.
        On Error GoTo mfncChkDataRecFind_Err

        mfncChkDataRecFind = -1
        If mCtrlRec.blnFind = True And mDataRec.blnFind = False Then
            '制御レコード後にデータレコードが１件もない場合
            If mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecNo, RECNO_NAME, "008", mCtrlRec.strLine) = False Then
                Exit Function
            End If
            mfncChkDataRecFind = 1
        Else
            '制御レコード後にデータレコードを読込んでいる場合
            '制御レコードがない時もmfncChkDataRecFind = 0となる
            mfncChkDataRecFind = 0
        End If
        Exit Function

mfncChkDataRecFind_Err:
        Call gsubErrProc("mfncChkDataRecFind", Err.Description, "")
    End Function

    '終端レコードの読取り済みチェック
    Private Function mfncChkEndRecFind() As Short
        ' Same pattern for the end record, with code 009. When called at the next control record
        ' or at end of file, a report here means the previous block was never closed.
        On Error GoTo mfncChkEndRecFind_Err

        mfncChkEndRecFind = -1
        If mCtrlRec.blnFind = True And mEndRec.blnFind = False Then
            If mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecNo, RECNO_NAME, "009", mCtrlRec.strLine) = False Then
                Exit Function
            End If

            mfncChkEndRecFind = 1
        Else
            '終端レコードを読込んでいる場合
            mfncChkEndRecFind = 0
        End If
        Exit Function

mfncChkEndRecFind_Err:
        Call gsubErrProc("mfncChkEndRecFind", Err.Description, "")
    End Function

    'レコード件数のチェック
    Private Function mfncChkRecCnt() As Short
        ' Compares the control record's record count with the data records counted in the open
        ' block, reporting against the control line. Returns 0 when they agree or when no block
        ' with data is open, 1 when the count is empty, 2 when it is longer than 9 bytes, 3 when
        ' it is not numeric, and 4 when the numbers differ.
        On Error GoTo mfncChkRecCnt_Err

        mfncChkRecCnt = -1
        If mCtrlRec.blnFind = True And mDataRec.blnFind = True Then
            '制御レコードにレコード数が設定されていない場合
            If mCtrlRec.strRecCnt = "" Then
                '必須エラー
                If mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecCnt, RECCNT_NAME, "002", mCtrlRec.strLine) = False Then
                    Exit Function
                End If
                mfncChkRecCnt = 1
                Exit Function
            Else
                '制御レコードのレコード件数の長さが９バイトを超える場合
                If gfncLenB(mCtrlRec.strRecCnt) > 9 Then
                    If mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecCnt, RECCNT_NAME, "003", mCtrlRec.strLine) = False Then
                        Exit Function
                    End If
                    mfncChkRecCnt = 2
                    Exit Function
                Else
                    '制御レコードのレコード件数が数字以外の場合
                    If gfncChkNum(mCtrlRec.strRecCnt, "") = False Then
                        If mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecCnt, RECCNT_NAME, "004", mCtrlRec.strLine) = False Then
                            Exit Function
                        End If
                        mfncChkRecCnt = 3
                        Exit Function
                    Else
                        ' The 9-byte limit keeps CInt in range, since 999999999 fits in an
                        ' Integer. For example, a count of 3 with two data records gives 011.
                        If CInt(mCtrlRec.strRecCnt) <> mDataRec.lngCnt Then
                            '数字で読取った件数とレコード件数の不一致
                            If mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecCnt, RECCNT_NAME, "011", mCtrlRec.strLine) = False Then
                                Exit Function
                            End If
                            mfncChkRecCnt = 4
                            Exit Function
                        End If
                    End If
                End If
            End If
        End If
        mfncChkRecCnt = 0
        Exit Function

mfncChkRecCnt_Err:
        Call gsubErrProc("mfncChkRecCnt", Err.Description, "")
    End Function

    '連続性のチェック
    '戻り値(-1：エラー、0：正常、1：レコード番号なし、2：長さエラー、3：数値以外、4：連続していない)
    Private Function mfncChkRecNo(ByRef pstrRecSyubetu As String, ByRef pstrRecNo As String) As Short
        ' Validates a record number and checks the sequence. A control record's number only resets
        ' mlngRecNoCnt. A data or end record must equal the counter, which mfncChkRec has already
        ' advanced for this line. Example: after control number 1, data records 2 and 3 and end
        ' record 4 pass, while a data record numbered 5 right after 2 gives 010.
        On Error GoTo mfncChkRecNo_Err

        mfncChkRecNo = -1
        'レコード番号が設定されていない場合
        If pstrRecNo = "" Then
            '必須エラー
            If mfncOutData(mlngLineCnt, pstrRecNo, RECNO_NAME, "002", mstrLine) = False Then
                Exit Function
            End If
            mfncChkRecNo = 1
            Exit Function
        End If

        'レコード番号の長さが９バイトを超える場合
        If gfncLenB(pstrRecNo) > 9 Then
            '長さエラー
            If mfncOutData(mlngLineCnt, pstrRecNo, RECNO_NAME, "003", mstrLine) = False Then
                Exit Function
            End If
            mfncChkRecNo = 2
            Exit Function
        End If

        'レコード番号が数字以外の場合
        If gfncChkNum(pstrRecNo, "") = False Then
            '数字エラー
            If mfncOutData(mlngLineCnt, pstrRecNo, RECNO_NAME, "004", mstrLine) = False Then
                Exit Function
            End If
            mfncChkRecNo = 3
            Exit Function
        Else
            '制御レコード
            If pstrRecSyubetu = REC_SYUBETU_CTRL Then
                mlngRecNoCnt = CInt(pstrRecNo)
                'データレコード、終端レコード
            Else
                If CInt(pstrRecNo) <> mlngRecNoCnt Then
                    '不連続
                    If mfncOutData(mlngLineCnt, pstrRecNo, RECNO_NAME, "010", mstrLine) = False Then
                        Exit Function
                    End If
                    mfncChkRecNo = 4
                    Exit Function
                End If
            End If
        End If
        mfncChkRecNo = 0
        Exit Function

mfncChkRecNo_Err:
        Call gsubErrProc("mfncChkRecNo", Err.Description, "")
    End Function

    '関連コードのマスタチェック処理
    '戻り値(-1：エラー、0：正常、1：該当データなし orエラー)
    '引数: pstrKbn：区分
    '     pstrKetSvccd：チェック対象のコード
    '     pstrKjnDate：基準日付
    Private Function mfncChkKetsvccd(ByVal pstrKbn As String, ByVal pstrKetSvccd As String, ByVal pstrKjnDate As String) As Short
        ' Looks for the code among master rows of the given kind whose start date is not after the
        ' base date, newest first, and only that newest row decides. Returns 0 when it is still
        ' valid, 1 when no row exists or its non-empty end date is below the base date, and -1 on
        ' failure.
        On Error GoTo mfncChkKetsvccd_Err

        Dim strSql As String                  'SQL文
        Dim tbl As New DataTable             'SELECT用

        mfncChkKetsvccd = -1      'リターンコード初期化

        'ＳＱＬ編集
        strSql = "SELECT * FROM D0050_KETSVCCD"
        strSql = strSql & " WHERE KBN           = " & gfncEditCol(pstrKbn)
        strSql = strSql & " AND   KETSVCCD   LIKE " & gfncEditCol(pstrKetSvccd)
        strSql = strSql & " AND   YUKOSTRYMD   <= " & pstrKjnDate
        strSql = strSql & " ORDER BY YUKOSTRYMD DESC"

        If Not gfncQuery(strSql, tbl) Then
            Call gsubErrProc("mfncChkKetsvccd", "ＤＢエラーが発生しました(pstrKbn=" & pstrKbn & _
                             ",pstrKetSvccd=" & pstrKetSvccd & _
                             ",pstrKjnDate=" & pstrKjnDate & ")", "")
            Exit Function
        Else
            If tbl.Rows.Count = 0 Then
                mfncChkKetsvccd = 1
            Else
                If gfncConvNull(tbl.Rows(0).Item("YUKOENDYMD"), True) <> "" And gfncConvNull(tbl.Rows(0).Item("YUKOENDYMD"), True) < pstrKjnDate Then
                    mfncChkKetsvccd = 1
                Else
                    mfncChkKetsvccd = 0
                End If
            End If
        End If

        'RSクローズ
        Call gsubCloseRs(tbl)

        Exit Function

mfncChkKetsvccd_Err:
        Call gsubErrProc("mfncChkKetsvccd", Err.Description & ":pstrKbn=" & pstrKbn & _
                         ",pstrKetSvccd=" & pstrKetSvccd & _
                         ",pstrKjnDate=" & pstrKjnDate, "")

    End Function

    '給付額チェック
    '引数:pstrKbn:種別、pintRFtnGaku：チェック項目
    Private Function mfncChkRFtnGaku(ByVal pstrKbn As String, ByVal pintRFtnGaku As Integer) As Short
        ' Returns 1 when the category is 01, 02, 03 or 99 and the amount is not zero, 0 otherwise,
        ' and -1 on a runtime error.
        On Error GoTo mfncChkRFtnGaku_Err

        mfncChkRFtnGaku = -1      'リターンコード初期化

        Select Case pstrKbn
            Case "01", "02", "03", "99"
                If pintRFtnGaku <> 0 Then
                    mfncChkRFtnGaku = 1
                    Exit Function
                End If
            Case Else
        End Select

        mfncChkRFtnGaku = 0
        Exit Function

mfncChkRFtnGaku_Err:
        Call gsubErrProc("mfncChkRFtnGaku", Err.Description & ":pstrKbn=" & pstrKbn & _
                         ",pintRFtnGaku=" & pintRFtnGaku, "")
    End Function
End Class
