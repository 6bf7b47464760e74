/*
 * Runs an intake check on one received data file and builds a report from it, returning an integer
 * result and keeping an error code and message for the caller. DataCheck drives the whole flow:
 * PUC73_InitDataCheck validates the paths and loads the schedule and INI tables into hashtables,
 * the file checker reads the file while a progress form is shown, and PUC73_MakeReport writes the
 * report. After the report, the result is reclassified from extra record counts and two flags that
 * the file checker sets. A temporary error file beside the report folder is shared by the check
 * and report steps and deleted when DataCheck ends. ScheduleCheck and CDateCheck are separate
 * checks of the intake period and the creation date, each returning 0, -1 or -9.
 */
using System;
using System.Collections;
using System.IO;
using System.Windows.Forms;
using PUC73;

/*================================================================================
* クラス名     ：ReceiveCheck
* クラス概要   ：受付チェック処理
* 作成日付     ：
* 変更日付     ：2018/11/05
* 変更理由     ：新規作成
================================================================================*/
namespace PUC73

{
    /// <summary>
    /// Holds the outcome of the last check on its properties, so one instance is meant to be read
    /// right after the method that filled it returns.
    /// </summary>
    public class ReceiveCheck
    {
        //エラーコードプロパティ
        private int _ErrorCd;
        //エラーメッセージプロパティ
        private string _ErrorMSG;
        //受付開始年月日
        private string _SCheckStYMD;
        //受付終了年月日
        private string _SCheckEdYMD;
        /// <summary>
        /// Passed by ref to the file checker, which may raise it; DataCheck never resets it, so it
        /// keeps whatever value the file checker last left on this instance.
        /// </summary>
        private Boolean SCheduleChkErrFlg;
        /// <summary>
        /// Same handling as the schedule flag; it only affects the result when the schedule flag is
        /// not set.
        /// </summary>
        private Boolean CreateDateChkErrFlg;

        /// <summary>
        /// Starts the error code at 0 and the three strings empty, so callers reading the
        /// properties before any check get no error and no period.
        /// </summary>
        public ReceiveCheck()
        {
            ErrorCd = 0;
            ErrorMSG = string.Empty;
            SCheckStYMD = string.Empty;
            SCheckEdYMD = string.Empty;
        }

        /*================================================================================
         * プロパティ名：ErrorCd
         * 機能概要　　：エラーコードプロパティ
         * 作成日付　　：
         * 変更日付　　：2018/11/05
         ================================================================================*/
        public int ErrorCd
        {
            // Read by callers after a method returns -9 to learn the numeric cause; the codes come
            // from the 11xxx, 12xxx and 13xxx values assigned in this class or copied from the
            // file checker.
            get
            {
                return this._ErrorCd;
            }

            private set
            {
                _ErrorCd = value;
            }
        }

        /*================================================================================
         * プロパティ名：ErrorMSG
         * 機能概要　　：エラーメッセージプロパティ
         * 作成日付　　：
         * 変更日付　　：2018/11/05
         =================================================================================*/
        public string ErrorMSG
        {
            // Paired with ErrorCd; every assignment in this class sets both together, so the two
            // always describe the same failure.
            get
            {
                return this._ErrorMSG;
            }

            private set
            {
                _ErrorMSG = value;
            }
        }

        /*================================================================================
         * プロパティ名：SCheckStYMD
         * 機能概要　　：受付開始年月日プロパティ
         * 作成日付　　：
         * 変更日付　　：2018/11/05
         ================================================================================*/
        public string SCheckStYMD
        {
            // Holds the period start as an eight-digit yyyyMMdd string when ScheduleCheck sets it;
            // DataCheck instead copies it from the file checker when that check returns -1.
            get
            {
                return this._SCheckStYMD;
            }

            private set
            {
                _SCheckStYMD = value;
            }
        }

