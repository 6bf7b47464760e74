' Validates a comma-separated send file line by line and writes every problem it finds to an
' error-list file, returning 0 when nothing was reported, 9 when a list was written and -1 on
' failure. CheckSendFileStart reads the file and passes each non-blank line to mfncMain, which
' first lets mfncChkRec classify the line as a control (1), data (2) or end (3) record and track
' the block structure, then runs the field checks for that kind. Data records are checked against
' rule rows loaded from D0030_CHECK, chosen by exchange identifier, record kind and a reference
' date. Every error row goes through mfncOutData, which buffers rows, sorts them by line and
' writes paged output. All state lives in instance fields that msubInitializeData resets at the
' start of each run.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Globalization

''' <summary>
''' Registered under a ProgId from System.Runtime.InteropServices for COM use. The fields below hold
''' the state of one run, so one instance checks one file at a time.
''' </summary>
<ProgId("CheckSendFile_NET.CheckSendFile")> Public Class CheckSendFile
    '制御レコード
    Private Structure CTRL_REC
        ''' <summary>
        ''' Fields of the current control record, kept as raw text and validated later by
        ''' mfncChkCtrlRec and mfncChkRecCnt.
        ''' </summary>
        Dim strRecSyubetu As String
        Dim strRecNo As String
        Dim strVolNo As String
        ''' <summary>
        ''' Declared number of data records in the block; mfncChkRecCnt compares it with
        ''' DATA_REC.lngCnt.
        ''' </summary>
        Dim strRecCnt As String
        Dim strDataSbt As String
        Dim strFukusiNo As String
        ''' <summary>
        ''' Read only for layout 1; layouts 2 and 3 have no such column and leave it empty.
        ''' </summary>
        Dim strShichosonNo As String
        Dim strJigyoshoNo As String
        Dim strTodoufukenNo As String
        Dim strBaitaiKbn As String
        Dim strSyoritaisyouYM As String
        ''' <summary>
        ''' For layout 1 this column holds the file management number that mfncChkCtrlRec checks.
        ''' </summary>
        Dim strYobi As String
        ''' <summary>
        ''' True once a control record has been loaded; reset after the block's end record, which
        ''' switches off the data, end and count checks that need a control record.
        ''' </summary>
        Dim blnFind As Boolean
        ''' <summary>
        ''' Line number and full text of the control record, kept so that block-level errors found
        ''' later (no data, no end, wrong count) are reported against the control line and not the
        ''' current one.
        ''' </summary>
        Dim lngLineCnt As Long
        Dim strLine As String
    End Structure
    '交換情報識別対応テーブル
    Private Structure D0020_KSKBTNO
        ''' <summary>
        ''' One row of D0020_KSKBTNO, filled by mfncGetKSKBTNO for the exchange identifier of the
        ''' current data record.
        ''' </summary>
        Dim strKSkbtNo As String
        Dim strKSkbtNoNm As String
        ''' <summary>
        ''' Data type the exchange identifier belongs to; mfncChkDataRec reports code 012 when it
        ''' differs from the control record's data type.
        ''' </summary>
        Dim strDataSbt As String
        ''' <summary>
        ''' Position of the record-kind field in the data line; empty means the identifier has one
        ''' record kind, which is treated as "00".
        ''' </summary>
        Dim strRecSbtPos As String
        ''' <summary>
        ''' Either a single field position or a comma list with one position per record kind; the
        ''' record kind picks the entry. Empty gives the reference date 99999999.
        ''' </summary>
        Dim strKjnDatePos As String
        Dim strYobi1 As String
        Dim strYobi2 As String
        Dim strYobi3 As String
        Dim strUserID As String
        Dim strRegDate As String
        Dim strUpdDate As String
    End Structure
    'チェック内容制御テーブル
    Private Structure D0030_CHECK
        ''' <summary>
        ''' One rule row of D0030_CHECK, describing how a single item of a data record is checked.
        ''' </summary>
        Dim strKSkbtNo As String
        Dim strRecSbt As String
        ''' <summary>
        ''' Position of the checked item; mfncChkDataRecItem turns it into a field index by adding
        ''' KOUKAN_NO - 1.
        ''' </summary>
        Dim strItemPos As String
        ''' <summary>
        ''' A set of rule rows applies from its start date; mfncSelectCHECK picks the latest start
        ''' not after the reference date and rejects the set if its end date lies before it.
        ''' </summary>
        Dim strYukoStrYMD As String
        Dim strYukoEndYMD As String
        Dim strItemNm As String
        ''' <summary>
        ''' "1" makes a numeric zero count as not entered, unless the value equals ZeroNullReigai,
        ''' is longer than KetaChkMax or carries spaces.
        ''' </summary>
        Dim strZeroNullFlg As String
        Dim strZeroNullReigai As String
        ''' <summary>
        ''' Required-check kind: "1" required, "2" to "5" depend on another field (CaseChkPos,
        ''' CaseChkCD, CaseChkCDReigai), "9" must be empty.
        ''' </summary>
        Dim strHissuChk As String
        Dim strCaseChkPos As String
        Dim strCaseChkCD As String
        Dim strCaseChkCDReigai As String
        ''' <summary>
        ''' Comma list of second-level required kinds, one per condition group; each group's
        ''' positions, codes and signs come from CaseChk2Pos, CaseChk2CD and CaseChk2Fugo.
        ''' </summary>
        Dim strHissuChk2 As String
        Dim strCaseChk2Pos As String
        Dim strCaseChk2CD As String
        Dim strCaseChk2Fugo As String
        ''' <summary>
        ''' Byte-length bounds of the value; checked only when both are set.
        ''' </summary>
        Dim strKetaChkMin As String
        Dim strKetaChkMax As String
        ''' <summary>
        ''' Attribute kind: NUM, ANK or KNJ, each handled by its own helper; other values skip the
        ''' attribute check.
        ''' </summary>
        Dim strZokuseiChk As String
        ''' <summary>
        ''' Passed to gfncChkNum with the value for NUM items.
        ''' </summary>
        Dim strMinusFlg As String
        ''' <summary>
        ''' Numeric range with one extra allowed value in HaniChkReigai; applied only when both
        ''' bounds are set.
        ''' </summary>
        Dim strHaniChkMin As String
        Dim strHaniChkMax As String
        Dim strHaniChkReigai As String
        ''' <summary>
        ''' Comma list of allowed values.
        ''' </summary>
        Dim strCdChk As String
        ''' <summary>
        ''' "1" checks the first six characters as a date, "2" the whole value.
        ''' </summary>
        Dim strDateChk As String
        ''' <summary>
        ''' Comma list of positions whose values the item must not be below.
        ''' </summary>
        Dim strCompareChk As String
        ''' <summary>
        ''' "1" or "2" selects the KBN used to look the value up in D0050_KETSVCCD.
        ''' </summary>
        Dim strKetsvccdChk As String
        ''' <summary>
        ''' Position of a division field; for certain divisions the item must be zero.
        ''' </summary>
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
    Private gstrUserID As String     'ユーザーＩＤ（先頭 A/C：市町村、B：都道府県）
    Private gintCheckFlg As Integer  '制御レコードのレイアウト（1：5J1/5J2、2：E1F/E2F、3：B1F/B2F）
    ''' <summary>
    ''' Control, data and end record of the block being read; together they drive the block-level
    ''' checks.
    ''' </summary>
    Private mCtrlRec As CTRL_REC
    Private mDataRec As DATA_REC
    Private mEndRec As END_REC
    Private mKSkbtNo As D0020_KSKBTNO
    Private mCheck As D0030_CHECK
    ''' <summary>
    ''' Rule rows for the current data record, copied out of mdbsRs so the shared table can be
    ''' closed before items are checked.
    ''' </summary>
    Private mCheckDummy() As D0030_CHECK
    ''' <summary>
    ''' Result table shared by mfncSelectCHECK, which fills it, and mfncChkDataRec, which reads and
    ''' closes it.
    ''' </summary>
    Private mdbsRs As DataTable = New DataTable
    ''' <summary>
    ''' First field of the current line as read by mfncChkRec; mfncMain uses it to pick the field
    ''' checker.
    ''' </summary>
    Private mstrCurRecSyubetu As String
    ''' <summary>
    ''' Expected record number of the current line. A control record sets it to its own number and
    ''' each later non-blank line adds one.
    ''' </summary>
    Private mlngRecNoCnt As Long
    ''' <summary>
    ''' Non-blank lines read; it goes into the closing log entry.
    ''' </summary>
    Private mlngDataCnt As Long
    ''' <summary>
    ''' Physical line number including blank lines; error rows carry this number.
    ''' </summary>
    Private mlngLineCnt As Long
    ''' <summary>
    ''' Number of distinct line numbers that have error rows, counted when buffered rows are
    ''' written.
    ''' </summary>
    Private mlngChkErrLineCnt As Long
    Private mstrChkFile As String
    ''' <summary>
    ''' Full path of the checked file; mstrChkFile holds only the part after the last backslash.
    ''' </summary>
    Private mstrPath_ChkFile As String
    Private mstrErrListFile As String
    Private mstrPath_ErrListFile As String
    ''' <summary>
    ''' Makes the missing-control-record error appear once per stretch; each control record clears
    ''' it.
    ''' </summary>
    Private mblnCtrlErrFlg As Boolean
    ''' <summary>
    ''' Set when a record number in the block fails; later data and end records of the block are
    ''' then reported with code 010 and skip their field checks.
    ''' </summary>
    Private mblnRecNoErrFlg As Boolean
    Private mblnDataSbtErrFlg As Boolean
    ''' <summary>
    ''' Becomes True with the first error row; from then on the list file is open and the run
    ''' returns 9.
    ''' </summary>
    Private mblnOutDataFlg As Boolean
    Private mstrLine As String
    ''' <summary>
    ''' File number of the open error list, 0 when it is closed; the error path in
    ''' CheckSendFileStart closes it only when non-zero.
    ''' </summary>
    Private mintDataFileNo As Long
    ''' <summary>
    ''' Data type of the rows now buffered; when the control record's data type differs, the buffer
    ''' is written out first.
    ''' </summary>
    Private mstrDataSbtBak As String
    ''' <summary>
    ''' Page number printed in each header; reset only when the list file is created, so numbering
    ''' continues across data-type groups.
    ''' </summary>
    Private mintPageCnt As Long
    ''' <summary>
    ''' Header line for the current data-type group; the page number is appended each time it is
    ''' printed.
    ''' </summary>
    Private mstrHeader As String
    ''' <summary>
    ''' Buffer of error rows with their line numbers, sorted by line before it is written.
    ''' </summary>
    Private mListData As DataTable = New DataTable


    ''' <summary>
    ''' Data records seen since the last control record; lngCnt is the count mfncChkRecCnt compares
    ''' with the declared record count.
    ''' </summary>
    Private Structure DATA_REC
        Dim strRecSyubetu As String
        Dim strRecNo As String
        Dim blnFind As Boolean
        Dim lngCnt As Long
    End Structure
    ''' <summary>
    ''' End record of the current block; only blnFind drives later checks.
    ''' </summary>
    Private Structure END_REC
        Dim strRecSyubetu As String
        Dim strRecNo As String
        Dim blnFind As Boolean
    End Structure

    ''' <summary>
    ''' Blank templates; assigning them to mCtrlRec, mDataRec and mEndRec resets a record in one
    ''' step.
    ''' </summary>
    Private mCtrlRecInit As CTRL_REC
    Private mDataRecInit As DATA_REC
    Private mEndRecInit As END_REC

    Const LISTNAME As String = "簡易チェックエラーリスト"

    ''' <summary>
    ''' Returned to the caller in pstrTemplateFile when an error list was written.
    ''' </summary>
    Const TEMPLATEFILE As String = "SELTETIA20.XML"

    ''' <summary>
    ''' Values of the first field that mark control, data and end records.
    ''' </summary>
    Const REC_SYUBETU_CTRL As String = "1"
    Const REC_SYUBETU_DATA As String = "2"
    Const REC_SYUBETU_END As String = "3"

    ''' <summary>
    ''' Field indexes of record kind and record number passed to gfncGetItem; the control record
    ''' fields follow from REC_NO + 1 onward.
    ''' </summary>
    Const REC_SYUBETU As Integer = 0
    Const REC_NO As Integer = 1

    ''' <summary>
    ''' Field index of the exchange identifier in a data record. Positions stored in the rule tables
    ''' become field indexes by adding KOUKAN_NO - 1, so position 5 reads index 6.
    ''' </summary>
    Const KOUKAN_NO As Integer = 2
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
    Const FUKUSINO_NAME As String = "福祉事務所特定番号"
    Const HKNNO_NAME As String = "保険者番号"
    Const FLKNRINO_NAME As String = "ファイル管理番号"

    ' -------------------------------------------------------------------------------
    '  機能      : 処理開始
    '
    '  返り値    : 0:確認リストなし
    '              9:確認リストあり
    '             -1:エラー終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Public Function CheckSendFileStart(ByRef pstrChkFile As String, ByRef pstrErrListFile As String, ByRef pstrTemplateFile As String, _
                        pstrUserID As String, pstrDataSbt As String) As Integer
        ' Any runtime error goes to ExitFunction, which logs it and then closes the files, leaving
        ' the result at -1.
        On Error GoTo ExitFunction

        Dim intFileNo As Integer

        ' Stays -1 on every early exit; only the two normal endings change it.
        CheckSendFileStart = -1

        ' Must run first: it clears the counters, flags and records of any previous run on this
        ' instance.
        Call msubInitializeData()

        mstrPath_ChkFile = pstrChkFile
        ' The name after the last backslash is used in headers and the log. For "C:\a\b.csv"
        ' InStrRev gives 5 and Right keeps 10 - 5 = 5 characters, "b.csv"; a path without a
        ' backslash is kept whole.
        mstrChkFile = Right(mstrPath_ChkFile, Len(mstrPath_ChkFile) - InStrRev(mstrPath_ChkFile, "\"))
        mstrPath_ErrListFile = pstrErrListFile
        mstrErrListFile = Right(mstrPath_ErrListFile, Len(mstrPath_ErrListFile) - InStrRev(mstrPath_ErrListFile, "\"))

        ' The application path is everything before the "\MyNumber\" folder, matched without
        ' regard to case. For "D:\App\MyNumber\x.csv" intAppPathLen is 6, giving "D:\App". If the
        ' folder is absent, intAppPathLen is -1 and the path stays empty.
        Dim intAppPathLen As Integer = InStrRev(UCase(mstrPath_ErrListFile), UCase("\MyNumber\")) - 1
        If intAppPathLen > 0 Then
            gstrAppPath = Left(mstrPath_ErrListFile, intAppPathLen)
        End If

        ' mfncChkCtrlRec matches the municipality or prefecture number against fixed character
        ' positions of this ID.
        gstrUserID = pstrUserID

        ' Chooses the control record layout. Any other data type leaves gintCheckFlg at 0; then
        ' mfncChkRec fills no control fields, the empty record number is reported as missing, and
        ' because blnFind stays False the following data records are reported once as lacking a
        ' control record.
        If pstrDataSbt = "5J1" Or pstrDataSbt = "5J2" Then
            gintCheckFlg = 1
        ElseIf pstrDataSbt = "E1F" Or pstrDataSbt = "E2F" Then
            gintCheckFlg = 2
        ElseIf pstrDataSbt = "B1F" Or pstrDataSbt = "B2F" Then
            gintCheckFlg = 3
        End If

        ' If gfncStartBat fails, the function returns -1 before the input file is opened.
        If Not gfncStartBat() Then
            Exit Function
        End If

        intFileNo = FreeFile()

        ' Opened read-only for sequential input; intFileNo stays non-zero until it is closed so
        ' the error path knows to close it.
        FileOpen(intFileNo, mstrPath_ChkFile, OpenMode.Input, OpenAccess.Read)

        ' mlngLineCnt counts every physical line so error rows point at the right line, while
        ' blank or all-space lines are neither counted as data nor checked.
        Do While Not EOF(intFileNo)
            mstrLine = ""

            mstrLine = LineInput(intFileNo)

            mlngLineCnt = mlngLineCnt + 1

            If Trim(mstrLine) <> "" Then
                mlngDataCnt = mlngDataCnt + 1
                ' mfncMain returns False only on a failure (database, file or runtime error);
                ' reported field errors keep the loop going.
                If Not mfncMain() Then
                    GoTo CloseFiles
                End If
            End If
        Loop

        ' mEndRec is cleared only when a control record arrives, so this runs when no end record
        ' followed the last control record or none was seen at all. On an empty file it yields a
        ' single missing-control-record row; when a control record is present it reports nothing.
        If Not mEndRec.blnFind Then
            If mfncChkCtrlRecFind() = -1 Then
                GoTo CloseFiles
            End If
        End If

        ' These three checks close the last block the same way mfncChkRec does when a new control
        ' record arrives; they do nothing once an end record has cleared mCtrlRec.
        If mfncChkDataRecFind() = -1 Then
            GoTo CloseFiles
        End If

        If mfncChkEndRecFind() = -1 Then
            GoTo CloseFiles
        End If

        If mfncChkRecCnt() = -1 Then
            GoTo CloseFiles
        End If

        ' Closed and zeroed here so the error path below cannot close it a second time.
        FileClose(intFileNo)
        intFileNo = 0

        If mblnOutDataFlg Then

            ' Record type 2 writes out the remaining buffered rows, adds the closing "E" line and
            ' closes the list file; the line number passed is not used for that type.
            If mfncOutData(mlngLineCnt, "", "", "", "", 2) = False Then
                GoTo CloseFiles
            End If

            ' The caller gets the template name only when a list exists; a clean file returns 0
            ' with an empty name.
            pstrTemplateFile = TEMPLATEFILE
            CheckSendFileStart = 9
        Else

            pstrTemplateFile = ""
            CheckSendFileStart = 0
        End If
        ' Logs the file name, the non-blank line count and the number of distinct lines with
        ' errors.
        Call gsubOutLog("I", "CheckSendFile", "対象ファイル：" & mstrChkFile & " （総件数：" & mlngDataCnt & "、エラー件数：" & mlngChkErrLineCnt & "）", False)

        ' If gsubEndBat leaves gblnAbEndFlg set, the result becomes -1 even when a list was
        ' written.
        Call gsubEndBat()
        If gblnAbEndFlg Then
            CheckSendFileStart = -1
            Exit Function
        End If
        Exit Function

' Reached only from runtime errors; the GoTo CloseFiles exits above skip the logging, since their
' failures have already been handled by the callee.
ExitFunction:
        Call gsubErrProc("CheckSendFile", Err.Description, "")
CloseFiles:
        ' Closes whichever files are still open; the result stays -1.
        If intFileNo <> 0 Then FileClose(intFileNo)
        If mintDataFileNo <> 0 Then FileClose(mintDataFileNo)
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : 初期化
    '
    '  返り値    : 
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Sub msubInitializeData()
        ' A runtime error here is logged and the sub returns normally, so CheckSendFileStart
        ' carries on with whatever was reset so far.
        On Error GoTo ExitSub

        ' Clears module-wide settings and the abend flag so nothing from an earlier run leaks into
        ' this one.
        gstrProvider = ""
        gstrDataSource = ""
        gstrLogPath = ""
        gstrAppPath = ""
        gblnAbEndFlg = False
        gstrUserID = ""
        gintCheckFlg = 0

        With mCtrlRecInit
            .strRecSyubetu = ""
            .strRecNo = ""
            .strVolNo = ""
            .strRecCnt = ""
            .strDataSbt = ""
            .strFukusiNo = ""
            .strShichosonNo = ""
            .strJigyoshoNo = ""
            .strTodoufukenNo = ""
            .strBaitaiKbn = ""
            .strSyoritaisyouYM = ""
            .strYobi = ""
            .blnFind = False
            .lngLineCnt = 0
            .strLine = ""
        End With
        ' Copies the blank template into the working record; later resets reuse the same
        ' templates.
        mCtrlRec = mCtrlRecInit

        With mDataRecInit
            .strRecSyubetu = ""
            .strRecNo = ""
            .blnFind = False
            .lngCnt = 0
        End With
        mDataRec = mDataRecInit

        With mEndRecInit
            .strRecSyubetu = ""
            .strRecNo = ""
            .blnFind = False
        End With
        mEndRec = mEndRecInit

        ' Blanks the exchange-identifier row so a failed lookup cannot leave an older identifier's
        ' settings behind at the start of a run.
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
        ' Starts the rule array with one blank element; mfncChkDataRec grows it with ReDim
        ' Preserve.
        ReDim mCheckDummy(0)
        mCheckDummy(0) = mCheck

        ' Counters start at 0, so the first non-blank line gets expected record number 1 until a
        ' control record sets it.
        mstrCurRecSyubetu = ""
        mlngRecNoCnt = 0
        mlngDataCnt = 0
        mlngLineCnt = 0
        mlngChkErrLineCnt = 0
        mstrChkFile = ""
        mstrPath_ChkFile = ""
        mstrErrListFile = ""
        mstrPath_ErrListFile = ""
        mblnCtrlErrFlg = False
        mblnRecNoErrFlg = False
        mblnDataSbtErrFlg = False
        mblnOutDataFlg = False
        mstrLine = ""
        ' 0 means no list file is open; mfncOutData opens it on the first error.
        mintDataFileNo = 0
        mstrDataSbtBak = ""
        mintPageCnt = 0
        mstrHeader = ""
        Exit Sub

ExitSub:
        Call gsubErrProc("msubInitializeData", Err.Description, "")
    End Sub
    ' -------------------------------------------------------------------------------
    '  機能      : メイン処理
    '
    '  返り値    : True:正常終了　False:異常終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncMain() As Boolean
        ' Runtime errors are logged and the function returns False, which stops the file scan.
        On Error GoTo ExitFunction

        ' False is returned only on failure; reaching the end, with or without reported errors,
        ' returns True.
        mfncMain = False

        ' mfncChkRec returns 0 when the line should get its field checks, 1 or 4 when it was
        ' already dealt with (no control record, record-number error), 5 for an unknown record
        ' kind and -1 on failure.
        Select Case mfncChkRec()
            ' Cases 0 and 5 fall through to the Select below; for 5 the record kind is none of 1,
            ' 2 or 3, so that Select reports it.
            Case 0
            Case 1
                '継続
                mfncMain = True
                Exit Function
            Case 4
                '継続
                mfncMain = True
                Exit Function
            Case 5
            Case Else
                Exit Function
        End Select

        Select Case mstrCurRecSyubetu
            ' An empty or "0" first field is reported as a missing record kind (code 002); any
            ' other unknown value gets the fixed-value code 014 in Case Else.
            Case "", "0"
                If Not mfncOutData(mlngLineCnt, mstrCurRecSyubetu, RECSYUBETU_NAME, "002", mstrLine) Then
                    Exit Function
                End If
            Case REC_SYUBETU_CTRL
                ' Field checks of the control record; its values were already stored in mCtrlRec
                ' by mfncChkRec.
                If Not mfncChkCtrlRec() Then
                    Exit Function
                End If
            Case REC_SYUBETU_DATA
                ' The checks are skipped while mblnDataSbtErrFlg is True; msubInitializeData and
                ' each control record clear it.
                If Not mblnDataSbtErrFlg Then
                    If Not mfncChkDataRec() Then
                        Exit Function
                    End If
                End If
            Case REC_SYUBETU_END
                If Not mblnDataSbtErrFlg Then
                    If Not mfncChkEndRec() Then
                        Exit Function
                    End If
                End If
                ' Clearing the records after a good end record closes the block: the data, end and
                ' count checks need mCtrlRec.blnFind and stay silent until the next control
                ' record.
                mCtrlRec = mCtrlRecInit
                mDataRec = mDataRecInit
            Case Else
                If Not mfncOutData(mlngLineCnt, mstrCurRecSyubetu, RECSYUBETU_NAME, "014", mstrLine) Then
                    Exit Function
                End If
        End Select

        mfncMain = True
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncMain", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : レコード判定処理
    '
    '  返り値    : 0:正常 1,4,5:次レコードへ -1:エラー終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkRec() As Integer
        ' Runtime errors are logged and -1 is returned.
        On Error GoTo ExitFunction

        mfncChkRec = -1

        ' Incremented for every non-blank line, whatever its kind, so the expected record number
        ' keeps step with the file.
        mlngRecNoCnt = mlngRecNoCnt + 1

        ' The first field decides the record kind for the rest of the processing of this line,
        ' including mfncMain's second Select.
        mstrCurRecSyubetu = gfncGetItem(mstrLine, REC_SYUBETU, False)

        Select Case mstrCurRecSyubetu
            Case REC_SYUBETU_CTRL
                ' A new control record starts a new block, so the once-per-block error flags are
                ' cleared.
                mblnCtrlErrFlg = False
                mblnRecNoErrFlg = False
                mblnDataSbtErrFlg = False

                ' Before the new control record overwrites mCtrlRec, the previous block is closed:
                ' missing data records, missing end record and record count are checked against
                ' the old control record, so those rows carry its line and data type.
                If mfncChkDataRecFind() = -1 Then
                    Exit Function
                End If

                If mfncChkEndRecFind() = -1 Then
                    Exit Function
                End If

                If mfncChkRecCnt() = -1 Then
                    Exit Function
                End If

                ' Layout 1 has a welfare office number after the data type; layouts 2 and 3 do
                ' not, so their later fields sit one index earlier and strFukusiNo is left empty.
                If gintCheckFlg = 1 Then
                    With mCtrlRec
                        .strRecSyubetu = mstrCurRecSyubetu
                        .strRecNo = gfncGetItem(mstrLine, REC_NO, False)
                        .strVolNo = gfncGetItem(mstrLine, REC_NO + 1, False)
                        .strRecCnt = gfncGetItem(mstrLine, REC_NO + 2, False)
                        .strDataSbt = gfncGetItem(mstrLine, REC_NO + 3, False)
                        .strFukusiNo = gfncGetItem(mstrLine, REC_NO + 4, False)
                        .strShichosonNo = gfncGetItem(mstrLine, REC_NO + 5, False)
                        .strJigyoshoNo = gfncGetItem(mstrLine, REC_NO + 6, False)
                        .strTodoufukenNo = gfncGetItem(mstrLine, REC_NO + 7, False)
                        .strBaitaiKbn = gfncGetItem(mstrLine, REC_NO + 8, False)
                        .strSyoritaisyouYM = gfncGetItem(mstrLine, REC_NO + 9, False)
                        .strYobi = gfncGetItem(mstrLine, REC_NO + 10, False)
                        .blnFind = True
                        .lngLineCnt = mlngLineCnt
                        .strLine = mstrLine
                    End With

                ElseIf gintCheckFlg = 2 Or gintCheckFlg = 3 Then
                    With mCtrlRec
                        .strRecSyubetu = mstrCurRecSyubetu
                        .strRecNo = gfncGetItem(mstrLine, REC_NO, False)
                        .strVolNo = gfncGetItem(mstrLine, REC_NO + 1, False)
                        .strRecCnt = gfncGetItem(mstrLine, REC_NO + 2, False)
                        .strDataSbt = gfncGetItem(mstrLine, REC_NO + 3, False)
                        .strFukusiNo = ""
                        .strShichosonNo = gfncGetItem(mstrLine, REC_NO + 4, False)
                        .strJigyoshoNo = gfncGetItem(mstrLine, REC_NO + 5, False)
                        .strTodoufukenNo = gfncGetItem(mstrLine, REC_NO + 6, False)
                        .strBaitaiKbn = gfncGetItem(mstrLine, REC_NO + 7, False)
                        .strSyoritaisyouYM = gfncGetItem(mstrLine, REC_NO + 8, False)
                        .strYobi = gfncGetItem(mstrLine, REC_NO + 9, False)
                        .blnFind = True
                        .lngLineCnt = mlngLineCnt
                        .strLine = mstrLine
                    End With
                End If

                ' A new block starts with no data and no end record seen, which resets the data
                ' count used by mfncChkRecCnt.
                mDataRec = mDataRecInit
                mEndRec = mEndRecInit

                ' On a control record mfncChkRecNo sets the expected number to the control's own
                ' record number. Any failure flags the block and skips the field checks of this
                ' control record.
                Select Case mfncChkRecNo(mCtrlRec.strRecSyubetu, mCtrlRec.strRecNo)
                    Case -1
                        Exit Function
                    Case 1, 2, 3, 4
                        mblnRecNoErrFlg = True
                        '次レコードへ
                        mfncChkRec = 4
                        Exit Function
                End Select
            ' Records the data record and counts it for the declared record count before anything
            ' else, so even data records that fail later checks are counted.
            Case REC_SYUBETU_DATA
                With mDataRec
                    .strRecSyubetu = mstrCurRecSyubetu
                    .strRecNo = gfncGetItem(mstrLine, REC_NO, False)
                    .blnFind = True
                    .lngCnt = .lngCnt + 1
                End With

                ' Without a control record in the block, the missing-control error is reported
                ' once and each such data record is skipped.
                Select Case mfncChkCtrlRecFind()
                    Case -1
                        Exit Function
                    Case 1
                        '次レコードへ
                        mfncChkRec = 1
                        Exit Function
                End Select

                ' Once a record number in the block has failed, every further data record is
                ' reported with code 010 and skipped, since the sequence can no longer be
                ' followed.
                If mblnRecNoErrFlg Then
                    If Not mfncOutData(mlngLineCnt, mDataRec.strRecNo, RECNO_NAME, "010", mstrLine) Then
                        Exit Function
                    End If
                    '次レコードへ
                    mfncChkRec = 4
                    Exit Function
                End If

                ' The record number must equal the running count. Example: control record number 1
                ' sets the count to 1; the next line raises it to 2, so the first data record must
                ' be numbered 2.
                Select Case mfncChkRecNo(mDataRec.strRecSyubetu, mDataRec.strRecNo)
                    Case -1
                        Exit Function
                    Case 1, 2, 3, 4
                        mblnRecNoErrFlg = True
                        '次レコードへ
                        mfncChkRec = 4
                        Exit Function
                End Select
            ' The end record is marked found even when no control record exists, which keeps
            ' CheckSendFileStart from reporting a missing control record again at the end of the
            ' file.
            Case REC_SYUBETU_END
                With mEndRec
                    .strRecSyubetu = mstrCurRecSyubetu
                    .strRecNo = gfncGetItem(mstrLine, REC_NO, False)
                    .blnFind = True
                End With

                Select Case mfncChkCtrlRecFind()
                    Case -1
                        Exit Function
                    Case 1
                        '次レコードへ
                        mfncChkRec = 1
                        Exit Function
                End Select

                ' The block is closed here: at least one data record must exist and the declared
                ' count must match.
                If mfncChkDataRecFind() = -1 Then
                    Exit Function
                End If

                If mfncChkRecCnt() = -1 Then
                    Exit Function
                End If

                ' With a broken numbering, the end record is reported with code 010 and the block
                ' is cleared here, since mfncMain's reset is skipped on return value 4.
                If mblnRecNoErrFlg Then
                    If Not mfncOutData(mlngLineCnt, mEndRec.strRecNo, RECNO_NAME, "010", mstrLine) Then
                        Exit Function
                    End If
                    mCtrlRec = mCtrlRecInit
                    mDataRec = mDataRecInit
                    '次レコードへ
                    mfncChkRec = 4
                    Exit Function
                End If

                ' A numbering failure on the end record also clears the block, so the next lines
                ' start with no control record.
                Select Case mfncChkRecNo(mEndRec.strRecSyubetu, mEndRec.strRecNo)
                    Case -1
                        Exit Function
                    Case 1, 2, 3, 4
                        mblnRecNoErrFlg = True
                        mCtrlRec = mCtrlRecInit
                        mDataRec = mDataRecInit
                        '次レコードへ
                        mfncChkRec = 4
                        Exit Function
                End Select
            ' Lines of an unknown kind are reported as a missing control record when no control
            ' record is loaded; otherwise 5 lets mfncMain report the record kind.
            Case Else
                Select Case mfncChkCtrlRecFind()
                    Case -1
                        Exit Function
                    Case 1
                        '次レコードへ
                        mfncChkRec = 1
                        Exit Function
                End Select
                mfncChkRec = 5
                Exit Function
        End Select

        ' 0 sends the line on to the field checks in mfncMain.
        mfncChkRec = 0
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkRec", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : 制御レコードチェック
    '
    '  返り値    : True:正常終了　False:異常終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkCtrlRec() As Boolean
        ' Runtime errors are logged and False is returned.
        On Error GoTo ExitFunction

        Dim strErrNo As String
        Dim strErrItemName As String
        ' Item name used in error rows for the municipality field: layout 1 labels it as insurer
        ' number, layouts 2 and 3 as municipality number.
        Dim strNO As String = String.Empty

        ' Returns True once all checks have run, even if errors were reported; only a failed write
        ' or runtime error returns False.
        mfncChkCtrlRec = False

        If gintCheckFlg = 1 Then
            strNO = HKNNO_NAME
        ElseIf gintCheckFlg = 2 Or gintCheckFlg = 3 Then
            strNO = SHICHOSONNO_NAME
        End If

        'レコード長チェック
        If gintCheckFlg = 1 Then
            '国保連の場合、12項目必要
            If gfncGetCsvColCnt(mstrLine) <> 12 Then
                ' Layout 1 expects 12 columns, layouts 2 and 3 expect 11: record kind, record
                ' number and the fields read by mfncChkRec.
                If Not mfncOutData(mlngLineCnt, mCtrlRec.strRecNo, RECNO_NAME, "001", mstrLine) Then
                    ' A failed write to the error list stops the check with False; a reported
                    ' field error does not stop the remaining control-field checks.
                    Exit Function
                End If
            End If
        ElseIf gintCheckFlg = 2 Then
            'インターフェイスの場合、11項目必要
            If gfncGetCsvColCnt(mstrLine) <> 11 Then
                If Not mfncOutData(mlngLineCnt, mCtrlRec.strRecNo, RECNO_NAME, "001", mstrLine) Then
                    Exit Function
                End If
            End If
        ElseIf gintCheckFlg = 3 Then
            'インターフェイスの場合、11項目必要
            If gfncGetCsvColCnt(mstrLine) <> 11 Then
                If Not mfncOutData(mlngLineCnt, mCtrlRec.strRecNo, RECNO_NAME, "001", mstrLine) Then
                    Exit Function
                End If
            End If
        End If

        'ボリューム通番 必須チェック
        If mCtrlRec.strVolNo = "" Then
            '必須入力エラー
            If Not mfncOutData(mlngLineCnt, mCtrlRec.strVolNo, VOLNO_NAME, "002", mstrLine) Then
                Exit Function
            End If
        Else
            'ボリューム通番 桁数チェック
            If gfncLenB(mCtrlRec.strVolNo) > 3 Then
                '桁数エラー
                If Not mfncOutData(mlngLineCnt, mCtrlRec.strVolNo, VOLNO_NAME, "003", mstrLine) Then
                    Exit Function
                End If
            Else
                'ボリューム通番 属性チェック
                If gfncChkNum(mCtrlRec.strVolNo, "") = False Then
                    '属性エラー
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strVolNo, VOLNO_NAME, "004", mstrLine) Then
                        Exit Function
                    End If
                Else
                    'ボリューム通番 0（ゼロ）Ｃｈｋ
                    If Val(mCtrlRec.strVolNo) <> 0 Then
                        If Not mfncOutData(mlngLineCnt, mCtrlRec.strVolNo, VOLNO_NAME, "014", mstrLine) Then
                            Exit Function
                        End If
                    End If
                End If
            End If

        End If

        '予防給付提供機関自治体番号必須チェック
        If gintCheckFlg = 1 Then
            ' Layout 1 only: the welfare office number must be present, at most 2 bytes, numeric
            ' and zero.
            If mCtrlRec.strFukusiNo = "" Then
                '必須入力エラー
                If Not mfncOutData(mlngLineCnt, mCtrlRec.strFukusiNo, FUKUSINO_NAME, "002", mstrLine) Then
                    Exit Function
                End If
            Else
                '予防給付提供機関自治体番号桁数チェック
                If gfncLenB(mCtrlRec.strFukusiNo) > 2 Then
                    '桁数エラー
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strFukusiNo, FUKUSINO_NAME, "003", mstrLine) Then
                        Exit Function
                    End If
                Else
                    '予防給付提供機関自治体番号 属性チェック
                    If gfncChkNum(mCtrlRec.strFukusiNo, "") = False Then
                        '属性エラー
                        If Not mfncOutData(mlngLineCnt, mCtrlRec.strFukusiNo, FUKUSINO_NAME, "004", mstrLine) Then
                            Exit Function
                        End If
                    Else
                        '予防給付提供機関自治体番号 0（ゼロ）Ｃｈｋ
                        If Val(mCtrlRec.strFukusiNo) <> 0 Then
                            If Not mfncOutData(mlngLineCnt, mCtrlRec.strFukusiNo, FUKUSINO_NAME, "014", mstrLine) Then
                                Exit Function
                            End If
                        End If
                    End If
                End If
            End If
        End If

        '市町村番号必須チェック
        If mCtrlRec.strShichosonNo = "" Then
            '必須入力エラー
            If Not mfncOutData(mlngLineCnt, mCtrlRec.strShichosonNo, strNO, "002", mstrLine) Then
                Exit Function
            End If
        Else
            '市町村番号桁数チェック
            If gfncLenB(mCtrlRec.strShichosonNo) <> 6 Then
                If gstrUserID.StartsWith("A") OrElse gstrUserID.StartsWith("C") Then
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strShichosonNo, strNO, "003", mstrLine) Then
                        Exit Function
                    End If
                Else
                    If gfncLenB(mCtrlRec.strShichosonNo) > 6 Then
                        If Not mfncOutData(mlngLineCnt, mCtrlRec.strShichosonNo, strNO, "003", mstrLine) Then
                            Exit Function
                        End If
                    End If
                End If
            Else
                '市町村番号属性チェック
                If gfncChkNum(mCtrlRec.strShichosonNo, "") = False Then
                    '属性エラー
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strShichosonNo, strNO, "004", mstrLine) Then
                        Exit Function
                    End If
                Else

                    If gstrUserID.StartsWith("A") OrElse gstrUserID.StartsWith("C") Then
                        ' For "A" or "C" users the value must equal the six characters starting at
                        ' index 5 of the user ID.
                        If mCtrlRec.strShichosonNo <> gstrUserID.Substring(5, 6) Then
                            If Not mfncOutData(mlngLineCnt, mCtrlRec.strShichosonNo, strNO, "014", mstrLine) Then
                                Exit Function
                            End If
                        End If
                    Else
                        '市町村番号 0（ゼロ）Ｃｈｋ
                        If Val(mCtrlRec.strShichosonNo) <> 0 Then
                            If Not mfncOutData(mlngLineCnt, mCtrlRec.strShichosonNo, strNO, "014", mstrLine) Then
                                Exit Function
                            End If
                        End If
                    End If
                End If
            End If
        End If

        '事業所番号桁数チェック
        If gfncLenB(mCtrlRec.strJigyoshoNo) > 10 Then
            '桁数エラー
            If Not mfncOutData(mlngLineCnt, mCtrlRec.strJigyoshoNo, JIGYOSYONO_NAME, "003", mstrLine) Then
                Exit Function
            End If
        Else
            '事業所番号属性チェック
            If mCtrlRec.strJigyoshoNo.Trim <> "" Then
                If gfncChkAnk(mCtrlRec.strJigyoshoNo) = False Then
                    '属性エラー
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strJigyoshoNo, JIGYOSYONO_NAME, "004", mstrLine) Then
                        Exit Function
                    End If
                Else
                    '事業所番号 0（ゼロ）Ｃｈｋ
                    If gfncChkNum(mCtrlRec.strJigyoshoNo, "") = False OrElse Val(mCtrlRec.strJigyoshoNo) <> 0 Then
                        If Not mfncOutData(mlngLineCnt, mCtrlRec.strJigyoshoNo, JIGYOSYONO_NAME, "014", mstrLine) Then
                            Exit Function
                        End If
                    End If
                End If

            End If
        End If

        '都道府県番号必須チェック
        If mCtrlRec.strTodoufukenNo = "" Then
            '必須入力エラー
            If Not mfncOutData(mlngLineCnt, mCtrlRec.strTodoufukenNo, TODOUFUKENNO_NAME, "002", mstrLine) Then
                Exit Function
            End If
        Else
            '都道府県番号桁数チェック
            If gfncLenB(mCtrlRec.strTodoufukenNo) <> 2 Then
                If gstrUserID.StartsWith("B") Then
                    '桁数エラー
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strTodoufukenNo, TODOUFUKENNO_NAME, "003", mstrLine) Then
                        Exit Function
                    End If
                Else
                    If gfncLenB(mCtrlRec.strTodoufukenNo) > 2 Then
                        If Not mfncOutData(mlngLineCnt, mCtrlRec.strTodoufukenNo, TODOUFUKENNO_NAME, "003", mstrLine) Then
                            Exit Function
                        End If
                    End If
                End If

            Else
                '都道府県番号属性チェック
                If gfncChkNum(mCtrlRec.strTodoufukenNo, "") = False Then
                    '属性エラー
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strTodoufukenNo, TODOUFUKENNO_NAME, "004", mstrLine) Then
                        Exit Function
                    End If
                Else
                    If gstrUserID.StartsWith("B") Then
                        ' For "B" users the prefecture number must equal the two characters
                        ' starting at index 9 of the user ID; other users must supply zeros.
                        If mCtrlRec.strTodoufukenNo <> gstrUserID.Substring(9, 2) Then
                            If Not mfncOutData(mlngLineCnt, mCtrlRec.strTodoufukenNo, TODOUFUKENNO_NAME, "014", mstrLine) Then
                                Exit Function
                            End If
                        End If
                    Else
                        '都道府県番号 0（ゼロ）Ｃｈｋ
                        If Val(mCtrlRec.strTodoufukenNo) <> 0 Then
                            If Not mfncOutData(mlngLineCnt, mCtrlRec.strTodoufukenNo, TODOUFUKENNO_NAME, "014", mstrLine) Then
                                Exit Function
                            End If
                        End If
                    End If

                End If
            End If

        End If

        '媒体区分必須チェック
        If mCtrlRec.strBaitaiKbn = "" Then
            '必須入力エラー
            If Not mfncOutData(mlngLineCnt, mCtrlRec.strBaitaiKbn, BAITAIKBN_NAME, "002", mstrLine) Then
                Exit Function
            End If
        Else
            '媒体区分桁数チェック
            If gfncLenB(mCtrlRec.strBaitaiKbn) <> 1 Then
                '桁数エラー
                If Not mfncOutData(mlngLineCnt, mCtrlRec.strBaitaiKbn, BAITAIKBN_NAME, "003", mstrLine) Then
                    Exit Function
                End If
            Else
                '媒体区分属性チェック
                If gintCheckFlg = 1 AndAlso gfncChkNum(mCtrlRec.strBaitaiKbn, "") = False Then
                    '属性エラー
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strBaitaiKbn, BAITAIKBN_NAME, "004", mstrLine) Then
                        Exit Function
                    End If
                ElseIf (gintCheckFlg = 2 OrElse gintCheckFlg = 3) AndAlso gfncChkAnk(mCtrlRec.strBaitaiKbn) = False Then
                    '属性エラー
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strBaitaiKbn, BAITAIKBN_NAME, "004", mstrLine) Then
                        Exit Function
                    End If
                Else
                    ' The medium division must be exactly one byte, numeric for layout 1 and
                    ' alphanumeric for layouts 2 and 3, and equal to "1".
                    If mCtrlRec.strBaitaiKbn <> "1" Then
                        '固定値外エラー
                        If Not mfncOutData(mlngLineCnt, mCtrlRec.strBaitaiKbn, BAITAIKBN_NAME, "014", mstrLine) Then
                            Exit Function
                        End If
                    End If
                End If
            End If
        End If

        '処理対象年月必須チェック
        If mCtrlRec.strSyoritaisyouYM = "" Then
            '必須入力エラー
            If Not mfncOutData(mlngLineCnt, mCtrlRec.strSyoritaisyouYM, SYORITAISYOUYM_NAME, "002", mstrLine) Then
                Exit Function
            End If
        Else
            '処理対象年月桁数チェック
            If gfncLenB(mCtrlRec.strSyoritaisyouYM) <> 6 Then
                '桁数エラー
                If Not mfncOutData(mlngLineCnt, mCtrlRec.strSyoritaisyouYM, SYORITAISYOUYM_NAME, "003", mstrLine) Then
                    Exit Function
                End If
            Else
                '処理対象年月日付チェック
                If gfncChkDate(mCtrlRec.strSyoritaisyouYM) = False Then
                    '日付チェックエラー
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strSyoritaisyouYM, SYORITAISYOUYM_NAME, "015", mstrLine) Then
                        ' The processing year-month must be exactly 6 bytes and pass gfncChkDate.
                        Exit Function
                    End If
                End If
            End If
        End If

        ' Layout 1 only: the last column holds a file management number that must be present, at
        ' most 6 bytes and numeric.
        If gintCheckFlg = 1 Then
            'ファイル作成用管理番号必須チェック
            If mCtrlRec.strYobi = "" Then
                '必須入力エラー
                If Not mfncOutData(mlngLineCnt, mCtrlRec.strYobi, FLKNRINO_NAME, "002", mstrLine) Then
                    Exit Function
                End If
            Else
                'ファイル作成用管理番号桁数チェック
                If gfncLenB(mCtrlRec.strYobi) > 6 Then
                    '桁数エラー
                    If Not mfncOutData(mlngLineCnt, mCtrlRec.strYobi, FLKNRINO_NAME, "003", mstrLine) Then
                        Exit Function
                    End If
                Else
                    'ファイル作成用管理番号属性チェック
                    If Not gfncChkNum(mCtrlRec.strYobi, "") Then
                        '属性エラー
                        If Not mfncOutData(mlngLineCnt, mCtrlRec.strYobi, FLKNRINO_NAME, "004", mstrLine) Then
                            Exit Function
                        End If
                    End If
                End If

            End If
        End If

        ' Whether errors were found is seen through mblnOutDataFlg, not through this result.
        mfncChkCtrlRec = True
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkCtrlRec", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : データレコードチェック
    '
    '  返り値    : True:正常終了　False:異常終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkDataRec() As Boolean
        ' Runtime errors, for example a failed conversion of a table position, are logged and
        ' return False.
        On Error GoTo ExitFunction

        Dim intRC As Integer
        Dim strKoukanNo As String
        Dim strKjnDate As String
        Dim strRecSbt As String
        Dim strRecSbtPos As String
        Dim intRowCnt As Integer
        Dim i As Integer
        Dim j As Integer
        Dim intColCnt As Integer
        Dim drRow As DataRow

        ' False is kept for failures only; every path that just reports an error returns True so
        ' the file scan continues.
        mfncChkDataRec = False

        '交換情報識別番号必須チェック
        strKoukanNo = gfncGetItem(mstrLine, KOUKAN_NO, False)

        ' Without an exchange identifier no rules can be chosen, so the record gets one
        ' required-field error and no item checks.
        If strKoukanNo = "" Then
            '必須入力エラー
            If Not mfncOutData(mlngLineCnt, strKoukanNo, KOUKANNO_NAME, "002", mstrLine) Then
                Exit Function
            End If
            mfncChkDataRec = True
            Exit Function
        End If

        '交換情報識別対応テーブル
        intRC = mfncGetKSKBTNO(strKoukanNo, mKSkbtNo)
        ' mfncGetKSKBTNO returns 0 on a match, 1 when the identifier is unknown (code 014, no item
        ' checks) and -1 on a database failure.
        If intRC = -1 Then
            Exit Function
        ElseIf intRC = 1 Then
            If Not mfncOutData(mlngLineCnt, strKoukanNo, KOUKANNO_NAME, "014", mstrLine) Then
                Exit Function
            End If
            mfncChkDataRec = True
            Exit Function
        End If

        ' A data type that differs from the control record's is reported but does not stop the
        ' item checks.
        If mKSkbtNo.strDataSbt <> mCtrlRec.strDataSbt Then
            If Not mfncOutData(mlngLineCnt, strKoukanNo, KOUKANNO_NAME, "012", mstrLine) Then
                Exit Function
            End If
        End If

        'レコード種別位置
        If mKSkbtNo.strRecSbtPos = "" Then
            ' Identifiers without a record-kind position use the fixed kind "00" for the rule
            ' lookup.
            strRecSbt = "00"
        Else
            ' The record kind is read from the line at the table position. Example: position 3
            ' reads field index 4.
            strRecSbt = gfncGetItem(mstrLine, CType(mKSkbtNo.strRecSbtPos, Integer) + KOUKAN_NO - 1, False)

            ' An empty, longer than 2 bytes or non-numeric record kind is reported with code 006
            ' and the record gets no item checks.
            If strRecSbt = "" Then
                '必須入力エラー
                If Not mfncOutData(mlngLineCnt, strRecSbt, RECSBT_NAME, "006", mstrLine) Then
                    Exit Function
                End If
                mfncChkDataRec = True
                Exit Function
            End If

            If gfncLenB(strRecSbt) > 2 Then
                '桁数エラー
                If Not mfncOutData(mlngLineCnt, strRecSbt, RECSBT_NAME, "006", mstrLine) Then
                    Exit Function
                End If
                mfncChkDataRec = True
                Exit Function
            End If

            If gfncChkNum(strRecSbt, "") = False Then
                '属性エラー
                If Not mfncOutData(mlngLineCnt, strRecSbt, RECSBT_NAME, "006", mstrLine) Then
                    Exit Function
                End If
                mfncChkDataRec = True
                Exit Function
            End If

            ' The record kind must be a valid 1-based entry of the date-position list; a non-empty
            ' list that counts as zero is treated as one entry.
            intColCnt = gfncGetCsvColCnt(mKSkbtNo.strKjnDatePos)
            If mKSkbtNo.strKjnDatePos <> "" And intColCnt = 0 Then
                intColCnt = 1
            End If

            ' Example: with three entries in the list, record kind "02" passes and "04" is
            ' reported with code 006.
            If CType(strRecSbt, Integer) < 1 Or CType(strRecSbt, Integer) > intColCnt Then
                If Not mfncOutData(mlngLineCnt, strRecSbt, RECSBT_NAME, "006", mstrLine) Then
                    Exit Function
                End If
                mfncChkDataRec = True
                Exit Function
            End If

        End If

        '基準日取得
        If mKSkbtNo.strKjnDatePos = "" Then
            ' With no date position the reference date is 99999999, which selects the newest rule
            ' set.
            strKjnDate = "99999999"
        Else
            If strRecSbt = "00" Then
                ' Kind "00" has a single date position, so the whole setting is the position;
                ' other kinds take the entry kind - 1 from the list.
                strKjnDate = mKSkbtNo.strKjnDatePos
            Else
                strKjnDate = gfncGetItem(mKSkbtNo.strKjnDatePos, CType(strRecSbt, Integer) - 1, False)
            End If

            If strKjnDate = "" Then
                strKjnDate = "99999999"
            Else
                ' The reference date is the first of the month of the date field: an eight-digit
                ' value keeps its first six characters and gets day "01". If gfncChkDate rejects
                ' the result, 99999999 is used instead.
                strKjnDate = gfncGetItem(mstrLine, CType(strKjnDate, Integer) + KOUKAN_NO - 1, False)
                strKjnDate = Left(strKjnDate, 6) & "01"
                If gfncChkDate(strKjnDate) = False Then
                    strKjnDate = "99999999"
                End If
            End If
        End If

        'チェック内容制御テーブル取得
        intRC = mfncSelectCHECK(strKoukanNo, strRecSbt, strKjnDate)
        ' A database failure stops with False.
        If intRC = -1 Then
            Exit Function
        ElseIf intRC = 1 And strKjnDate <> "99999999" Then
            ' When no rule set covers the reference date, the newest set is tried with 99999999,
            ' so records dated before the first rule set are still checked.
            strKjnDate = "99999999"
            intRC = mfncSelectCHECK(strKoukanNo, strRecSbt, strKjnDate)
            If intRC = -1 Then
                Exit Function
            End If
        End If

        ' Still no rules: the line is logged, and when the record kind was read from the line it
        ' is reported as an invalid code, since that value chose nothing.
        If intRC = 1 Then
            Call gsubOutLog("I", "mfncChkDataRec", "チェック内容レコードが存在しません（Line=" & mlngLineCnt & ": Data=" & mstrLine & "）", False)
            If Trim(mKSkbtNo.strRecSbtPos) <> "" Then
                If Not mfncOutData(mlngLineCnt, strRecSbt, RECSBT_NAME, "006", mstrLine) Then
                    Exit Function
                End If
            End If
            mfncChkDataRec = True
            Exit Function
        End If

        ' Copies each rule row of mdbsRs, already ordered by item position, into mCheckDummy.
        ' ReDim Preserve only grows the array, so entries from a longer earlier record may remain
        ' past intRowCnt; the loop below never reads them.
        intRowCnt = 0
        For Each drRow In mdbsRs.Rows
            ReDim Preserve mCheckDummy(intRowCnt)
            If mfncGetCHECK_Next(mCheckDummy(intRowCnt), drRow) = False Then
                Exit Function
            End If
            intRowCnt = intRowCnt + 1
        Next

        ' mdbsRs is shared with mfncSelectCHECK, so it is closed only after all rows have been
        ' copied.
        Call gsubCloseRs(mdbsRs)


        ' A data line must have three more columns than there are rule rows. Example: 40 rule rows
        ' need 43 columns. A mismatch is reported but each item is still checked.
        If intRowCnt + 3 <> gfncGetCsvColCnt(mstrLine) Then
            If Not mfncOutData(mlngLineCnt, mDataRec.strRecNo, RECNO_NAME, "001", mstrLine) Then
                Exit Function
            End If
        End If

        ' Each rule row is placed in mCheck, which mfncChkDataRecItem reads.
        For i = 0 To intRowCnt - 1
            mCheck = mCheckDummy(i)
            ' Only -1 stops; a result of 1 means one error row was added for this item, and the
            ' other items are still checked, so one line may list several items.
            If mfncChkDataRecItem(strKjnDate) = -1 Then
                Exit Function
            End If
        Next i

        mfncChkDataRec = True
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkDataRec", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : チェック内容レコードチェック
    '
    '  返り値    : 0:チェックOK 1:チェックNG -1:エラー終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkDataRecItem(pstrKjnDate As String) As Integer
        ' Runtime errors are logged and -1 is returned.
        On Error GoTo ExitFunction

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim strData As String
        Dim strSvcData As String
        Dim strWkData1 As String
        Dim strWkData2 As String
        Dim strWkData3 As String
        Dim blnFind As Boolean
        Dim intColCnt As Integer
        Dim blnChk As Boolean
        Dim intRC As Integer

        Dim l As Integer
        Dim intCol1 As Integer
        Dim strData1 As String
        Dim strData2 As String
        Dim strData3 As String
        Dim intColCnt1 As Integer
        Dim intCol2 As Integer
        Dim blnChk1 As Boolean
        Dim intCol3 As Integer

        ' Returns 0 when the item passes, 1 after reporting its first failing rule (later rules
        ' are skipped) and -1 on failure.
        mfncChkDataRecItem = -1

        'データ取得
        strData = gfncGetItem(mstrLine, CType(mCheck.strItemPos, Integer) + KOUKAN_NO - 1, False)
        ' strSvcData is the value the checks use and strData the value printed in error rows; they
        ' differ only when a zero is treated as empty below.
        strSvcData = strData

        'ゼロNullフラグ
        If mCheck.strZeroNullFlg = "1" And IsNumeric(strData) Then
            ' With the zero-null flag set on a numeric value, a zero counts as not entered, except
            ' when no maximum length is set, the value is longer than the maximum, equals the
            ' exception value or has spaces around it.
            blnChk = True

            If mCheck.strKetaChkMax = "" Then
                blnChk = False
            Else
                If gfncLenB(strData) > CType(mCheck.strKetaChkMax, Double) Then
                    blnChk = False
                Else
                    If strData = mCheck.strZeroNullReigai Then
                        blnChk = False
                    Else
                        If gfncLenB(strData) <> gfncLenB(Trim(strData)) Then
                            blnChk = False
                        End If
                    End If
                End If
            End If
            If blnChk = True Then
                If CType(strData, Double) = 0 Then
                    ' Example: "000" with maximum length 3 becomes empty, so a required item fails
                    ' with code 002 and the later checks, which all need a value, are skipped.
                    strSvcData = ""
                End If
            End If
        End If

        '必須チェック（１）
        Select Case mCheck.strHissuChk
            ' Kind "1": the item must have a value after the zero-null step.
            Case "1"
                '必須入力チェック
                If strSvcData = "" Then
                    If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "002", mstrLine) Then
                        Exit Function
                    End If
                    mfncChkDataRecItem = 1
                    Exit Function
                End If

            ' Kinds 2 to 5 depend on the case field at CaseChkPos. When it matches an entry of
            ' CaseChkCD, kinds 2, 3 and 5 need a value and kind 4 accepts anything. When nothing
            ' matches, kinds 3 and 4 forbid a value, kind 5 checks CaseChkCDReigai, and kind 2
            ' accepts anything.
            Case "2", "3", "4", "5"
                'ケースチェック
                blnFind = False
                strWkData1 = gfncGetItem(mstrLine, CType(mCheck.strCaseChkPos, Integer) + KOUKAN_NO - 1, False)
                intColCnt = gfncGetCsvColCnt(mCheck.strCaseChkCD)
                ' A list that counts as zero is treated as a single entry, so a code setting
                ' without commas is still compared.
                If intColCnt = 0 Then intColCnt = 1

                For i = 1 To intColCnt
                    If strWkData1 = gfncGetItem(mCheck.strCaseChkCD, i - 1, False) Then
                        If mCheck.strHissuChk <> "4" And strSvcData = "" Then
                            If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "002", mstrLine) Then
                                Exit Function
                            End If
                            mfncChkDataRecItem = 1
                            Exit Function
                        End If
                        blnFind = True
                        Exit For
                    End If
                Next i

                'チェック内容テーブルにcaseに該当するものがないとき
                If blnFind = False And mCheck.strHissuChk <> "2" And mCheck.strHissuChk <> "5" And strSvcData <> "" Then
                    ' Kind 3 still allows a plain "0" for a NUM item without the zero-null flag
                    ' when the case does not match, since that zero was not cleared above.
                    If Not (mCheck.strHissuChk = "3" And mCheck.strZokuseiChk = "NUM" And mCheck.strZeroNullFlg = "" And strSvcData = "0") Then
                        If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "014", mstrLine) Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
                End If

                'ケースチェック（条件を満たさない場合エラー)
                If blnFind = False And mCheck.strHissuChk = "5" And mCheck.strCaseChkCDReigai <> "" And strSvcData <> "" Then
                    ' Kind 5 with an exception list: when the case field is in neither list and
                    ' the item has a value, the value is reported as not allowed.
                    intColCnt = gfncGetCsvColCnt(mCheck.strCaseChkCDReigai)
                    If intColCnt = 0 Then intColCnt = 1

                    For i = 1 To intColCnt
                        If strWkData1 = gfncGetItem(mCheck.strCaseChkCDReigai, i - 1, False) Then
                            blnFind = True
                            Exit For
                        End If
                    Next i
                    If blnFind = False Then
                        '例外値リストにケース番号を満たすものがなければエラー
                        If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "014", mstrLine) Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
                End If

            Case "9"
                ' Kind "9": the item must stay empty.
                If strSvcData <> "" Then
                    If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "014", mstrLine) Then
                        Exit Function
                    End If
                    mfncChkDataRecItem = 1
                    Exit Function
                End If

        End Select

        '必須チェック（２）の拡張（　　　<必須チェック条件2>　　　）
        '必須チェック２の条件が設定されている場合
        If mCheck.strHissuChk2 <> "" Then
            '規定数（個人登録時に必ず必要な）のループ
            intColCnt = gfncGetCsvColCnt(mCheck.strHissuChk2)
            '１件ループ：　コンマ数がない場合は１になるように
            If intColCnt = 0 Then intColCnt = 1
            ' Each entry of HissuChk2 is one condition group. Only entries "1", "2" and "3" are
            ' checked; any other entry is skipped.
            For l = 1 To intColCnt
                '「１」、「２」、「３」はチェック　「０４」、「９０」はそのまま＝チェックしない
                If gfncGetItem(mCheck.strHissuChk2, l - 1, False) = "1" Or gfncGetItem(mCheck.strHissuChk2, l - 1, False) = "2" Or gfncGetItem(mCheck.strHissuChk2, l - 1, False) = "3" Then
                    ' gfncGetStr takes group l from the position, code and sign settings; each
                    ' group is again a comma list with one entry per sub-condition.
                    strWkData1 = gfncGetStr(mCheck.strCaseChk2Pos, l)
                    strWkData2 = gfncGetStr(mCheck.strCaseChk2CD, l)
                    strWkData3 = gfncGetStr(mCheck.strCaseChk2Fugo, l)

                    ' A group holds only if all its sub-conditions hold; the first one that fails
                    ' ends the loop.
                    blnFind = True
                    intColCnt1 = gfncGetCsvColCnt(strWkData1)
                    If intColCnt1 = 0 Then intColCnt1 = 1
                    '必須チェック（２）の条件判定
                    For intCol1 = 1 To intColCnt1
                        ' Sign "1" requires the field at that position to equal the code; any
                        ' other sign requires it to differ.
                        strData1 = gfncGetItem(mstrLine, CType(gfncGetItem(strWkData1, intCol1 - 1, False), Integer) + KOUKAN_NO - 1, False)
                        '必須チェック（２）小項目のチェック　符号＝１の場合
                        If gfncGetItem(strWkData3, intCol1 - 1, False) = "1" Then

                            If strData1 <> gfncGetItem(strWkData2, intCol1 - 1, False) Then
                                blnFind = False
                                Exit For
                            End If
                            '必須チェック（２）小項目のチェック　それ以外の場合
                        Else
                            If strData1 = gfncGetItem(strWkData2, intCol1 - 1, False) Then
                                blnFind = False
                                Exit For
                            End If
                        End If
                    Next intCol1

                    '条件を満たしている場合
                    If blnFind = True Then
                        ' When the group holds, entries "1" and "2" require a value and entry "3"
                        ' forbids one.
                        Select Case gfncGetItem(mCheck.strHissuChk2, l - 1, False)
                            Case "1", "2"
                                '必須項目の入力チェック
                                If strSvcData = "" Then
                                    If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "002", mstrLine) Then
                                        Exit Function
                                    End If
                                    mfncChkDataRecItem = 1
                                    Exit Function
                                End If
                            ' Any other entry that reaches here can only be "3", because the outer
                            ' test admits just 1, 2 and 3.
                            Case Else
                                '入力されている場合エラー
                                If strSvcData <> "" Then
                                    If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "014", mstrLine) Then
                                        Exit Function
                                    End If
                                    mfncChkDataRecItem = 1
                                    Exit Function
                                End If
                        End Select
                        '条件を満たしていない場合
                    Else
                        '必須チェック（２）２の場合
                        If gfncGetItem(mCheck.strHissuChk2, l - 1, False) = "2" And strSvcData <> "" Then
                            If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "014", mstrLine) Then
                                Exit Function
                            End If
                            mfncChkDataRecItem = 1
                            Exit Function
                        End If
                    End If
                End If
            Next l
        End If

        ' Length is measured in bytes by gfncLenB and checked only when both bounds are set.
        ' Example: bounds 1 to 5 reject a six-byte value with code 003.
        If strSvcData <> "" And mCheck.strKetaChkMin <> "" And mCheck.strKetaChkMax <> "" Then
            If gfncLenB(strSvcData) < CType(mCheck.strKetaChkMin, Integer) Or gfncLenB(strSvcData) > CType(mCheck.strKetaChkMax, Integer) Then
                'データ桁数外の場合
                If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "003", mstrLine) Then
                    Exit Function
                End If
                mfncChkDataRecItem = 1
                Exit Function
            End If
        End If

        ' Attribute checks run only on non-empty values; an empty optional item passes.
        If strSvcData <> "" Then
            Select Case mCheck.strZokuseiChk
                ' gfncChkNum also gets the minus flag of the rule.
                Case "NUM"
                    'データ属性チェック（数字）
                    If gfncChkNum(strSvcData, mCheck.strMinusFlg) = False Then
                        'データ属性外の場合
                        If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "004", mstrLine) Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
                Case "ANK"
                    'データ属性チェック（英数）
                    If gfncChkAnk(strSvcData) = False Then
                        'データ属性外の場合
                        If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "004", mstrLine) Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
                Case "KNJ"
                    'データ属性チェック（漢字）
                    If gfncChkKnj(strSvcData) = False Then
                        'データ属性外の場合
                        If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "004", mstrLine) Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
            End Select

        End If

        'データ範囲チェック
        If strSvcData <> "" And mCheck.strHaniChkMin <> "" And mCheck.strHaniChkMax <> "" Then
            ' A value that is not numeric under gfncChkNum with an empty minus flag fails the
            ' range check.
            If Not gfncChkNum(strSvcData, "") Then
                'データ範囲が数字以外の場合はエラー
                blnChk = False
            Else
                ' Bounds are compared as numbers. Example: range 1 to 99 rejects 100 unless
                ' HaniChkReigai is 100.
                If CType(strSvcData, Double) < CType(mCheck.strHaniChkMin, Double) Or CType(strSvcData, Double) > CType(mCheck.strHaniChkMax, Double) Then
                    'データ範囲外の場合
                    blnChk = False
                    If mCheck.strHaniChkReigai <> "" Then
                        If CType(strSvcData, Double) = CType(mCheck.strHaniChkReigai, Double) Then
                            blnChk = True
                        End If
                    End If
                Else
                    blnChk = True
                End If
            End If

            If blnChk = False Then
                'データ範囲外の場合
                If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "005", mstrLine) Then
                    Exit Function
                End If
                mfncChkDataRecItem = 1
                Exit Function
            End If
        End If

        'コードチェック
        If strSvcData <> "" And mCheck.strCdChk <> "" Then
            ' The value must match one entry of the comma list exactly.
            blnChk = False
            intColCnt = gfncGetCsvColCnt(mCheck.strCdChk)
            If intColCnt = 0 Then intColCnt = 1

            For i = 1 To intColCnt
                If strSvcData = gfncGetItem(mCheck.strCdChk, i - 1, False) Then
                    blnChk = True
                    Exit For
                End If
            Next i

            If blnChk = False Then
                'コード表内でない場合
                If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "006", mstrLine) Then
                    Exit Function
                End If
                mfncChkDataRecItem = 1
                Exit Function
            End If
        End If

        '日付チェック
        If strSvcData <> "" And mCheck.strDateChk <> "" Then
            Select Case mCheck.strDateChk
                ' "1" validates the first six characters through gfncChkDate; "2" passes the whole
                ' value.
                Case "1"
                    If gfncChkDate(Left(strSvcData, 6)) = False Then
                        '日付外の場合
                        If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "015", mstrLine) Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
                Case "2"
                    If gfncChkDate(strSvcData) = False Then
                        '日付外の場合
                        If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "015", mstrLine) Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
            End Select
        End If

        '比較チェック
        If strSvcData <> "" And mCheck.strCompareChk <> "" Then
            ' The value must not be below any field listed in CompareChk, and an empty compared
            ' field counts as 0. Example: value 500 against a field holding 600 is listed.
            ' Val reads a non-numeric value as 0; that field's own attribute check reports it.
            intColCnt = gfncGetCsvColCnt(mCheck.strCompareChk)
            ' Each listed position is compared in turn and the first field the value falls below
            ' is reported with code 016.
            If intColCnt = 0 Then intColCnt = 1

            For l = 1 To intColCnt
                ' Positions are converted like the others: position p reads field index p +
                ' KOUKAN_NO - 1.
                intCol1 = CType(gfncGetItem(mCheck.strCompareChk, l - 1, False), Integer)
                strData2 = gfncGetItem(mstrLine, intCol1 + KOUKAN_NO - 1, False)
                If strSvcData = String.Empty Or strSvcData = Nothing Then
                    strSvcData = "0"
                End If

                If strData2 = String.Empty Or strData2 = Nothing Then
                    strData2 = "0"
                End If

                If Val(strSvcData) < Val(strData2) Then
                    If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "016", mstrLine) Then
                        Exit Function
                    End If
                    mfncChkDataRecItem = 1
                    Exit Function
                End If

            Next l
        End If

        '決定サービスコードチェック
        If strSvcData <> "" And mCheck.strKetsvccdChk <> "" Then
            ' Kinds "1" and "2" both query D0050_KETSVCCD with the kind as KBN and the record's
            ' reference date; other values do nothing.
            Select Case mCheck.strKetsvccdChk
                Case "1"
                    intRC = mfncChkKetsvccd(mCheck.strKetsvccdChk, strSvcData, pstrKjnDate)
                    If intRC = -1 Then
                        Exit Function
                    ElseIf intRC = 1 Then
                        If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "006", mstrLine) Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
                Case "2"
                    intRC = mfncChkKetsvccd(mCheck.strKetsvccdChk, strSvcData, pstrKjnDate)
                    If intRC = -1 Then
                        Exit Function
                    ElseIf intRC = 1 Then
                        If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "006", mstrLine) Then
                            Exit Function
                        End If
                        mfncChkDataRecItem = 1
                        Exit Function
                    End If
            End Select
        End If

        '給付額分割区分と給付額の値チェック
        If strSvcData <> "" And mCheck.strRFTNGakuChk <> "" Then
            ' The division field is read from the position set in the rule; mfncChkRFtnGaku
            ' decides whether this item must be zero for that division.
            strWkData1 = gfncGetItem(mstrLine, CType(mCheck.strRFTNGakuChk, Integer) + KOUKAN_NO - 1, False)
            intRC = mfncChkRFtnGaku(strWkData1, CType(strSvcData, Integer))
            If intRC = -1 Then
                Exit Function
            ElseIf intRC = 1 Then
                If Not mfncOutData(mlngLineCnt, strData, Trim(mCheck.strItemNm), "005", mstrLine) Then
                    Exit Function
                End If
                mfncChkDataRecItem = 1
                Exit Function
            End If
        End If

        ' Reaching here means every configured check for the item passed.
        mfncChkDataRecItem = 0
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkDataRecItem", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : エンドレコードチェック
    '
    '  返り値    : True:正常終了　False:異常終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkEndRec() As Boolean
        On Error GoTo ExitFunction

        ' Returns True whether or not an error was reported; only failures give False.
        mfncChkEndRec = False

        'レコード長チェック
        If gfncGetCsvColCnt(mstrLine) <> 2 Then
            ' An end record must have exactly 2 columns, record kind and record number.
            If Not mfncOutData(mlngLineCnt, mEndRec.strRecNo, RECNO_NAME, "001", mstrLine) Then
                Exit Function
            End If
        End If

        mfncChkEndRec = True
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkEndRec", Err.Description, "")
    End Function

    ' -------------------------------------------------------------------------------
    '  機能      : エラーリストデータ作成処理
    '
    '  返り値    : True:正常終了　False:異常終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncOutData(ByRef plngErrLineNo As Long, ByRef pstrErrItem As String, ByRef pstrErrItemName As String, _
                    ByRef pstrErrCode As String, ByRef pstrErrData As String, Optional ByRef pintRecType As Integer = 1) As Boolean

        ' Runtime errors are logged and False is returned, which makes the callers stop.
        On Error GoTo ExitFunction


        Dim strLine As String
        Dim strHenshu As String
        Dim strWork As String
        Dim strErrName As String
        Dim intLineCnt_ChkData As Long
        Dim intLineCnt As Long
        Dim drd0060 As DataRow
        Dim idx As Long
        Dim lngCnt As Long

        ' The first call of a run sets up the buffer table, opens the list file and builds the
        ' first header; mblnOutDataFlg keeps this from happening twice.
        If mblnOutDataFlg = False Then
            mblnOutDataFlg = True
            mListData = New DataTable
            Dim ErrLine As DataColumn = New DataColumn()
            With ErrLine
                .DataType = Type.GetType("System.Int64")
                .AutoIncrement = False
                .ColumnName = "ErrLine"
                .ReadOnly = False
            End With
            mListData.Columns.Add(ErrLine)

            Dim ListData As DataColumn = New DataColumn()
            With ListData
                .DataType = Type.GetType("System.String")
                .AutoIncrement = False
                .ColumnName = "ListData"
                .ReadOnly = False
            End With
            mListData.Columns.Add(ListData)

            mintPageCnt = 0
            ' The buffer starts in the data type of the current control record, so the first
            ' write-out happens when the data type changes or at the end of the run.
            mstrDataSbtBak = mCtrlRec.strDataSbt
            mintDataFileNo = FreeFile()
            ' OpenMode.Output replaces any existing list file; LockWrite keeps other writers out
            ' while it is open.
            FileOpen(mintDataFileNo, mstrPath_ErrListFile, OpenMode.Output, OpenAccess.Write, OpenShare.LockWrite)

            strLine = ""
            ' The "M" line names the list, the checked file and the list file.
            strLine = gfncEditItemStr(Trim("M")) & ","
            strLine = strLine & LISTNAME & ","
            strLine = strLine & gfncEditItemStr(Trim(mstrPath_ChkFile)) & ","
            strLine = strLine & gfncEditItemStr(Trim(mstrPath_ErrListFile))
            PrintLine(mintDataFileNo, strLine)

            ' The header has the "H1" tag, data type code and name, file name and today's date;
            ' the page number is added when it is printed.
            mstrHeader = ""
            mstrHeader = gfncEditItemStr(Trim("H1")) & ","
            If Trim(mCtrlRec.strDataSbt) = "" Then
                mstrHeader = mstrHeader & gfncEditItemStr("") & ","
            Else
                mstrHeader = mstrHeader & gfncEditItemStr(mCtrlRec.strDataSbt & ":" & Trim(gfncGetDATASBTNM(mCtrlRec.strDataSbt))) & ","
            End If
            mstrHeader = mstrHeader & gfncEditItemStr(Trim(mstrChkFile)) & ","

            ' The date is written with the Japanese calendar, so the "g" in the format gives the
            ' era name and "y" the year of that era.
            Dim cul As CultureInfo = New CultureInfo("ja-JP")
            'カレンダーの設定
            cul.DateTimeFormat.Calendar = New JapaneseCalendar()
            mstrHeader = mstrHeader & gfncEditItemStr(Trim(DateTime.Now.ToString("gy年M月d日", cul))) & ","

        End If


        ' The buffer is written when the control record's data type differs from the buffered one
        ' or on the final call. The test runs before the new row is added, so the new row opens
        ' the next group.
        If mCtrlRec.strDataSbt <> mstrDataSbtBak Or pintRecType = 2 Then
            mstrDataSbtBak = mCtrlRec.strDataSbt

            Dim view As DataView = mListData.DefaultView
            ' Sorting by line puts rows from checks run later, such as the block checks reported
            ' on the control line, back into line order.
            view.Sort = "ErrLine Asc"

            intLineCnt = 0
            intLineCnt_ChkData = 0
            lngCnt = 0
            For idx = 0 To view.Count - 1
                lngCnt = lngCnt + 1
                intLineCnt = intLineCnt + 1
                ' Pages hold 26 rows: intLineCnt runs 1 to 26 and wraps to 1 at 27, printing a new
                ' header. Example: 30 rows give headers before rows 1 and 27. Each write-out
                ' starts a new page.
                If intLineCnt = 27 Then
                    intLineCnt = 1
                End If
                If intLineCnt = 1 Then
                    mintPageCnt = mintPageCnt + 1
                    strLine = ""
                    strLine = mstrHeader & mintPageCnt
                    PrintLine(mintDataFileNo, strLine)
                End If
                strLine = ""
                strLine = CType(view(idx)("ListData"), String)
                PrintLine(mintDataFileNo, strLine)
                If lngCnt = 1 Or view(idx)("ErrLine") <> intLineCnt_ChkData Then
                    mlngChkErrLineCnt = mlngChkErrLineCnt + 1
                    intLineCnt_ChkData = CType(view(idx)("ErrLine"), Long)
                End If

            Next
            ' Rows already written are removed, and the header is rebuilt for the data type now in
            ' mCtrlRec.
            mListData.Clear()

            mstrHeader = ""
            mstrHeader = gfncEditItemStr(Trim("H1")) & ","
            If Trim(mCtrlRec.strDataSbt) = "" Then
                mstrHeader = mstrHeader & gfncEditItemStr("") & ","
            Else
                mstrHeader = mstrHeader & gfncEditItemStr(mCtrlRec.strDataSbt & ":" & Trim(gfncGetDATASBTNM(mCtrlRec.strDataSbt))) & ","
            End If

            mstrHeader = mstrHeader & gfncEditItemStr(Trim(mstrChkFile)) & ","

            Dim cul As CultureInfo = New CultureInfo("ja-JP")
            'カレンダーの設定
            cul.DateTimeFormat.Calendar = New JapaneseCalendar()
            mstrHeader = mstrHeader & gfncEditItemStr(Trim(DateTime.Now.ToString("gy年M月d日", cul))) & ","
        End If

        ' Type 1 only buffers a "D1" row; nothing is written to the file until the next write-out.
        If pintRecType = 1 Then
            strLine = ""
            strLine = gfncEditItemStr("D1") & ","
            ' Line number 0 marks errors not tied to a line, such as a missing control record, and
            ' is shown as "－".
            If plngErrLineNo = 0 Then
                strLine = strLine & gfncEditItemStr("－") & ","
            Else
                strLine = strLine & gfncEditItemStr(Trim(gfncMid(CStr(plngErrLineNo), 1, 8))) & ","
            End If
            ' Items whose name contains the personal-number label never show their value: a length
            ' error (003) shows one asterisk per character, cut to 20 by gfncMid, and other errors
            ' show nothing.
            If pstrErrItemName.Contains("個人番号") = True Then
                If pstrErrCode = "003" Then
                    Dim ss As String = ""
                    Dim m1 As String = ss.PadRight(pstrErrItem.Length, "*"c)
                    strLine = strLine & gfncEditItemStr(gfncMid(m1, 1, 20)) & ","
                Else
                    strLine = strLine & gfncEditItemStr("") & ","
                End If
            Else
                ' The "－" placeholders are padded with leading spaces so they line up in the list
                ' columns.
                If pstrErrItem = "－" Then
                    strLine = strLine & gfncEditItemStr(Space(9) & "－") & ","
                Else
                    strLine = strLine & gfncEditItemStr(gfncMid(pstrErrItem, 1, 20)) & ","
                End If
            End If
            If pstrErrItemName = "－" Then
                strLine = strLine & gfncEditItemStr(Space(14) & "－") & ","
            Else
                strLine = strLine & gfncEditItemStr(Trim(gfncMid(pstrErrItemName, 1, 60))) & ","
            End If
            If pstrErrCode = "－" Then
                strLine = strLine & gfncEditItemStr(Space(29) & "－") & ","
            Else
                ' The error code is turned into its message text by gfncGetERRNAIYO.
                strLine = strLine & gfncEditItemStr(Trim(gfncMid(gfncGetERRNAIYO(pstrErrCode), 1, 60))) & ","
            End If


            drd0060 = mListData.NewRow()
            drd0060("ErrLine") = plngErrLineNo
            drd0060("ListData") = strLine
            mListData.Rows.Add(drd0060)
        End If

        ' Type 2 is the closing call: after the write-out above it adds the "E" line and closes
        ' the file, so nothing can be added afterwards.
        If pintRecType = 2 Then
            strLine = ""
            strLine = gfncEditItemStr("E")
            PrintLine(mintDataFileNo, strLine)

            FileClose(mintDataFileNo)
            ' Zeroed so the error path of CheckSendFileStart does not close the file again.
            mintDataFileNo = 0
            mListData.Dispose()
        End If

        mfncOutData = True
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncOutData", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : 交換情報識別対応テーブル取得処理
    '
    '  返り値    : 0:データあり 1:データなし -1:エラー終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncGetKSKBTNO(ByRef pstrKSkbtNo As String, ByRef pKSKBTNO As D0020_KSKBTNO) As Short
        On Error GoTo ExitFunction

        Dim strSql As String
        Dim dbsRs1 As DataTable = New DataTable
        Dim udtKSkbtNo As D0020_KSKBTNO

        ' Returns 0 and fills pKSKBTNO when a row matches, 1 when none does and -1 on a query or
        ' runtime error.
        mfncGetKSKBTNO = -1

        strSql = "SELECT * FROM D0020_KSKBTNO"
        ' Matched with LIKE; when more than one row comes back, only the first is used.
        strSql = strSql & " WHERE KSKBTNO LIKE " & gfncEditCol(pstrKSkbtNo)

        If Not gfncQuery(strSql, dbsRs1) Then
            Call gsubCloseRs(dbsRs1)
            Call gsubErrProc("mfncGetKSKBTNO", "ＤＢエラーが発生しました(pstrKSkbtNo=" & pstrKSkbtNo & ")", "")
            Exit Function
        End If

        If dbsRs1.Rows.Count = 0 Then
            Call gsubCloseRs(dbsRs1)
            mfncGetKSKBTNO = 1
            Exit Function
        End If

        ' Each column is read through gfncConvNull and the row is built in a local before it is
        ' copied to the caller, so pKSKBTNO is changed only on success.
        With udtKSkbtNo
            .strKSkbtNo = gfncConvNull(dbsRs1.Rows(0).Item("KSKBTNO"), True)
            .strKSkbtNoNm = gfncConvNull(dbsRs1.Rows(0).Item("KSKBTNONM"), True)
            .strDataSbt = gfncConvNull(dbsRs1.Rows(0).Item("DATASBT"), True)
            .strRecSbtPos = gfncConvNull(dbsRs1.Rows(0).Item("RECSBTPOS"), True)
            .strKjnDatePos = gfncConvNull(dbsRs1.Rows(0).Item("KJNDATEPOS"), True)
            .strYobi1 = gfncConvNull(dbsRs1.Rows(0).Item("YOBI1"), True)
            .strYobi2 = gfncConvNull(dbsRs1.Rows(0).Item("YOBI2"), True)
            .strYobi3 = gfncConvNull(dbsRs1.Rows(0).Item("YOBI3"), True)
            .strUserID = gfncConvNull(dbsRs1.Rows(0).Item("USERID"), True)
            .strRegDate = gfncConvNull(dbsRs1.Rows(0).Item("REGDATE"), True)
            .strUpdDate = gfncConvNull(dbsRs1.Rows(0).Item("UPDDATE"), True)
        End With
        pKSKBTNO = udtKSkbtNo

        mfncGetKSKBTNO = 0

        Call gsubCloseRs(dbsRs1)
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncGetKSKBTNO", Err.Description & ":pstrKSkbtNo=" & pstrKSkbtNo, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : チェック内容制御テーブル取得処理
    '
    '  返り値    : 0:データあり 1:データなし -1:エラー終了 
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncSelectCHECK(ByRef pstrKSkbtNo As String, ByRef pstrRecSbt As String, ByRef pstrKjnDate As String) As Short
        On Error GoTo ExitFunction

        Dim strSql As String
        Dim dblRecordCount As Double
        Dim strTmpYukoEndYMD As String

        ' Returns 0 with the rows left in mdbsRs for mfncChkDataRec to read, 1 when no usable rule
        ' set exists and -1 on failure.
        mfncSelectCHECK = -1

        strSql = "SELECT * FROM D0030_CHECK WHERE "
        strSql = strSql & "KSKBTNO = " & gfncEditCol(pstrKSkbtNo) & " AND "
        strSql = strSql & "RECSBT = " & gfncEditCol(pstrRecSbt) & " AND "
        ' The subquery picks the latest start date not after the reference date, so only one
        ' version of the rules is returned. Example: with one version starting before and one
        ' after the reference date, the earlier one is used.
        strSql = strSql & "YUKOSTRYMD = (SELECT MAX(YUKOSTRYMD) FROM D0030_CHECK WHERE "
        strSql = strSql & "KSKBTNO = " & gfncEditCol(pstrKSkbtNo) & " AND "
        strSql = strSql & "RECSBT = " & gfncEditCol(pstrRecSbt) & " AND "
        strSql = strSql & "YUKOSTRYMD <= " & pstrKjnDate & ")"
        ' Ordered by item position, so mfncChkDataRecItem checks items in their order on the line.
        strSql = strSql & " ORDER BY ITEMPOS"

        If Not gfncQuery(strSql, mdbsRs) Then
            Call gsubErrProc("mfncSelectCHECK", "ＤＢエラーが発生しました(pstrKSkbtNo=" & pstrKSkbtNo & _
                                                                                            " pstrRecSbt=" & pstrRecSbt & _
                                                                                            " pstrKjnDate=" & pstrKjnDate & ")", "")
            Exit Function
        End If

        ' The table is closed on the no-data paths; on success the caller closes it after copying
        ' the rows.
        If mdbsRs.Rows.Count = 0 Then
            Call gsubCloseRs(mdbsRs)
            mfncSelectCHECK = 1
            Exit Function
        End If


        ' The end date of the first row stands for the whole set; an end date before the reference
        ' date (compared as text) makes the set count as missing, and an empty end date means
        ' open-ended.
        strTmpYukoEndYMD = gfncConvNull(mdbsRs.Rows(0).Item("YUKOENDYMD"), True)
        If Trim(strTmpYukoEndYMD) <> "" And strTmpYukoEndYMD < pstrKjnDate Then
            Call gsubCloseRs(mdbsRs)
            mfncSelectCHECK = 1
            Exit Function
        End If

        mfncSelectCHECK = 0
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncSelectCHECK", Err.Description & ":pstrKSkbtNo=" & pstrKSkbtNo & _
                                                             " pstrRecSbt=" & pstrRecSbt & _
                                                             " pstrKjnDate=" & pstrKjnDate, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : チェック内容制御テーブル取得処理
    '
    '  返り値    : True:正常終了　False:異常終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncGetCHECK_Next(ByRef pCheck As D0030_CHECK, ByRef drCheck As DataRow) As Boolean
        On Error GoTo ExitFunction
        ' Copies one rule row into pCheck column by column through gfncConvNull; False only on a
        ' runtime error, such as a missing column.
        mfncGetCHECK_Next = False

        With pCheck
            .strKSkbtNo = gfncConvNull(drCheck.Item("KSKBTNO"), True)
            .strRecSbt = gfncConvNull(drCheck.Item("RECSBT"), True)
            .strItemPos = gfncConvNull(drCheck.Item("ITEMPOS"), True)
            .strYukoStrYMD = gfncConvNull(drCheck.Item("YUKOSTRYMD"), True)
            .strYukoEndYMD = gfncConvNull(drCheck.Item("YUKOENDYMD"), True)
            .strItemNm = gfncConvNull(drCheck.Item("ITEMNM"), True)
            .strZeroNullFlg = gfncConvNull(drCheck.Item("ZERONULLFLG"), True)
            .strZeroNullReigai = gfncConvNull(drCheck.Item("ZERONULLREIGAI"), True)
            .strHissuChk = gfncConvNull(drCheck.Item("HISSUCHK"), True)
            .strCaseChkPos = gfncConvNull(drCheck.Item("CASECHKPOS"), True)
            .strCaseChkCD = gfncConvNull(drCheck.Item("CASECHKCD"), True)
            .strCaseChkCDReigai = gfncConvNull(drCheck.Item("CASECHKCDREIGAI"), True)
            .strHissuChk2 = gfncConvNull(drCheck.Item("HISSUCHK2"), True)
            .strCaseChk2Pos = gfncConvNull(drCheck.Item("CASECHK2POS"), True)
            .strCaseChk2CD = gfncConvNull(drCheck.Item("CASECHK2CD"), True)
            .strCaseChk2Fugo = gfncConvNull(drCheck.Item("CASECHK2FUGO"), True)
            .strKetaChkMin = gfncConvNull(drCheck.Item("KETACHKMIN"), True)
            .strKetaChkMax = gfncConvNull(drCheck.Item("KETACHKMAX"), True)
            .strZokuseiChk = gfncConvNull(drCheck.Item("ZOKUSEICHK"), True)
            .strMinusFlg = gfncConvNull(drCheck.Item("MINUSFLG"), True)
            .strHaniChkMin = gfncConvNull(drCheck.Item("HANICHKMIN"), True)
            .strHaniChkMax = gfncConvNull(drCheck.Item("HANICHKMAX"), True)
            .strHaniChkReigai = gfncConvNull(drCheck.Item("HANICHKREIGAI"), True)
            .strCdChk = gfncConvNull(drCheck.Item("CDCHK"), True)
            .strDateChk = gfncConvNull(drCheck.Item("DATECHK"), True)
            .strCompareChk = gfncConvNull(drCheck.Item("COMPARECHK"), True)
            .strKetsvccdChk = gfncConvNull(drCheck.Item("KETSVCCDCHK"), True)
            .strRFTNGakuChk = gfncConvNull(drCheck.Item("RFTNGAKUCHK"), True)
            .strYobi1 = gfncConvNull(drCheck.Item("YOBI1"), True)
            .strYobi2 = gfncConvNull(drCheck.Item("YOBI2"), True)
            .strYobi3 = gfncConvNull(drCheck.Item("YOBI3"), True)
            .strYobi4 = gfncConvNull(drCheck.Item("YOBI4"), True)
            .strYobi5 = gfncConvNull(drCheck.Item("YOBI5"), True)
            .strUserID = gfncConvNull(drCheck.Item("USERID"), True)
            .strRegDate = gfncConvNull(drCheck.Item("REGDATE"), True)
            .strUpdDate = gfncConvNull(drCheck.Item("UPDDATE"), True)
        End With
        mfncGetCHECK_Next = True
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncGetCHECK_Next", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : 制御レコード取得チェック
    '
    '  返り値    : 0:データあり 1:データなし -1:エラー終了 
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkCtrlRecFind() As Integer
        On Error GoTo ExitFunction
        ' Returns 1 when no control record is loaded, 0 when one is, and -1 on failure.
        mfncChkCtrlRecFind = -1

        If Not mCtrlRec.blnFind Then
            ' The missing-control error is written once and, having no line, gets line number 0;
            ' later records in the same stretch only get 1 back so they are skipped without
            ' another row.
            If mblnCtrlErrFlg = False Then
                If Not mfncOutData(0, "－", "－", "007", "－") Then
                    Exit Function
                End If
                mblnCtrlErrFlg = True
            End If
            mfncChkCtrlRecFind = 1
            Exit Function
        End If

        mfncChkCtrlRecFind = 0
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkCtrlRecFind", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : データレコード取得チェック
    '
    '  返り値    : 0:データあり 1:データなし -1:エラー終了 
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkDataRecFind() As Integer
        On Error GoTo ExitFunction

        mfncChkDataRecFind = -1

        ' Only applies while a control record is loaded: no data record since it means the block
        ' is empty, reported as 008 on the control line.
        If mCtrlRec.blnFind And Not mDataRec.blnFind Then
            If Not mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecNo, RECNO_NAME, "008", mCtrlRec.strLine) Then
                Exit Function
            End If
            mfncChkDataRecFind = 1
            Exit Function
        End If

        mfncChkDataRecFind = 0
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkDataRecFind", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : エンドレコード取得チェック
    '
    '  返り値    : 0:データあり 1:データなし -1:エラー終了 
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkEndRecFind() As Integer
        On Error GoTo ExitFunction

        mfncChkEndRecFind = -1

        ' Only applies while a control record is loaded and no end record has followed; it is
        ' reported as 009 on the control line.
        If mCtrlRec.blnFind And Not mEndRec.blnFind Then
            If Not mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecNo, RECNO_NAME, "009", mCtrlRec.strLine) Then
                Exit Function
            End If
            mfncChkEndRecFind = 1
            Exit Function
        End If

        mfncChkEndRecFind = 0
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkEndRecFind", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : レコード件数チェック
    '
    '  返り値    : 0:チェックOK 1～4:チェックNG -1:エラー終了 
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkRecCnt() As Integer
        On Error GoTo ExitFunction

        ' Returns 0 when the count is fine or cannot be checked yet, 1 to 3 for a missing, too
        ' long or non-numeric count, 4 for a mismatch and -1 on failure.
        mfncChkRecCnt = -1

        ' Runs only when both a control record and at least one data record exist; an empty block
        ' is reported by mfncChkDataRecFind instead.
        If mCtrlRec.blnFind And mDataRec.blnFind Then

            If mCtrlRec.strRecCnt = "" Then
                '必須入力エラー
                If Not mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecCnt, RECCNT_NAME, "002", mCtrlRec.strLine) Then
                    Exit Function
                End If
                mfncChkRecCnt = 1
                Exit Function
            Else
                'レコード件数桁数チェック
                If gfncLenB(mCtrlRec.strRecCnt) > 9 Then
                    '桁数エラー
                    If Not mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecCnt, RECCNT_NAME, "003", mCtrlRec.strLine) Then
                        Exit Function
                    End If
                    mfncChkRecCnt = 2
                    Exit Function
                Else
                    'レコード件数属性チェック
                    If gfncChkNum(mCtrlRec.strRecCnt, "") = False Then
                        '属性エラー
                        If Not mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecCnt, RECCNT_NAME, "004", mCtrlRec.strLine) Then
                            Exit Function
                        End If
                        mfncChkRecCnt = 3
                        Exit Function
                    End If
                End If
            End If

            ' The declared count must equal the data records seen. Example: a control record
            ' declaring 5 with 4 data records is reported with code 011 on the control line.
            If CType(mCtrlRec.strRecCnt, Integer) <> mDataRec.lngCnt Then
                If Not mfncOutData(mCtrlRec.lngLineCnt, mCtrlRec.strRecCnt, RECCNT_NAME, "011", mCtrlRec.strLine) Then
                    Exit Function
                End If
                mfncChkRecCnt = 4
                Exit Function
            End If
        End If

        mfncChkRecCnt = 0
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkRecCnt", Err.Description, "")
    End Function
    ' -------------------------------------------------------------------------------
    '  機能      : レコードNoチェック
    '
    '  返り値    : 0:チェックOK 1～4:チェックNG -1:エラー終了
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkRecNo(ByRef pstrRecSyubetu As String, ByRef pstrRecNo As String) As Integer
        On Error GoTo ExitFunction

        ' Returns 0 when the number is valid and in sequence, 1 to 4 for missing, longer than 9
        ' bytes, non-numeric or out of sequence, and -1 on failure.
        mfncChkRecNo = -1

        If pstrRecNo = "" Then
            '必須入力エラー
            If Not mfncOutData(mlngLineCnt, pstrRecNo, RECNO_NAME, "002", mstrLine) Then
                Exit Function
            End If
            mfncChkRecNo = 1
            Exit Function
        Else
            If gfncLenB(pstrRecNo) > 9 Then
                '桁数エラー
                If Not mfncOutData(mlngLineCnt, pstrRecNo, RECNO_NAME, "003", mstrLine) Then
                    Exit Function
                End If
                mfncChkRecNo = 2
                Exit Function
            Else
                '属性チェック
                If gfncChkNum(pstrRecNo, "") = False Then
                    '属性エラー
                    If Not mfncOutData(mlngLineCnt, pstrRecNo, RECNO_NAME, "004", mstrLine) Then
                        Exit Function
                    End If
                    mfncChkRecNo = 3
                    Exit Function
                End If
            End If
        End If

        If pstrRecSyubetu = REC_SYUBETU_CTRL Then
            ' A control record does not need to follow the sequence; its own number becomes the
            ' new base, and mfncChkRec adds one per non-blank line after it.
            mlngRecNoCnt = CType(pstrRecNo, Integer)
        Else
            ' Data and end records must carry exactly the running count; the first gap flags the
            ' block through the caller.
            If CType(pstrRecNo, Integer) <> mlngRecNoCnt Then
                If Not mfncOutData(mlngLineCnt, pstrRecNo, RECNO_NAME, "010", mstrLine) Then
                    Exit Function
                End If
                mfncChkRecNo = 4
                Exit Function
            End If
        End If

        mfncChkRecNo = 0
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkRecNo", Err.Description, "")
    End Function

    ' -------------------------------------------------------------------------------
    '  機能      : 決定サービスコードチェック
    '
    '  引数      : pstrKbn      IN  D0050_KETSVCCD.KBN
    '
    '  返り値    : 0:データあり 1:データなし -1:エラー終了 
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkKetsvccd(ByVal pstrKbn As String, ByVal pstrKetSvccd As String, ByVal pstrKjnDate As String) As Integer
        On Error GoTo ExitFunction
        Dim strSql As String
        Dim dbsRs1 As DataTable = New DataTable

        ' Returns 0 when a valid code row exists for the reference date, 1 when none does and -1
        ' on a query or runtime error.
        mfncChkKetsvccd = -1

        strSql = "SELECT * FROM D0050_KETSVCCD"
        strSql = strSql & " WHERE KBN           = " & gfncEditCol(pstrKbn)
        strSql = strSql & " AND   KETSVCCD   LIKE " & gfncEditCol(pstrKetSvccd)
        ' Only rows that have started by the reference date count, and the newest of them decides.
        strSql = strSql & " AND   YUKOSTRYMD   <= " & pstrKjnDate
        strSql = strSql & " ORDER BY YUKOSTRYMD DESC"

        If Not gfncQuery(strSql, dbsRs1) Then
            Call gsubErrProc("mfncChkKetsvccd", "ＤＢエラーが発生しました(pstrKbn=" & pstrKbn & ",pstrKetSvccd=" & pstrKetSvccd & ",pstrKjnDate=" & pstrKjnDate & ")", "")
            Exit Function
        End If

        If dbsRs1.Rows.Count = 0 Then
            mfncChkKetsvccd = 1
        Else
            ' The newest row is rejected when its end date is set and lies before the reference
            ' date in a text comparison.
            If gfncConvNull(dbsRs1.Rows(0).Item("YUKOENDYMD"), True) <> "" And _
                    gfncConvNull(dbsRs1.Rows(0).Item("YUKOENDYMD"), True) < pstrKjnDate Then
                mfncChkKetsvccd = 1

            Else
                mfncChkKetsvccd = 0
            End If
        End If

        Call gsubCloseRs(dbsRs1)
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkKetsvccd", Err.Description & ":pstrKbn=" & pstrKbn & ",pstrKetSvccd=" & pstrKetSvccd & ",pstrKjnDate=" & pstrKjnDate, "")
    End Function

    ' -------------------------------------------------------------------------------
    '  機能      : 給付額分割と給付額の整合性チェック
    '
    '  引数      : pstrKbn      IN  給付額分割区分
    '              pintRFtnGaku IN  給付額
    '
    '  返り値    : 0:チェックOK 1:チェックNG -1:エラー終了 
    '
    '  機能説明  : 
    '
    '  備考      : 
    ' -------------------------------------------------------------------------------
    Private Function mfncChkRFtnGaku(ByVal pstrKbn As String, ByVal pintRFtnGaku As Integer) As Integer
        On Error GoTo ExitFunction

        ' Returns 1 when the amount must be zero but is not, else 0.
        mfncChkRFtnGaku = -1

        ' For divisions 01, 02, 03 and 99 the amount must be 0; any other division, including an
        ' empty one, accepts any amount.
        Select Case pstrKbn
            Case "01", "02", "03", "99"
                If pintRFtnGaku <> 0 Then
                    mfncChkRFtnGaku = 1
                    Exit Function
                End If
        End Select

        mfncChkRFtnGaku = 0
        Exit Function

ExitFunction:
        Call gsubErrProc("mfncChkRFtnGaku", Err.Description & ":pstrKbn=" & pstrKbn & _
                                                            ",pintRFtnGaku=" & pintRFtnGaku, "")
    End Function
End Class
