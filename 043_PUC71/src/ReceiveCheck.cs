/*
 * Runs one receive check over a temporary data file and turns the outcome into a single return
 * code. DataCheck is the entry point: it calls PUC71_InitDataCheck to validate arguments and load
 * the ini tables, shows the progress form, and passes those tables and the shared control, header,
 * list and fileDbData structures by ref to PUC71FileCheck.FileCheck. It then calls
 * PUC71_MakeReport and maps the check result onto the RCERROR family of codes. A -9 from any step
 * means the failure details are in ErrorCd and ErrorMSG. ScheduleCheck and CDateCheck are
 * standalone checks that report through the same properties.
 */
using System;
using System.IO;
using System.Collections;
using System.Windows.Forms;

namespace PUC71
{
    /// <summary>
    /// 受付チェック(PUC71)受付チェッククラス
    /// </summary>
    public class ReceiveCheck
    {
        /// <summary>
        /// エラーコード
        /// </summary>
        private int _ErrorCd = 0;
        /// <summary>
        /// エラーメッセージ
        /// </summary>
        private string _ErrorMSG = string.Empty;

        /// <summary>
        /// Start and end of the schedule window, as the year of ShoriYM followed by four characters
        /// from the schedule table. ScheduleCheck sets them when it rejects a date, and DataCheck
        /// copies them from the file check when FileCheck returns -1.
        /// </summary>
        private string _SCheckStYMD = string.Empty;
        private string _SCheckEdYMD = string.Empty;

        /// <summary>
        /// Passed by ref to FileCheck, then read by DataCheck to refine an RCERROR result. Neither
        /// the constructor nor DataCheck resets them before that call.
        /// </summary>
        private bool SCheduleChkErrFlg = false;
        private bool CreateDateChkErrFlg = false;

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public ReceiveCheck()
        {
            this.ErrorCd = 0;
            this.ErrorMSG = string.Empty;

            this.SCheckStYMD = string.Empty;
            this.SCheckEdYMD = string.Empty;
        }

        /// <summary>
        /// エラーコード
        /// </summary>
        public int ErrorCd
        {
            get { return _ErrorCd; }
            // The setter is private, so only this class's methods fill the error state. Callers
            // read it after a -9 return.
            private set { _ErrorCd = value; }
        }
        /// <summary>
        /// エラーメッセージ
        /// </summary>
        public string ErrorMSG
        {
            get { return _ErrorMSG; }
            private set { _ErrorMSG = value; }
        }

        public string SCheckStYMD
        {
            get { return _SCheckStYMD; }
            private set { _SCheckStYMD = value; }
        }
        public string SCheckEdYMD
        {
            get { return _SCheckEdYMD; }
            private set { _SCheckEdYMD = value; }
        }