        /*================================================================================
         * プロパティ名：SCheckEdYMD
         * 機能概要　　：受付終了年月日プロパティ
         * 作成日付　　：
         * 変更日付　　：2018/11/05
         ================================================================================*/
        public string SCheckEdYMD
        {
            // Period end, filled at the same moments as SCheckStYMD and only when a period check
            // has failed.
            get
            {
                return this._SCheckEdYMD;
            }

            private set
            {
                _SCheckEdYMD = value;
            }
        }

        /*================================================================================
         * メソッド名    ：DataCheck
         * 機能概要      ：データチェック
         * 作成日付      ：
         * 更新日付      ：
         * 更新内容      ：
         戻り値: 0
                -1
                -8
                -9
         ================================================================================*/
        public int DataCheck(string TemporaryFilePath, string ReportFolder, int ListCount, int HanteiDate, string IniFilePath, int ScheduleFlg, DateTime ShoriYM)
        {
            //ファイルチェッククラスのインスタンス化
            PUC73FileCheck csFileCheck = new PUC73FileCheck();

            //エラー一時出力ファイル
            string tmpErrFile = "";

            //進捗状況画面フォームクラスのインスタンス化
            PUCG73 frmProgress = new PUCG73();

            // The finally block runs on every exit, including the early returns, so the temporary
            // error file is removed even when a step fails or is cancelled.
            try
            {
                //ログファイル名作成
                PUC73ComUtil csComUtil = new PUC73ComUtil(Application.StartupPath + PUC73Com.LOG_FILE_PATH + DateTime.Now.ToString("yyyyMMdd") + PUC73Com.LOG_FILE_NAME);

                //ログメッセージ表示(送信データパス名)
                PUC73ComUtil.MsgLog("受付チェック(PUC73)処理が開始しました。");
                // Records all input parameters in the daily log file so a failed run can be traced
                // back to its arguments.
                PUC73ComUtil.MsgLog("In Parameter>>>コード変換前データファイルパス:" + TemporaryFilePath
                                        + " 帳票ファイル保存フォルダパス:" + ReportFolder
                                        + " エラーリスト出力件数:" + ListCount
                                        + " 判定日数:" + HanteiDate
                                        + " INIファイルパス:" + IniFilePath
                                        + " スケジュールチェック:" + ScheduleFlg
                                        + " システム日付:" + ShoriYM);

                //領域定義
                int intRtn = 0;
                // Holds the value DataCheck will return; it is overwritten by the file check
                // result and may later be replaced by a more specific error category.
                int res = 0;

                //受領ファイル用領域定義
                PUC73Com.getControlData get1_ctlData = new PUC73Com.getControlData();
                // The control and header records are filled by the file checker through ref and
                // then handed to the report step, so initialising every member here guarantees the
                // report never sees unset text.
                PUC73Com.getHeaderData get1_hdData = new PUC73Com.getHeaderData();

                //被保険者IDリスト
                ArrayList get1_lstData = new ArrayList();

                //重複チェック用Hashtable
                Hashtable hsUnique = new Hashtable();

                //実施スケジュールHashtable
                Hashtable hsScheduleDate = new Hashtable();

                //年金保険者Hashtable
                Hashtable hsNenkinHokensyaData = new Hashtable();

                //媒体コード変換用Hashtable
                Hashtable hsMediaData = new Hashtable();

                // Collects per-category counts during the file check; these counts are added into
                // the header totals after the report is written.
                PUC73Com.fileDbData fileData = new PUC73Com.fileDbData();

                //構造体初期化
                get1_ctlData.DataType = "";
                get1_ctlData.FileNameType = "";
                get1_ctlData.MunicipalityCD = "";
                get1_ctlData.MediaNo = "";
                get1_ctlData.CreateDate = "";
                get1_ctlData.HokenNo = "";
                get1_ctlData.BaitaiNo = "";
                get1_ctlData.FileRecordCount = 0;
                get1_hdData.MediaCD = "";
                get1_hdData.NenkinCD = "";
                get1_hdData.SeidoCD = "";
                get1_hdData.RecordCount = 0;
                get1_hdData.ErrItemCount = 0;
                get1_hdData.NormalRecordCount = 0;
                get1_hdData.ErrRecordCount = 0;
                get1_hdData.ErrCode = "";
                get1_hdData.ErrMsg = "";
                get1_hdData.ErrCodeTsu = "";
                get1_hdData.ErrMsgTsu = "";
                get1_hdData.ErrCodeTsu2 = "";
                get1_hdData.ErrMsgTsu2 = "";
                get1_hdData.isZenken = false;
                get1_hdData.is6Err = false;
                get1_hdData.ReceiveDate = "";
                get1_hdData.PrefectureName = "";
                fileData.zeroFlg = "1";
                fileData.fCount = 0;
                fileData.kCount = 0;
                fileData.warCount = 0;
                fileData.iraiCount = 0;
                fileData.kingakuCount = 0;
                fileData.err100 = "";

                //Hashtable、管理レコード構造体、ヘッダーレコード構造体、詳細レコードのリスト構造体に設定
                intRtn = PUC73_InitDataCheck(TemporaryFilePath
                                            , ReportFolder
                                            , ListCount
                                            , HanteiDate
                                            , IniFilePath
                                            , ScheduleFlg
                                            , ShoriYM
                                            , ref hsScheduleDate
                                            , ref hsNenkinHokensyaData
                                            , ref hsMediaData
                                            , ref get1_ctlData
                                            , ref get1_hdData
                                            , ref get1_lstData
                                            , ref fileData);

                //Hashtable、管理レコード構造体、ヘッダーレコード構造体、詳細レコードのリスト構造体に設定
                if (intRtn == -9)
                {
                    // Initialisation already set ErrorCd and ErrorMSG, so the caller can read the
                    // cause; the progress form has not been shown yet, so nothing needs closing
                    // here.
                    return -9;
                }

                //エラー情報一時出力ファイルパス作成
                tmpErrFile = System.IO.Path.GetDirectoryName(ReportFolder) + "\\" + PUC73Com.TEMPFILENAME;

                //ファイルチェック処理
                frmProgress.Show();
                // Lets the progress form paint before the long file check starts on the same
                // thread.
                Application.DoEvents();
                // The file checker fills the record structures, writes problems into the temporary
                // error file, updates the progress form and may raise the two instance flags.
                intRtn = csFileCheck.FileCheck(TemporaryFilePath
                                               , ReportFolder
                                               , ListCount
                                               , HanteiDate
                                               , IniFilePath
                                               , ScheduleFlg
                                               , ShoriYM
                                               , hsScheduleDate
                                               , hsNenkinHokensyaData
                                               , ref get1_ctlData
                                               , ref get1_hdData
                                               , ref get1_lstData
                                               , tmpErrFile
                                               , ref fileData
                                               , ref frmProgress
                                               , ref SCheduleChkErrFlg
                                               , ref CreateDateChkErrFlg);
                // The file checker's error is copied onto this instance, but processing continues:
                // res is overwritten below with the same value and the report is still produced.
                if (intRtn == -9)
                {
                    ErrorCd = csFileCheck.ErrorCd;
                    ErrorMSG = csFileCheck.ErrorMSG;
                    res = -9;
                }
                // A -1 result means the intake period check failed, so the period bounds are
                // copied for the caller to show.
                if (intRtn == -1)
                {
                    SCheckStYMD = csFileCheck.SCheckStYMD;
                    SCheckEdYMD = csFileCheck.SCheckEdYMD;
                }
                // A cancel from the progress form ends the run without a report; the temporary
                // file is still deleted by the finally block.
                if (intRtn == PUC73Com.CANCEL)
                {
                    res = PUC73Com.CANCEL;
                    frmProgress.Close();
                    //ログメッセージ表示(受付チェック(PUC73)処理完了)
                    PUC73ComUtil.MsgLog("戻り値：" + res + "。受付チェック(PUC73)処理がキャンセルされました。");

                    return res;
                }

                // From here res is whatever the file checker returned, unless the reclassification
                // below replaces an RCERROR result.
                res = intRtn;

                //帳票作成処理 PUC73MakeReport
                frmProgress.prgMessage3.Maximum = 100;
                // The progress bar is shown as full and cancelling is disabled, because the report
                // step cannot be interrupted.
                frmProgress.prgMessage3.Value = 100;
                frmProgress.cmdCancel.Enabled = false;
                Application.DoEvents();
                // The report receives the header before the count adjustments below, so it uses
                // the counts exactly as the file checker left them.
                intRtn = PUC73_MakeReport(ReportFolder, get1_ctlData, get1_hdData, get1_lstData, ShoriYM, hsMediaData, tmpErrFile, fileData);
                // Only -9 is treated as a report failure here; any other nonzero value from the
                // report step is ignored and the file check result is kept.
                if (intRtn == -9)
                {
                    //ログメッセージ表示(帳票ファイル作成処理異常終了)
                    PUC73ComUtil.MsgLog("帳票ファイル作成処理が異常終了しました。");
                    frmProgress.Close();
                    return -9;
                }


                // The form is closed only after the report step, so it stays on screen while the
                // report is being written.
                frmProgress.Close();

                // Warning records are counted as normal records, and every error category in
                // fileData is counted as an error record; these totals are used only for the
                // classification below.
                get1_hdData.NormalRecordCount += fileData.warCount;
                get1_hdData.ErrRecordCount += fileData.fCount + fileData.kCount + fileData.iraiCount + fileData.kingakuCount;
                // Only the general error result is refined; all other results are returned
                // unchanged.
                if (res == PUC73Com.RCERROR)
                {
                    // Example: NormalRecordCount 0 plus warCount 2 gives 2, with all error counts
                    // 0, so the result becomes RCERRORK unless a flag below overrides it.
                    if ((get1_hdData.NormalRecordCount >= 1 && get1_hdData.ErrRecordCount == 0))
                    {
                        res = PUC73Com.RCERRORK;
                    }
                    // Checked after the count test, so a schedule failure wins over RCERRORK, and
                    // it also wins over a creation date failure.
                    if (this.SCheduleChkErrFlg == true)
                    {
                        res = PUC73Com.RCERRORU;
                    }
                    else if (this.CreateDateChkErrFlg == true)
                    {
                        res = PUC73Com.RCERRORS;
                    }
                }

                //ログメッセージ表示(受付チェック(PUC73)処理完了)
                PUC73ComUtil.MsgLog("戻り値：" + res + "。受付チェック(PUC73)処理が正常終了しました。");

                // The result can be the file check value, or RCERRORK, RCERRORU or RCERRORS when
                // the general error was refined.
                return res;
            }
            catch (Exception ex)
            {
                //ログメッセージ表示(受付チェック(PUC73)処理異常終了)
                PUC73ComUtil.MsgLog("受付チェック(PUC73)処理が異常終了しました。");
                // The form may not have been shown yet if the failure happened early; it is closed
                // in either case.
                frmProgress.Close();
                // This code is used only for exceptions thrown directly in DataCheck; failures
                // inside the steps keep their own codes.
                ErrorCd = 13106;
                ErrorMSG = "予期せぬエラーが発生しました。（" + ex.Message + "）";
                return -9;
            }
            finally
            {
                //エラー一時出力ファイル削除
                if (System.IO.File.Exists(tmpErrFile))
                {
                    // Exists is checked first because the file is created only by the check or
                    // report steps and may not exist.
                    System.IO.File.Delete(tmpErrFile);
                }

                //Garbage Collection
                GC.Collect();
            }
        }

