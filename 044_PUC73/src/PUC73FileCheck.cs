/*
 * Validates a received fixed-width record file in two passes and writes one line per item error to
 * a temporary file. FileCheck first reads the file as code page 932 (Shift_JIS). That pass checks
 * the control record's creation date, the acceptance schedule and the order of header (1), detail
 * (2) and trailer (3) records, and returns early on an order error. It then rereads the file
 * together with a second reader that decodes the same bytes as ISO-2022-JP, and checks each field
 * of each data record. Item errors go through ErrorShori, which writes output and keeps counts;
 * file-level errors go through PUC73_ErrSyori, which fills error slots in the header data. Both
 * set the shared retFlg to -1, and FileCheck returns that flag when it reaches its end.
 */
using System;
using System.IO;


using System.Collections;

using System.Windows.Forms;

using static PUC73.PUC73Com;


using System.Text;
using System.Globalization;

namespace PUC73
{
    /// <summary>
    /// Keeps state across one FileCheck call in instance fields: the error tallies, the output
    /// writer, the result flag and the two per-record counters. FileCheck does not reset errCount,
    /// iOutCount or retFlg, so a second call on the same instance starts from the values the first
    /// call left.
    /// </summary>
    public class PUC73FileCheck
    {
        /// <summary>
        /// Supplies CDateCheck and ScheduleCheck for the first pass; after a failed check, its
        /// ErrorCd, ErrorMSG and schedule dates are copied into this object.
        /// </summary>
        ReceiveCheck check = new ReceiveCheck();
        /// <summary>
        /// Counts hits per error code, indexed by the numeric code itself, so codes passed to
        /// ErrorShori must parse to a number below 600. ErrorShori writes an item line only while a
        /// code's count is under 100, and FileCheck lists the codes from 300 to 599 whose count
        /// went past 100.
        /// </summary>
        private int[] errCount = new int[600];
        /// <summary>
        /// Opened in the second pass on tempFile and written only by ErrorShori, which uses it
        /// without a null check, so it must be open before any ErrorShori call. The first pass runs
        /// before it is opened and reports only through PUC73_ErrSyori.
        /// </summary>
        private StreamWriter writer;
        /// <summary>
        /// Result that FileCheck returns when it runs to its end: it starts at 0, and every
        /// ErrorShori or PUC73_ErrSyori call sets it to -1.
        /// </summary>
        private int retFlg;

        /// <summary>
        /// エラーコード
        /// </summary>
        private int _ErrorCd = 0;
        public int ErrorCd
        {
            get { return _ErrorCd; }
            private set { _ErrorCd = value; }
        }
        /// <summary>
        /// エラー内容
        /// </summary>
        private string _ErrorMSG=null;
        public string ErrorMSG
        {
            get { return _ErrorMSG; }
            private set { _ErrorMSG = value; }
        }
        /// <summary>
        /// システムで過去15ヶ月間の受付振り分け日開始年月日
        /// </summary>
        private string _SCheckStYMD;
        /// <summary>
        /// Copied from the ReceiveCheck instance only when ScheduleCheck returns -1; otherwise it
        /// keeps whatever value it had before.
        /// </summary>
        public string SCheckStYMD
        {
            get { return _SCheckStYMD; }
            private set { _SCheckStYMD = value; }
        }

