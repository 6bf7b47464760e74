/*
 * Validates a fixed-layout Shift-JIS import file in two passes over the same file. Each line
 * carries a kind digit and two comma-separated prefixes before the record body. The first pass
 * reads the control lines and the creation date, runs the schedule check on the first group
 * header, and enforces the record order 1, 2…, 3 with ascending keys between groups; it returns -1
 * at the first order fault. The second pass rereads the file next to an ISO-2022-JP reader, cuts
 * every record into fields, runs per-field checks, writes findings through ErrorShori to a
 * temporary error file and tallies per-notice counts into the caller's list. File-level faults go
 * through PUC71_ErrSyori into the header data, and the class fields (error counters, output count,
 * writer, return flag) carry state between these methods during one FileCheck call.
 */
using System;
using System.Text;
using System.Globalization;
using System.IO;
using System.Windows.Forms;
using System.Collections;
using static PUC71.PUC71Com;

namespace PUC71
{
    /// <summary>
    /// 確認調査結果取込データファイルチェッククラス
    /// </summary>
    public class PUC71FileCheck
    {
        /// <summary>
        /// The first pass asks this object for the creation-date and schedule results. On failure
        /// its ErrorCd, ErrorMSG and schedule dates are copied into this class's properties, so its
        /// state has to be read right after each call.
        /// </summary>
        private ReceiveCheck check = new ReceiveCheck();

        #region プロパティ
        /// <summary>
        /// ErrorCd and ErrorMSG are written only inside FileCheck. They are set on every -9 return,
        /// and also on the -1 results of the creation-date and schedule checks, where processing
        /// goes on; the caller reads them after FileCheck returns.
        /// </summary>
        private int _ErrorCd;
        /// <summary>
        /// 破綻したときのエラーコード
        /// </summary>
        public int ErrorCd
        {
            private set { _ErrorCd = value; }
            get { return _ErrorCd; }
        }

        private string _ErrorMSG;
        /// <summary>
        /// 破綻したときのエラー理由
        /// </summary>
        public string ErrorMSG
        {
            private set { _ErrorMSG = value; }
            get { return _ErrorMSG; }
        }

        // 受付スケジュール確認　開始日
        private string _SCheckStYMD;
        /// <summary>
        /// SCheckStYMD and SCheckEdYMD are filled only when the schedule check on the first group
        /// header returns -1, copied from the check object. Otherwise they keep whatever value they
        /// held before the call.
        /// </summary>
        public string SCheckStYMD
        {
            private set { _SCheckStYMD = value; }
            get { return _SCheckStYMD; }
        }

        // 受付スケジュール確認　終了日
        private string _SCheckEdYMD;
        public string SCheckEdYMD
        {
            private set { _SCheckEdYMD = value; }
            get { return _SCheckEdYMD; }
        }
        #endregion プロパティ

        //エラーコード別件数
        int[] errCount = new int[600];

        //エラー出力開始・終了用引数
        private StreamWriter writer;
        /// <summary>
        /// iSyushinS and iSyushinF are set to zero before each record's checks. ErrorShori raises
        /// the first for findings passed with syushinFlg true, which in this file are only codes
        /// 426 and 436, and raises the second for every other finding. FileCheck then reads both to
        /// decide which record count the record goes into.
        /// </summary>
        private int iSyushinS;
        private int iSyushinF;
        /// <summary>
        /// retFlg starts at zero and is set to -1 by every ErrorShori and PUC71_ErrSyori call.
        /// FileCheck returns it when the second pass completes, so a file with no findings yields
        /// 0; FileCheck itself never resets it.
        /// </summary>
        private int retFlg;
        /// <summary>
        /// iOutCount counts the error lines ErrorShori wrote while a limit was set in ghd.iAll.
        /// Nothing here resets it, so the limit spans every file checked by the same instance.
        /// </summary>
        private int iOutCount;

