/*
 * Static helpers for the PUC71 check: a shared log writer, a small INI section reader, loaders
 * that fill caller-supplied Hashtables from the schedule INI and P_UCheck.ini, and field
 * validators. Constructing an instance only stores the log path in a static field, so every later
 * static call logs to the path given most recently, and before any construction MsgLog writes
 * nothing. The loaders log the reason for a failure and return 0 or -9. The validators return 0 or
 * -1 and take their code values from PUC71Com. Several validators assume the input was already
 * shaped by earlier checks, such as an 8-digit date for MiraiDateCheck.
 */
using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Text;

namespace PUC71
{
    /// <summary>
    /// 受付チェック(PUC71)共通処理クラス
    /// ログ出力、INIファイル(受付期間設定・P_UCheck.ini)の読み込み、項目チェック。
    /// チェックは 0:正常 -1:エラー を返す。
    /// </summary>
    public class PUC71ComUtil
    {
        /// <summary>
        /// ログファイルパス
        /// </summary>
        private static string m_strLogFile = string.Empty;

        /// <summary>
        /// コンストラクタ（ログファイルパスを設定する）
        /// </summary>
        /// <param name="strLogFile">ログファイルパス</param>
        public PUC71ComUtil(string strLogFile)
        {
            // This overwrites the static path, so the instance created last decides where every
            // MsgLog call writes.
            m_strLogFile = strLogFile;
        }

        #region ログ・INIファイル

        /// <summary>
        /// ログ出力（日時＋メッセージを１行追記する）
        /// </summary>
        /// <param name="strMsg">メッセージ</param>
        public static void MsgLog(string strMsg)
        {
            try
            {
                // An unset path turns logging off instead of failing.
                if (m_strLogFile == "") return;
                // The log folder is created when it is needed; an existing folder is left as it
                // is.
                Directory.CreateDirectory(Path.GetDirectoryName(m_strLogFile));
                // The file is opened in append mode with code page 932 (Shift-JIS) and closed
                // after each line, so nothing stays open between messages.
                using (StreamWriter sw = new StreamWriter(m_strLogFile, true, Encoding.GetEncoding(932)))
                {
                    // Each line is the timestamp in yyyy/MM/dd HH:mm:ss form, one space, then the
                    // message.
                    sw.WriteLine(DateTime.Now.ToString("yyyy/MM/dd HH:mm:ss ") + strMsg);
                }
            }
            catch
            {
                //ログが書けなくてもチェック処理は続ける
            }
        }

        /// <summary>
        /// INIファイルの１セクションを読み込む（キー=値、；で始まる行はコメント）
        /// </summary>
        /// <returns>キーと値のHashtable。セクションが無い場合はnull</returns>
        private static Hashtable ReadSection(string strFile, string strSection)
        {
            // The table stays null until the wanted header is seen. Null tells callers the section
            // is missing, while an empty table means the header exists but has no entries.
            Hashtable hsKey = null;
            // The whole file is read as Shift-JIS; a missing or unreadable file throws to the
            // caller.
            foreach (string strLine in File.ReadAllLines(strFile, Encoding.GetEncoding(932)))
            {
                string strWk = strLine.Trim();
                // A header line either starts the wanted section or, once collecting has begun,
                // ends it, so only the first matching section is read.
                if (strWk.StartsWith("["))
                {
                    if (hsKey != null) break;
                    // After trimming, the header must match exactly, including case, with no
                    // spaces inside the brackets.
                    if (strWk == "[" + strSection + "]") hsKey = new Hashtable();
                }
                else if (hsKey != null && strWk != "" && !strWk.StartsWith(";") && strWk.IndexOf('=') > 0)
                {
                    // Lines split at the first '=', so "A = B=C" stores key "A" with value "B=C".
                    // A repeated key keeps its last value, and lines that start with '=' or have
                    // none are skipped.
                    hsKey[strWk.Substring(0, strWk.IndexOf('=')).Trim()] = strWk.Substring(strWk.IndexOf('=') + 1).Trim();
                }
            }
            return hsKey;
        }