        /// <summary>
        /// データチェック
        /// </summary>
        /// <param name="TemporaryFilePath"></param>
        /// <param name="ReportFolder"></param>
        /// <param name="ListCount"></param>
        /// <param name="HanteiDate"></param>
        /// <param name="IniFilePath"></param>
        /// <param name="ScheduleFlg"></param>
        /// <param name="ShoriYM"></param>
        /// <returns></returns>
        public int DataCheck(string TemporaryFilePath, string ReportFolder, int ListCount, int HanteiDate, string IniFilePath, int ScheduleFlg, DateTime ShoriYM)
        {
            PUC71FileCheck FC = new PUC71FileCheck();
            // Starts empty so that, if DataCheck returns before the path is built, File.Exists("")
            // in the finally block is false and no delete is attempted.
            string errTmpFile = "";
            PUCG71 frmPUCG710 = new PUCG71();

            try
            {
                // The log file sits under the startup folder in System\Log and is named with the
                // current date as yyyyMMdd followed by _PUC.log, so each day gets its own file.
                PUC71ComUtil CU = new PUC71ComUtil(System.Windows.Forms.Application.StartupPath + PUC71Com.LOG_FILE_PATH + DateTime.Now.ToString("yyyyMMdd") + PUC71Com.LOG_FILE_NAME);
                PUC71ComUtil.MsgLog("受付チェック(PUC71)処理が開始しました。");
                PUC71ComUtil.MsgLog("In Parameter>>>コード変換前データファイルパス:" + TemporaryFilePath
                    + " 帳票ファイル保存フォルダパス:" + ReportFolder 
                    + " エラーリスト出力件数:" + ListCount 
                    + " 判定日数:" + HanteiDate
                    + " INIファイルパス:" + IniFilePath
                    + " スケジュールチェック:" + ScheduleFlg
                    + " システム日付:" + ShoriYM);

                // iRet holds the latest step's return value, and iFlg holds the code DataCheck
                // finally returns.
                int iRet = 0;
                int iFlg = 0;

                PUC71Com.getControlData ctlData = new PUC71Com.getControlData();
                PUC71Com.getHeaderData hdData = new PUC71Com.getHeaderData();
                ArrayList lstData = new ArrayList();
                Hashtable hsMediaData = new Hashtable();

                Hashtable hsScheduleDate = new Hashtable();
                Hashtable hsGIMSYAData = new Hashtable();

                PUC71Com.fileDbData fileData = new PUC71Com.fileDbData();

                //データセット初期化
                ctlData.DataType = "";
                // Struct string fields default to null, so each one is set to "" before the checks
                // read or concatenate them. Numeric fields already default to 0.
                ctlData.FileNameType = "";
                ctlData.MunicipalityCD = "";
                ctlData.MediaNo = "";
                ctlData.CreateDate = "";
                ctlData.HokenNo = "";
                ctlData.BaitaiNo = "";
                ctlData.FileRecordCount = 0;

                hdData.MediaCD = "";
                hdData.GimusyaCD = "";
                hdData.SeidoCD = "";
                hdData.RecordCount = 0;
                hdData.ErrItemCount = 0;
                hdData.NormalRecordCount = 0;
                hdData.ErrRecordCount = 0;
                hdData.ErrCode = "";
                hdData.ErrMsg = "";
                hdData.ErrCodeTsu = "";
                hdData.ErrMsgTsu = "";
                hdData.ErrCodeTsu2 = "";
                hdData.ErrMsgTsu2 = "";
                hdData.isZenken = false;
                hdData.is6Err = false;
                hdData.ReceiveDate = "";
                hdData.PrefectureName = "";

                // Every flag starts at "0" except zeroFlg, which starts at "1". sysDate is the
                // year and month of ShoriYM as six digits. The counters used later (warCount,
                // fCount, kCount, iraiCount, kingakuCount) keep their struct default of 0.
                fileData.iZonFlg = "0";
                fileData.taiSyoFlg = "0";
                fileData.hiTaiSyoFlg = "0";
                fileData.iDouFlg = "0";
                fileData.zeroFlg = "1";
                fileData.singleFlg = "0";
                fileData.outCount = 0;
                fileData.err100 = "";
                fileData.err426 = false;
                fileData.err436 = false;
                fileData.isDo = false;
                fileData.sysDate = ShoriYM.ToString("yyyyMM");
                fileData.shichoson = new Hashtable();
                fileData.koukiFlg = "0";
                fileData.iZonCount = 0;


                //初期チェック（入力パラメーター・ini値取得）
                iRet = PUC71_InitDataCheck(
                    TemporaryFilePath, 
                    ReportFolder, 
                    ListCount, 
                    HanteiDate, 
                    IniFilePath, 
                    ScheduleFlg, 
                    ShoriYM, 
                    ref hsScheduleDate,
                    ref hsGIMSYAData,
                    ref hsMediaData,
                    ref ctlData,
                    ref hdData,
                    ref lstData,
                    ref fileData);
				// This returns before the form is shown and before errTmpFile is set. ErrorCd and
				// ErrorMSG already hold what InitDataCheck stored.
				if (iRet == -9) return -9;

                // The temp file goes into the parent of ReportFolder as seen by GetDirectoryName.
                // For example, "C:\out\rep" gives "C:\out\errorTemp.txt". FileCheck and the report
                // both use it, and the finally block deletes it.
                errTmpFile = System.IO.Path.GetDirectoryName(ReportFolder) + "\\" + PUC71Com.TEMPFILENAME;

                // DoEvents lets the form paint before the long check runs on the same thread.
                frmPUCG710.Show();
                System.Windows.Forms.Application.DoEvents();

                // ファイルチェック
                iRet = FC.FileCheck(TemporaryFilePath, 
                    ReportFolder, 
                    ListCount, 
                    HanteiDate,
                    IniFilePath,
                    ScheduleFlg,
                    ShoriYM,
                    hsScheduleDate,
                    hsGIMSYAData,
                    ref ctlData,
                    ref hdData,
                    ref lstData,
                    errTmpFile,
                    ref fileData,
                    ref frmPUCG710,
                    ref  SCheduleChkErrFlg,
                    ref CreateDateChkErrFlg);
                // A -9 from the file check copies its error details but does not stop here. iFlg
                // is overwritten with iRet below, and the report is still generated.
                if (iRet == -9)
                {
                    this.ErrorCd = FC.ErrorCd;
                    this.ErrorMSG = FC.ErrorMSG;
                    iFlg = -9;
                }
                // On -1 the schedule window found by the file check is exposed through this
                // object's properties.
                if (iRet == -1)
                {
                    this.SCheckStYMD = FC.SCheckStYMD;
                    this.SCheckEdYMD = FC.SCheckEdYMD;
                }
                // A cancel skips the report and returns CANCEL (-8). The finally block still
                // removes the temp file.
                if (iRet == PUC71Com.CANCEL)
                {
                    iFlg = PUC71Com.CANCEL;
                    frmPUCG710.Close();
                    PUC71ComUtil.MsgLog("戻り値：" + iFlg + "。受付チェック(PUC71)処理がキャンセルされました。");
                    return iFlg;
                }
                iFlg = iRet;

                //帳票作成・jsonデータ作成
                frmPUCG710.prgMessage3.Maximum = 100;
                frmPUCG710.prgMessage3.Value = 100;
                frmPUCG710.cmdCancel.Enabled = false;
                System.Windows.Forms.Application.DoEvents();
                // Only -9 is treated as a failure here. Any other nonzero value from the report
                // passes without effect, and iFlg keeps the file check result.
                iRet = PUC71_MakeReport(ReportFolder, ctlData, hdData, lstData, ShoriYM, hsMediaData, errTmpFile, fileData);
                if (iRet == -9)
                {
                    PUC71ComUtil.MsgLog("帳票ファイル作成" + PUC71Com.MSGID);
                    frmPUCG710.Close();
                    return -9;
                }
                // The form is closed on every path that leaves DataCheck after it was shown.
                frmPUCG710.Close();

                // 正常レコード・ｴﾗｰﾚｺｰﾄﾞ件数調整
                hdData.NormalRecordCount = hdData.NormalRecordCount + fileData.warCount;
                hdData.ErrRecordCount = hdData.ErrRecordCount + fileData.fCount + fileData.kCount + fileData.iraiCount + fileData.kingakuCount;

                // RCERROR (-1) is refined in order. With at least one normal record and no error
                // records it becomes RCERRORK (-2). SCheduleChkErrFlg then overrides that with
                // RCERRORU (-3), or, if that flag is clear, CreateDateChkErrFlg gives RCERRORS
                // (-4). With 12 normal records, 0 errors and neither flag set, the result is -2;
                // with SCheduleChkErrFlg set it is -3.
                if (iFlg == PUC71Com.RCERROR)
                {
                    if (hdData.NormalRecordCount >= 1 && hdData.ErrRecordCount == 0)
                    {
                        iFlg = PUC71Com.RCERRORK;
                    }

                    if (this.SCheduleChkErrFlg)
                    {
                        // スケジュールエラー
                        iFlg = PUC71Com.RCERRORU;
                    }
                    else if (this.CreateDateChkErrFlg)
                    {
                        // 作成年月日エラー
                        iFlg = PUC71Com.RCERRORS;
                    }
                }

                PUC71ComUtil.MsgLog("戻り値：" + iFlg + "。受付チェック(PUC71)" + PUC71Com.KCA_PROC_END);
                return iFlg;

            }
            catch (Exception ex)
            {
                // Any exception in the sequence ends with ErrorCd 13106 and the exception text in
                // ErrorMSG.
                PUC71ComUtil.MsgLog("受付チェック(PUC71)" + PUC71Com.MSGID);
                frmPUCG710.Close();
                this.ErrorCd = 13106;
                this.ErrorMSG = "予期せぬエラーが発生しました。（" + ex.Message + "）";
                return -9;
            }
            finally
            {
                // This runs on every exit from the try, including the early -9 return and the
                // cancel return.
                if (System.IO.File.Exists(errTmpFile) == true)
                {
                    //エラーファイルが存在する場合、削除
                    System.IO.File.Delete(errTmpFile);
                }

                System.GC.Collect();
            }
        }  
 