        /*================================================================================
         * メソッド名    ：PUC73_InitDataCheck
         * 機能概要      ：初期化処理
         * 作成日付      ：
         * 更新日付      ：2018/09/08
         * 更新内容      ：
         * 
         戻り値：-9
         ================================================================================*/
        public int PUC73_InitDataCheck(
                                      string TemporaryFilePath
                                    , string ReportFolder
                                    , int ListCount
                                    , int HanteiDate
                                    , string IniFilePath
                                    , int ScheduleFlg
                                    , DateTime ShoriYM
                                    , ref Hashtable hsScheduleDate
                                    , ref Hashtable hsNenkinHokensyaData
                                    , ref Hashtable hsMediaData
                                    , ref PUC73Com.getControlData getControlData
                                    , ref PUC73Com.getHeaderData getHeaderData
                                    , ref ArrayList getListData
                                    , ref PUC73Com.fileDbData fileData)

        {
            //初期化処理
            string strFileName = string.Empty;
            // These locals and the extra file checker below take no part in the checks that
            // follow.
            string jigyoname = string.Empty;
            string tsuuchi = string.Empty;
            string yyyymmdd = string.Empty;
            string[] TsuuchiArr = new string[3];

            PUC73FileCheck csFileCheck1 = new PUC73FileCheck();

            // Checks run in a fixed order and stop at the first failure, so ErrorCd always
            // describes the earliest problem found.
            try
            {
                //受付開始・終了支所・出力ファイル名・介護差止通知 通知日が存在するかチェック(PUC73FileChecにあり)

                //入力パラメータチェック
                if (TemporaryFilePath == "" || TemporaryFilePath == null)
                {
                    // The null or empty path is logged before ErrorCd is set, so the log shows the
                    // value that was actually received.
                    PUC73ComUtil.MsgLog("入力パラメータにエラーがあります。");
                    PUC73ComUtil.MsgLog("コード変換前データファイルパス：" + TemporaryFilePath);
                    ErrorCd = 13001;
                    ErrorMSG = "引数：TemporaryFilePathの値がありません。";
                    return -9;
                }

                // The data file must already exist; the report folder and INI path are only
                // checked for being non-empty.
                if (!System.IO.File.Exists(TemporaryFilePath))
                {
                    PUC73ComUtil.MsgLog("入力パラメータにエラーがあります。");
                    PUC73ComUtil.MsgLog(TemporaryFilePath + "が存在しません。");
                    ErrorCd = 13101;
                    ErrorMSG = "ファイル名：" + TemporaryFilePath + "が存在しません。";
                    return -9;
                }

                // Only emptiness is checked here; whether the folder exists is left to the report
                // step.
                if (ReportFolder == "" || ReportFolder == null)
                {
                    PUC73ComUtil.MsgLog("入力パラメータにエラーがあります。");
                    PUC73ComUtil.MsgLog("帳票ファイル保存フォルダパス：" + ReportFolder);
                    ErrorCd = 13001;
                    ErrorMSG = "引数：ReportFolderの値がありません。";
                    return -9;
                }

                // The INI path is required even when ScheduleFlg is 0, although it is read only
                // when the flag is nonzero.
                if (IniFilePath == "" || IniFilePath == null)
                {
                    PUC73ComUtil.MsgLog("入力パラメータにエラーがあります。");
                    PUC73ComUtil.MsgLog("INIファイルパス：" + IniFilePath);
                    ErrorCd = 13001;
                    ErrorMSG = "引数：IniFilePathの値がありません。";
                    return -9;
                }

                // 実施スケジュールINIファイルから必要情報取得

                if (ScheduleFlg != 0)
                {
                    // With ScheduleFlg 0 the schedule table stays empty, so any later lookup in it
                    // finds no period.
                    if (PUC73ComUtil.ReadSchedule(ref hsScheduleDate, IniFilePath, ShoriYM) == -9)
                    {
                        ErrorCd = 11201;
                        ErrorMSG = "受付期間設定情報INIファイルからの値取得に失敗しました。";
                        return -9;
                    }
                }

                // 受付チェック生ファイル(P_UCheck2.ini)から必要情報取得
                strFileName = Application.StartupPath + @"\P_UCheck2.ini";
                // The intake check INI is always read from the program's startup folder, not from
                // IniFilePath.
                if (!System.IO.File.Exists(strFileName))
                {
                    PUC73ComUtil.MsgLog(strFileName + "が存在しません。");
                    ErrorCd = 13101;
                    ErrorMSG = "ファイル名：" + strFileName + "が存在しません。";
                    return -9;
                }
                // One read fills both the pension insurer table and the media code table, which
                // the file check and the report use later.
                if (PUC73ComUtil.ReadUCheck(ref hsNenkinHokensyaData, ref hsMediaData, strFileName) == -9)
                {
                    ErrorCd = 13201;
                    ErrorMSG = "受付チェックINIファイルからの値取得に失敗しました。";
                    return -9;
                }

                // Success returns 0; every failure returns -9 with ErrorCd and ErrorMSG set.
                return 0;
            }
            catch (Exception ex)
            {
                // Covers exceptions from the file checks and the INI reads, with its own code
                // 13107.
                PUC73ComUtil.MsgLog("初期処理処理が異常終了しました。");
                ErrorCd = 13107;
                ErrorMSG = "予期せぬエラーが発生しました。（" + ex.Message + "）";
                return -9;
            }
        }