        /// <summary>
        /// 受付期間設定情報INIファイル取得
        /// [SCHEDULENO] の 通知内容コード=MMDD-MMDD[,MMDD-MMDD...] から、処理日の受付期間
        /// （処理日以降に終わる最初の期間、無ければ最後の期間）を通知内容コードごとに格納する。
        /// </summary>
        /// <returns>0:正常 -9:取得失敗</returns>
        public static int ReadSchedule(ref Hashtable hsScheduleDate, string IniFilePath, DateTime ShoriYM)
        {
            try
            {
                // Any brackets are stripped from the constant because ReadSection adds them
                // itself.
                Hashtable hsKey = ReadSection(IniFilePath, PUC71Com.SCHEDULENO.Trim('[', ']'));
                // A missing section and an empty section are both treated as a read failure.
                if (hsKey == null || hsKey.Count == 0)
                {
                    MsgLog(IniFilePath + PUC71Com.KCA_INIGETERROR);
                    return -9;
                }
                // Period ends are compared as MMDD strings; these order correctly because both
                // sides are four zero-padded digits.
                string strMMDD = ShoriYM.ToString("MMdd");
                foreach (DictionaryEntry de in hsKey)
                {
                    string[] strKikan = de.Value.ToString().Split(',');
                    // The last listed period is the fallback, used when no period ends on or after
                    // the processing day.
                    string strSel = strKikan[strKikan.Length - 1].Trim();
                    foreach (string strWk in strKikan)
                    {
                        // Only 9-character MMDD-MMDD items are considered, and Substring(5) is the
                        // end. With "0401-0415,0701-0731" and a processing day of 0510, the first
                        // item ends at 0415 and is skipped, so "0701-0731" is chosen. On 0815
                        // neither item qualifies, so the fallback "0701-0731" stays.
                        if (strWk.Trim().Length == 9 && strWk.Trim().Substring(5).CompareTo(strMMDD) >= 0)
                        {
                            strSel = strWk.Trim();
                            break;
                        }
                    }
                    // If the fallback itself is malformed, the whole read fails, and entries
                    // already stored for other keys remain in the caller's table.
                    if (strSel.Length != 9)
                    {
                        MsgLog(IniFilePath + PUC71Com.KCA_INIGETERROR + "(" + de.Key + "=" + de.Value + ")");
                        return -9;
                    }
                    // The chosen period is stored as its raw MMDD-MMDD text under the
                    // notice-content code.
                    hsScheduleDate[de.Key.ToString()] = strSel;
                }
                return 0;
            }
            catch (Exception ex)
            {
                // File access errors and any other exception give the same -9 result; the
                // exception message is logged on its own line.
                MsgLog(IniFilePath + PUC71Com.KCA_INIGETERROR);
                MsgLog(ex.Message);
                return -9;
            }
        }

        /// <summary>
        /// 受付チェックINIファイル(P_UCheck.ini)取得
        /// [003] 特別徴収義務者コード=名称、[005] 媒体コード=名称
        /// </summary>
        /// <returns>0:正常 -9:取得失敗</returns>
        public static int ReadUCheck(ref Hashtable hsGIMSYAData, ref Hashtable hsMediaData, string uCheckFile)
        {
            try
            {
                // The same file is read once for each section.
                Hashtable hsGimusya = ReadSection(uCheckFile, PUC71Com.CATEGORY_GIMUSYACD);
                Hashtable hsMedia = ReadSection(uCheckFile, PUC71Com.CATEGORY_MEDIACD);
                // Both sections must exist and hold entries; otherwise neither caller table is
                // changed.
                if (hsGimusya == null || hsGimusya.Count == 0 || hsMedia == null || hsMedia.Count == 0)
                {
                    MsgLog(uCheckFile + PUC71Com.KCA_INIGETERROR);
                    return -9;
                }
                // Entries are merged into the caller's tables, overwriting matching keys without
                // clearing the tables first.
                foreach (DictionaryEntry de in hsGimusya) hsGIMSYAData[de.Key] = de.Value;
                foreach (DictionaryEntry de in hsMedia) hsMediaData[de.Key] = de.Value;
                return 0;
            }
            catch (Exception ex)
            {
                MsgLog(uCheckFile + PUC71Com.KCA_INIGETERROR);
                MsgLog(ex.Message);
                return -9;
            }
        }

        #endregion

        #region 数字・日付