        /// <summary>
        /// ファイルチェックメイン処理
        /// </summary>
        public int FileCheck(string TemporaryFilePath, string ReportFolder, int ListCount, int HanteiDate, string IniFilePath, int ScheduleFlg
                             , DateTime ShoriYM, Hashtable hsScheduleDate, Hashtable hsGIMSYAdata, ref getControlData gcd, ref getHeaderData ghd
                             , ref ArrayList gld, string tempFile, ref fileDbData fileData, ref PUCG71 frmPUCG71
                             , ref bool SCheduleChkErrFlg, ref bool CreateDateChkErrFlg)
        {
            //******************************************************************
            //  ファイルチェックメイン処理
            //******************************************************************
            StreamReader r = null;
            // FileCheck returns -9 for a failed read or an unexpected exception, with ErrorCd and
            // ErrorMSG set. It returns -8 when the form's cancel flag is set, -1 for an order or
            // structural fault or when any item finding was recorded, and 0 otherwise. Results
            // also flow back through the ref arguments gcd, ghd, gld and fileData, and through the
            // error file at tempFile.
            StreamReader r2 = null;
            // sCommaIndex and eCommaIndex find the first two commas, and the record body starts
            // after the second. For example "2,A,BODY" gives a body of "BODY". With fewer than two
            // commas eCommaIndex is -1, so the whole line becomes the body.
            int sCommaIndex;
            int eCommaIndex;
            // idx counts the first two kind-2 lines in each pass. These are control lines: the
            // first supplies municipality, media number and creation date. Only kind-2 lines after
            // them are data records.
            int idx = 0;
            // dataCount is the number of data records handled in the second pass. dataCount + 1 is
            // the record number handed to ErrorShori, which adds 2 more when writing.
            int dataCount = 0;
            // sortCount counts data records in the first pass. At the end of that pass it replaces
            // gcd.FileRecordCount, which the second pass uses as its progress-bar offset.
            int sortCount = 0;
            int[] ShiftCode;
            int dataValid;
            // beforeFileChk turns false at the first kind-1 data record of the first pass. From
            // then on the schedule check and the copy of media, obligor and system codes into ghd
            // are not repeated.
            bool beforeFileChk = true;
            // mediastatus is set true at the start of each kind-2 record and false when its
            // obligor code is not numeric. The character checks test it first, so int.Parse is
            // never reached for a non-numeric code.
            bool mediastatus = true;
            // syushinHonninFlg records that two kind-1 records carried different municipality
            // codes. It is acted on only after the whole second pass, where it turns the result
            // into error 610 and -1.
            bool syushinHonninFlg = false;
            String[] stArray;
            String strln;
            String lineNo;
            String fileLn;
            String jisLine;
            String fileLnStr;
            // befShichosonCD holds the municipality code of the last kind-1 record in the second
            // pass; it stays empty until the first one is seen.
            String befShichosonCD = "";
            // mojiCode becomes "1" only for files whose name starts with Z12, Z22 or Z32. In the
            // first pass that narrows the group order check to the three-character key alone.
            String mojiCode = "";

            // befHanteiCode is the kind of the previous data record in the first pass; empty means
            // no data record has been seen yet, which also lets an empty file pass the final order
            // test.
            String befHanteiCode = "";

            // befMunicipalCD and befGimusyaCD carry the sort keys of the previous group header in
            // the first pass. In the second pass they are overwritten at each kind-1 record with
            // its municipality and obligor codes, and kind-2 and kind-3 records are compared with
            // them.
            String befMunicipalCD = "";
            String befGimusyaCD = "";
            // befTsuchiCD and befSeidoCD hold the notice code and system code of the current
            // kind-1 record. Each following kind-2 and kind-3 record must repeat them.
            String befTsuchiCD = "";
            // befRecKbn is the kind of the previous record in the second pass. It is used to
            // report records that break the 1, 2…, 3 sequence without stopping the check.
            String befRecKbn = "";
            String befSeidoCD = "";

            // TSORT is passed as SysFlg to every ErrorShori call. Being "2", every finding is
            // written as a comma-separated "D1" line rather than as the tagged block.
            String TSORT = "2";
            try
            {
                // The first three characters of the file name are the file type, which drives
                // mojiCode and the notice and system code consistency checks. A null path or a
                // name shorter than three characters throws here and ends in the outermost catch.
                gcd.FileNameType = Path.GetFileName(TemporaryFilePath).Substring(0, 3);
                if (gcd.FileNameType == "Z12" || gcd.FileNameType == "Z22" || gcd.FileNameType == "Z32")
                {
                    mojiCode = "1";
                }

                // glData is a scratch entry for the per-notice list. It is replaced before the
                // second pass and then used as the first entry when gld starts out empty.
                getListData glData = new getListData();

                try
                {
                    //Shift-JISテキストファイル読み込み
                    using (r = new StreamReader(TemporaryFilePath, Encoding.GetEncoding(932)))
                    {
                        // The first pass reads with code page 932 (Shift-JIS) and checks only the
                        // control lines, creation date, schedule and record order. It returns at
                        // the first order fault, before any error file is opened.
                        lineNo = "";
                        sCommaIndex = 0;
                        eCommaIndex = 0;
                        fileLn = "";
                        idx = 0;
                        //ファイルを1行ずつ読み込む

                        while ((strln = r.ReadLine()) != null)
                        {
                            // The first character of each line is its kind. "1" is the control
                            // line, and "2" covers the two control lines and all data records;
                            // lines of any other kind are skipped in both passes.
                            lineNo = strln.Substring(0, 1);
                            sCommaIndex = strln.IndexOf(",", 0);
                            eCommaIndex = strln.IndexOf(",", sCommaIndex + 1);
                            fileLn = strln.Substring(eCommaIndex + 1);
                            if (lineNo == "1")
                            {
                                stArray = fileLn.Split(',');
                                // Body characters 4 to 12 are the declared record count. The
                                // progress maximum is twice that plus four, because the first pass
                                // drives the bar to sortCount + 2 and the second to dataCount + 4
                                // + sortCount. With 100 records the maximum is 204, the first pass
                                // ends at 102 and the second at 204.
                                int sliceVal = int.Parse(fileLn.Substring(4, 9));
                                frmPUCG71.prgMessage3.Maximum = (sliceVal + 2) * 2;
                                // Application.DoEvents lets the form process pending messages
                                // during the loop, which is how a cancel click reaches
                                // frmPUCG71.canceled.
                                frmPUCG71.prgMessage3.Value = 1;
                                Application.DoEvents();

                                // FileRecordCount is first taken from the declared count and later
                                // overwritten with the number of data records actually counted.
                                gcd.FileRecordCount = int.Parse(fileLn.Substring(4, 9));
                                // HokenNo and DataType come from the comma-split control body:
                                // five characters of field 4 and three of field 2, each starting
                                // after its first character. HokenNo is later compared with the
                                // municipality code of every kind-3 record.
                                gcd.HokenNo = stArray[4].Substring(1, 5);
                                gcd.DataType = stArray[2].Substring(1, 3);


                            }
                            if (lineNo == "2")
                            {
                                // The first kind-2 line is the control record checked here. The
                                // second only moves idx to 2, and every later kind-2 line is a
                                // data record.
                                if (idx <= 1)
                                {
                                    idx += 1;

                                    if (idx == 1)
                                    {
                                        // CDateCheck gets the creation date from body characters 9
                                        // to 16. A -9 result aborts the whole check, while -1 sets
                                        // CreateDateChkErrFlg, records 612 in the header data and
                                        // carries on.
                                        dataValid = check.CDateCheck(HanteiDate, fileLn.Substring(9, 8), ShoriYM);

                                        if (dataValid == -9)
                                        {
                                            ErrorCd = check.ErrorCd;
                                            ErrorMSG = check.ErrorMSG;
                                            return -9;
                                        }
                                        else if (dataValid == -1)
                                        {
                                            ErrorCd = check.ErrorCd;
                                            ErrorMSG = check.ErrorMSG;
                                            CreateDateChkErrFlg = true;

                                            //エラー情報処理
                                            PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "612", "管理レコードの作成年月日が不正、あるいは判定年月日より過去日です。", ShoriYM, ref gcd, ref ghd);
                                        }

                                        // Municipality code, media number and creation date are
                                        // stored even when the date failed, so they are present in
                                        // gcd either way.
                                        gcd.MunicipalityCD = fileLn.Substring(0, 5);
                                        gcd.MediaNo = fileLn.Substring(6, 3);
                                        gcd.CreateDate = fileLn.Substring(9, 8);
                                    }
                                }
                                else
                                {
                                    // hanteiCode is the data record kind: 1 opens a group, 2 is a
                                    // detail and 3 closes the group.
                                    string hanteiCode = fileLn.Substring(0, 1);

                                    if (beforeFileChk == true && fileLn.Substring(0, 1) == "1")
                                    {
                                        // At the first kind-1 record the media, obligor and system
                                        // codes are taken into ghd, and later PUC71_ErrSyori calls
                                        // pass them on. A 612 raised before this point uses
                                        // whatever ghd held on entry.
                                        ghd.MediaCD = fileLn.Substring(11, 1);
                                        ghd.GimusyaCD = fileLn.Substring(6, 3);
                                        ghd.SeidoCD = fileLn.Substring(12, 1);
                                        beforeFileChk = false;

                                        #region 1行目　受付確認スケジュールチェック

                                        // The schedule check runs only when ScheduleFlg is nonzero
                                        // and only for the first group header, using body
                                        // characters 9 and 10.
                                        if (ScheduleFlg != 0)
                                        {
                                            // 判定
                                            dataValid = check.ScheduleCheck(hsScheduleDate, ShoriYM, fileLn.Substring(9, 2));

                                            // エラー
                                            if (dataValid == -9)
                                            {
                                                // A -9 result is reported with the fixed code 11201
                                                // and this class's own message. The check object's
                                                // message only goes to the log, and the whole check
                                                // ends.
                                                ErrorCd = 11201;
                                                ErrorMSG = "受付期間設定情報INIファイルからの値取得に失敗しました。";
                                                PUC71ComUtil.MsgLog(check.ErrorMSG);
                                                return -9;
                                            }
                                            // 不正
                                            else if (dataValid == -1)
                                            {
                                                // A -1 result is recorded as error 607 and flagged
                                                // through SCheduleChkErrFlg, but order checking goes
                                                // on.
                                                ErrorCd = check.ErrorCd;
                                                ErrorMSG = check.ErrorMSG;

                                                // 受付確認スケジュールの情報も退避させる
                                                SCheckStYMD = check.SCheckStYMD;
                                                SCheckEdYMD = check.SCheckEdYMD;

                                                SCheduleChkErrFlg = true;

                                                //エラー情報処理
                                                PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "607", "通知内容コードが国保連合会の受付期間外です。", ShoriYM, ref gcd, ref ghd);
                                            }
                                        }

                                        #endregion 1行目　受付確認スケジュールチェック


                                    }

                                    // Any kind other than 1, 2 or 3 is an order fault. Every order
                                    // fault records 602 and returns -1 at once, leaving the rest
                                    // of the file unchecked and no error file written.
                                    if (hanteiCode != "1" && hanteiCode != "2" && hanteiCode != "3")
                                    {
                                        PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                        return -1;
                                    }
                                    else
                                    {
                                        // For the first data record the keys are captured and must
                                        // be numeric, and the record must be kind 1. With mojiCode
                                        // "1" only the three-character key at offset 6 has to be
                                        // numeric.
                                        if (befHanteiCode == "")
                                        {
                                            befMunicipalCD = fileLn.Substring(6, 3);
                                            befGimusyaCD = fileLn.Substring(9, 2);
                                            if (mojiCode == "1")
                                            {
                                                if (PUC71ComUtil.numCheck(befMunicipalCD) != 0)
                                                {
                                                    PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                    return -1;
                                                }
                                            }
                                            else
                                            {
                                                if (PUC71ComUtil.numCheck(befMunicipalCD) != 0)
                                                {
                                                    PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                    return -1;
                                                }
                                                if (PUC71ComUtil.numCheck(befGimusyaCD) != 0)
                                                {
                                                    PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                    return -1;
                                                }
                                            }
                                            if (hanteiCode != "1")
                                            {
                                                PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                return -1;
                                            }
                                        }
                                        else
                                        {
                                            // Allowed transitions are 1 to 2, 2 to 2 or 3, and 3
                                            // to 1, so each group is one header, at least one
                                            // detail and one trailer. For example 1,2,2,3,1,2,3
                                            // passes, while 1,3 or a 2 right after a 3 fails.
                                            if (befHanteiCode == "1" && hanteiCode != "2")
                                            {
                                                PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                return -1;
                                            }
                                            if (befHanteiCode == "2" && (hanteiCode != "2" && hanteiCode != "3"))
                                            {
                                                PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                return -1;
                                            }
                                            if (befHanteiCode == "3" && hanteiCode != "1")
                                            {
                                                PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                return -1;
                                            }
                                            // Each new group header must sort after the previous
                                            // one. With mojiCode "1" the three-character key at 6
                                            // must strictly increase. Otherwise the two-character
                                            // key at 9 must not fall and, when it is equal, the
                                            // three-character key must rise. With previous keys
                                            // "05"/"100", "05"/"101" and "06"/"050" pass, while
                                            // "05"/"100" and "04"/"200" fail.
                                            if (hanteiCode == "1")
                                            {
                                                if (mojiCode == "1")
                                                {
                                                    if (PUC71ComUtil.numCheck(fileLn.Substring(6, 3)) != 0)
                                                    {
                                                        PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                        return -1;
                                                    }
                                                    // Both values were proven numeric just before, so
                                                    // int.Parse here only compares; "099" against "100"
                                                    // is a fault.
                                                    if (int.Parse(fileLn.Substring(6, 3)) <= int.Parse(befMunicipalCD))
                                                    {
                                                        PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                        return -1;
                                                    }
                                                }
                                                else
                                                {
                                                    if (PUC71ComUtil.numCheck(fileLn.Substring(9, 2)) != 0)
                                                    {
                                                        PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                        return -1;
                                                    }
                                                    if (PUC71ComUtil.numCheck(fileLn.Substring(6, 3)) != 0)
                                                    {
                                                        PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                        return -1;
                                                    }
                                                    if (int.Parse(fileLn.Substring(9, 2)) < int.Parse(befGimusyaCD))
                                                    {
                                                        PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                        return -1;
                                                    }
                                                    if (fileLn.Substring(9, 2) == befGimusyaCD)
                                                    {
                                                        if (int.Parse(fileLn.Substring(6, 3)) <= int.Parse(befMunicipalCD))
                                                        {
                                                            PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                                                            return -1;
                                                        }
                                                    }
                                                }
                                                // The keys move forward only on kind-1 records, so
                                                // details and trailers are never compared against
                                                // them.
                                                befMunicipalCD = fileLn.Substring(6, 3);
                                                befGimusyaCD = fileLn.Substring(9, 2);
                                            }
                                        }
                                    }
                                    // sortCount and the progress value advance for every data
                                    // record of kind 1, 2 or 3.
                                    befHanteiCode = hanteiCode;
                                    sortCount += 1;
                                    frmPUCG71.prgMessage3.Value = sortCount + 2;
                                    Application.DoEvents();

                                    // A cancel ends the loop; the test right after the loop turns
                                    // it into -8.
                                    if ((frmPUCG71.canceled))
                                    {
                                        //フォームのプログレスバーを閉じる処理
                                        break;
                                    }
                                }
                            }
                        }

                        // The cancel test comes before the trailing-record test, so a canceled run
                        // is not reported as an order fault.
                        if ((frmPUCG71.canceled))
                        {
                            if (r != null)
                            {
                                r.Close();
                            }
                            return -8;
                        }

                        // The last data record must be a trailer unless there were no data records
                        // at all; a file ending inside a group is an order fault.
                        if (befHanteiCode != "3" && befHanteiCode != "")
                        {
                            PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "602", "ソート順が不正です。", ShoriYM, ref gcd, ref ghd);
                            return -1;
                        }
                        // From here on gcd.FileRecordCount holds the counted data records, not the
                        // declared count.
                        gcd.FileRecordCount = sortCount;
                    }
                }
                catch (Exception ex)
                {
                    // Any failure in the first pass, including a short line whose Substring or
                    // int.Parse throws, is reported as 13102 with the open-failure message and -9.
                    PUC71ComUtil.MsgLog("ファイルの読み込み処理が異常終了しました。");
                    PUC71ComUtil.MsgLog(ex.Message);
                    ErrorCd = 13102;
                    ErrorMSG = "ファイル名：" + Path.GetFileName(TemporaryFilePath) + "のOPENに失敗しました。";
                    return -9;
                }
                finally
                {
                    if (r != null)
                    {
                        r.Close();
                    }
                }