        /// <summary>
        /// 初期データチェック
        /// </summary>
        /// <param name="TemporaryFilePath"></param>
        /// <param name="ReportFolder"></param>
        /// <param name="ListCount"></param>
        /// <param name="HanteiDate"></param>
        /// <param name="IniFilePath"></param>
        /// <param name="ScheduleFlg"></param>
        /// <param name="ShoriYM"></param>
        /// <param name="hsScheduleDate"></param>
        /// <param name="hsGIMSYAData"></param>
        /// <param name="hsMediaData"></param>
        /// <param name="getControlData"></param>
        /// <param name="getHeaderData"></param>
        /// <param name="getListData"></param>
        /// <param name="fileData"></param>
        /// <returns></returns>
        public int PUC71_InitDataCheck(string TemporaryFilePath, 
                                       string ReportFolder, 
                                       int ListCount,  
                                       int HanteiDate, 
                                       string IniFilePath,
                                       int ScheduleFlg,
                                       DateTime ShoriYM, 
                                       ref Hashtable hsScheduleDate,
                                       ref Hashtable hsGIMSYAData,
                                       ref Hashtable hsMediaData,
                                       ref PUC71Com.getControlData getControlData,
                                       ref PUC71Com.getHeaderData getHeaderData,
                                       ref ArrayList getListData,
                                       ref PUC71Com.fileDbData fileData)
        {
            string uCheckFile = string.Empty;
            string[] noParam = new string[3];
            PUC71FileCheck FC = new PUC71FileCheck();

            try
            {
                #region 入力パラメーター
                // The checks run in this order and the first failure wins, each setting its code
                // and message and returning -9. TemporaryFilePath must name an existing file,
                // ReportFolder and IniFilePath are only required to be non-empty, and ListCount
                // and HanteiDate are not checked here.
                if (TemporaryFilePath == "" || TemporaryFilePath == null)
                {
                    PUC71ComUtil.MsgLog(PUC71Com.KCA_INPUT_PARAMETER);
                    PUC71ComUtil.MsgLog(PUC71Com.KCA_INPUT_LOG + "コード変換前データファイルパス：" + TemporaryFilePath);
                    this.ErrorCd = 13001;
                    this.ErrorMSG = "引数：" + "TemporaryFilePath" + "の値がありません。";
                    return -9;
                }

                if (System.IO.File.Exists(TemporaryFilePath) == false)
                {
                    PUC71ComUtil.MsgLog(PUC71Com.KCA_INPUT_PARAMETER);
                    PUC71ComUtil.MsgLog(TemporaryFilePath + PUC71Com.KCA_NOTFOUNDFILE);
                    this.ErrorCd = 13101;
                    this.ErrorMSG = "ファイル名：" + TemporaryFilePath + "が存在しません。";
                    return -9;
                }

                if (ReportFolder == "" || ReportFolder == null)
                {
                    PUC71ComUtil.MsgLog(PUC71Com.KCA_INPUT_PARAMETER);
                    PUC71ComUtil.MsgLog(PUC71Com.KCA_INPUT_LOG + "帳票ファイル保存フォルダパス：" + ReportFolder);
                    this.ErrorCd = 13001;
                    this.ErrorMSG = "引数：" + "ReportFolder" + "の値がありません。";
                    return -9;
                }

                if (IniFilePath == "" || IniFilePath == null)
                {
                    PUC71ComUtil.MsgLog(PUC71Com.KCA_INPUT_PARAMETER);
                    PUC71ComUtil.MsgLog(PUC71Com.KCA_INPUT_LOG + "INIファイルパス：" + IniFilePath);
                    this.ErrorCd = 13001;
                    this.ErrorMSG = "引数：" + "IniFilePath" + "の値がありません。";
                    return -9;
                }

                #endregion

                #region P_CheckSchedule.ini処理

                // The schedule table is loaded only when ScheduleFlg is nonzero. Otherwise
                // hsScheduleDate stays as the caller passed it, although IniFilePath was still
                // required above.
                if (ScheduleFlg != 0)
                {
                    //P_CheckSchedule.ini情報取得
                    if (PUC71ComUtil.ReadSchedule(ref hsScheduleDate, IniFilePath, ShoriYM) == -9)
                    {
                        this.ErrorCd = 11201;
                        this.ErrorMSG = "受付期間設定情報INIファイルからの値取得に失敗しました。";
                        return -9;
                    }
                }
                #endregion

                #region P_UCheck.ini処理

                // P_UCheck.ini is read from the application startup folder, not from IniFilePath.
                // The constant already begins with a backslash.
                uCheckFile = System.Windows.Forms.Application.StartupPath + PUC71Com.FILE_P_UCheck;

                //P_UCheck.ini存在チェック
                if (System.IO.File.Exists(uCheckFile) == false)
                {
                    PUC71ComUtil.MsgLog(uCheckFile + PUC71Com.KCA_NOTFOUNDFILE);
                    this.ErrorCd = 13101;
                    this.ErrorMSG = "ファイル名：" + uCheckFile + "が存在しません。";
                    return -9;
                }

                //P_UCheck.ini情報取得
                if (PUC71ComUtil.ReadUCheck(ref hsGIMSYAData, ref hsMediaData, uCheckFile) == -9)
                {
                    this.ErrorCd = 13201;
                    this.ErrorMSG = "受付チェックINIファイルからの値取得に失敗しました。";
                    return -9;
                }

                #endregion
                return 0;
            }
            catch (Exception ex)
            {
                PUC71ComUtil.MsgLog("初期処理" + PUC71Com.MSGID);
                this.ErrorCd = 13107;
                this.ErrorMSG = "予期せぬエラーが発生しました。（" + ex.Message + "）";
                return -9;
            }
        }