        /*================================================================================
         * メソッド名    ：PUC73_MakeReport
         * 機能概要      ：帳票作成処理
         * 作成日付      ：
         * 更新日付      ：2018/09/08
         * 更新内容      ：
         * 
         戻り値：-9
         ================================================================================*/
        public int PUC73_MakeReport(
                                   string ReportFolder
                                 , PUC73Com.getControlData ctldata
                                 , PUC73Com.getHeaderData hddata
                                 , ArrayList lstdata
                                 , DateTime ShoriYM
                                 , Hashtable hsMediaData
                                 , string tempFile
                                 , PUC73Com.fileDbData fileData
            )
        {
            // Thin wrapper that turns an exception from the report builder into error code 13104.
            PUC73MakeReport csMakeReport = new PUC73MakeReport();

            try
            {
                //帳票ファイル作成処理
                //Excel差し込みファイル帳票作成処理
                int intRtn = 0;
                // Builds the report from the filled records, the media code table and the
                // temporary error file.
                intRtn = csMakeReport.MakeReportFileXCP(ReportFolder, ctldata, hddata, lstdata, ShoriYM, hsMediaData, tempFile, fileData);
                if (intRtn != 0)
                {
                    // Nonzero values from the report builder are passed through as they are; this
                    // method itself adds only -9.
                    return intRtn;
                }

                return 0;
            }
            catch (Exception ex)
            {
                PUC73ComUtil.MsgLog("帳票作成処理が異常終了しました。");
                PUC73ComUtil.MsgLog(ex.Message);
                ErrorCd = 13104;
                // The message names only the last part of ReportFolder, not the full path.
                ErrorMSG = "ファイル名：" + System.IO.Path.GetFileName(ReportFolder) + "が作成できません。";
                return -9;
            }
        }