        /// <summary>
        /// システムで受付振り分け日終了年月日
        /// </summary>
        private string _SCheckEdYMD;
        /// <summary>
        /// Set in the same place as SCheckStYMD, so the two always come from the same failed
        /// schedule check.
        /// </summary>
        public string SCheckEdYMD
        {
            get { return _SCheckEdYMD; }
            private set { _SCheckEdYMD = value; }
        }
        #region FileCheck
        /// <summary>
        /// ファイルチェック処理
        /// </summary>
        /// <param name="TemporaryFilePath">一時ファイルパス</param>
        /// <param name="ReportFolder">帳票用フォルダ</param>
        /// <param name="HanteiDate">判定基準日</param>
        /// <param name="IniFilePath">INIファイルのパス</param>
        /// <returns>0:正常 -1:エラー -8:中止 -9:システムエラー</returns>
        public Int32 FileCheck(string TemporaryFilePath, string ReportFolder, int ListCount, int HanteiDate, string IniFilePath, int ScheduleFlg, DateTime ShoriYM, Hashtable hsScheduleDate, Hashtable hsNenkinHokensyaData, ref getControlData gcd, ref getHeaderData ghd, ref ArrayList gld, string tempFile, ref fileDbData fileData, ref PUCG73 frmPUCG73, ref Boolean SCheduleChkErrFlg, ref Boolean CreateDateChkErrFlg)
        {
            // The result -1 comes either from an early return on a file-level error or from retFlg
            // after the second pass. The result -8 follows a cancel flagged on frmPUCG73, and -9
            // follows an exception or a -9 from an external check. The result is 0 only when no
            // error of any kind was recorded.
            StreamReader sr = null;
            StreamReader sr2 = null;
            Int32 pos1, pos2;
            // Counts data records in the second pass. It feeds the first-record rule, the record
            // number passed to ErrorShori and the progress bar value.
            int recordNum = 0;  //レコード数のチェック用
            int ctlRecCount = 0;
            // Total count parsed from the kind-1 line; it sets the progress maximum to (jj + 2) *
            // 2.
            int jj=0;
            int recordCount = 0;
            int[] shiftErr;
            int i = 0;
            int wkTbl = 0;
            int wkNenkin = 0;
            int ret = 0;
            int chkFlg = 0;
            string RecType;
            string RecType2, RecTypeKbn;
            bool bHFlag = true;
            bool iMFlag = false;
            bool shimeiFlg = true;
            string[] str;
            string RecordType;
            string RecTypeKoteisSort;
            string RecordKbn;
            string RecordTypeNenkinM = "";
            string RecordTypeTsuchiCD = "";

            string RecordTypeKoteisMun = "";
            string RecordTypeKoteisNenkinM = "";
            string tsuchiNaiyou = "";
            // Holds the kind digit of the previous data record in the second pass. This is a
            // separate variable from RecTypeKoteisSort, which the first pass uses.
            string RecordTypeKoteisSort = "";
            string RecordTypeSeido = "";
            // Kind digit of the previous data line in the first pass; an empty string means no
            // data line has been seen yet, which selects the first-line rules.
            string backRecordTypeSort = "";
            string jisLine;
            string jisRecTypeKbn;
            // Municipality number of the last header record seen in the second pass; it starts
            // empty so the first header is not compared.
            string befShichosonCD="";

            getListData listData = new getListData();
            char[] datachk;

            // Passed to ErrorShori as SysFlg; any value other than "1" selects the quoted
            // comma-separated output format.
            string FileType = "2";  //2:データ用 3:表示用

            DateTime wkDate;
            // The income-year checks compare against this system-clock year, not against ShoriYM,
            // so a run in 2024 expects a target year of "2023".
            wkDate = System.DateTime.Now;
            Int32 wkYear = wkDate.Year;

            // Set to 1 when two header records carry different municipality numbers; it is checked
            // only after the second pass ends.
            int muniDiffFlg = 0;

            try
            {
                // Keeps the first three characters of the file name. A name shorter than three
                // characters throws here, so control goes to the outer catch, which reports a file
                // open failure.
                gcd.FileNameType = System.IO.Path.GetFileName(TemporaryFilePath).Substring(0, 3);

                #region 1.件数チェック
                try
                {
                    // Code page 932 is Shift_JIS; the file's ISO-2022-JP escape bytes stay in the
                    // decoded text as ordinary ASCII characters.
                    sr = new StreamReader(TemporaryFilePath, System.Text.Encoding.GetEncoding(932));
                    RecType = "";
                    pos1 = 0;
                    pos2 = 0;
                    RecType2 = "";
                    ctlRecCount = 0;

                    // Reads to end of file; each line is dispatched on its first character, and
                    // lines starting with anything other than "1" or "2" are skipped.
                    while (sr.Peek() >= 0)
                    {
                        RecType = sr.ReadLine();
                        // RecTypeKbn is the text after the second comma. For example, in
                        // "2,AB,12345" pos1 is 1, pos2 is 4 and RecTypeKbn is "12345". A line with
                        // no comma gives pos2 = IndexOf(',', 0) again, so the slicing still runs
                        // on unexpected input.
                        RecType2 = RecType.Substring(0, 1);
                        pos1 = RecType.IndexOf(',', 0);
                        pos2 = RecType.IndexOf(',', pos1 + 1);
                        RecTypeKbn = RecType.Substring(pos2 + 1);
                        if (RecType2 == "1")
                        {
                            str = RecTypeKbn.Split(',');
                            // Reads nine characters starting at offset 4 as the record total. With
                            // jj = 10 the progress maximum is 24, which the second pass reaches
                            // after 10 data records.
                            jj = int.Parse(RecTypeKbn.Substring(4, 9));
                            frmPUCG73.prgMessage3.Maximum = (jj + 2) * 2;
                            frmPUCG73.prgMessage3.Value = 1;
                            Application.DoEvents();
                            // Provisional value; it is replaced at the end of this pass by the
                            // number of data lines actually counted.
                            gcd.FileRecordCount = int.Parse(RecTypeKbn.Substring(4, 9));   //合計件数を入力
                            // The split fields are taken from RecTypeKbn, not from the whole line,
                            // and both values drop the first character of their field; a field
                            // shorter than its substring length throws and ends in the -9 catch
                            // below.
                            gcd.HokenNo = str[4].Substring(1, 5);
                            gcd.DataType = str[2].Substring(1, 3);

                        }//if (RecType == "01")
                        if (RecType2 == "2")
                        {
                            // The first two kind-2 lines are control records and are not
                            // sort-checked. Only the first one is parsed, for the municipality,
                            // media number and creation date. After ctlRecCount reaches 2, every
                            // further kind-2 line is a data record.
                            if (ctlRecCount <= 1)
                            {
                                ctlRecCount++;
                                if (ctlRecCount == 1)
                                {

                                    // Checks the eight characters from offset 9 of the first
                                    // control record against HanteiDate and ShoriYM; -9 aborts the
                                    // whole check.
                                    ret = check.CDateCheck(HanteiDate, RecTypeKbn.Substring(9, 8), ShoriYM);
                                    if (ret == -9)
                                    {
                                        ErrorCd = check.ErrorCd;
                                        ErrorMSG = check.ErrorMSG;
                                        return -9;
                                    }
                                    //作成年月日が判定年月日より過去となっている場合はエラーとする
                                    //作成YMDが判定YMDと等しい場合はデータ抽出対象とする
                                    if (ret == -1)
                                    {
                                        // A -1 records error 611 and sets CreateDateChkErrFlg, but
                                        // processing continues, so the file can still be checked
                                        // field by field.
                                        ErrorCd = check.ErrorCd;
                                        ErrorMSG = check.ErrorMSG;
                                        CreateDateChkErrFlg = true;

                                        PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "611", "管理レコードの作成年月日が不正、あるいは判定年月日より過去日です。", ShoriYM ,ref gcd ,ref ghd);
                                    }

                                    // Control record layout: municipality code at offsets 0–4,
                                    // media number at 6–8 and creation date at 9–16; offset 5 is
                                    // not read.
                                    gcd.MunicipalityCD = RecTypeKbn.Substring(0, 5);
                                    gcd.MediaNo = RecTypeKbn.Substring(6, 3);
                                    gcd.CreateDate = RecTypeKbn.Substring(9,8);



                                }

                            }
                            else
                            {
                                // Kind digit of this data line, used by the order checks below and
                                // remembered in backRecordTypeSort.
                                RecTypeKoteisSort = RecTypeKbn.Substring(0, 1);

                                // Runs for the first header record only. Its media and system
                                // codes are what every PUC73_ErrSyori call in this file passes on,
                                // so earlier calls see whatever ghd held before.
                                if (bHFlag && RecTypeKbn.Substring(0, 1) == "1")
                                {
                                    ghd.MediaCD = RecTypeKbn.Substring(11, 1);//メディアcd
                                    ghd.NenkinCD = RecTypeKbn.Substring(6, 3);
                                    ghd.SeidoCD = RecTypeKbn.Substring(12, 1);//制度cd
                                    bHFlag = false;

                                    //受付振り分け日チェック
                                    if (ScheduleFlg != 0)
                                    {
                                        // Passes the two characters at offsets 9–10 (the
                                        // notification code in the second pass layout) to
                                        // ScheduleCheck; ScheduleFlg 0 turns this check off.
                                        wkTbl = check.ScheduleCheck(hsScheduleDate, ShoriYM, RecTypeKbn.Substring(9, 2));
                                        if (wkTbl == -9)
                                        {

                                            // The fixed code and message are used here instead of
                                            // the checker's, and the checker's own message is only
                                            // logged.
                                            ErrorCd = 11201;
                                            ErrorMSG = "受付期間設定情報INIファイルからの値取得に失敗しました。";
                                            PUC73ComUtil.MsgLog(check.ErrorMSG);
                                            return -9;

                                        }

                                        if (wkTbl == -1)
                                        {
                                            // Outside the acceptance period: records error 606,
                                            // copies the period dates out and keeps going; only
                                            // the flag and header slot mark the failure.
                                            ErrorCd = check.ErrorCd;
                                            ErrorMSG = check.ErrorMSG;
                                            SCheckStYMD = check.SCheckStYMD;
                                            SCheckEdYMD = check.SCheckEdYMD;
                                            SCheduleChkErrFlg = true;

                                            PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "606", "通知内容コードが国保連合会の受付期間外です。", ShoriYM, ref gcd, ref ghd);
                                            //ここでチェックに引っかかっても処理を止めない
                                        }
                                    }
                                }

                                #region ソート順チェック
                                //ソート順をチェック
                                if (RecTypeKoteisSort != "1" && RecTypeKoteisSort != "2" && RecTypeKoteisSort != "3")
                                {

                                    // Any kind digit other than 1, 2 or 3 on a data line stops the
                                    // file with 602.
                                    PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM,ref gcd,ref ghd);
                                    return -1;

                                }

                                // The first data line must be a header ("1") whose insurer code at
                                // offsets 6–8 is numeric; that code becomes the baseline for the
                                // ascending check.
                                if (backRecordTypeSort == "")
                                {
                                    RecordTypeKoteisNenkinM = RecTypeKbn.Substring(6, 3);
                                    wkNenkin = PUC73ComUtil.numCheck(RecordTypeKoteisNenkinM);
                                    if (wkNenkin != 0)
                                    {
                                        PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                        return -1;
                                    }
                                    if (RecTypeKoteisSort != "1")
                                    {
                                        PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                        return -1;
                                    }
                                }
                                else
                                {
                                    #region ソート順判定
                                    // Allowed transitions are 1→2, 2→2, 2→3 and 3→1. So each group
                                    // is one header, at least one detail and one trailer. For
                                    // example, "1 2 2 3 1 2 3" passes, while "1 3" or "2 1"
                                    // returns 602.
                                    if (backRecordTypeSort == "1")
                                    {
                                        #region (N(年金保険者 市町村-2)→市町村)
                                        if (RecTypeKoteisSort != "2")
                                        {

                                            PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                            return -1;

                                        }
                                        #endregion (N(年金保険者 市町村-2)→市町村)
                                    }
                                    else if (backRecordTypeSort == "2")
                                    {
                                        #region (市町村（年金保険者 市町村-2）→M)
                                        if (RecTypeKoteisSort != "2" && RecTypeKoteisSort != "3")
                                        {

                                            PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                            return -1;

                                        }
                                        #endregion (市町村（年金保険者 市町村-2）→M)
                                    }
                                    else if (backRecordTypeSort == "3")
                                    {
                                        #region (M→N(年金保険者 市町村-3))
                                        if (RecTypeKoteisSort != "1")
                                        {

                                            PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                            return -1;

                                        }
                                        #endregion (M→N(年金保険者 市町村-3))
                                    }

                                    #region (N(年金保険者 市町村-2)→市町村)→N(年金保険者 市町村-3)・(M→N(年金保険者 市町村-3))
                                    // Each later header must carry a numeric insurer code strictly
                                    // greater than the previous header's. For example, headers 001
                                    // then 002 pass, but 002 then 002 or 002 then 001 return 602.
                                    if (RecTypeKoteisSort == "1")
                                    {
                                        ret = PUC73ComUtil.numCheck(RecTypeKbn.Substring(6, 3));
                                        if (ret != 0)
                                        {
                                            PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                            return -1;
                                        }
                                        if (int.Parse(RecTypeKbn.Substring(6, 3)) <= int.Parse(RecordTypeKoteisNenkinM))
                                        {
                                            PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                            return -1;
                                        }
                                        RecordTypeKoteisNenkinM = RecTypeKbn.Substring(6, 3);
                                    }
                                    #endregion (N(年金保険者 市町村-2)→市町村)→N(年金保険者 市町村-3)・(M→N(年金保険者 市町村-3))
                                    #endregion ソート順判定
                                }
                                // Recorded after every check has passed, so the next line's
                                // transition is judged against this line's kind.
                                backRecordTypeSort = RecTypeKoteisSort;
                                #endregion ソート順チェック
                                // The first pass moves the bar from 3 up to recordCount + 2; the
                                // second pass continues from gcd.FileRecordCount + 5.
                                recordCount++;
                                frmPUCG73.prgMessage3.Value = (recordCount + 2);//表示を進める
                                Application.DoEvents();

                                // Cancel is polled once per data line; the loop exits and the
                                // check below returns -8.
                                if (frmPUCG73.canceled)
                                {
                                    break;
                                }
                            }
                        }//if (RecType2== "2")
                    }//while (sr.Peek() >= 0) 
                    // The reader is closed here and again in finally; closing a StreamReader twice
                    // does no harm.
                    if (frmPUCG73.canceled)
                    {
                        if (sr != null)
                        {
                            sr.Close();
                        }
                        return -8;
                    }
                    // The last data line must be a trailer. A file with no data lines leaves
                    // backRecordTypeSort empty and passes this check.
                    if ((backRecordTypeSort != "3") && (backRecordTypeSort != ""))
                    {
                        PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                        return -1;
                    }
                    // From here on FileRecordCount is the counted number of data lines, not the
                    // number in the kind-1 line, and the second pass's progress values are based
                    // on it.
                    gcd.FileRecordCount = recordCount;
                }
                catch (Exception ex)
                {
                    // Any exception in this pass, including a Substring or int.Parse failure on a
                    // malformed line, is reported as an open failure with code 13102 and -9.
                    PUC73ComUtil.MsgLog("ファイルの読み込み処理が異常終了しました。");
                    PUC73ComUtil.MsgLog(ex.Message);
                    ErrorCd = 13102;
                    ErrorMSG = "ファイル名：" + Path.GetFileName(TemporaryFilePath) + "のOPENに失敗しました。";
                    return -9;
                }
                finally
                {
                    // The finally block runs on the early returns above as well, so sr is closed
                    // on every exit from the first pass.
                    if (sr != null)
                    {
                        sr.Close();  //ファイルを閉じる
                    }
                }
                #endregion 1.件数チェック