        /// <summary>
        /// 数値チェック（半角数字のみ）
        /// </summary>
        public static int numCheck(string strData)
        {
            // Null and empty input both fail.
            if (strData == null || strData == "") return -1;
            foreach (char c in strData)
            {
                // Only ASCII 0 to 9 pass; full-width digits, signs and spaces fail, so "12 "
                // returns -1.
                if (c < '0' || c > '9') return -1;
            }
            return 0;
        }

        /// <summary>
        /// オールゼロチェック
        /// </summary>
        public static int AllZeroCheck(string strData)
        {
            if (strData == null || strData == "") return -1;
            // Trimming '0' from both ends leaves nothing only when every character is '0': "000"
            // gives 0 and "010" gives -1.
            return strData.Trim('0') == "" ? 0 : -1;
        }

        /// <summary>
        /// 日付チェック（yyyyMMdd として存在する日付）
        /// </summary>
        public static int IsDateCheck(string strDate)
        {
            DateTime dtWk;
            // The length is checked first, so TryParseExact only sees strings exactly as wide as
            // the format.
            if (strDate == null || strDate.Length != 8) return -1;
            // Parsing uses the invariant culture with no styles, so surrounding spaces fail, and
            // so does a day that does not exist, such as February 30.
            return DateTime.TryParseExact(strDate, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out dtWk) ? 0 : -1;
        }

        /// <summary>
        /// 未来日チェック（処理日より後の日付はエラー）
        /// </summary>
        public static int MiraiDateCheck(string strDate, DateTime ShoriYM)
        {
            // This is a plain string comparison, which is only valid for an 8-digit yyyyMMdd
            // input; equal dates pass.
            return strDate.CompareTo(ShoriYM.ToString("yyyyMMdd")) > 0 ? -1 : 0;
        }

        /// <summary>
        /// 当年チェック（年次の通知内容コード01は、年月が処理日の年であること）
        /// </summary>
        /// <param name="tsuchi">通知内容コード</param>
        /// <param name="strYM">年月(yyyyMM)</param>
        public static int ThisYearCheck(string tsuchi, string strYM, DateTime ShoriYM)
        {
            // Only annual code 01 is checked, and strYM must have at least four characters.
            if (tsuchi == PUC71Com.TSUCHI_NENJI_01 && strYM.Substring(0, 4) != ShoriYM.Year.ToString())
            {
                return -1;
            }
            return 0;
        }

        /// <summary>
        /// 生年月日チェック（数字８桁の存在する日付で、今日以前）
        /// </summary>
        public static int BirthDateCheck(string strDate)
        {
            // The format is checked before the future-date test so that MiraiDateCheck only
            // compares valid dates; the reference date is today, not the processing date.
            if (numCheck(strDate) != 0 || IsDateCheck(strDate) != 0) return -1;
            return MiraiDateCheck(strDate, DateTime.Today);
        }

        /// <summary>
        /// 各種年月日チェック（判定年月と過去日）
        /// 年次(01)は処理日の年の日付、月次は処理日の１年前より後の日付であること。
        /// </summary>
        public static int kakujyuCheck(string tsuchi, string strDate, DateTime ShoriYM)
        {
            if (tsuchi == PUC71Com.TSUCHI_NENJI_01)
            {
                // Annual code 01 only needs a matching year prefix.
                return strDate.Substring(0, 4) == ShoriYM.Year.ToString() ? 0 : -1;
            }
            // Other codes fail dates earlier than the same day one year before the processing
            // date. If the processing day is May 10, dates before May 10 of the previous year
            // fail, that day passes, and later dates pass here, including future ones.
            return strDate.CompareTo(ShoriYM.AddYears(-1).ToString("yyyyMMdd")) < 0 ? -1 : 0;
        }

        #endregion

        #region コード

        /// <summary>
        /// 同値チェック
        /// </summary>
        public static int EqualStringCheck(string strData, string strHikaku)
        {
            // Strings are compared ordinally, and two nulls count as equal.
            return strData == strHikaku ? 0 : -1;
        }

        /// <summary>
        /// 同値チェック（比較先の保険者番号が空白なら比較しない）
        /// </summary>
        public static int EqualStringCheck2(string strData, string strHokenNo)
        {
            // A null or blank comparison value skips the check.
            if (strHokenNo == null || strHokenNo.Trim() == "") return 0;
            return strData == strHokenNo ? 0 : -1;
        }