        /*================================================================================
         * メソッド名    ：ScheduleCheck
         * 機能概要      ：実施スケジュールチェック
         * 作成日付      ：
         * 更新日付      ：
         * 更新内容      ：
         * 
         戻り値：0
                -1
                -9
         ================================================================================*/
        public int ScheduleCheck(Hashtable hsScheduleDate, DateTime ShoriYM, string tsuuchi)
        {
            // Compares the processing date with an intake period stored per notice key, returning
            // 0 inside it, -1 outside or with no entry, and -9 on an exception.
            string StartDate = "";
            string EndDate = "";
            string m_Schedule = "";

            try
            {
                // A missing key counts as out of period, but the period properties are left as
                // they were.
                if (hsScheduleDate.ContainsKey(tsuuchi) == false)
                {
                    return -1;
                }

                // The stored value is cut into its first four characters and everything after the
                // fifth, so a value shaped like MMDD, one separator character, then MMDD gives the
                // start and end month and day.
                m_Schedule = hsScheduleDate[tsuuchi].ToString();
                // Both bounds take the year of the processing date, making eight-digit yyyyMMdd
                // strings.
                StartDate = (ShoriYM.Year) + m_Schedule.Substring(0, 4);
                EndDate = (ShoriYM.Year) + m_Schedule.Substring(5);
                // Eight-digit yyyyMMdd strings sort in the same order as the dates, so a string
                // comparison with the processing date tells which side of each bound it is on.
                int timeMin = StartDate.CompareTo(ShoriYM.ToString("yyyyMMdd"));
                int timeMax = EndDate.CompareTo(ShoriYM.ToString("yyyyMMdd"));
                // A date equal to either bound compares as 0 and is inside the period; only a
                // start later than the date or an end earlier than it fails.
                if (timeMin == 1 || timeMax == -1)
                {
                    // The bounds are kept only on this failure path, for the caller to show.
                    SCheckStYMD = StartDate;
                    SCheckEdYMD = EndDate;
                    return -1;
                }

                return 0;
            }
            catch (Exception ex)
            {
                // A value shorter than five characters makes Substring throw and ends up here.
                ErrorCd = 11101;
                ErrorMSG = "予期せぬエラーが発生しました。（" + ex.Message + "）";
                return -9;
            }
        }