                #region 2．項目：項目単位チェック
                try
                {
                    // Both readers advance one ReadLine per loop turn, so line n of one always
                    // matches line n of the other.
                    sr = new StreamReader(TemporaryFilePath, System.Text.Encoding.GetEncoding(932));

                    // The second reader decodes the same file as ISO-2022-JP (code page 50220), so
                    // the shift escape bytes are consumed and kanji come out as single characters.
                    // The first reader (code page 932) leaves each escape byte as its own
                    // character. Offsets into jisRecTypeKbn therefore differ from offsets into
                    // RecTypeKbn, and both readers must advance one line at a time in step.
                    sr2 = new StreamReader(TemporaryFilePath, System.Text.Encoding.GetEncoding(50220));//JISでオープン
                    RecType = "";
                    pos1 = 0;
                    pos2 = 0;
                    RecType2 = "";
                    ctlRecCount = 0;

                    // Caps how many item lines ErrorShori writes in total; a negative value
                    // removes the cap.
                    ghd.iAll = ListCount;

                    // Overwrites any existing tempFile; item errors are written through this
                    // writer by ErrorShori as the records are checked.
                    writer = new StreamWriter(tempFile, false, System.Text.Encoding.GetEncoding(932));

                    // Sized for the 44 detail fields; header and trailer records fill only
                    // str[0]–str[8].
                    str = new string[44];
                    shiftErr = new int[6];
                    while (sr.Peek() >= 0)
                    {
                        RecType = sr.ReadLine();
                        jisLine = sr2.ReadLine();
                        // Clearing every slot stops fields from a previous detail record from
                        // showing through when a shorter header or trailer layout is parsed.
                        for (int p = 0; p < 44; p++)
                        {
                            str[p] = "";
                        }

                        for (int s = 0; s < 6; s++)
                        {
                            shiftErr[s] = 0;
                        }

                        RecType2 = RecType.Substring(0, 1);
                        pos1 = RecType.IndexOf(',', 0);
                        pos2 = RecType.IndexOf(',', pos1 + 1);
                        RecTypeKbn = RecType.Substring(pos2 + 1);
                        // Uses the comma position found in the Shift_JIS line. This matches the
                        // JIS line only because the text before the second comma decodes the same
                        // way in both.
                        jisRecTypeKbn = jisLine.Substring(pos2 + 1);
                        if (RecType2 == "2")
                        {
                            // The two control records after the kind-1 line are only counted here;
                            // their checks ran in the first pass.
                            if (ctlRecCount <= 1)
                            {
                                ctlRecCount++;
                            }
                            else
                            {

                                // Character array of the Shift_JIS decoding, in which each escape
                                // byte and each JIS kanji byte takes one position; the fixed
                                // offsets below rely on that.
                                datachk = RecTypeKbn.ToCharArray();

                                // Runs only if the first pass left bHFlag set, so normally the
                                // header values from the first pass are kept.
                                if (bHFlag && RecTypeKbn.Substring(0, 1) == "1")
                                {
                                    ghd.MediaCD = RecTypeKbn.Substring(11, 1);//メディアcd
                                    ghd.NenkinCD = RecTypeKbn.Substring(6, 3);
                                    ghd.SeidoCD = RecTypeKbn.Substring(12, 1);//制度cd
                                    bHFlag = false;
                                }
                                RecordType = RecTypeKbn.Substring(0, 1);

                                // A header record must be at least 500 characters after the second
                                // comma, because str[8] takes 475 characters from offset 25; a
                                // shorter line throws and the pass ends with -9.
                                if (RecordType == "1")
                                {
                                    str[0] = RecTypeKbn.Substring(0, 1);//ﾚｺｰﾄﾞ区分1

                                    str[1] = RecTypeKbn.Substring(1, 5);//市町村番号

                                    str[2] = RecTypeKbn.Substring(6, 3);//年金保険者コード

                                    str[3] = RecTypeKbn.Substring(9, 2);//通知内容コード

                                    str[4] = RecTypeKbn.Substring(11, 1);//媒体コード

                                    str[5] = RecTypeKbn.Substring(12, 1);//制度コード

                                    str[6] = RecTypeKbn.Substring(13, 8);//作成年月日

                                    str[7] = RecTypeKbn.Substring(21, 4);//所得証明対象年

                                    str[8] = RecTypeKbn.Substring(25, 475);//予備
                                }
                                else if (RecordType == "2")
                                {
                                    shiftErr[0] = 0;
                                    shiftErr[1] = 0;
                                    shiftErr[2] = 0;
                                    shiftErr[3] = 0;
                                    shiftErr[4] = 0;
                                    shiftErr[5] = 0;

                                    // Checks the JIS escape sequences at their fixed places. ESC $
                                    // B (switch to JIS X 0208 kanji) must be at 72 and 215, and
                                    // ESC ( J (switch back to single-byte) must be at 125 and 378.
                                    // Between them the kanji name takes 50 bytes and the kanji
                                    // address 160 bytes.
                                    if ((datachk[72] !=  27) || (datachk[73] != '$') || (datachk[74] != 'B'))
                                    {
                                        shiftErr[0] = -1;
                                    }
                                    if ((datachk[125] != 27) || (datachk[126] != '(') || (datachk[127] != 'J'))
                                    {
                                        shiftErr[1] = -1;
                                    }
                                    if ((datachk[215] != 27) || (datachk[216] != '$') || (datachk[217] != 'B'))
                                    {
                                        shiftErr[2] = -1;
                                    }
                                    if ((datachk[378] != 27) || (datachk[379] != '(') || (datachk[380] != 'J'))
                                    {
                                        shiftErr[3] = -1;
                                    }
                                    // Kanji bytes in ISO-2022-JP lie between 0x21 and 0x7E, so a
                                    // space or DEL (127) inside the name area marks it as not
                                    // being valid double-byte text.
                                    for (int t = 75; t < 125; t++)
                                    {
                                        if ((datachk[t] == ' ') || (datachk[t] == 127))
                                        {
                                            shiftErr[4] = -1;
                                            break;
                                        }

                                    }
                                    for (int u = 218; u < 378; u++)
                                    {
                                        if ((datachk[u] == ' ') || (datachk[u] == 127))
                                        {
                                            shiftErr[5] = -1;
                                            break;
                                        }

                                    }

                                    // The datachk checks above already read up to offset 380. A
                                    // line shorter than that has thrown before this padding runs,
                                    // so padding only helps lines between 381 and 499 characters.
                                    if (RecTypeKbn.Length < 500)
                                    {
                                        RecTypeKbn = RecTypeKbn.PadRight(500);
                                    }
                                    str[0] = RecTypeKbn.Substring(0, 1);//ﾚｺｰﾄﾞ区分1

                                    str[1] = RecTypeKbn.Substring(1, 5);//市町村番号

                                    str[2] = RecTypeKbn.Substring(6, 3);//年金保険者コード

                                    str[3] = RecTypeKbn.Substring(9, 2);//通知内容コード

                                    str[4] = RecTypeKbn.Substring(11, 1);//媒体コード

                                    str[5] = RecTypeKbn.Substring(12, 1);//制度コード

                                    str[6] = RecTypeKbn.Substring(13, 8);//作成年月日

                                    str[7] = RecTypeKbn.Substring(21, 10);//基礎年金番号

                                    str[8] = RecTypeKbn.Substring(31, 4);//予備（４桁）

                                    str[9] = RecTypeKbn.Substring(35, 3);//予備(３桁)

                                    str[10] = RecTypeKbn.Substring(38, 8);//生年月日

                                    str[11] = RecTypeKbn.Substring(46, 1);//性別

                                    str[12] = RecTypeKbn.Substring(47, 25).TrimEnd();//氏名（カナ）

                                    // The JIS reader consumes the escape sequences, so the 50-byte
                                    // kanji name becomes 25 characters at offset 72. This is why
                                    // the kanji fields use jisRecTypeKbn offsets and not the
                                    // Shift_JIS ones.
                                    str[13] = jisRecTypeKbn.Substring(72, 25).TrimEnd();//氏名（漢字）

                                    str[14] = RecTypeKbn.Substring(128, 7);//郵便番号

                                    str[15] = RecTypeKbn.Substring(135, 80).TrimEnd();//住所（カナ）

                                    // In the JIS text the name ends at 96, the postal code takes
                                    // 97–103 and the kana address 104–183. That puts the kanji
                                    // address at 184, where the Shift_JIS text has it at 218.
                                    str[16] = jisRecTypeKbn.Substring(184, 80).TrimEnd();//住所（漢字）

                                    str[17] = RecTypeKbn.Substring(381, 2);//事務区分

                                    str[18] = RecTypeKbn.Substring(383, 2);//予備（２桁）

                                    str[19] = RecTypeKbn.Substring(385, 4);//所得証明対象年

                                    str[20] = RecTypeKbn.Substring(389, 8);//所得証明年月日

                                    str[21] = RecTypeKbn.Substring(397, 1);//所得情報設定表示１

                                    str[22] = RecTypeKbn.Substring(398, 1);//所得情報設定表示２

                                    str[23] = RecTypeKbn.Substring(399, 1);//所得情報設定表示３

                                    str[24] = RecTypeKbn.Substring(400, 10);//世帯課税区分／前年所得合計額1

                                    str[25] = RecTypeKbn.Substring(410, 9);//前年所得合計額２

                                    str[26] = RecTypeKbn.Substring(419, 9);//控除額／雑損控除額

                                    str[27] = RecTypeKbn.Substring(428, 9);//控除額／医療費控除額

                                    str[28] = RecTypeKbn.Substring(437, 9);//控除額／社会保険料控除額

                                    str[29] = RecTypeKbn.Substring(446, 9);//控除額／小規模企業共済掛金控除額

                                    str[30] = RecTypeKbn.Substring(455, 9);//控除額／配偶者特別控除額

                                    str[31] = RecTypeKbn.Substring(464, 9);//控除額／免除所得額

                                    str[32] = RecTypeKbn.Substring(473, 1);//本人控除該当表示／障害者控除該当表示

                                    str[33] = RecTypeKbn.Substring(474, 1);//本人控除該当表示／特別障害者控除該当表示

                                    str[34] = RecTypeKbn.Substring(475, 1);//本人控除該当表示／寡婦（夫）控除該当表示

                                    str[35] = RecTypeKbn.Substring(476, 1);//本人控除該当表示／寡婦（夫）特例控除該当表示

                                    str[36] = RecTypeKbn.Substring(477, 1);//本人控除該当表示／勤労学生控除該当表示

                                    str[37] = RecTypeKbn.Substring(478, 2);//対象者数／控除対象配偶者扶養親族人数

                                    str[38] = RecTypeKbn.Substring(480, 2);//対象者数／老人控除対象配偶者・老人扶養親族人数

                                    str[39] = RecTypeKbn.Substring(482, 2);//対象者数／障害者控除対象配偶者・扶養親族人数

                                    str[40] = RecTypeKbn.Substring(484, 2);//対象者数／特別障害者控除対象配偶者・扶養親族人数

                                    str[41] = RecTypeKbn.Substring(486, 2);//対象者数／特定扶養親族人数

                                    str[42] = RecTypeKbn.Substring(488, 2);//対象者数／16歳以上19歳未満扶養親族人数

                                    str[43] = RecTypeKbn.Substring(490, 10);//予備（１０桁）

                                }
                                else if (RecordType == "3")
                                {
                                    // The trailer also needs at least 500 characters after the
                                    // second comma, because str[8] takes 470 characters from
                                    // offset 30.
                                    str[0] = RecTypeKbn.Substring(0, 1);//ﾚｺｰﾄﾞ区分3

                                    str[1] = RecTypeKbn.Substring(1, 5);//市町村番号

                                    str[2] = RecTypeKbn.Substring(6, 3);//年金保険者コード

                                    str[3] = RecTypeKbn.Substring(9, 2);//通知内容コード

                                    str[4] = RecTypeKbn.Substring(11, 1);//媒体コード

                                    str[5] = RecTypeKbn.Substring(12, 1);//制度コード

                                    str[6] = RecTypeKbn.Substring(13, 8);//作成年月日

                                    str[7] = RecTypeKbn.Substring(21, 9);//合計件数

                                    str[8] = RecTypeKbn.Substring(30, 470);//予備（４７０桁）
                                }

                                // A detail record of any other kind leaves str[0] empty, so none
                                // of the three branches below runs for it. Its counting and the
                                // order bookkeeping still run.
                                RecordKbn = str[0];//レコード区分

                                // ErrorShori adds to these counters, so resetting them here lets
                                // the code below classify the current record by its own errors
                                // only.
                                iSyushinS = 0;
                                iSyushinF = 0;

                                // Only the very first data record is checked for being a header;
                                // the check records 301 and carries on with the rest of the
                                // record.
                                if (recordNum == 0)
                                {
                                    if (RecordKbn != "1")
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "1", "301", str[0], "レコード区分", false);
                                    }
                                }

                                if (RecordKbn == "1")
                                {
                                    #region データ1レコード目
                                    // A header after the first data record must follow a trailer,
                                    // which the second pass tracks through RecordTypeKoteisSort.
                                    if (recordNum != 0)
                                    {
                                        if (RecordTypeKoteisSort != "3")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "1", "301", str[0], "レコード区分", false);
                                        }
                                    }
                                    ret = PUC73ComUtil.numCheck(str[1]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "2", "302", str[1], "市町村コード", false);
                                    }