        /// <summary>
        /// エラーリスト出力
        /// </summary>
        /// <param name="ReportFolder"></param>
        /// <param name="ctldata"></param>
        /// <param name="hddata"></param>
        /// <param name="lstdata"></param>
        /// <param name="ShoriYM"></param>
        /// <param name="hsMediaData"></param>
        /// <param name="tempFile"></param>
        /// <param name="fileData"></param>
        /// <returns></returns>
        public int PUC71_MakeReport(string ReportFolder, 
            PUC71Com.getControlData ctldata, 
            PUC71Com.getHeaderData hddata, 
            ArrayList lstdata, DateTime ShoriYM, 
            Hashtable hsMediaData, 
            string tempFile, 
            PUC71Com.fileDbData fileData)
        {
            PUC71MakeReport MR = new PUC71MakeReport();

            try
            {
                int iFlg = 0;

                iFlg = MR.MakeReportFileXCP(ReportFolder, ctldata, hddata, lstdata, ShoriYM, hsMediaData, tempFile, fileData);
                // A nonzero report result is returned unchanged. Only an exception produces -9
                // with ErrorCd 13104, naming the last segment of ReportFolder, so "C:\out\rep"
                // yields "rep".
                if (iFlg != 0) return iFlg;

                return 0;
            }
            catch (Exception ex)
            {
                PUC71ComUtil.MsgLog("帳票作成" + PUC71Com.MSGID);
                PUC71ComUtil.MsgLog(ex.Message);

                this.ErrorCd = 13104;
                this.ErrorMSG = "ファイル名：" + Path.GetFileName(ReportFolder) + "が作成できません。";
                return -9;
            }
        }