        /*================================================================================
         * メソッド名    ：CDateCheck
         * 機能概要      ：作成年月日日チェック
         * 作成日付      ：
         * 更新日付      ：
         * 更新内容      ：
         * 
         戻り値：-9
                 -1
         ================================================================================*/
        public int CDateCheck(int HanteiDate, string CreateDate, DateTime ShoriYM)
        {
            // Checks that a creation date given as a yyyyMMdd string falls within HanteiDate days
            // before the processing date.
            PUC73Com csDataCheck = new PUC73Com();

            int iRtn = 0;

            // Missing arguments return -9, while a creation date that is unusable or out of range
            // returns -1.
            try
            {
                if (CreateDate == "" || CreateDate == null)
                {
                    ErrorCd = 12001;
                    ErrorMSG = "引数：作成年月日の値がありません。";
                    return -9;
                }

                // The default DateTime value counts as no processing date supplied.
                if (ShoriYM == default(DateTime))
                {
                    ErrorCd = 12001;
                    ErrorMSG = "引数：システム日付の値がありません。";
                    return -9;
                }

                // With HanteiDate zero or negative the range check is skipped and any non-empty
                // creation date passes.
                if (HanteiDate > 0)
                {
                    // A non-numeric or impossible date returns -1 as out of range rather than -9,
                    // so the caller treats it like an old date.
                    if (PUC73ComUtil.numCheck(CreateDate) != 0)
                    {
                        //日付判定範囲外エラー
                        return -1;
                    }

                    if (PUC73ComUtil.IsDateCheck(CreateDate) != 0)
                    {
                        //日付判定範囲外エラー
                        return -1;
                    }

                    // The date validity check above lets the eight-digit string be split into
                    // year, month and day here.
                    DateTime ymdCreate = new DateTime(Int32.Parse(CreateDate.Substring(0, 4)), Int32.Parse(CreateDate.Substring(4, 2)), Int32.Parse(CreateDate.Substring(6, 2)));

                    //日数差計算
                    iRtn = (ShoriYM - ymdCreate).Days;

                    // A creation date later than the processing date gives a negative difference
                    // and is rejected.
                    if (iRtn < 0)
                    {
                        //日付判定範囲外エラー
                        return -1;
                    }

                    // The limit is exclusive: with HanteiDate 30, a difference of 29 days passes
                    // and a difference of 30 days returns -1.
                    if (iRtn >= HanteiDate)
                    {
                        //日付判定範囲外エラー
                        return -1;
                    }
                }

                return 0;
            }
            catch (Exception ex)
            {
                // Exceptions during parsing or the date arithmetic end here with code 12101.
                ErrorCd = 12101;
                ErrorMSG = "予期せぬエラーが発生しました。（" + ex.Message + "）";
                return -9;
            }
        }
    }

}