                // A fresh scratch entry, so values from the first pass never become part of gld.
                glData = new getListData();

                try
                {
                    //Shift-JISテキストファイル読み込み
                    using (r = new StreamReader(TemporaryFilePath, Encoding.GetEncoding(932)))
                    using (r2 = new StreamReader(TemporaryFilePath, Encoding.GetEncoding(50220)))
                    {
                        // The second pass advances two readers on the same file together. strln is
                        // the line decoded as code page 932 and jisLine the same line decoded as
                        // 50220 (ISO-2022-JP). Fixed-width fields and raw escape bytes are read
                        // from the first and the kanji text from the second.
                        lineNo = "";
                        sCommaIndex = 0;
                        eCommaIndex = 0;
                        fileLn = "";
                        idx = 0;
                        // iAll receives ListCount, the cap on the number of lines ErrorShori
                        // writes; a negative value means no cap.
                        ghd.iAll = ListCount;

                        //エラー情報ファイル出力開始
                        writer = new StreamWriter(tempFile, false, Encoding.GetEncoding(932));

                        // stArray and ShiftCode are reused for every line and cleared at the top
                        // of each pass through the loop, so fields from a previous record never
                        // linger.
                        stArray = new String[24];
                        ShiftCode = new int[6];
                        //ファイルを1行ずつ読み込む

                        while ((strln = r.ReadLine()) != null)
                        {
                            // jisLine is read for every line, including skipped ones, to keep both
                            // readers on the same physical line.
                            jisLine = r2.ReadLine();

                            for (int j = 0; j < 24; j++)
                            {
                                stArray[j] = "";
                            }

                            for (int f = 0; f < 6; f++)
                            {
                                ShiftCode[f] = 0;
                            }

                            lineNo = strln.Substring(0, 1);
                            sCommaIndex = strln.IndexOf(",", 0);
                            eCommaIndex = strln.IndexOf(",", sCommaIndex + 1);
                            fileLn = strln.Substring(eCommaIndex + 1);
                            // The JIS body is cut at the comma position found in the Shift-JIS
                            // line. That relies on the prefix before the second comma decoding to
                            // the same length in both encodings.
                            fileLnStr = jisLine.Substring(eCommaIndex + 1);

                            if (lineNo == "2")
                            {
                                // As in the first pass, the first two kind-2 lines are control
                                // lines and are skipped here.
                                if (idx <= 1)
                                {
                                    idx += 1;
                                }
                                else
                                {
                                    // words is the Shift-JIS view of the body. The bytes inside
                                    // the JIS kanji areas are seven-bit and decode one character
                                    // each, so its indexes act as byte offsets. It is taken before
                                    // padding, so a detail body shorter than 381 characters makes
                                    // the fixed indexes below throw, which ends the check with
                                    // 13105.
                                    char[] words = fileLn.ToCharArray();
                                    if (beforeFileChk == true && fileLn.Substring(0, 1) == "1")
                                    {
                                        ghd.MediaCD = fileLn.Substring(11, 1);
                                        ghd.GimusyaCD = fileLn.Substring(6, 3);
                                        ghd.SeidoCD = fileLn.Substring(12, 1);
                                        beforeFileChk = false;
                                    }

                                    //レコード区分の判定
                                    string hanteiCode = fileLn.Substring(0, 1);

                                    //判定用レコードがあった場合の処理、格納
                                    if (hanteiCode == "1")
                                    {
                                        // Header layout: kind, five-character municipality code,
                                        // three-character obligor code, two-character notice code,
                                        // media code, system code, eight-character date and 479
                                        // characters of filler, 500 in all.
                                        stArray[0] = fileLn.Substring(0, 1);
                                        stArray[1] = fileLn.Substring(1, 5);
                                        stArray[2] = fileLn.Substring(6, 3);
                                        stArray[3] = fileLn.Substring(9, 2);
                                        stArray[4] = fileLn.Substring(11, 1);
                                        stArray[5] = fileLn.Substring(12, 1);
                                        stArray[6] = fileLn.Substring(13, 8);
                                        stArray[7] = fileLn.Substring(21, 479);
                                    }
                                    else if (hanteiCode == "2")
                                    {
                                        // A ShiftCode slot becomes -1 when its test fails. Slots 0
                                        // and 2 flag a missing ESC $ B before the kanji name and
                                        // address, slots 1 and 3 a missing ESC ( J after them, and
                                        // slots 4 and 5 a half-width space or DEL inside them.
                                        ShiftCode[0] = 0;
                                        ShiftCode[1] = 0;
                                        ShiftCode[2] = 0;
                                        ShiftCode[3] = 0;
                                        ShiftCode[4] = 0;
                                        ShiftCode[5] = 0;

                                        // The non-short-circuit | evaluates all three comparisons,
                                        // and any mismatch at bytes 72 to 74 sets the flag. In
                                        // ISO-2022-JP, ESC $ B switches to two-byte JIS X 0208 and
                                        // ESC ( J back to single-byte JIS X 0201.
                                        if (!(words[72] == 27) | !(words[73] == '$') | !(words[74] == 'B'))
                                            ShiftCode[0] = -1;

                                        if (!(words[125] == 27) | !(words[126] == '(') | !(words[127] == 'J'))
                                            ShiftCode[1] = -1;

                                        if (!(words[215] == 27) | !(words[216] == '$') | !(words[217] == 'B'))
                                            ShiftCode[2] = -1;

                                        if (!(words[378] == 27) | !(words[379] == '(') | !(words[380] == 'J'))
                                            ShiftCode[3] = -1;

                                        // Bytes 75 to 124 are the 50-byte kanji name and 218 to
                                        // 377 the 160-byte kanji address. In two-byte mode a 0x20
                                        // or 0x7F byte is outside the character range, so a single
                                        // hit flags the whole area and the scan stops.
                                        for (int i = 75; i < 125; i++)
                                        {
                                            if (words[i] == ' ' || words[i] == '\x7f')
                                            {
                                                ShiftCode[4] = -1;
                                                break;
                                            }
                                        }

                                        for (int i = 218; i < 378; i++)
                                        {
                                            if (words[i] == ' ' || words[i] == '\x7f')
                                            {
                                                ShiftCode[5] = -1;
                                                break;
                                            }
                                        }

                                        // Padding to 500 lets the fixed Substring calls reach
                                        // offset 500 even when trailing blanks are missing from
                                        // the line.
                                        if (fileLn.Length < 500)
                                            fileLn = fileLn.PadRight(500);

                                        stArray[0] = fileLn.Substring(0, 1);
                                        stArray[1] = fileLn.Substring(1, 5);
                                        stArray[2] = fileLn.Substring(6, 3);
                                        stArray[3] = fileLn.Substring(9, 2);
                                        stArray[4] = fileLn.Substring(11, 1);
                                        stArray[5] = fileLn.Substring(12, 1);
                                        stArray[6] = fileLn.Substring(13, 8);
                                        stArray[7] = fileLn.Substring(21, 10);
                                        stArray[8] = fileLn.Substring(31, 4);
                                        stArray[9] = fileLn.Substring(35, 3);
                                        stArray[10] = fileLn.Substring(38, 8);
                                        stArray[11] = fileLn.Substring(46, 1);
                                        // Text fields are right-trimmed, so a blank name or
                                        // address becomes an empty string and goes to the empty
                                        // branches further on.
                                        stArray[12] = fileLn.Substring(47, 25).TrimEnd();
                                        // The kanji name and address come from the JIS reading.
                                        // Its decoder drops each three-byte escape and turns each
                                        // two-byte kanji into one character. So the name at bytes
                                        // 75 to 124 lands at characters 72 to 96, and the address
                                        // at bytes 218 to 377 lands at characters 184 to 263.
                                        stArray[13] = fileLnStr.Substring(72, 25).TrimEnd();
                                        // Fields from byte 128 on are read from the Shift-JIS
                                        // view, which keeps one character per byte, so these
                                        // offsets follow the byte layout directly.
                                        stArray[14] = fileLn.Substring(128, 7);
                                        stArray[15] = fileLn.Substring(135, 80).TrimEnd();
                                        stArray[16] = fileLnStr.Substring(184, 80).TrimEnd();
                                        stArray[17] = fileLn.Substring(381, 2);
                                        stArray[18] = fileLn.Substring(383, 2);
                                        stArray[19] = fileLn.Substring(385, 1);
                                        stArray[20] = fileLn.Substring(386, 8);
                                        // stArray[21] is 33 characters holding three 11-character
                                        // amounts, split at 0, 11 and 22 further on.
                                        stArray[21] = fileLn.Substring(394, 33);
                                        stArray[22] = fileLn.Substring(427, 58);
                                        stArray[23] = fileLn.Substring(485, 15);
                                    }
                                    else if (hanteiCode == "3")
                                    {
                                        // Trailer layout: the same 21-character lead as the
                                        // header, then a nine-character count, a 33-character
                                        // block of three summed amounts and 437 characters of
                                        // filler.
                                        stArray[0] = fileLn.Substring(0, 1);
                                        stArray[1] = fileLn.Substring(1, 5);
                                        stArray[2] = fileLn.Substring(6, 3);
                                        stArray[3] = fileLn.Substring(9, 2);
                                        stArray[4] = fileLn.Substring(11, 1);
                                        stArray[5] = fileLn.Substring(12, 1);
                                        stArray[6] = fileLn.Substring(13, 8);
                                        stArray[7] = fileLn.Substring(21, 9);   //明細件数
                                        stArray[8] = fileLn.Substring(30, 33);  //各種金額合算
                                        stArray[9] = fileLn.Substring(63, 437); //予備
                                    }

                                    //各種金額欄チェック
                                    String kakusyuKubun = "";

                                    // The per-record finding counters start at zero here. Every
                                    // ErrorShori call that follows raises one of them, and
                                    // together they choose which record count this record goes
                                    // into.
                                    iSyushinS = 0;
                                    iSyushinF = 0;
                                    // The first data record must be a header; otherwise 301 is
                                    // written, but checking goes on.
                                    if (dataCount == 0)
                                    {
                                        if (hanteiCode != "1")
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "1", "301", stArray[0], "レコード区分", false);
                                        }
                                    }

                                    if (hanteiCode == "1")
                                    {
                                        // sErrCount notes that the system code was already
                                        // reported as non-numeric or invalid. The file-type
                                        // consistency test is then skipped rather than reporting
                                        // the same value again.
                                        int sErrCount = 0;
                                        // A header other than the first must directly follow a
                                        // trailer.
                                        if (dataCount != 0)
                                        {
                                            if (befRecKbn != "3")
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "1", "301", stArray[0], "レコード区分", false);
                                            }
                                        }
                                        //市町村コード
                                        if (PUC71ComUtil.numCheck(stArray[1]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "2", "302", stArray[1], "市町村コード", false);
                                        }
                                        //特別徴収義務者コード
                                        if (PUC71ComUtil.numCheck(stArray[2]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "3", "305", stArray[2], "特別徴収義務者コード", false);
                                        }
                                        //GIMSYAdataのkey(業務者番号)に存在しない
                                        if (!hsGIMSYAdata.ContainsKey(stArray[2]))
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "3", "306", stArray[2], "特別徴収義務者コード", false);
                                        }
                                        //通知内容コード
                                        if (PUC71ComUtil.numCheck(stArray[3]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "4", "307", stArray[3], "通知内容コード", false);
                                        }