        /// <summary>
        /// スケジュールチェック
        /// </summary>
        /// <param name="hsScheduleDate"></param>
        /// <param name="ShoriYM"></param>
        /// <param name="tsuuchi"></param>
        /// <returns></returns>
        public int ScheduleCheck(Hashtable hsScheduleDate, DateTime ShoriYM, string tsuuchi)
        {
            string strStDate = "";
            string strEdDate = "";
            string hanteiDate = "";

            try
            {
                // When the notification code has no entry, this returns -1 without touching
                // SCheckStYMD or SCheckEdYMD, so they keep earlier values.
                if (hsScheduleDate.ContainsKey(tsuuchi) == false) return -1;

                // The entry is read as four start characters, one skipped character, then the end
                // characters. For example, "0401-0430" with a ShoriYM year of yyyy gives a start
                // of yyyy0401 and an end of yyyy0430. An entry shorter than five characters makes
                // Substring throw, which ends in -9.
                hanteiDate = hsScheduleDate[tsuuchi].ToString();

                strStDate = ShoriYM.Year + hanteiDate.Substring(0, 4);
                strEdDate = ShoriYM.Year + hanteiDate.Substring(5);

                // Both sides are eight-digit yyyyMMdd strings, so string order matches date order
                // and both window ends are inclusive. With the window above, ShoriYM on yyyy0415
                // passes with 0, while yyyy0501 falls after the end, so the window is stored and
                // -1 is returned.
                int kikan1 = strStDate.CompareTo(ShoriYM.ToString("yyyyMMdd"));
                int kikan2 = strEdDate.CompareTo(ShoriYM.ToString("yyyyMMdd"));

                if (kikan1 == 1 || kikan2 == -1)
                {
                    this.SCheckStYMD = strStDate;
                    this.SCheckEdYMD = strEdDate;


                    return -1;
                }

            }
            catch (Exception ex)
            {
                this.ErrorCd = 11101;
                this.ErrorMSG = "予期せぬエラーが発生しました。（" + ex.Message + "）";
                return -9;
            }

            return 0;
        }