        /// <summary>
        /// ファイル種別と通知内容コードの整合チェック
        /// 年次(Z11,Z21,Z31,Z12,Z22,Z32)は01、月次(Z1A,Z2A,Z3A)は01,31,41,61,81。
        /// </summary>
        public static int TsuchicdCheck(string fileType, string tsuchi)
        {
            // Any file type not named in the cases falls through to -1.
            switch (fileType)
            {
                case PUC71Com.DATATYPE_NENJI_KAIGO:
                case PUC71Com.DATATYPE_NENJI_KOKUHO:
                case PUC71Com.DATATYPE_NENJI_KOKI:
                case PUC71Com.DATATYPE_NENJI_KAIGO_N:
                case PUC71Com.DATATYPE_NENJI_KOKUHO_N:
                case PUC71Com.DATATYPE_NENJI_KOKI_N:
                    return tsuchi == PUC71Com.TSUCHI_NENJI_01 ? 0 : -1;
                case PUC71Com.DATATYPE_GETSUJI_KAIGO:
                case PUC71Com.DATATYPE_GETSUJI_KOKUHO:
                case PUC71Com.DATATYPE_GETSUJI_KOKI:
                    if (tsuchi == PUC71Com.TSUCHI_GETSUJI_01 || tsuchi == PUC71Com.TSUCHI_GETSUJI_31 || tsuchi == PUC71Com.TSUCHI_GETSUJI_41
                        || tsuchi == PUC71Com.TSUCHI_GETSUJI_61 || tsuchi == PUC71Com.TSUCHI_GETSUJI_81)
                    {
                        return 0;
                    }
                    return -1;
            }
            return -1;
        }

        /// <summary>
        /// 通知内容コードの処理年月チェック（後期高齢(Z3x)の通知は2008年4月以降）
        /// </summary>
        public static int TsuchicdCheck2(string fileType, string tsuchi, DateTime ShoriYM)
        {
            // The prefix is tested without regard to case. The processing year and month are
            // compared as a yyyyMM integer, so March 2008 gives 200803.
            if (fileType.ToUpper().StartsWith("Z3") && int.Parse(ShoriYM.ToString("yyyyMM")) < PUC71Com.DATA_200804)
            {
                return -1;
            }
            return 0;
        }

        /// <summary>
        /// 媒体コードチェック（1:電送 2:外部）
        /// </summary>
        public static int MediacdCheck(string strData)
        {
            return (strData == PUC71Com.DENSOU || strData == PUC71Com.GAIBU) ? 0 : -1;
        }

        /// <summary>
        /// 特別徴収制度コードチェック（0:介護 1:国保、2:後期は2008年4月以降）
        /// </summary>
        public static int SeidocdCheck(string strData, DateTime ShoriYM)
        {
            if (strData == PUC71Com.SEIDO_CD_KAIGO || strData == PUC71Com.SEIDO_CD_KOKUHO) return 0;
            // KOKI passes only when the yyyyMM value is not below PUC71Com.DATA_200804; any code
            // not named here fails.
            if (strData == PUC71Com.SEIDO_CD_KOKI && int.Parse(ShoriYM.ToString("yyyyMM")) >= PUC71Com.DATA_200804) return 0;
            return -1;
        }

        /// <summary>
        /// 性別チェック（1:男 2:女）
        /// </summary>
        public static int SeibetsuCheck(string strData)
        {
            return (strData == PUC71Com.SEIBETSU_MALE || strData == PUC71Com.SEIBETSU_FEMALE) ? 0 : -1;
        }

        /// <summary>
        /// 郵便番号チェック（数字７桁）
        /// </summary>
        public static int PostNOCheck(string strData)
        {
            // The length is tested first, and a null input throws.
            return (strData.Length == 7 && numCheck(strData) == 0) ? 0 : -1;
        }