                                    ret = PUC73ComUtil.numCheck(str[2]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "3", "304", str[2], "年金保険者コード", false);
                                    }
                                    // The insurer code must also be a key in hsNenkinHokensyaData;
                                    // it can pass the digit check and still fail here with 305.
                                    if (!hsNenkinHokensyaData.ContainsKey(str[2]))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "3", "305", str[2], "年金保険者コード", false);
                                    }

                                    ret = PUC73ComUtil.numCheck(str[3]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "4", "306", str[3], "通知内容コード", false);
                                    }
                                    // Every record kind accepts only notification code "71", and
                                    // detail and trailer records must also repeat their header's
                                    // code.
                                    if (str[3] != "71")
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "4", "307", str[3], "通知内容コード", false);
                                    }
                                    ret = PUC73ComUtil.MediacdCheck(str[4]);

                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "5", "308", str[4], "媒体コード", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[5]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "6", "309", str[5], "制度コード", false);
                                    }
                                    if (str[5] != "4")
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "6", "310", str[5], "制度コード", false);
                                    }
                                    // CreateDateCheck needs a valid date, no later than ShoriYM as
                                    // judged by MiraiDateCheck, and in the same year as ShoriYM.
                                    ret = CreateDateCheck(str[6], ShoriYM);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "7", "311", str[6], "作成年月日", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[7]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "8", "312", str[7], "所得証明対象年", false);
                                    }
                                    // The header's income year must be the system year minus one,
                                    // compared as text; for example, "2023" passes when run in
                                    // 2024.
                                    if (str[7] != Convert.ToString(wkYear - 1))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "8", "313", str[7], "所得証明対象年", false);
                                    }
                                    // The reserved area must hold only half-width spaces, judging
                                    // by how a nonzero result from HankakuAllSpaceCheck is treated
                                    // throughout this method.
                                    ret = PUC73ComUtil.HankakuAllSpaceCheck(str[8]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "9", "314", str[8], "予備（４７５桁）", false);
                                    }
                                    //データ項番1から順番に格納
                                    RecordTypeKoteisMun = str[1];//市町村
                                    // These header values are the reference that the detail and
                                    // trailer records of the same group are compared against.
                                    RecordTypeNenkinM = str[2];//年金保険者
                                    RecordTypeTsuchiCD = str[3];//通知内容
                                    RecordTypeSeido = str[5];//制度区分
                                    #endregion
                                }
                                else if (RecordKbn == "2")
                                {
                                    #region データ2レコード目
                                    // Both flags are reset per detail record. shimeiFlg turns
                                    // false only when the insurer code is not numeric, which keeps
                                    // the int.Parse calls in the exemption tests below from
                                    // running.
                                    shimeiFlg = true;
                                    iMFlag = false;
                                    // A detail must follow a header or another detail.
                                    if (RecordTypeKoteisSort != "1" && RecordTypeKoteisSort != "2")
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "1", "401", str[0], "レコード区分", false);
                                    }

                                    ret = PUC73ComUtil.numCheck(str[1]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "2", "402", str[1], "市町村コード", false);
                                    }
                                    // The municipality, insurer, notification and system codes of
                                    // a detail must equal those of the most recent header.
                                    if (str[1] != RecordTypeKoteisMun)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "2", "403", str[1], "市町村コード", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[2]);
                                    if (ret != 0)
                                    {
                                        // Clearing shimeiFlg means every later exemption test
                                        // evaluates to false before reaching int.Parse, so the
                                        // full character checks still run for this record.
                                        shimeiFlg = false;
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "3", "405", str[2], "年金保険者コード", false);
                                    }
                                    if (str[2] != RecordTypeNenkinM)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "3", "406", str[2], "年金保険者コード", false);
                                    }

                                    ret = PUC73ComUtil.numCheck(str[3]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "4", "407", str[3], "通知内容コード", false);
                                    }
                                    if (str[3] != "71")
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "4", "408", str[3], "通知内容コード", false);
                                    }
                                    // This check and 723 are separate, so a record can report both
                                    // 408 and 409 for the same value.
                                    if (str[3] != RecordTypeTsuchiCD)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "4", "409", str[3], "通知内容コード", false);
                                    }

                                    ret = PUC73ComUtil.HankakuAllSpaceCheck(str[4]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "5", "410", str[4], "予備（１桁）", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[5]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "6", "411", str[5], "制度コード", false);
                                    }
                                    if (str[5] != "4")
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "6", "412", str[5], "制度コード", false);
                                    }
                                    if (str[5] != RecordTypeSeido)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "6", "413", str[5], "制度コード", false);
                                    }
                                    ret = CreateDateCheck(str[6], ShoriYM);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "7", "414", str[6], "作成年月日", false);
                                    }

                                    ret = PUC73ComUtil.numCheck(str[7]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "8", "415", str[7], "基礎年金番号", false);
                                    }

                                    ret = PUC73ComUtil.HankakuAllSpaceCheck(str[8]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "9", "416", str[8], "予備（４桁）", false);
                                    }
                                    ret = PUC73ComUtil.HankakuAllSpaceCheck(str[9]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "10", "417", str[9], "予備（３桁）", false);
                                    }
                                    ret = PUC73ComUtil.BirthDateCheck(str[10]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "11", "418", str[10], "生年月日", false);

                                    }
                                    ret = PUC73ComUtil.SeibetsuCheck(str[11]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "12", "419", str[11], "性別", false);

                                    }
                                    // The character check runs before the exemption test, but its
                                    // result is used only when the record is not exempt.
                                    ret = PUC73ComUtil.BadStringCheck(datachk, 0, 0);//半角カナ不許可文字チェック

                                    // Insurer codes from 594 to 685 and code 700 skip the kana
                                    // name character checks. For example, code 600 skips them,
                                    // while 593 and 686 do not.
                                    if ((shimeiFlg) && (((int.Parse(str[2]) >= int.Parse("594")) && (int.Parse(str[2]) <= int.Parse("685"))) || int.Parse(str[2]) == int.Parse("700")))
                                    {
                                        //処理なし
                                    }
                                    else
                                    {
                                        if (ret != 0)
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "13", "420", str[12], "氏名（カナ）", false);

                                        }
                                        else
                                        {
                                            ret = PUC73ComUtil.SyomonjiCheck(str[12]);
                                            if (ret != 0)
                                            {
                                                ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "13", "420", str[12], "氏名（カナ）", false);
                                            }
                                        }
                                    }

                                    // The name was trimmed at the end, so a field of only spaces
                                    // arrives empty and takes the else branch, which records both
                                    // 421 and 422.
                                    if (str[12].Length > 0)
                                    {
                                        ret = PUC73ComUtil.HankakuAllSpaceCheck(str[12]);
                                        if (ret == 0)
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "13", "421", str[12], "氏名（カナ）", false);
                                        }
                                        //1 文字目スペースチェック
                                        ret = PUC73ComUtil.HankakuAllSpaceCheck(str[12].Substring(0, 1));
                                        // A leading half-width space gives 422.
                                        if (ret == 0)
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "13", "422", str[12], "氏名（カナ）", false);
                                        }
                                        //英文カナ半角チェックに英数半角文字も実装
                                        ret = PUC73ComUtil.EnglishKanaHankakuSpaceCheck(str[12]);
                                        if (ret != 0)
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "13", "423", str[12], "氏名（カナ）", false);
                                        }
                                        //通知番号532に対応
                                        ret = PUC73ComUtil.HankakuSpaceDoubleCheck(str[12]);
                                        if (ret != 0)
                                        {
                                            // This is the only kana name error passed with
                                            // syushinFlg true, so it adds to iSyushinS instead of
                                            // iSyushinF.
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "13", "424", str[12], "氏名（カナ）", true);
                                        }
                                    }
                                    else
                                    {
                                        // An empty name reports both the all-space and the
                                        // first-character error, matching what a blank field would
                                        // have triggered.
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "13", "421", str[12], "氏名（カナ）", false);
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "13", "422", str[12], "氏名（カナ）", false);
                                    }
                                    // The missing-escape error is reported even for exempt insurer
                                    // codes; only the content checks that follow are skipped for
                                    // those.
                                    if (shiftErr[0] == -1)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "14", "425", "", "シフトコード（氏名）", false);
                                    }

                                    if ((shimeiFlg) && (((int.Parse(str[2]) >= int.Parse("594")) && (int.Parse(str[2]) <= int.Parse("685"))) || int.Parse(str[2]) == int.Parse("700")))
                                    {
                                        //処理なし
                                    }
                                    else
                                    {
                                        // A space or DEL found in the kanji name area reports 426
                                        // without running the character check.
                                        if (shiftErr[4] == -1)
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "15", "426", str[13], "氏名（漢字）", false);
                                        }
                                        else
                                        {
                                            ret = PUC73ComUtil.BadStringCheck(datachk, 1, 0);//全角不許可文字チェック

                                            if (ret != 0)
                                            {
                                                ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "15", "426", str[13], "氏名（漢字）", false);

                                            }
                                        }
                                    }
                                    if (shiftErr[1] == -1)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "16", "427", "", "シフトコード（氏名）", false);
                                    }
                                    // The seven-character postal code at offset 128 is checked by
                                    // PostNOCheck; exempt insurer codes do not skip it.
                                    ret = PUC73ComUtil.PostNOCheck(str[14]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "17", "428", str[14], "郵便番号", false);

                                    }

                                    if ((shimeiFlg) && (((int.Parse(str[2]) >= int.Parse("594")) && (int.Parse(str[2]) <= int.Parse("685"))) || int.Parse(str[2]) == int.Parse("700")))
                                    {
                                        //処理なし
                                    }
                                    else
                                    {
                                        ret = PUC73ComUtil.BadStringCheck(datachk, 0, 1);//半角カナ不許可文字チェック
                                        if (ret != 0)
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "18", "429", str[15], "住所（カナ）", false);
                                        }
                                        else
                                        {
                                            ret = PUC73ComUtil.SyomonjiCheck(str[15]);
                                            if (ret != 0)
                                            {
                                                ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "18", "429", str[15], "住所（カナ）", false);
                                            }
                                        }
                                    }
                                    // Same pattern as the kana name: after trimming, an empty
                                    // address records both 430 and 431.
                                    if (str[15].Length > 0)
                                    {
                                        ret = PUC73ComUtil.HankakuAllSpaceCheck(str[15]);
                                        if (ret == 0)
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "18", "430", str[15], "住所（カナ）", false);
                                        }
                                        ret = PUC73ComUtil.HankakuAllSpaceCheck(str[15].Substring(0, 1));
                                        if (ret == 0)
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "18", "431", str[15], "住所（カナ）", false);
                                        }
                                    }
                                    else
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "18", "430", str[15], "住所（カナ）", false);
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "18", "431", str[15], "住所（カナ）", false);
                                    }
                                    // Double half-width spaces in the address are passed with
                                    // syushinFlg true, like 424 for the name.
                                    ret = PUC73ComUtil.HankakuSpaceDoubleCheck(str[15]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "18", "432", str[15], "住所（カナ）", true);//通知番号532に対応
                                    }

                                    // The kanji address content is checked only when its opening
                                    // escape sequence is present and the JIS-decoded address is
                                    // not empty after trimming.
                                    if (shiftErr[2] == -1)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "19", "433", "", "シフトコード（住所）", false);
                                    }
                                    else if (str[16].Length > 0)
                                    {
                                        if ((shimeiFlg) && (((int.Parse(str[2]) >= int.Parse("594")) && (int.Parse(str[2]) <= int.Parse("685"))) || int.Parse(str[2]) == int.Parse("700")))
                                        {
                                            //処理なし
                                        }
                                        else
                                        {
                                            if (shiftErr[5] == -1)
                                            {
                                                ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "20", "434", str[16], "住所（漢字）", false);
                                            }
                                            else
                                            {
                                                ret = PUC73ComUtil.BadStringCheck(datachk, 1, 1);
                                                if (ret != 0)
                                                {
                                                    ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "20", "434", str[16], "住所（漢字）", false);
                                                }
                                            }
                                        }
                                    }
                                    // The closing escape after the address is checked on its own,
                                    // whatever the result of the opening escape.
                                    if (shiftErr[3] == -1)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "21", "435", "", "シフトコード（住所）", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[17]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "22", "436", str[17], "事務区分", false);
                                    }
                                    ret = PUC73ComUtil.JimuKubunCheck(str[17]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "22", "437", str[17], "事務区分", false);
                                    }
                                    ret = PUC73ComUtil.HankakuAllSpaceCheck(str[18]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "23", "438", str[18], "予備（２桁）", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[19]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "24", "439", str[19], "所得証明対象年", false);
                                    }
                                    else
                                    {
                                        // The target year of the income certificate must be the
                                        // system year minus one; a non-numeric value reports 439
                                        // once and is not parsed.
                                        if (int.Parse(str[19]) != (wkYear - 1))
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "24", "439", str[19], "所得証明対象年", false);
                                        }
                                    }
                                    ret = PUC73ComUtil.numCheck(str[20]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "25", "440", str[20], "所得証明年月日", false);
                                    }
                                    else
                                    {
                                        ret = PUC73ComUtil.IsDateCheck(str[20]);
                                        if (ret != 0)
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "25", "440", str[20], "所得証明年月日", false);
                                        }
                                        else
                                        {
                                            // The certificate date must be a valid date in the
                                            // current system year, so in 2024 "20240115" passes
                                            // and "20231231" reports 440.
                                            if (int.Parse(str[20].Substring(0, 4)) != wkYear)
                                            {
                                                ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "25", "440", str[20], "所得証明年月日", false);
                                            }
                                        }
                                    }
                                    ret = PUC73ComUtil.numCheck(str[21]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "28", "441", str[21], "所得情報設定表示１", false);
                                    }
                                    // The first two display flags accept 1–5 and the third accepts
                                    // 1–3. A non-digit value gets both the numeric error and the
                                    // range error.
                                    if ((str[21] != "1") && (str[21] != "2") && (str[21] != "3") && (str[21] != "4") && (str[21] != "5"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "28", "442", str[21], "所得情報設定表示１", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[22]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "29", "443", str[22], "所得情報設定表示２", false);
                                    }
                                    if ((str[22] != "1") && (str[22] != "2") && (str[22] != "3") && (str[22] != "4") && (str[22] != "5"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "29", "444", str[22], "所得情報設定表示２", false);
                                    }

                                    ret = PUC73ComUtil.numCheck(str[23]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "30", "445", str[23], "所得情報設定表示３", false);
                                    }
                                    if ((str[23] != "1") && (str[23] != "2") && (str[23] != "3"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "30", "446", str[23], "所得情報設定表示３", false);
                                    }
                                    // The first character of str[24] is the household tax class,
                                    // which must be 0, 1 or 2; the blocks below then narrow it by
                                    // the first display flag.
                                    if (str[24].Substring(0, 1) != "0" && str[24].Substring(0, 1) != "1" && str[24].Substring(0, 1) != "2")
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "31", "447", str[24].Substring(0, 1), "老齢の事務に係る所得情報等／世帯課税区分", false);
                                    }

                                    // Display flag 1 or 4 requires class 0, flag 3 or 5 allows 0
                                    // or 1, and flag 2 requires 1 or 2.
                                    if (str[21] == "1" || str[21] == "4")
                                    {
                                        if (str[24].Substring(0, 1) != "0")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "31", "448", str[24].Substring(0, 1), "老齢の事務に係る所得情報等／世帯課税区分", false);
                                        }
                                    }
                                    if (str[21] == "3" || str[21] == "5")
                                    {
                                        if (str[24].Substring(0, 1) != "0" && str[24].Substring(0, 1) != "1")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "31", "449", str[24].Substring(0, 1), "老齢の事務に係る所得情報等／世帯課税区分", false);
                                        }
                                    }
                                    if ((str[21] == "2") && (str[24].Substring(0, 1) != "1" && str[24].Substring(0, 1) != "2"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "31", "450", str[24].Substring(0, 1), "老齢の事務に係る所得情報等／世帯課税区分", false);
                                    }

                                    // The nine digits after the tax class must be numeric. When
                                    // they are not, 452 is also reported unless the first flag is
                                    // "2". When they are numeric, the amount must be zero unless
                                    // the first flag is 2, 3 or 5.
                                    ret = PUC73ComUtil.numCheck(str[24].Substring(1, 9));
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "32", "451", str[24].Substring(1, 9), "老齢の事務に係る所得情報等／前年所得合計額１", false);
                                        if (str[21] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "32", "452", str[24].Substring(1, 9), "老齢の事務に係る所得情報等／前年所得合計額１", false);
                                        }
                                    }
                                    else if ((str[21] != "2") && (str[21] != "3") && (str[21] != "5") && int.Parse(str[24].Substring(1, 9)) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "32", "452", str[24].Substring(1, 9), "老齢の事務に係る所得情報等／前年所得合計額１", false);

                                    }
                                    // From here to str[31], each amount is required to be numeric,
                                    // and it must be zero unless the second display flag is "2".
                                    ret = PUC73ComUtil.numCheck(str[25]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "33", "453", str[25], "障害又は遺族の事務に係る所得情報等／前年の所得／前年所得合計額２", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "33", "454", str[25], "障害又は遺族の事務に係る所得情報等／前年の所得／前年所得合計額２", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[25]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "33", "454", str[25], "障害又は遺族の事務に係る所得情報等／前年の所得／前年所得合計額２", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[26]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "34", "455", str[26], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／雑損控除額", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "34", "456", str[26], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／雑損控除額", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[26]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "34", "456", str[26], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／雑損控除額", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[27]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "35", "457", str[27], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／医療費控除額", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "35", "458", str[27], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／医療費控除額", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[27]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "35", "458", str[27], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／医療費控除額", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[28]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "36", "459", str[28], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／社会保険料控除額", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "36", "460", str[28], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／社会保険料控除額", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[28]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "36", "460", str[28], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／社会保険料控除額", false);

                                    }
                                    ret = PUC73ComUtil.numCheck(str[29]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "37", "461", str[29], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／小規模企業共済掛金控除額", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "37", "462", str[29], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／小規模企業共済掛金控除額", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[29]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "37", "462", str[29], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／小規模企業共済掛金控除額", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[30]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "38", "463", str[30], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／配偶者特別控除額", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "38", "464", str[30], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／配偶者特別控除額", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[30]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "38", "464", str[30], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／配偶者特別控除額", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[31]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "39", "465", str[31], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／免除所得額", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "39", "466", str[31], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／免除所得額", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[31]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "39", "466", str[31], "障害又は遺族の事務に係る所得情報等／前年の所得／控除額／免除所得額", false);
                                    }
                                    // Each deduction indicator must be "0" when the second display
                                    // flag is not "2", and "0" or "1" when it is.
                                    ret = PUC73ComUtil.numCheck(str[32]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "40", "467", str[32], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／障害者控除該当表示", false);
                                    }
                                    if ((str[22] != "2") && (str[32] != "0"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "40", "468", str[32], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／障害者控除該当表示", false);
                                    }
                                    if ((str[22] == "2") && (str[32] != "0") && (str[32] != "1"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "40", "469", str[32], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／障害者控除該当表示", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[33]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "41", "470", str[33], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／特別障害者控除該当表示", false);
                                    }
                                    if ((str[22] != "2") && (str[33] != "0"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "41", "471", str[33], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／特別障害者控除該当表示", false);
                                    }
                                    if ((str[22] == "2") && (str[33] != "0") && (str[33] != "1"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "41", "472", str[33], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／特別障害者控除該当表示", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[34]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "42", "473", str[34], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／寡婦（夫）控除該当表示", false);
                                    }
                                    if ((str[22] != "2") && (str[34] != "0"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "42", "474", str[34], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／寡婦（夫）控除該当表示", false);
                                    }
                                    if ((str[22] == "2") && (str[34] != "0") && (str[34] != "1"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "42", "475", str[34], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／寡婦（夫）控除該当表示", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[35]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "43", "476", str[35], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／寡婦（夫）控除特例該当表示", false);
                                    }
                                    if ((str[22] != "2") && (str[35] != "0"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "43", "477", str[35], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／寡婦（夫）控除特例該当表示", false);
                                    }
                                    if ((str[22] == "2") && (str[35] != "0") && (str[35] != "1"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "43", "478", str[35], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／寡婦（夫）控除特例該当表示", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[36]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "44", "479", str[36], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／勤労学生控除該当表示", false);
                                    }
                                    if ((str[22] != "2") && (str[36] != "0"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "44", "480", str[36], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／勤労学生控除該当表示", false);
                                    }
                                    if ((str[22] == "2") && (str[36] != "0") && (str[36] != "1"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "44", "481", str[36], "障害又は遺族の事務に係る所得情報等／本人控除該当表示／勤労学生控除該当表示", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[37]);
                                    if (ret != 0)
                                    {
                                        // iMFlag marks a non-numeric dependant count, so the sum
                                        // check below does not call int.Parse on it. It is cleared
                                        // at the start of each detail record, so the sum check is
                                        // skipped only for the record that set it.
                                        iMFlag = true;
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "45", "482", str[37], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／控除対象配偶者扶養親族人数", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "45", "483", str[37], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／控除対象配偶者扶養親族人数", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[37]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "45", "483", str[37], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／控除対象配偶者扶養親族人数", false);
                                    }
                                    // The elderly count, like the spouse/dependant, specific and
                                    // 16–18 counts, sets iMFlag when not numeric because it is
                                    // summed at 1320; the two disability counts are not summed and
                                    // do not set it.
                                    ret = PUC73ComUtil.numCheck(str[38]);
                                    if (ret != 0)
                                    {
                                        iMFlag = true;
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "46", "484", str[38], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／老人控除対象配偶者老人扶養親族人数", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "46", "485", str[38], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／老人控除対象配偶者老人扶養親族人数", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[38]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "46", "485", str[38], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／老人控除対象配偶者老人扶養親族人数", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[39]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "47", "486", str[39], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／障害者控除対象配偶者扶養親族人数", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "47", "487", str[39], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／障害者控除対象配偶者扶養親族人数", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[39]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "47", "487", str[39], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／障害者控除対象配偶者扶養親族人数", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[40]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "48", "488", str[40], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／特別障害者控除対象配偶者扶養親族人数", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "48", "489", str[40], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／特別障害者控除対象配偶者扶養親族人数", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[40]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "48", "489", str[40], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／特別障害者控除対象配偶者扶養親族人数", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[41]);
                                    if (ret != 0)
                                    {
                                        iMFlag = true;
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "49", "490", str[41], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／特定扶養親族人数", false);
                                        if (str[22] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "49", "491", str[41], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／特定扶養親族人数", false);
                                        }
                                    }
                                    else if ((str[22] != "2") && int.Parse(str[41]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "49", "491", str[41], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／特定扶養親族人数", false);
                                    }
                                    // Unlike the counts above, this count is tied to the third
                                    // display flag: it must be zero unless str[23] is "2".
                                    ret = PUC73ComUtil.numCheck(str[42]);
                                    if (ret != 0)
                                    {
                                        iMFlag = true;
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "50", "492", str[42], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／１６歳以上１９歳未満扶養親族人数", false);
                                        if (str[23] != "2")
                                        {
                                            ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "50", "493", str[42], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／１６歳以上１９歳未満扶養親族人数", false);
                                        }
                                    }
                                    else if ((str[23] != "2") && int.Parse(str[42]) != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "50", "493", str[42], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／１６歳以上１９歳未満扶養親族人数", false);
                                    }
                                    // The third flag must agree with the second: 1 needs 1, 2
                                    // needs 2 or 3, and 3 needs 2 to 5. For example, str[23] "1"
                                    // with str[22] "2" reports 494.
                                    if ((str[23] == "1") && (str[22] != "1"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "50", "494", str[42], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／１６歳以上１９歳未満扶養親族人数", false);
                                    }
                                    if ((str[23] == "2") && (str[22] != "2" && str[22] != "3"))
                                    {

                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "50", "495", str[42], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／１６歳以上１９歳未満扶養親族人数", false);
                                    }

                                    if ((str[23] == "3") && (str[22] != "2" && str[22] != "3" && str[22] != "4" && str[22] != "5"))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "50", "496", str[42], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／１６歳以上１９歳未満扶養親族人数", false);
                                    }

                                    // When the second flag is "2", the spouse/dependant count must
                                    // be at least the sum of the elderly, specific and 16–18
                                    // counts. For example, 03 against 01 + 01 + 02 = 4 reports
                                    // 497.
                                    if ((iMFlag == false) && (str[22] == "2") && int.Parse(str[37]) < (int.Parse(str[38]) + int.Parse(str[41]) + int.Parse(str[42])))
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], str[12], recordNum + 1, str[0], "45", "497", str[37], "障害又は遺族の事務に係る所得情報等／扶養親族等の数／控除対象配偶者扶養親族人数", false);
                                    }

                                    ret = PUC73ComUtil.HankakuAllSpaceCheck(str[43]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "51", "498", str[43], "予備（１０桁）", false);
                                    }
                                    #endregion
                                }
                                else if (RecordKbn == "3")
                                {
                                    #region データ3レコード目

                                    // A trailer must come straight after a detail record.
                                    if (RecordTypeKoteisSort != "2")
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "1", "501", str[0], "レコード区分", false);
                                    }

                                    ret = PUC73ComUtil.numCheck(str[1]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "2", "502", str[1], "市町村コード", false);
                                    }
                                    if (str[1] != RecordTypeKoteisMun)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "2", "503", str[1], "市町村コード", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[2]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "3", "505", str[2], "年金保険者コード", false);
                                    }
                                    if (str[2] != RecordTypeNenkinM)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "3", "506", str[2], "年金保険者コード", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[3]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "4", "507", str[3], "通知内容コード", false);
                                    }
                                    if (str[3] != "71")
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "4", "508", str[3], "通知内容コード", false);
                                    }
                                    if (str[3] != RecordTypeTsuchiCD)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "4", "509", str[3], "通知内容コード", false);
                                    }
                                    ret = PUC73ComUtil.HankakuAllSpaceCheck(str[4]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "5", "510", str[4], "予備（１桁）", false);
                                    }
                                    ret = PUC73ComUtil.numCheck(str[5]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "6", "511", str[5], "制度コード", false);
                                    }
                                    if (str[5] != "4")
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "6", "512", str[5], "制度コード", false);
                                    }
                                    if (str[5] != RecordTypeSeido)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "6", "513", str[5], "制度コード", false);
                                    }
                                    ret = CreateDateCheck(str[6], ShoriYM);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "7", "514", str[6], "作成年月日", false);
                                    }
                                    // The trailer's total count is only checked for digits here.
                                    ret = PUC73ComUtil.numCheck(str[7]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "8", "515", str[7], "合計件数", false);
                                    }
                                    ret = PUC73ComUtil.HankakuAllSpaceCheck(str[8]);
                                    if (ret != 0)
                                    {
                                        ErrorShori(FileType, ref ghd, ShoriYM, str[3], "", recordNum + 1, str[0], "9", "516", str[8], "予備（４７０桁）", false);

                                    }
                                    #endregion
                                }
                                if (RecordKbn == "1")
                                {
                                    // befShichosonCD holds the municipality number (str[1])
                                    // of the previous header. A header with a different number
                                    // sets muniDiffFlg, which fails the whole file with 609 after
                                    // the pass.
                                    if (befShichosonCD != "")
                                    {
                                        if (str[1] != befShichosonCD)
                                        {
                                            muniDiffFlg = 1;
                                        }
                                    }
                                    befShichosonCD = str[1];
                                }
                                // Set on every data record, whatever its kind or result.
                                fileData.zeroFlg = "0";//年金保険者無しフラグ
                                tsuchiNaiyou = str[3];

                                // Any error passed with syushinFlg false puts the record in
                                // ErrRecordCount. A record whose only errors are 424 or 432 goes
                                // into NormalRecordCount, and a record with no errors into
                                // RecordCount.
                                if (iSyushinF > 0)//情報修正算定エラーの件数
                                {
                                    ghd.ErrRecordCount = ghd.ErrRecordCount + 1;
                                }
                                else if (iSyushinS > 0)//情報修正算定正常の件数
                                {
                                    ghd.NormalRecordCount = ghd.NormalRecordCount + 1;
                                }
                                else
                                {
                                    ghd.RecordCount = ghd.RecordCount + 1;
                                }

                                // gld keeps one entry per notification code. The entry touched by
                                // the current record is removed and added again, so it always ends
                                // up last.
                                if (gld.Count > 0)
                                {
                                    // The common case of the same code as the previous record
                                    // updates the last entry in place of searching.
                                    if (((getListData)gld[gld.Count - 1]).TsuchiNaiyou == tsuchiNaiyou)
                                    {
                                        listData = (getListData)gld[gld.Count - 1];
                                        listData.TsuchiNaiyou = tsuchiNaiyou;
                                        listData.CheckCount = ((getListData)gld[gld.Count - 1]).CheckCount + 1;

                                        if (iSyushinF > 0)
                                        {
                                            listData.ErrRecordCount = ((getListData)gld[gld.Count - 1]).ErrRecordCount + 1;
                                        }
                                        else if (iSyushinS > 0)
                                        {
                                            listData.NormalRecordCount = ((getListData)gld[gld.Count - 1]).NormalRecordCount + 1;
                                        }
                                        else
                                        {
                                            listData.RecordCount = ((getListData)gld[gld.Count - 1]).RecordCount + 1;
                                        }
                                        gld.RemoveAt(gld.Count - 1);
                                    }
                                    else
                                    {
                                        listData = new getListData();
                                        i = 0;

                                        // chkFlg is reset only after a match, so it is 0 again
                                        // before each search, and i keeps the matched index after
                                        // the break.
                                        for (i = 0; i < gld.Count; i++)
                                        {
                                            if (tsuchiNaiyou == ((getListData)gld[i]).TsuchiNaiyou)
                                            {
                                                chkFlg = 1;
                                                break;
                                            }
                                        }
                                        // An earlier entry with the same code is updated, taken
                                        // out at its old index and added again at the end.
                                        if (chkFlg == 1)//同じ通知内容が既にある時
                                        {
                                            listData = (getListData)gld[i];
                                            listData.CheckCount = ((getListData)gld[i]).CheckCount + 1;
                                            if (iSyushinF > 0)
                                            {
                                                listData.ErrRecordCount = ((getListData)gld[i]).ErrRecordCount + 1;
                                            }
                                            else if (iSyushinS > 0)
                                            {
                                                listData.NormalRecordCount = ((getListData)gld[i]).NormalRecordCount + 1;
                                            }
                                            else
                                            {
                                                listData.RecordCount = ((getListData)gld[i]).RecordCount + 1;
                                            }
                                            gld.RemoveAt(i);
                                            chkFlg = 0;
                                        }
                                        else//通知内容変わり
                                        {
                                            listData.TsuchiNaiyou = tsuchiNaiyou;
                                            listData.CheckCount = 1;
                                            if (iSyushinF > 0)
                                            {
                                                listData.ErrRecordCount = 1;
                                            }
                                            else if (iSyushinS > 0)
                                            {
                                                listData.NormalRecordCount = 1;
                                            }
                                            else
                                            {
                                                listData.RecordCount = 1;
                                            }
                                        }
                                    }

                                    // Runs after both the update and the new-entry branches.
                                    gld.Add(listData);
                                }
                                else//データなしならカウント
                                {
                                    // Reached only while gld is empty, so it uses the getListData
                                    // created at the start of the method.
                                    listData.TsuchiNaiyou = tsuchiNaiyou;
                                    listData.CheckCount = 1;

                                    if (iSyushinF > 0)
                                    {
                                        listData.ErrRecordCount = 1;
                                    }
                                    else if (iSyushinS > 0)
                                    {
                                        listData.NormalRecordCount = 1;
                                    }
                                    else
                                    {
                                        listData.RecordCount = 1;
                                    }

                                    gld.Add(listData);
                                }

                                // Remembered so the next record's kind can be checked against this
                                // one.
                                RecordTypeKoteisSort = RecordKbn;
                                recordNum++;  //レコード毎に件数カウント
                                // Continues the bar from where the first pass left it. With 10
                                // counted data lines the last record sets 10 + 4 + 10 = 24, which
                                // equals the maximum when the kind-1 total is also 10.
                                frmPUCG73.prgMessage3.Value = (recordNum + 4 + (gcd.FileRecordCount));//表示を進める
                                Application.DoEvents();

                                if (frmPUCG73.canceled)
                                {
                                    break;
                                }
                                //改行文字なくなります時に、１行目を検査
                                if (jisLine.Length > 512)
                                {
                                    PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "607", "不正な桁数のレコード、もしくは不正な改行コードが存在します。", ShoriYM, ref gcd, ref ghd);
                                    return -1;
                                }
                            }
                        }//if (RecType2 == "2")
                    }//while (sr.Peek() >= 0) 

                    //処理を中止した時の終了処理
                    if (frmPUCG73.canceled)
                    {
                        if (sr != null)
                        {
                            sr.Close();
                        }
                        if (sr2 != null)
                        {
                            sr2.Close();
                        }
                        if (writer != null)
                        {
                            writer.Close();
                        }

                        // A cancelled run deletes the partial error file before returning -8.
                        if (File.Exists(tempFile))
                        {
                            File.Delete(tempFile);
                        }
                        return -8;
                    }

                    //市町村番号チェック
                    if (muniDiffFlg == 1)
                    {
                        // Unlike the item errors, a municipality mismatch fails the file with 609
                        // and returns -1 right away.
                        PUC73_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "609", "市町村コードが異なるレコードが存在します。", ShoriYM, ref gcd, ref ghd);
                        return -1;
                    }

                    // Codes hit more than 100 times are listed as "k," in err100; for example, 150
                    // hits of 420 give 100 written lines and "420," appended. A code with exactly
                    // 100 hits is not listed.
                    for (int k = 300; k < 600; k++)
                    {
                        if (errCount[k] > 100)
                        {
                            fileData.err100 += k.ToString() + ",";
                        }
                    }
                }
                catch (System.IO.IOException ex)
                {
                    // An IOException while opening or reading either file, or while ErrorShori
                    // writes, ends with 13102.
                    PUC73ComUtil.MsgLog("ファイルオープン処理が異常終了しました。");
                    PUC73ComUtil.MsgLog(ex.Message);
                    ErrorCd = 13102;
                    ErrorMSG = "ファイル名：" + Path.GetFileName(TemporaryFilePath) + "のOPENに失敗しました。";
                    return -9;
                }
                catch (Exception ex)
                {
                    // Any other exception in the second pass, such as a Substring or int.Parse
                    // failure on a malformed record, ends with 13105.
                    PUC73ComUtil.MsgLog("345系チェック処理が異常終了しました。");
                    PUC73ComUtil.MsgLog(ex.Message);
                    ErrorCd = 13105;
                    ErrorMSG = "ファイルチェック処理で予期せぬエラーが発生しました。";
                    return -9;
                }
                finally
                {
                    // Runs on every exit from the second pass, including the early -1 returns, so
                    // both readers and the writer are closed.
                    if (sr != null)
                    {
                        sr.Close();  //ファイルを閉じる
                    }
                    if (sr2 != null)
                    {
                        sr2.Close();  //ファイルを閉じる
                    }
                    if (writer != null)
                    {
                        writer.Close();
                    }
                }
                #endregion 2．項目：項目単位チェック

                // Reached only when neither pass returned early, so this is 0 unless ErrorShori or
                // PUC73_ErrSyori set it to -1.
                return retFlg;
            }
            catch (Exception ex)
            {
                PUC73ComUtil.MsgLog("ファイルチェック処理が異常終了しました。");
                PUC73ComUtil.MsgLog(ex.Message);
                // A null path makes Path.GetFileName return null, so the Substring at the top
                // throws and this branch reports 13001; an empty path gives an empty name and the
                // same code.
                string fileName = Path.GetFileName(TemporaryFilePath);
                if (fileName == "" || fileName == null)
                {
                    ErrorCd = 13001;
                    ErrorMSG = "引数：TemporaryFilePathの値がありません。";
                }
                else
                {
                    ErrorCd = 13102;
                    ErrorMSG = "ファイル名：" + Path.GetFileName(TemporaryFilePath) + "のOPENに失敗しました。";
                }
                return -9;
            }
        }
        #endregion

        /// <summary>
        /// 作成年月日チェック
        /// </summary>
        /// <param name="strDate">チェック対象文字列</param>
        /// <param name="SyoriYM">処理年月</param>
        /// <returns>0:正常 -1:エラー</returns>
        private static Int32 CreateDateCheck(String strDate, DateTime SyoriYM)
        {
            // The checks run in order and stop at the first that fails; any exception, such as a
            // string too short for Substring, is also reported as -1.
            try
            {
                Int32 iNum = 0; //汎用
                //数値チェック
                iNum = PUC73ComUtil.numCheck(strDate);
                if (iNum == -1)
                {
                    return iNum;
                }

                //日付チェック
                iNum = PUC73ComUtil.IsDateCheck(strDate);
                if (iNum == -1)
                {
                    return iNum;
                }

                //未来日チェック
                iNum = PUC73ComUtil.MiraiDateCheck(strDate, SyoriYM);
                if (iNum == -1)
                {
                    return iNum;
                }
                //値が処理年と同じでない場合は異常
                if (int.Parse(strDate.Substring(0, 4)) != SyoriYM.Year)
                {
                    // For example, with ShoriYM in 2024, "20231220" fails here even when it is a
                    // valid past date.
                    return -1;
                }

                return 0;
            }
            catch 
            {
                return -1;
            }
        }
        
        /// <summary>
        /// Number of item lines written so far, compared with hddata.iAll to cap the output.
        /// </summary>
        private Int32 iOutCount;
        
        /// <summary>
        /// エラー項目格納処理
        /// </summary>
        /// <param name="ErrCode">エラーコード</param>
        public void ErrorShori(string SysFlg, ref getHeaderData hddata, DateTime ShoriYM, string TsuchiNaiyou, string KanaName, int RecordNumber, string DataType, string ItemNumber, string ErrCode, string DispItem, string ItemTitle, Boolean syushinFlg)
        {
            // ErrorCode is parsed as an integer index into errCount, so a non-numeric or too-large
            // code throws and the catch below rethrows it.
            try
            {
                // Only the first 100 occurrences of each code are written; the counters below are
                // updated for every occurrence.
                if (errCount[int.Parse(ErrCode)] < 100) //100レコードを超えたら帳票に出力されないため、情報修正録は出力しない
                {
                    // A non-negative iAll limits the total number of lines written.
                    if(hddata.iAll >=0)
                    {
                        // Once iOutCount reaches iAll, later errors are still counted but not
                        // written, and isZenken is set to mark that lines were left out.
                        if (hddata.iAll > iOutCount)
                        {
                            // FileCheck always passes "2", so its errors take the comma-separated
                            // branch.
                            if(SysFlg == "1")
                            {
                            writer.WriteLine("<エラー情報2>");
                            writer.WriteLine("<通知内容>"+TsuchiNaiyou+"</通知内容>");
                            // Only the kana name and the item value are escaped for &, <, > and ";
                            // the other values go in as they are.
                            writer.WriteLine("<保険者氏名>" + KanaName.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;") + "</保険者氏名>");
                            // RecordNumber + 2 is what gets written; FileCheck passes recordNum +
                            // 1, so its first data record is written as 3.
                            writer.WriteLine("<格納順番>"+(RecordNumber+2)+"</格納順番>");
                            writer.WriteLine("<区分>"+DataType+"</区分>");
                            writer.WriteLine("<項番>" + ItemNumber+"</項番>");
                            writer.WriteLine("<項目見出し>" + ItemTitle+"</項目見出し>");
                            writer.WriteLine("<エラー理由>" + ErrCode+"</エラー理由>");
                            writer.WriteLine("<項目内容>" + DispItem.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;") + "</項目内容>");
                            writer.WriteLine("</エラー情報2>");
                            }
                            else
                            {
                                // Each value is quoted, and only the kana name and item value have
                                // embedded quotes doubled, as comma-separated fields require.
                                writer.WriteLine("\"D1\",\""+TsuchiNaiyou+"\",\""+KanaName.Replace("\"","\"\"")+"\",\""+(RecordNumber+2)+"\",\""+DataType+"\",\""+ItemNumber+"\",\""+ItemTitle+"\",\""+ErrCode+"\",\""+DispItem.Replace("\"","\"\"")+"\"");
                                    
                            }
                            iOutCount++;
                        }
                        else
                        {
                            hddata.isZenken = true;
                        }
                    }
                    else//システム日付取得エラーの時全件でるようにする
                    {
                        // A negative iAll writes every error without counting it in iOutCount; it
                        // uses the same two formats as above.
                        if (SysFlg == "1")
                        {
                            writer.WriteLine("<エラー情報2>");
                            writer.WriteLine("<通知内容>" + TsuchiNaiyou + "</通知内容>");
                            writer.WriteLine("<保険者氏名>" + KanaName.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;") + "</保険者氏名>");
                            writer.WriteLine("<格納順番>" + (RecordNumber + 2) + "</格納順番>");
                            writer.WriteLine("<区分>" + DataType + "</区分>");
                            writer.WriteLine("<項番>" + ItemNumber + "</項番>");
                            writer.WriteLine("<項目見出し>" + ItemTitle + "</項目見出し>");
                            writer.WriteLine("<エラー理由>" + ErrCode + "</エラー理由>");
                            writer.WriteLine("<項目内容>" + DispItem.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;") + "</項目内容>");
                            writer.WriteLine("</エラー情報2>");
                        }
                        else
                        {
                            writer.WriteLine("\"D1\",\"" + TsuchiNaiyou + "\",\"" + KanaName.Replace("\"", "\"\"") + "\",\"" + (RecordNumber + 2) + "\",\"" + DataType + "\",\"" + ItemNumber + "\",\"" + ItemTitle + "\",\"" + ErrCode + "\",\"" + DispItem.Replace("\"", "\"\"") + "\"");

                        }
                    }
              }
                // The tally grows whether or not a line was written, which is what the over-100
                // list in FileCheck relies on.
                errCount[int.Parse(ErrCode)]++;
                // The flag decides which counter this error goes to, and that counter in turn
                // decides how FileCheck classifies the current record.
                if (syushinFlg)
                {
                    iSyushinS++; //情報修正算定録正常の件数
                }
                else
                {
                    iSyushinF++; //情報修正算定録エラーの件数
                }
                hddata.ErrItemCount++;
                
                // Any single item error makes FileCheck return -1, even when FileCheck otherwise
                // finishes normally.
                retFlg = -1; 
            }
            catch (System.IO.IOException ex)
            {
                // The error is logged and then rethrown to FileCheck, whose catch blocks turn it
                // into 13102 or 13105.
                PUC73ComUtil.MsgLog("エラー情報ファイル作成処理でIOエラーが発生しました。");
                throw (ex);
            }
            catch (Exception ex)
            {
                PUC73ComUtil.MsgLog("345系エラー項目の格納処理が異常終了しました。");
                throw (ex);
            }
        }



        /// <summary>
        /// Reset by FileCheck before each data record; the same applies to iSyushinF.
        /// </summary>
        private int iSyushinS = 0;
        private int iSyushinF = 0;
        #region PUC73_ErrSyori
        /// <summary>
        /// 6系エラー時の送信票情報格納処理
        /// </summary>
        /// <param name="errCode">エラーコード</param>
        /// <param name="errMsg">エラーメッセージ</param>
        /// <param name="ctldata">管理情報を格納クラス</param>
        /// <param name="hddata">送信票情報を格納クラス</param>
        public void PUC73_ErrSyori(string mediaCD, string seidoCD, Int32 iSyusinka, Int32 iSyusinfuka, string errCode, string errMsg, DateTime ShoriYM, ref getControlData ctldata, ref getHeaderData hddata)
        {
            try
            {
                var provider = new CultureInfo("ja-JP", true);
                provider.DateTimeFormat.Calendar = new JapaneseCalendar();

                // The header data takes the media and system codes passed in, and its insurer code
                // and prefecture name are cleared.
                hddata.MediaCD = mediaCD;
                hddata.NenkinCD = "";
                hddata.SeidoCD = seidoCD;//制度cd
                // Every call in FileCheck passes 0 and 1, so each file-level error adds one to
                // ErrRecordCount.
                hddata.NormalRecordCount = hddata.NormalRecordCount + iSyusinka;
                hddata.ErrRecordCount = hddata.ErrRecordCount + iSyusinfuka;
                hddata.PrefectureName = "";
                
                // Fills three slots in order. For example, errors 611, 606 and 602 land in
                // ErrCode, ErrCodeTsu and ErrCodeTsu2, and a fourth error replaces 602 in
                // ErrCodeTsu2.
                if (hddata.ErrCode == "")
                {
                    hddata.ErrCode = errCode;
                    hddata.ErrMsg = errMsg;
                }
                else if (hddata.ErrCodeTsu == "")
                {
                    hddata.ErrCodeTsu = errCode;
                    hddata.ErrMsgTsu = errMsg;
                }
                else
                {
                    hddata.ErrCodeTsu2 = errCode;
                    hddata.ErrMsgTsu2 = errMsg;
                }

                // Sets the same flag as ErrorShori, so the error is still reported when the caller
                // continues and FileCheck returns retFlg.
                retFlg = -1;
            }
            catch (Exception ex)
            {
                // Logged and rethrown, so a failure here reaches the catch blocks of FileCheck.
                PUC73ComUtil.MsgLog("6系エラー項目の格納処理が異常終了しました。");
                throw (ex);
            }
        }

        #endregion
    }
}