        /// <summary>
        /// 作成日付チェック
        /// </summary>
        /// <param name="HanteiDate"></param>
        /// <param name="CreateDate"></param>
        /// <param name="ShoriYM"></param>
        /// <returns></returns>
        public int CDateCheck(int HanteiDate, string CreateDate, DateTime ShoriYM)
        {
            PUC71Com PC = new PUC71Com();
            int iDays = 0;

            try
            {
                #region パラメーターチェック
                // A missing CreateDate, or a ShoriYM equal to default(DateTime), is treated as a
                // system error (-9) rather than a date error.
                if (CreateDate == "" || CreateDate == null)
                {
                    this.ErrorCd = 12001;
                    this.ErrorMSG = "引数：" + "作成年月日" + "の値がありません。";
                    return -9;
                }
                if (ShoriYM == new DateTime())
                {
                    this.ErrorCd = 12001;
                    this.ErrorMSG = "引数：" + "システム日付" + "の値がありません。";
                    return -9;
                }
                #endregion

                // When HanteiDate is zero or negative the age check is skipped and 0 is returned
                // without validating CreateDate's format.
                if (HanteiDate > 0)
                {
                    // A non-numeric or invalid CreateDate is reported as -1, the same result as an
                    // out-of-range date, not as -9.
                    if (PUC71ComUtil.numCheck(CreateDate) != 0) return -1;
                    if (PUC71ComUtil.IsDateCheck(CreateDate) != 0) return -1;

                    // Only the first eight characters are read, as year, month and day.
                    DateTime datCrDate = new DateTime(Int32.Parse(CreateDate.Substring(0, 4)),
                        Int32.Parse(CreateDate.Substring(4, 2)),
                        Int32.Parse(CreateDate.Substring(6, 2)));

                    // TimeSpan.Days counts whole days, so the accepted range is 0 through
                    // HanteiDate−1. With HanteiDate 5, a date 3 days before ShoriYM gives 0, while
                    // 5 days before, or any future date, gives -1.
                    iDays = ShoriYM.Subtract(datCrDate).Days;

                    if (iDays < 0) return -1;
                    if (iDays >= HanteiDate) return -1;
                }
            }
            catch (Exception ex)
            {
                this.ErrorCd = 12101;
                this.ErrorMSG = "予期せぬエラーが発生しました。（" + ex.Message + "）";
                return -9;
            }
            return 0;
        }
    }
}