        /// <summary>
        /// 各種区分チェック（年次01は01～03、月次は00～04,70）
        /// </summary>
        public static int KakusyuKubunCheck(string tsuchi, string kubun)
        {
            // Annual code 01 has its own three allowed values; every other notice code shares the
            // monthly list.
            if (tsuchi == PUC71Com.TSUCHI_NENJI_01)
            {
                return (kubun == PUC71Com.KAKUSYUKUBUN_NENJI_01 || kubun == PUC71Com.KAKUSYUKUBUN_NENJI_02 || kubun == PUC71Com.KAKUSYUKUBUN_NENJI_03) ? 0 : -1;
            }
            if (kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_00 || kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_01 || kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_02
                || kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_03 || kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_04 || kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_70)
            {
                return 0;
            }
            return -1;
        }

        /// <summary>
        /// 月次の通知内容コード別の各種区分チェック（31は01～04、41・61は00、81は70）
        /// </summary>
        public static int KakusyuKubunGetsujiCheck(string tsuchi, string kubun)
        {
            // Codes without a case, including monthly code 01, are not limited here and return 0.
            switch (tsuchi)
            {
                case PUC71Com.TSUCHI_GETSUJI_31:
                    return (kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_01 || kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_02
                        || kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_03 || kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_04) ? 0 : -1;
                case PUC71Com.TSUCHI_GETSUJI_41:
                case PUC71Com.TSUCHI_GETSUJI_61:
                    return kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_00 ? 0 : -1;
                case PUC71Com.TSUCHI_GETSUJI_81:
                    return kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_70 ? 0 : -1;
            }
            return 0;
        }

        /// <summary>
        /// 後期移管コードチェック（0または1、1は国保(制度コード1)のみ）
        /// </summary>
        public static int KokiIkanCDCheck(string fileType, string kokiIkanCd, string seidoCd, string tsuchi)
        {
            // Code 0 passes with any system code, and code 1 passes only with SEIDO_CD_KOKUHO.
            if (kokiIkanCd == PUC71Com.KOKIIKAN_CD_0) return 0;
            if (kokiIkanCd == PUC71Com.KOKIIKAN_CD_1 && seidoCd == PUC71Com.SEIDO_CD_KOKUHO) return 0;
            return -1;
        }

        /// <summary>
        /// 年金証書番号（共済）チェック
        /// 共済の義務者(684～687)は番号が必要、それ以外の義務者は空白であること。
        /// </summary>
        public static int NenkinNOCheck(string tsuchi, string nenkinNo, string gimusyaCd, DateTime ShoriYM)
        {
            // The four listed obligor codes mark the case in which a number is required.
            bool isKyosai = (gimusyaCd == PUC71Com.GIMUSYACD_NENKIN_684 || gimusyaCd == PUC71Com.GIMUSYACD_NENKIN_685
                || gimusyaCd == PUC71Com.GIMUSYACD_NENKIN_686 || gimusyaCd == PUC71Com.GIMUSYACD_NENKIN_687);
            bool isBlank = (HankakuAllSpaceCheck(nenkinNo) == 0);
            // The check passes when exactly one condition holds: a listed obligor with a non-blank
            // number, or another obligor with an all-space number. The other two combinations
            // fail.
            return (isKyosai != isBlank) ? 0 : -1;
        }

        #endregion

        #region 金額

        /// <summary>
        /// 金額１チェック
        /// 各種区分00・70は０円、01～04は１円以上。トレーラ（各種区分なし）は問わない。
        /// </summary>
        public static int Kingaku1Check(string kingaku, string tsuchi, string kubun)
        {
            // Non-numeric amounts and records with an empty kubun pass here and are left to other
            // checks.
            if (numCheck(kingaku) != 0 || kubun == "") return 0;
            if (kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_00 || kubun == PUC71Com.KAKUSYUKUBUN_GETSUJI_70)
            {
                return long.Parse(kingaku) == 0 ? 0 : -1;
            }
            // Every kubun except 00 and 70 needs a positive amount, so "0000000" fails and
            // "0000100" passes.
            return long.Parse(kingaku) > 0 ? 0 : -1;
        }

        /// <summary>
        /// 金額２チェック（年次01のみ設定可、月次は０円）
        /// </summary>
        public static int Kingaku2Check(string kingaku, string tsuchi, string kubun, DateTime ShoriYM)
        {
            // Annual code 01 may carry any amount, and non-numeric text is not judged here.
            if (numCheck(kingaku) != 0 || tsuchi == PUC71Com.TSUCHI_NENJI_01) return 0;
            return long.Parse(kingaku) == 0 ? 0 : -1;
        }