                                        //ファイル種別と通知内容コードの整合
                                        if (PUC71ComUtil.TsuchicdCheck(gcd.FileNameType, stArray[3]) != 0)
                                        {
                                            // TsuchicdCheck relates the notice code to the file
                                            // type, giving 308. TsuchicdCheck2, which also gets
                                            // ShoriYM, gives 309.
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "4", "308", stArray[3], "通知内容コード", false);
                                        }

                                        if (PUC71ComUtil.TsuchicdCheck2(gcd.FileNameType, stArray[3], ShoriYM) != 0)
                                        {
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "4", "309", stArray[3], "通知内容コード", false);
                                        }

                                        //媒体コード
                                        if (PUC71ComUtil.MediacdCheck(stArray[4]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "5", "310", stArray[4], "媒体コード", false);
                                        }
                                        //特別徴収制度コード
                                        if (PUC71ComUtil.numCheck(stArray[5]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "6", "311", stArray[5], "特別徴収制度コード", false);
                                            sErrCount = 1;
                                        }
                                        if (PUC71ComUtil.SeidocdCheck(stArray[5], ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "6", "312", stArray[5], "特別徴収制度コード", false);
                                            sErrCount = 1;
                                        }
                                        //作成年月日（締め日）
                                        if (CreateDateCheck("313", stArray[6], stArray[3], ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "7", "313", stArray[6], "作成年月日", false);
                                        }
                                        //ファイル種別と特別徴収制度コードの整合
                                        if (sErrCount == 0)
                                        {
                                            // The second character of the file type fixes the
                                            // system code: Z1 needs "0", Z2 "1" and Z3 "2". For
                                            // example a Z22 file with system code "0" gives 315;
                                            // file types outside these three get no such test.
                                            if (gcd.FileNameType.Substring(0, 2).ToUpper() == "Z1")
                                            {
                                                if (stArray[5] != "0")
                                                {
                                                    //エラー情報2の画面格納
                                                    ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "6", "315", stArray[5], "特別徴収制度コード", false);
                                                }
                                            }
                                            else if (gcd.FileNameType.Substring(0, 2).ToUpper() == "Z2")
                                            {
                                                if (stArray[5] != "1")
                                                {
                                                    //エラー情報2の画面格納
                                                    ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "6", "315", stArray[5], "特別徴収制度コード", false);
                                                }
                                            }
                                            else if (gcd.FileNameType.Substring(0, 2).ToUpper() == "Z3")
                                            {
                                                if (stArray[5] != "2")
                                                {
                                                    //エラー情報2の画面格納
                                                    ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "6", "315", stArray[5], "特別徴収制度コード", false);
                                                }
                                            }
                                        }

                                        //予備
                                        if (PUC71ComUtil.HankakuAllSpaceCheck(stArray[7]) != 0)
                                        {
                                            // A non-blank 479-character filler area is reported as
                                            // item 8 with code 316.
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "8", "316", stArray[7], "予備（４７９桁）", false);
                                        }

                                        // These values become the reference for the group's
                                        // details and trailer, which must repeat the header's
                                        // municipality, obligor, notice and system codes.
                                        befMunicipalCD = stArray[1];
                                        befGimusyaCD = stArray[2];
                                        befTsuchiCD = stArray[3];
                                        befSeidoCD = stArray[5];
                                    }
                                    else if (hanteiCode == "2")
                                    {
                                        // mediastatus is reset for each detail before the obligor
                                        // code is tested.
                                        mediastatus = true;

                                        // A detail must follow a header or another detail;
                                        // anything else gives 401.
                                        if (befRecKbn == "1" || befRecKbn == "2")
                                        {
                                        }
                                        else
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "1", "401", stArray[0], "レコード区分", false);
                                        }
                                        //市町村コード
                                        if (PUC71ComUtil.numCheck(stArray[1]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "2", "402", stArray[1], "市町村コード", false);
                                        }

                                        //ヘッダー記録と明細記録が違う市町村コード
                                        if (stArray[1] != befMunicipalCD)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "2", "403", stArray[1], "市町村コード", false);
                                        }

                                        //特別徴収義務者コード
                                        if (PUC71ComUtil.numCheck(stArray[2]) != 0)
                                        {
                                            mediastatus = false;
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "3", "405", stArray[2], "特別徴収義務者コード", false);
                                        }

                                        // A nonzero EqualStringCheck result means the detail's
                                        // obligor code differs from the header's, giving 406. The
                                        // notice code (411) and system code (414) comparisons work
                                        // the same way.
                                        if (PUC71ComUtil.EqualStringCheck(stArray[2], befGimusyaCD) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "3", "406", stArray[2], "特別徴収義務者コード", false);
                                        }
                                        //GIMSYAdataのkey(業務者番号)に存在しない
                                        if (!hsGIMSYAdata.ContainsKey(stArray[2]))
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "3", "407", stArray[2], "特別徴収義務者コード", false);
                                        }
                                        //通知内容コード
                                        if (PUC71ComUtil.numCheck(stArray[3]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "4", "408", stArray[3], "通知内容コード", false);
                                        }
                                        //ファイル種別と通知内容コードの整合
                                        if (PUC71ComUtil.TsuchicdCheck(gcd.FileNameType, stArray[3]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "4", "409", stArray[3], "通知内容コード", false);
                                        }
                                        // The file-type notice test for details uses codes 409 and
                                        // 410, mirroring 308 and 309 for headers.
                                        if (PUC71ComUtil.TsuchicdCheck2(gcd.FileNameType, stArray[3], ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "4", "410", stArray[3], "通知内容コード", false);
                                        }
                                        //ヘッダー記録とデータ種別が異なる通知引受通知書
                                        if (PUC71ComUtil.EqualStringCheck(stArray[3], befTsuchiCD) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "4", "411", stArray[3], "通知内容コード", false);
                                        }
                                        //予備
                                        if (PUC71ComUtil.HankakuAllSpaceCheck(stArray[4]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "5", "412", stArray[4], "予備（１桁）", false);
                                        }
                                        //特別徴収制度コード
                                        if (PUC71ComUtil.numCheck(stArray[5]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "6", "413", stArray[5], "特別徴収制度コード", false);
                                        }
                                        if (PUC71ComUtil.EqualStringCheck(stArray[5], befSeidoCD) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "6", "414", stArray[5], "特別徴収制度コード", false);
                                        }
                                        // After the system code tests, the date goes to
                                        // CreateDateCheck with "416" and the notice code joined to
                                        // the obligor code. That is the only combination that
                                        // turns on the calendar rules for notice 31.
                                        if (PUC71ComUtil.SeidocdCheck(stArray[5], ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "6", "415", stArray[5], "特別徴収制度コード", false);
                                        }
                                        //作成年月日（締め日）
                                        if (CreateDateCheck("416", stArray[6], stArray[3] + stArray[2], ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "7", "416", stArray[6], "作成年月日", false);
                                        }
                                        //基礎年金番号
                                        if (PUC71ComUtil.numCheck(stArray[7]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "8", "417", stArray[7], "基礎年金番号", false);
                                        }
                                        //年金コード
                                        if (PUC71ComUtil.numCheck(stArray[8]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "9", "418", stArray[8], "年金コード", false);
                                        }
                                        //予備
                                        if (PUC71ComUtil.HankakuAllSpaceCheck(stArray[9]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "10", "419", stArray[9], "予備（３桁）", false);
                                        }
                                        //生年月日
                                        if (PUC71ComUtil.BirthDateCheck(stArray[10]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "11", "420", stArray[10], "生年月日", false);
                                        }
                                        //性別
                                        if (PUC71ComUtil.SeibetsuCheck(stArray[11]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "12", "421", stArray[11], "性別", false);
                                        }
                                        //氏名（カナ）
                                        if (mediastatus == false || int.Parse(stArray[2]) < int.Parse("594") || (int.Parse(stArray[2]) > int.Parse("685") && int.Parse(stArray[2]) != int.Parse("700")))
                                        {
                                            // The kana name is checked for bad characters only
                                            // when the obligor code is non-numeric, below 594, or
                                            // above 685 and not 700. So codes 593 and 701 are
                                            // checked, while 600 and 700 skip the test.
                                            // SyomonjiCheck runs only when BadStringCheck passed,
                                            // so a record gets at most one 422.
                                            if (PUC71ComUtil.BadStringCheck(words, 0, 0) != 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "13", "422", stArray[12], "氏名（カナ）", false);
                                            }
                                            else if (PUC71ComUtil.SyomonjiCheck(stArray[12], stArray[2]) != 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "13", "422", stArray[12], "氏名（カナ）", false);
                                            }
                                        }

                                        // After TrimEnd an all-blank name is empty and is reported
                                        // as both 423 and 424. A non-empty name still gets the
                                        // all-blank, leading-blank and small-character tests;
                                        // HankakuAllSpaceCheck returning 0 is the blank case.
                                        if (stArray[12].Length > 0)
                                        {
                                            //氏名（オール空白チェック）
                                            if (PUC71ComUtil.HankakuAllSpaceCheck(stArray[12]) == 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "13", "423", stArray[12], "氏名（カナ）", false);
                                            }
                                            //氏名（先頭1バイトが空白）
                                            if (PUC71ComUtil.HankakuAllSpaceCheck(stArray[12].Substring(0, 1)) == 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "13", "424", stArray[12], "氏名（カナ）", false);
                                            }
                                            //氏名（小文字チェック）
                                            if (PUC71ComUtil.HankakuStringCheck(stArray[12]) != 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "13", "425", stArray[12], "氏名（カナ）", false);
                                            }
                                        }
                                        else
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "13", "423", stArray[12], "氏名（カナ）", false);
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "13", "424", stArray[12], "氏名（カナ）", false);
                                        }
                                        //氏名（カナ・連続空白チェック）
                                        if (PUC71ComUtil.HankakuSpaceDoubleCheck(stArray[12]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "13", "426", stArray[12], "氏名（カナ）", true);
                                            // 426 is passed with syushinFlg true, so it raises
                                            // iSyushinS and does not by itself make the record an
                                            // error record. fileData.err426 tells the caller that
                                            // at least one occurred.
                                            fileData.err426 = true;
                                        }

                                        //漢字開始のシフトコードがあるか
                                        if (ShiftCode[0] == -1)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "14", "427", "", "シフトコード（氏名）", false);
                                        }
                                        //氏名（漢字）
                                        else if (stArray[13].Length > 0)
                                        {
                                            // The kanji name is checked only when its opening
                                            // escape is present and the name is non-empty, under
                                            // the same obligor-code rule. A space or DEL in the
                                            // area (ShiftCode[4]) is reported before
                                            // BadStringCheck is tried, and both give 429.
                                            if (mediastatus == false || int.Parse(stArray[2]) < int.Parse("594") || (int.Parse(stArray[2]) > int.Parse("685") && int.Parse(stArray[2]) != int.Parse("700")))
                                            {
                                                if (ShiftCode[4] == -1)
                                                {
                                                    //エラー情報2の画面格納
                                                    ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "15", "429", stArray[13], "氏名（漢字）", false);
                                                }
                                                else if (PUC71ComUtil.BadStringCheck(words, 1, 0) != 0)
                                                {
                                                    //エラー情報2の画面格納
                                                    ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "15", "429", stArray[13], "氏名（漢字）", false);
                                                }
                                            }
                                        }
                                        //漢字終了のシフトコードがあるか
                                        if (ShiftCode[1] == -1)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "16", "431", "", "シフトコード（氏名）", false);
                                        }
                                        //郵便番号
                                        if (PUC71ComUtil.PostNOCheck(stArray[14]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "17", "432", stArray[14], "郵便番号", false);
                                        }
                                        //住所（カナ）
                                        if (mediastatus == false || int.Parse(stArray[2]) < int.Parse("594") || (int.Parse(stArray[2]) > int.Parse("685") && int.Parse(stArray[2]) != int.Parse("700")))
                                        {
                                            // The kana address follows the same obligor-code rule
                                            // as the kana name and gives 433, at most once per
                                            // record.
                                            if (PUC71ComUtil.BadStringCheck(words, 0, 1) != 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "18", "433", stArray[15], "住所（カナ）", false);
                                            }
                                            else if (PUC71ComUtil.SyomonjiCheck(stArray[15], stArray[2]) != 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "18", "433", stArray[15], "住所（カナ）", false);
                                            }
                                        }

                                        // As with the name, an empty address gives both 434 and
                                        // 435, while a non-empty one gets the all-blank and
                                        // leading-blank tests.
                                        if (stArray[15].Length > 0)
                                        {
                                            //住所（オール空白チェック）
                                            if (PUC71ComUtil.HankakuAllSpaceCheck(stArray[15]) == 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "18", "434", stArray[15], "住所（カナ）", false);
                                            }
                                            //住所（先頭1バイトが空白）
                                            if (PUC71ComUtil.HankakuAllSpaceCheck(stArray[15].Substring(0, 1)) == 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "18", "435", stArray[15], "住所（カナ）", false);
                                            }
                                        }
                                        else
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "18", "434", stArray[15], "住所（カナ）", false);
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "18", "435", stArray[15], "住所（カナ）", false);
                                        }
                                        //住所（カナ・連続空白チェック）

                                        if (PUC71ComUtil.HankakuSpaceDoubleCheck(stArray[15]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "18", "436", stArray[15], "住所（カナ）", true);
                                            // Like 426, code 436 is a soft finding that raises
                                            // iSyushinS, and fileData.err436 marks that one
                                            // occurred.
                                            fileData.err436 = true;
                                        }
                                        //漢字開始のシフトコードがあるか
                                        if (ShiftCode[2] == -1)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "19", "437", "", "シフトコード（住所）", false);
                                        }
                                        //住所（漢字）
                                        else if (stArray[16].Length > 0)
                                        {
                                            // The kanji address mirrors the kanji name, using
                                            // ShiftCode[2] and ShiftCode[5] and code 438.
                                            if (mediastatus == false || int.Parse(stArray[2]) < int.Parse("594") || (int.Parse(stArray[2]) > int.Parse("685") && int.Parse(stArray[2]) != int.Parse("700")))
                                            {
                                                if (ShiftCode[5] == -1)
                                                {
                                                    //エラー情報2の画面格納
                                                    ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "20", "438", stArray[16], "住所（漢字）", false);
                                                }
                                                else if (PUC71ComUtil.BadStringCheck(words, 1, 1) != 0)
                                                {
                                                    //エラー情報2の画面格納
                                                    ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "20", "438", stArray[16], "住所（漢字）", false);
                                                }
                                            }
                                        }
                                        //漢字終了のシフトコードがあるか
                                        if (ShiftCode[3] == -1)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "21", "441", "", "シフトコード（住所）", false);
                                        }
                                        //各種区分
                                        if (PUC71ComUtil.KakusyuKubunCheck(stArray[3], stArray[17]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "22", "442", stArray[17], "各種区分", false);
                                        }
                                        //帳票種別
                                        if (stArray[3] == "31")
                                        {
                                            //各種年月日
                                            if (PUC71ComUtil.KakusyuKubunGetsujiCheck(stArray[3], stArray[17]) != 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "22", "443", stArray[17], "各種区分", false);
                                            }
                                        }
                                        //帳票種別
                                        if (stArray[3] == "41")
                                        {
                                            //各種年月日
                                            if (PUC71ComUtil.KakusyuKubunGetsujiCheck(stArray[3], stArray[17]) != 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "22", "443", stArray[17], "各種区分", false);
                                            }
                                        }
                                        //帳票種別
                                        if (stArray[3] == "61")
                                        {
                                            //各種年月日
                                            if (PUC71ComUtil.KakusyuKubunGetsujiCheck(stArray[3], stArray[17]) != 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "22", "443", stArray[17], "各種区分", false);
                                            }
                                        }
                                        //帳票種別
                                        if (stArray[3] == "81")
                                        {
                                            //各種年月日
                                            if (PUC71ComUtil.KakusyuKubunGetsujiCheck(stArray[3], stArray[17]) != 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "22", "443", stArray[17], "各種区分", false);
                                            }
                                        }
                                        // kakusyuKubun keeps the detail's category code, so the
                                        // amount tests can depend on it; the trailer later clears
                                        // it.
                                        kakusyuKubun = stArray[17];

                                        //処理結果
                                        if (PUC71ComUtil.EqualStringCheck(stArray[18], "00") != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "23", "444", stArray[18], "処理結果", false);
                                        }

                                        //予備
                                        if (PUC71ComUtil.HankakuAllSpaceCheck(stArray[22]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "27", "445", stArray[22], "予備", false);
                                        }

                                        //各種年月日
                                        if (PUC71ComUtil.numCheck(stArray[20]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "25", "446", stArray[20], "各種年月日", false);
                                        }
                                        else if (PUC71ComUtil.IsDateCheck(stArray[20]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "25", "446", stArray[20], "各種年月日", false);
                                        }
                                        else if (int.Parse(stArray[20]) <= 20000101)
                                        {
                                            // 20000101 itself fails because the test is <=. This
                                            // is one step of an else-if chain: not numeric, not a
                                            // real date, not after 20000101, then kakujyuCheck.
                                            // Only the first failure is reported, so a record gets
                                            // at most one 446.
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "25", "446", stArray[20], "各種年月日", false);
                                        }

                                        //各種年月日（判定年月チェック　と　過去日チェック）
                                        else if (PUC71ComUtil.kakujyuCheck(stArray[3], stArray[20], ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "25", "446", stArray[20], "各種年月日", false);
                                        }


                                        //各種金額1
                                        if (PUC71ComUtil.numCheck(stArray[21].Substring(0, 11)) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "26", "447", stArray[21].Substring(0, 11), "各種金額欄／金額１", false);
                                        }
                                        // Kingaku1Check runs even when the numeric test just
                                        // failed, so one bad amount can give both 447 and 448;
                                        // amount 2 behaves the same with 449 and 450.
                                        if (PUC71ComUtil.Kingaku1Check(stArray[21].Substring(0, 11), stArray[3], kakusyuKubun) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "26", "448", stArray[21].Substring(0, 11), "各種金額欄／金額１", false);
                                        }
                                        //各種金額2
                                        if (PUC71ComUtil.numCheck(stArray[21].Substring(11, 11)) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "26", "449", stArray[21].Substring(11, 11), "各種金額欄／金額２", false);
                                        }
                                        // Amount 2's test also receives ShoriYM besides the notice
                                        // and category codes.
                                        if (PUC71ComUtil.Kingaku2Check(stArray[21].Substring(11, 11), stArray[3], kakusyuKubun, ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "26", "450", stArray[21].Substring(11, 11), "各種金額欄／金額２", false);
                                        }
                                        //各種金額3
                                        if (PUC71ComUtil.numCheck(stArray[21].Substring(22)) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "26", "451", stArray[21].Substring(22), "各種金額欄／金額３", false);
                                        }
                                        //後期移管コード
                                        if (PUC71ComUtil.KokiIkanCDCheck(gcd.FileNameType, stArray[19], stArray[5], stArray[3]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "24", "452", stArray[19], "後期移管コード", false);
                                        }
                                        //年金証書番号（共済）
                                        if (hsGIMSYAdata.ContainsKey(stArray[2])) //GIMSYAdataのkey存在する
                                        {
                                            // The certificate number test runs only for obligors
                                            // found in hsGIMSYAdata; unknown obligors already got
                                            // 407 and skip it.
                                            if (PUC71ComUtil.NenkinNOCheck(stArray[3], stArray[23], stArray[2], ShoriYM) != 0)
                                            {
                                                //エラー情報2の画面格納
                                                ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "28", "453", stArray[23], "年金証書番号（共済）", false);
                                            }
                                        }
                                        // SyomonjiCheck gets the literal "999" where the other
                                        // calls pass an obligor code. Its 454 is reported
                                        // independently of 453.
                                        if (PUC71ComUtil.SyomonjiCheck(stArray[23], "999") != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], stArray[12], dataCount + 1, stArray[0], "28", "454", stArray[23], "年金証書番号（共済）", false);
                                        }
                                    }
                                    else if (hanteiCode == "3")
                                    {
                                        // A trailer must directly follow a detail, so a header
                                        // followed by a trailer gives 501.
                                        if (befRecKbn != "2")
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "1", "501", stArray[0], "レコード区分", false);
                                        }
                                        if (PUC71ComUtil.numCheck(stArray[1]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "2", "502", stArray[1], "市町村コード", false);
                                        }
                                        // The trailer's municipality code is first compared with
                                        // HokenNo from the control line, and only if that passes
                                        // with the group header. Either mismatch is 503, reported
                                        // once.
                                        if (PUC71ComUtil.EqualStringCheck2(stArray[1], gcd.HokenNo) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "2", "503", stArray[1], "市町村コード", false);
                                        }
                                        else if (stArray[1] != befMunicipalCD)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "2", "503", stArray[1], "市町村コード", false);
                                        }

                                        if (PUC71ComUtil.numCheck(stArray[2]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "3", "505", stArray[2], "特別徴収義務者コード", false);
                                        }
                                        // The trailer must repeat the header's obligor code (506),
                                        // notice code (511) and system code (514), as the details
                                        // do.
                                        if (PUC71ComUtil.EqualStringCheck(stArray[2], befGimusyaCD) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "3", "506", stArray[2], "特別徴収義務者コード", false);
                                        }
                                        //GIMSYAdataのkey(業務者番号)に存在しない
                                        if (!hsGIMSYAdata.ContainsKey(stArray[2]))
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "3", "507", stArray[2], "特別徴収義務者コード", false);
                                        }
                                        if (PUC71ComUtil.numCheck(stArray[3]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "4", "508", stArray[3], "通知内容コード", false);
                                        }
                                        //ファイル種別と通知内容コードの整合
                                        if (PUC71ComUtil.TsuchicdCheck(gcd.FileNameType, stArray[3]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "4", "509", stArray[3], "通知内容コード", false);
                                        }
                                        if (PUC71ComUtil.TsuchicdCheck2(gcd.FileNameType, stArray[3], ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "4", "510", stArray[3], "通知内容コード", false);
                                        }
                                        //ヘッダー記録とデータ種別が異なる通知引受通知書
                                        if (PUC71ComUtil.EqualStringCheck(stArray[3], befTsuchiCD) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "4", "511", stArray[3], "通知内容コード", false);
                                        }
                                        if (PUC71ComUtil.HankakuAllSpaceCheck(stArray[4]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "5", "512", stArray[4], "予備", false);
                                        }

                                        //特別徴収制度コード
                                        if (PUC71ComUtil.numCheck(stArray[5]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "6", "513", stArray[5], "特別徴収制度コード", false);
                                        }
                                        if (PUC71ComUtil.EqualStringCheck(stArray[5], befSeidoCD) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "6", "514", stArray[5], "特別徴収制度コード", false);
                                        }
                                        if (PUC71ComUtil.SeidocdCheck(stArray[5], ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "6", "515", stArray[5], "特別徴収制度コード", false);
                                        }
                                        //作成年月日（締め日）
                                        if (CreateDateCheck("516", stArray[6], stArray[3], ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "7", "516", stArray[6], "作成年月日", false);
                                        }
                                        // 517 only tests that the count is numeric; it is not
                                        // compared with the number of details in the group.
                                        if (PUC71ComUtil.numCheck(stArray[7]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "8", "517", stArray[7], "合計件数", false);
                                        }
                                        //各合計金額
                                        kakusyuKubun = "";

                                        // kakusyuKubun was just cleared, so the trailer's amount
                                        // tests run without a category code.
                                        if (PUC71ComUtil.numCheck(stArray[8].Substring(0, 11)) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "9", "518", stArray[8].Substring(0, 11), "各種金額欄／金額１", false);
                                        }
                                        if (PUC71ComUtil.Kingaku1Check(stArray[8].Substring(0, 11), stArray[3], kakusyuKubun) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "9", "519", stArray[8].Substring(0, 11), "各種金額欄／金額１", false);
                                        }

                                        if (PUC71ComUtil.numCheck(stArray[8].Substring(11, 11)) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "9", "520", stArray[8].Substring(11, 11), "各種金額欄／金額２", false);
                                        }
                                        if (PUC71ComUtil.Kingaku2Check(stArray[8].Substring(11, 11), stArray[3], kakusyuKubun, ShoriYM) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "9", "521", stArray[8].Substring(11, 11), "各種金額欄／金額２", false);
                                        }

                                        // The third summed amount is tested with AllZeroCheck
                                        // rather than numCheck; a nonzero result gives 522.
                                        if (PUC71ComUtil.AllZeroCheck(stArray[8].Substring(22)) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "9", "522", stArray[8].Substring(22), "各種金額欄／金額３", false);
                                        }
                                        //予備
                                        if (PUC71ComUtil.HankakuAllSpaceCheck(stArray[9]) != 0)
                                        {
                                            //エラー情報2の画面格納
                                            ErrorShori(TSORT, ref ghd, ShoriYM, stArray[3], "", dataCount + 1, stArray[0], "10", "523", stArray[9], "予備（４３７桁）", false);
                                        }
                                    }
                                    //市町村コードの混在チェック
                                    if (hanteiCode == "1")
                                    {
                                        // Every header's municipality code is compared with the
                                        // previous header's. Any change sets syushinHonninFlg, so
                                        // a file may carry only one municipality code; the error
                                        // itself is raised after the loop.
                                        if (befShichosonCD != "" && stArray[1] != befShichosonCD)
                                        {
                                            syushinHonninFlg = true;
                                        }
                                        befShichosonCD = stArray[1];
                                    }

                                    // zeroFlg is set to "0" for every data record processed.
                                    fileData.zeroFlg = "0";
                                    // Per-notice counts in gld are grouped by the notice code.
                                    string tsuchiNaiyou = stArray[3];

                                    // Exactly one of the three header counts rises per record. Any
                                    // hard finding counts it in ErrRecordCount, only soft findings
                                    // (426, 436) in NormalRecordCount, and none in RecordCount.
                                    // For example a detail with 426 and 432 is an error record,
                                    // and one with only 436 goes to NormalRecordCount.
                                    if (iSyushinF > 0)
                                    {
                                        ghd.ErrRecordCount = ghd.ErrRecordCount + 1;
                                    }
                                    else if (iSyushinS > 0)
                                    {
                                        ghd.NormalRecordCount = ghd.NormalRecordCount + 1;
                                    }
                                    else
                                    {
                                        ghd.RecordCount = ghd.RecordCount + 1;
                                    }

                                    // gld keeps one entry per notice code, holding CheckCount and
                                    // the same three counts. A match with the last entry updates
                                    // that entry. Otherwise the list is searched, and a found
                                    // entry is removed and added back at the end, so the current
                                    // notice is always last for the next record.
                                    if (gld.Count > 0)
                                    {
                                        if (((getListData)gld[gld.Count - 1]).TsuchiNaiyou == tsuchiNaiyou)
                                        {
                                            //配列内の最後の要素と一致
                                            glData = (getListData)gld[gld.Count - 1];
                                            glData.TsuchiNaiyou = tsuchiNaiyou;
                                            glData.CheckCount = ((getListData)gld[gld.Count - 1]).CheckCount + 1;
                                            if (iSyushinF > 0)
                                            {
                                                glData.ErrRecordCount = ((getListData)gld[gld.Count - 1]).ErrRecordCount + 1;
                                            }
                                            else if (iSyushinS > 0)
                                            {
                                                glData.NormalRecordCount = ((getListData)gld[gld.Count - 1]).NormalRecordCount + 1;
                                            }
                                            else
                                            {
                                                glData.RecordCount = ((getListData)gld[gld.Count - 1]).RecordCount + 1;
                                            }
                                            // The old entry is removed before the updated one is
                                            // added again, so the list never holds two entries for
                                            // one notice code.
                                            gld.RemoveAt(gld.Count - 1);
                                        }
                                        else
                                        {
                                            glData = new getListData();
                                            int k = 0;
                                            bool flg = false;
                                            // Linear search; when flg is true, k is the index of
                                            // the matching entry.
                                            for (k = 0; k < gld.Count; k++)
                                            {
                                                if (tsuchiNaiyou == ((getListData)gld[k]).TsuchiNaiyou)
                                                {
                                                    flg = true;
                                                    break;
                                                }
                                            }
                                            if (flg)
                                            {
                                                glData = (getListData)gld[k];
                                                glData.CheckCount = ((getListData)gld[k]).CheckCount + 1;
                                                if (iSyushinF > 0)
                                                {
                                                    glData.ErrRecordCount = ((getListData)gld[k]).ErrRecordCount + 1;
                                                }
                                                else if (iSyushinS > 0)
                                                {
                                                    glData.NormalRecordCount = ((getListData)gld[k]).NormalRecordCount + 1;
                                                }
                                                else
                                                {
                                                    glData.RecordCount = ((getListData)gld[k]).RecordCount + 1;
                                                }
                                                gld.RemoveAt(k);
                                            }
                                            else
                                            {
                                                // A notice code not yet in the list starts with
                                                // CheckCount 1 and a 1 in the count that matches the
                                                // record's findings.
                                                glData.TsuchiNaiyou = tsuchiNaiyou;
                                                glData.CheckCount = 1;
                                                if (iSyushinF > 0)
                                                {
                                                    glData.ErrRecordCount = 1;
                                                }
                                                else if (iSyushinS > 0)
                                                {
                                                    glData.NormalRecordCount = 1;
                                                }
                                                else
                                                {
                                                    glData.RecordCount = 1;
                                                }
                                            }
                                        }
                                        gld.Add(glData);
                                    }
                                    else
                                    {
                                        // With an empty list the scratch entry made before the
                                        // pass is filled in and becomes the first entry.
                                        glData.TsuchiNaiyou = tsuchiNaiyou;
                                        glData.CheckCount = 1;
                                        if (iSyushinF > 0)
                                        {
                                            glData.ErrRecordCount = 1;
                                        }
                                        else if (iSyushinS > 0)
                                        {
                                            glData.NormalRecordCount = 1;
                                        }
                                        else
                                        {
                                            glData.RecordCount = 1;
                                        }
                                        gld.Add(glData);
                                    }

                                    // befRecKbn and dataCount advance only after all checks, so
                                    // the next record is compared with this one and numbered one
                                    // higher.
                                    befRecKbn = hanteiCode;
                                    dataCount += 1;
                                    // dataCount + 4 + gcd.FileRecordCount continues the bar from
                                    // where the first pass left it and reaches its maximum at the
                                    // last record.
                                    frmPUCG71.prgMessage3.Value = dataCount + 4 + gcd.FileRecordCount;
                                    Application.DoEvents();

                                    if (frmPUCG71.canceled)
                                    {
                                        //フォームのプログレスバーを閉じる処理
                                        break;
                                    }

                                    //レコード長が512を超える場合は桁数または改行コードの不正

                                    if (jisLine.Length > 512)
                                    {
                                        //6系エラー項目の格納処理
                                        PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1
                                              , "608", "不正な桁数のレコード、もしくは不正な改行コードが存在します。", ShoriYM, ref gcd, ref ghd);
                                        // A JIS line over 512 characters stops the whole check
                                        // with 608 and -1 after this record's findings and counts
                                        // are recorded. Later records go unchecked, the err100
                                        // summary is skipped, and the finally block still closes
                                        // the readers and the writer.
                                        return -1;
                                    }
                                }
                            }
                        }

                        // A cancel in the second pass also deletes the partly written error file
                        // before returning -8.
                        if ((frmPUCG71.canceled))
                        {
                            if (r != null)
                            {
                                r.Close();
                            }
                            if (r2 != null)
                            {
                                r2.Close();
                            }
                            if (writer != null)
                            {
                                writer.Close();
                            }
                            if (File.Exists(tempFile))
                            {
                                File.Delete(tempFile);
                            }
                            return -8;
                        }

                        // The municipality mix is reported only after every record has been
                        // checked, so the error file already holds all item findings.
                        if (syushinHonninFlg == true)
                        {
                            PUC71_ErrSyori(ghd.MediaCD, ghd.SeidoCD, 0, 1, "610", "市町村コードが異なるレコードが存在します。", ShoriYM, ref gcd, ref ghd);
                            return -1;
                        }
                        // Codes 300 to 599 that occurred more than 100 times are listed in
                        // fileData.err100, each followed by a comma, for example "422,433,".
                        // ErrorShori stops writing a code after its first 100, so this list names
                        // the codes the error file holds only in part.
                        for (int p = 300; p < 600; p++)
                        {
                            if (errCount[p] > 100)
                            {
                                fileData.err100 = fileData.err100 + p.ToString() + ",";
                            }
                        }
                    }
                }
                catch (System.IO.IOException ex)
                {
                    // An IOException, including one rethrown by ErrorShori while writing, becomes
                    // 13102 with the open-failure message.
                    PUC71ComUtil.MsgLog("ファイルオープン処理が異常終了しました。");
                    PUC71ComUtil.MsgLog(ex.Message);
                    ErrorCd = 13102;
                    ErrorMSG = "ファイル名：" + Path.GetFileName(TemporaryFilePath) + "のOPENに失敗しました。";
                    return -9;
                }
                catch (System.Exception ex)
                {
                    // Any other exception, such as a Substring past the end of a short record,
                    // becomes 13105.
                    PUC71ComUtil.MsgLog("345系チェック処理が異常終了しました。");
                    PUC71ComUtil.MsgLog(ex.Message);
                    ErrorCd = 13105;
                    ErrorMSG = "ファイルチェック処理で予期せぬエラーが発生しました。";
                    return -9;
                }
                finally
                {
                    // The finally block closes the readers and the writer on every exit from the
                    // second pass, including the early returns.
                    if (r != null)
                    {
                        r.Close();
                    }
                    if (r2 != null)
                    {
                        r2.Close();
                    }
                    if (writer != null)
                    {
                        writer.Close();
                    }
                }
                // retFlg is 0 only if no ErrorShori or PUC71_ErrSyori call happened since the
                // field was last zero; otherwise it is -1.
                return retFlg;
            }
            catch (Exception ex)
            {
                PUC71ComUtil.MsgLog("ファイルチェック処理が異常終了しました。");
                PUC71ComUtil.MsgLog(ex.Message);
                // A null or empty path makes GetFileName return null or "", giving 13001; any
                // other path gives 13102. For example a null TemporaryFilePath throws at the
                // file-type Substring and ends here with 13001.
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

        /// <summary>
        /// 届出年月日チェック（7系共通部分チェック）
        /// </summary>
        public static int CreateDateCheck(string errKubun, string strDate, string tsuchicd, DateTime ShoriYM)
        {
            // Returns 0 when strDate passes and -1 at the first failed rule, or on any exception
            // such as a tsuchicd shorter than two characters. The order is: numeric, real date,
            // not in the future relative to ShoriYM, after 20000101, a same-year test for notice
            // codes starting with 01, and then for details (errKubun "416") the notice-31 calendar
            // rules.
            try
            {
                int ret = 0;

                ret = PUC71ComUtil.numCheck(strDate);

                if (ret == -1)
                {
                    return ret;
                }

                ret = PUC71ComUtil.IsDateCheck(strDate);

                if (ret == -1)
                {
                    return ret;
                }

                ret = PUC71ComUtil.MiraiDateCheck(strDate,ShoriYM);

                if (ret == -1)
                {
                    return ret;
                }

                // 20000101 itself fails and 20000102 passes this step.
                if (int.Parse(strDate) <= 20000101)
                {
                    return -1;
                }

                int month;
                int year;
                String strMMDD;
                String strYYYY;

                // The first two characters of tsuchicd are the notice code. For details tsuchicd
                // is the notice code followed by the obligor code, so characters 2 to 4 give the
                // obligor code.
                String strTsuchiCD = tsuchicd.Substring(0, 2);

                if (strTsuchiCD == "01")
                {
                    ret = PUC71ComUtil.ThisYearCheck(strTsuchiCD, strDate.Substring(0, 6), ShoriYM);
                    if (ret == -1)
                    {
                        return ret;
                    }
                }

                String strGimusyaCD;
                // Only "416" reaches the calendar rules; calls with "313" and "516" end after the
                // earlier tests.
                if (errKubun == "416") //明細記録
                {
                    strGimusyaCD = tsuchicd.Substring(2, 3);

                    if (strTsuchiCD == "31")
                    {
                        // For notice 31 the allowed date depends on ShoriYM's month. Months 1 and
                        // 2 need the previous year with 0601, 0801 or 1001. Months 3 and 4 need
                        // the previous year with 1201, months 5 and 6 the same year with 0201,
                        // months 9 and 10 the same year with 0601, and months 11 and 12 the same
                        // year with 0801. Months 7 and 8 have no rule here.
                        month = ShoriYM.Month;
                        year = ShoriYM.Year;

                        // For example, 20090801 gives strYYYY "2009" and strMMDD "0801".
                        strYYYY = strDate.Substring(0, 4);
                        strMMDD = strDate.Substring(4, 4);

                        //2年前対応
                        if ((year == 2007 && month > 3) || (year == 2008 && month < 4))
                        {
                            // From April 2007 through March 2008 any of the six
                            // first-of-even-month dates passes, and the year is not tested.
                            if (!(strMMDD == "0201" || strMMDD == "0401" || strMMDD == "0601" || strMMDD == "0801" || strMMDD == "1001" || strMMDD == "1201"))
                            {
                                return -1;
                            }
                        }
                        else
                        {
                            if (month == 1 || month == 2)
                            {
                                // Example: with ShoriYM in January 2015, 20140801 passes, 20150801
                                // fails on the year and 20140701 fails on the day.
                                if (int.Parse(strYYYY) != (year - 1))
                                {
                                    return -1;
                                }

                                //2009年
                                //移管通知書が、施設移動になったため適用
                                if (strYYYY == "2009" && strGimusyaCD == "501")
                                {
                                    // For year "2009" with obligor code "501" the allowed 0601
                                    // becomes 0602, here and in months 9 and 10.
                                    if (!(strMMDD == "0602" || strMMDD == "0801" || strMMDD == "1001"))
                                    {
                                        return -1;
                                    }
                                }
                                else
                                {
                                    if (!(strMMDD == "0601" || strMMDD == "0801" || strMMDD == "1001"))
                                    {
                                        return -1;
                                    }
                                }
                            }
                            else if (month == 3 || month == 4 )
                            {
                                // Example: with ShoriYM in March 2015 the only accepted date is
                                // 20141201.
                                if (int.Parse(strYYYY) != (year - 1))
                                {
                                    return -1;
                                }
                                if (!(strMMDD == "1201"))
                                {
                                    return -1;
                                }
                            }
                            else if (month == 5 || month == 6)
                            {
                                if (int.Parse(strYYYY) != year)
                                {
                                    return -1;
                                }
                                if (!(strMMDD == "0201"))
                                {
                                    return -1;
                                }
                            }
                            else if (month == 9 || month == 10 )
                            {
                                if (int.Parse(strYYYY) != year)
                                {
                                    return -1;
                                }

                                //移管通知書が、施設移動になったため適用
                                if (strYYYY == "2009" && strGimusyaCD == "501")
                                {
                                    if (!(strMMDD == "0602"))
                                    {
                                        return -1;
                                    }
                                }
                                else
                                {
                                    if (!(strMMDD == "0601"))
                                    {
                                        return -1;
                                    }
                                }
                            }
                            else if (month == 11 || month == 12)
                            {
                                if (int.Parse(strYYYY) != year)
                                {
                                    return -1;
                                }
                                if (!(strMMDD == "0801"))
                                {
                                    return -1;
                                }
                            }
                        }
                    }

                }

                return 0;
            }
            catch
            {
                // Exceptions also give -1, so the caller cannot tell a thrown failure from a
                // failed rule.
                return -1;
            }
        }

        /// <summary>
        ///エラー時の処理
        /// </summary>
        public void ErrorShori(string SysFlg, ref getHeaderData hddata, DateTime ShoriYM, string TsuchiNaiyou, string KanaName, int RecordNumber, string DataType, string ItemNumber,
                          string ErrCode, string DispItem, string ItemTitle, bool syushinFlg)
        {
            // エラー情報２を格納

            try
            {
                // Only the first 100 findings per error code are written; the counter still rises
                // afterwards, which lets FileCheck list codes over 100. ErrCode must parse to a
                // number from 0 to 599, or the exception is logged and rethrown.
                if ((errCount[int.Parse(ErrCode)] < 100))
                {
                    // With iAll at zero or above, at most iAll lines are written in total, and
                    // once that is reached isZenken is set instead. For example iAll 0 writes
                    // nothing and sets isZenken at the first finding. A negative iAll writes
                    // without a total limit, still within the 100-per-code cap.
                    if (hddata.iAll >= 0)
                    {
                        if (hddata.iAll > iOutCount)
                        {
                            // SysFlg "1" writes a tagged block with &, <, > and " escaped in the
                            // name and item text; every call from FileCheck passes "2".
                            if (SysFlg == "1")
                            {
                                writer.WriteLine("<エラー情報2>");
                                writer.WriteLine("<通知内容>" + TsuchiNaiyou + "</通知内容>");
                                writer.WriteLine("<保険者氏名>" + KanaName.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;") + "</保険者氏名>");

                                //格納順番は＋２としましょう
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
                                // The CSV line has nine quoted fields, starting with "D1". Quotes
                                // in KanaName and DispItem are doubled, so an item A"B is written
                                // as "A""B"; the other fields are inserted as they are.
                                writer.WriteLine(string.Format(@"""D1"",""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}"",""{6}"",""{7}""", TsuchiNaiyou, KanaName.Replace(@"""", @""""""), RecordNumber + 2, DataType, ItemNumber, ItemTitle, ErrCode, DispItem.Replace(@"""", @"""""")));
                            }
                            iOutCount++;
                        }
                        else
                        {
                            hddata.isZenken = true;
                        }
                    }
                    else
                    {
                        if (SysFlg == "1")
                        {
                            writer.WriteLine("<エラー情報2>");
                            writer.WriteLine("<通知内容>" + TsuchiNaiyou + "</通知内容>");
                            writer.WriteLine("<保険者氏名>" + KanaName.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("\"", "&quot;") + "</保険者氏名>");

                            //格納順番は＋２としましょう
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
                            writer.WriteLine(string.Format(@"""D1"",""{0}"",""{1}"",""{2}"",""{3}"",""{4}"",""{5}"",""{6}"",""{7}""", TsuchiNaiyou, KanaName.Replace(@"""", @""""""), RecordNumber + 2, DataType, ItemNumber, ItemTitle, ErrCode, DispItem.Replace(@"""", @"""""")));
                        }
                    }
                }
                // Counted whether or not the line was written, so errCount reflects every
                // occurrence.
                errCount[int.Parse(ErrCode)]++;

                // syushinFlg is true only for 426 and 436 in this file, so only those raise
                // iSyushinS.
                if (syushinFlg)
                {
                    iSyushinS++;
                }
                else
                {
                    iSyushinF++;
                }

                // ErrItemCount counts every finding, written or not, and retFlg -1 makes
                // FileCheck's final result -1.
                hddata.ErrItemCount++;
                retFlg = -1;
                return;
            }
            catch (System.IO.IOException ex)
            {
                //エラー情報ファイルが書き込めないため異常終了とする
                PUC71ComUtil.MsgLog("エラー情報ファイル作成処理でIOエラーが発生しました。");
                // Rethrown so FileCheck's IOException handler reports 13102 and stops. Other
                // failures, such as an ErrCode that does not parse or is 600 or more, are logged
                // and rethrown to the 13105 handler.
                throw ex;
            }
            catch (System.Exception ex)
            {
                //345系エラー項目の格納処理
                PUC71ComUtil.MsgLog("345系エラー項目の格納処理が異常終了しました。");
                throw ex;
            }
        }

        /// <summary>
        /// 6系エラー項目の格納処理
        /// </summary>
        public void PUC71_ErrSyori(string mediaCD, string seidoCD, int iSyusinka, int iSyusinfuka, string errCode, string errMsg, DateTime ShoriYM, ref getControlData ctldata, ref getHeaderData hddata)
        {
            // Records a file-level error in the header data. It adds the two counts, sets media
            // and system codes, clears obligor code and prefecture name, and fills the first free
            // of three code slots. Every call in this file passes 0 and 1, so each call adds one
            // error record.
            try
            {
                //Cultureを日本に設定後、Calendarを和暦に設定
                CultureInfo culinfo = new CultureInfo("ja-JP", true);
                culinfo.DateTimeFormat.Calendar = new JapaneseCalendar();

                hddata.MediaCD = mediaCD;
                hddata.GimusyaCD = "";
                hddata.SeidoCD = seidoCD;
                hddata.NormalRecordCount = hddata.NormalRecordCount + iSyusinka;
                hddata.ErrRecordCount = hddata.ErrRecordCount + iSyusinfuka;
                hddata.PrefectureName = "";

                // The first error goes to ErrCode, the second to ErrCodeTsu, and every later one
                // overwrites ErrCodeTsu2. So only the first two and the latest are kept; for
                // example 612, 607 and then 602 fill all three.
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
                // Setting retFlg keeps a later normal end of FileCheck from returning 0 after a
                // file-level error such as 612 or 607.
                retFlg = -1;
            }
            catch (Exception ex)
            {
                PUC71ComUtil.MsgLog("6系エラー項目の格納処理が異常終了しました。");
                // The failure is logged and rethrown to FileCheck's handlers.
                throw ex;
            }
        }
    }
}