        #endregion

        #region 文字

        /// <summary>
        /// 半角空白チェック
        /// </summary>
        /// <returns>0:すべて半角空白 -1:空白以外を含む</returns>
        public static int HankakuAllSpaceCheck(string strData)
        {
            // Only the space character is trimmed, so an empty string passes and a tab fails.
            return strData.Trim(' ') == "" ? 0 : -1;
        }

        /// <summary>
        /// 連続空白チェック（半角空白が２つ続く）
        /// </summary>
        public static int HankakuSpaceDoubleCheck(string strData)
        {
            // "A  B" fails and "A B" passes.
            return strData.Contains("  ") ? -1 : 0;
        }

        /// <summary>
        /// 半角文字チェック（半角英数記号・半角カナ以外を含むとエラー）
        /// </summary>
        public static int HankakuStringCheck(string strData)
        {
            foreach (char c in strData)
            {
                // Allowed characters are printable ASCII from space to '~' and the half-width
                // katakana block U+FF61 to U+FF9F.
                if (!((c >= ' ' && c <= '~') || (c >= '\uFF61' && c <= '\uFF9F'))) return -1;
            }
            return 0;
        }

        /// <summary>
        /// 小文字チェック（半角カナの小文字ｧｨｩｪｫｬｭｮｯ、英小文字はエラー）
        /// </summary>
        public static int SyomonjiCheck(string strData, string gimusyaCd)
        {
            foreach (char c in strData)
            {
                // U+FF67 to U+FF6F are the half-width small kana.
                if ((c >= '\uFF67' && c <= '\uFF6F') || (c >= 'a' && c <= 'z')) return -1;
            }
            return 0;
        }

        /// <summary>
        /// 不許可文字チェック（レコードの位置で見る）
        /// </summary>
        /// <param name="words">レコード（Shift-JISで読んだ文字の並び）</param>
        /// <param name="iKind">0:半角カナ項目 1:漢字項目(JISの２バイト)</param>
        /// <param name="iItem">0:氏名 1:住所</param>
        public static int BadStringCheck(char[] words, int iKind, int iItem)
        {
            // iKind chooses the character rule and iItem chooses the fixed span; the array must
            // reach the end of the span, or indexing throws.
            if (iKind == 0)
            {
                //半角カナ項目：半角空白・英数・半角カナ・記号()-./, のみ可
                int iSt = (iItem == 0) ? 47 : 135;
                // Spans exclude their end: the name covers indexes 47 to 71 (25 characters) and
                // the address covers 135 to 214 (80).
                int iEd = (iItem == 0) ? 72 : 215;
                for (int i = iSt; i < iEd; i++)
                {
                    char c = words[i];
                    if (!(c == ' ' || (c >= '0' && c <= '9') || (c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z')
                        || (c >= '\uFF61' && c <= '\uFF9F') || "()-./,".IndexOf(c) >= 0))
                    {
                        // The first disallowed character ends the check.
                        return -1;
                    }
                }
            }
            else
            {
                //漢字項目：JIS X 0208 の文字のある区（1～8区、16～84区）のみ可。9～15区・85区以降(外字)は不可
                int iSt = (iItem == 0) ? 75 : 218;
                // Kanji spans exclude their end: the name covers 75 to 124 (25 pairs) and the
                // address covers 218 to 377 (80 pairs).
                int iEd = (iItem == 0) ? 125 : 378;
                // The loop steps two at a time and stops before a pair would cross the end of the
                // span.
                for (int i = iSt; i + 1 < iEd; i += 2)
                {
                    // The first value of the pair minus 0x20 is the JIS row: 0x30 gives row 16 and
                    // passes, while 0x29 gives row 9 and fails.
                    int iKu = words[i] - 0x20;
                    if (!((iKu >= 1 && iKu <= 8) || (iKu >= 16 && iKu <= 84))) return -1;
                    // The second value of the pair must be a JIS cell value from 0x21 to 0x7E.
                    if (words[i + 1] < 0x21 || words[i + 1] > 0x7E) return -1;
                }
            }
            return 0;
        }

        #endregion
    }
}
