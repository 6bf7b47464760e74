/*
 * Static helpers for the PUC73 check, built the same way as the PUC71 helpers. The constructor
 * stores a log path in a static field, a reader parses one section of a Shift-JIS INI file,
 * loaders for the schedule INI and P_UCheck2.ini fill caller Hashtables and return 0 or -9, and
 * validators return 0 or -1. Section names and the failure message are written inline, while code
 * values come from PUC73Com.
 */
using System;
using System.Collections;
using System.Globalization;
using System.IO;
using System.Text;

namespace PUC73
{
    /// <summary>
    /// 受付チェック(PUC73)共通処理クラス
    /// ログ出力、INIファイル(受付期間設定・P_UCheck2.ini)の読み込み、項目チェック。
    /// チェックは 0:正常 -1:エラー を返す。
    /// </summary>
    public class PUC73ComUtil
    {
        //ログファイルパス
        private static string m_strLogFile = string.Empty;

        /// <summary>
        /// コンストラクタ（ログファイルパスを設定する）
        /// </summary>
        /// <param name="strLogFile">ログファイルパス</param>
        public PUC73ComUtil(string strLogFile)
        {
            // The path is shared by all instances; until one is created, MsgLog writes nothing.
            m_strLogFile = strLogFile;
        }

        #region ログ・INIファイル

        /// <summary>
        /// ログ出力（日時＋メッセージを１行追記する）
        /// </summary>
        public static void MsgLog(string strMsg)
        {
            try
            {
                if (m_strLogFile == "") return;
                Directory.CreateDirectory(Path.GetDirectoryName(m_strLogFile));
                // Each call opens the file for appending in code page 932 and closes it before
                // returning.
                using (StreamWriter sw = new StreamWriter(m_strLogFile, true, Encoding.GetEncoding(932)))
                {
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
            Hashtable hsKey = null;
            // A missing file throws here, and the loaders turn that into -9.
            foreach (string strLine in File.ReadAllLines(strFile, Encoding.GetEncoding(932)))
            {
                string strWk = strLine.Trim();
                if (strWk.StartsWith("["))
                {
                    // A later header after the wanted one stops the read, so a repeated section is
                    // ignored.
                    if (hsKey != null) break;
                    if (strWk == "[" + strSection + "]") hsKey = new Hashtable();
                }
                else if (hsKey != null && strWk != "" && !strWk.StartsWith(";") && strWk.IndexOf('=') > 0)
                {
                    // Key and value split at the first '=', and the last of any repeated keys
                    // wins.
                    hsKey[strWk.Substring(0, strWk.IndexOf('=')).Trim()] = strWk.Substring(strWk.IndexOf('=') + 1).Trim();
                }
            }
            return hsKey;
        }

        /// <summary>
        /// 実施スケジュールINIファイル取得
        /// [SCHEDULENO] の 通知内容コード=MMDD-MMDD[,MMDD-MMDD...] から、処理日の受付期間
        /// （処理日以降に終わる最初の期間、無ければ最後の期間）を通知内容コードごとに格納する。
        /// </summary>
        /// <returns>0:正常 -9:取得失敗</returns>
        public static int ReadSchedule(ref Hashtable hsScheduleDate, string IniFilePath, DateTime ShoriYM)
        {
            try
            {
                // The section name is a literal; ReadSection supplies the brackets.
                Hashtable hsKey = ReadSection(IniFilePath, "SCHEDULENO");
                if (hsKey == null || hsKey.Count == 0)
                {
                    MsgLog(IniFilePath + "からの値取得に失敗しました。");
                    return -9;
                }
                string strMMDD = ShoriYM.ToString("MMdd");
                foreach (DictionaryEntry de in hsKey)
                {
                    string[] strKikan = de.Value.ToString().Split(',');
                    // The last period is the default when none ends on or after the processing
                    // MMDD.
                    string strSel = strKikan[strKikan.Length - 1].Trim();
                    foreach (string strWk in strKikan)
                    {
                        // The end MMDD is the text after the hyphen. With "0101-0131,0201-0228"
                        // and a processing day of 0215, the first item ends at 0131 and is
                        // skipped, so "0201-0228" is stored.
                        if (strWk.Trim().Length == 9 && strWk.Trim().Substring(5).CompareTo(strMMDD) >= 0)
                        {
                            strSel = strWk.Trim();
                            break;
                        }
                    }
                    // A malformed fallback fails the whole read, and keys already stored stay in
                    // the caller's table.
                    if (strSel.Length != 9)
                    {
                        MsgLog(IniFilePath + "からの値取得に失敗しました。(" + de.Key + "=" + de.Value + ")");
                        return -9;
                    }
                    hsScheduleDate[de.Key.ToString()] = strSel;
                }
                return 0;
            }
            catch (Exception ex)
            {
                MsgLog(IniFilePath + "からの値取得に失敗しました。");
                MsgLog(ex.Message);
                return -9;
            }
        }

        /// <summary>
        /// 受付チェックINIファイル(P_UCheck2.ini)取得
        /// [003] 年金保険者コード=名称、[005] 媒体コード=名称
        /// </summary>
        /// <returns>0:正常 -9:取得失敗</returns>
        public static int ReadUCheck(ref Hashtable hsNenkinHokensyaData, ref Hashtable hsMediaData, string strFileName)
        {
            try
            {
                // Sections 003 and 005 are each read by a separate pass over the file.
                Hashtable hsNenkin = ReadSection(strFileName, "003");
                Hashtable hsMedia = ReadSection(strFileName, "005");
                // If either section is missing or empty, the method fails before either caller
                // table changes.
                if (hsNenkin == null || hsNenkin.Count == 0 || hsMedia == null || hsMedia.Count == 0)
                {
                    MsgLog(strFileName + "からの値取得に失敗しました。");
                    return -9;
                }
                // Entries are merged into the caller tables, replacing values under matching keys.
                foreach (DictionaryEntry de in hsNenkin) hsNenkinHokensyaData[de.Key] = de.Value;
                foreach (DictionaryEntry de in hsMedia) hsMediaData[de.Key] = de.Value;
                return 0;
            }
            catch (Exception ex)
            {
                MsgLog(strFileName + "からの値取得に失敗しました。");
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
            if (strData == null || strData == "") return -1;
            foreach (char c in strData)
            {
                // Only ASCII digits pass; null and empty input have already failed above.
                if (c < '0' || c > '9') return -1;
            }
            return 0;
        }

        /// <summary>
        /// 日付チェック（yyyyMMdd として存在する日付）
        /// </summary>
        public static int IsDateCheck(string strDate)
        {
            DateTime dtWk;
            if (strDate == null || strDate.Length != 8) return -1;
            // The input must be exactly 8 characters, parsed with the invariant culture, so a day
            // that does not exist fails.
            return DateTime.TryParseExact(strDate, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, out dtWk) ? 0 : -1;
        }

        /// <summary>
        /// 未来日チェック（処理日より後の日付はエラー）
        /// </summary>
        public static int MiraiDateCheck(string strDate, DateTime SyoriYM)
        {
            // This is a lexicographic yyyyMMdd comparison, which assumes strDate is already known
            // to be 8 digits; equal dates pass.
            return strDate.CompareTo(SyoriYM.ToString("yyyyMMdd")) > 0 ? -1 : 0;
        }

        /// <summary>
        /// 生年月日チェック（数字８桁の存在する日付で、今日以前）
        /// </summary>
        public static int BirthDateCheck(string strDate)
        {
            // Format and real-date checks run first, and the future test uses today as its
            // reference.
            if (numCheck(strDate) != 0 || IsDateCheck(strDate) != 0) return -1;
            return MiraiDateCheck(strDate, DateTime.Today);
        }

        #endregion

        #region コード

        /// <summary>
        /// 媒体コードチェック（1:伝送 2:外部）
        /// </summary>
        public static int MediacdCheck(string strData)
        {
            return (strData == PUC73Com.DENSOU || strData == PUC73Com.GAIBU) ? 0 : -1;
        }

        /// <summary>
        /// 性別チェック（1:男 2:女）
        /// </summary>
        public static int SeibetsuCheck(string strData)
        {
            return (strData == PUC73Com.SEIBETSU_MALE || strData == PUC73Com.SEIBETSU_FEMALE) ? 0 : -1;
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
        /// 事務区分チェック（10:老齢(世帯内状況調査) 20:老齢(世帯課税状況調査) 30:障害／遺族(所得調書)）
        /// </summary>
        public static int JimuKubunCheck(string strData)
        {
            // Only the three administrative-category codes from PUC73Com pass.
            return (strData == PUC73Com.JIMUKUBUN_NENJI_10 || strData == PUC73Com.JIMUKUBUN_NENJI_20 || strData == PUC73Com.JIMUKUBUN_NENJI_30) ? 0 : -1;
        }

        #endregion

        #region 文字

        /// <summary>
        /// 半角空白チェック
        /// </summary>
        /// <returns>0:すべて半角空白 -1:空白以外を含む</returns>
        public static int HankakuAllSpaceCheck(string strData)
        {
            // Only ' ' is trimmed, so an empty string passes.
            return strData.Trim(' ') == "" ? 0 : -1;
        }

        /// <summary>
        /// 連続空白チェック（半角空白が２つ続く）
        /// </summary>
        public static int HankakuSpaceDoubleCheck(string strData)
        {
            // Any run of two or more spaces fails.
            return strData.Contains("  ") ? -1 : 0;
        }

        /// <summary>
        /// 英数カナ半角チェック（半角英数字・半角カナ・半角空白以外を含むとエラー）
        /// </summary>
        public static int EnglishKanaHankakuSpaceCheck(string strData)
        {
            foreach (char c in strData)
            {
                // This allows the same characters as the kana field in BadStringCheck except the
                // six symbols ()-./, so "A-1" fails here.
                if (!(c == ' ' || (c >= '0' && c <= '9') || (c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z') || (c >= '\uFF61' && c <= '\uFF9F'))) return -1;
            }
            return 0;
        }

        /// <summary>
        /// 小文字チェック（半角カナの小文字ｧｨｩｪｫｬｭｮｯ、英小文字はエラー）
        /// </summary>
        public static int SyomonjiCheck(string strData)
        {
            foreach (char c in strData)
            {
                // Small kana U+FF67 to U+FF6F and ASCII lower-case letters fail; upper-case
                // letters and digits pass.
                if ((c >= '\uFF67' && c <= '\uFF6F') || (c >= 'a' && c <= 'z')) return -1;
            }
            return 0;
        }

        /// <summary>
        /// 不許可文字チェック（レコードの位置で見る）
        /// </summary>
        /// <param name="datachk">レコード（Shift-JISで読んだ文字の並び）</param>
        /// <param name="iKind">0:半角カナ項目 1:漢字項目(JISの２バイト)</param>
        /// <param name="iItem">0:氏名 1:住所</param>
        public static int BadStringCheck(char[] datachk, int iKind, int iItem)
        {
            // The array must be long enough for the chosen span, or indexing throws.
            if (iKind == 0)
            {
                //半角カナ項目：半角空白・英数・半角カナ・記号()-./, のみ可
                int iSt = (iItem == 0) ? 47 : 135;
                // Name covers 47 to 71 and address covers 135 to 214, with the end index excluded.
                int iEd = (iItem == 0) ? 72 : 215;
                for (int i = iSt; i < iEd; i++)
                {
                    char c = datachk[i];
                    if (!(c == ' ' || (c >= '0' && c <= '9') || (c >= 'A' && c <= 'Z') || (c >= 'a' && c <= 'z')
                        || (c >= '\uFF61' && c <= '\uFF9F') || "()-./,".IndexOf(c) >= 0))
                    {
                        return -1;
                    }
                }
            }
            else
            {
                //漢字項目：JIS X 0208 の文字のある区（1～8区、16～84区）のみ可。9～15区・85区以降(外字)は不可
                int iSt = (iItem == 0) ? 75 : 218;
                // Name covers 75 to 124 and address covers 218 to 377, with the end index
                // excluded; each step reads one pair.
                int iEd = (iItem == 0) ? 125 : 378;
                // Only whole pairs are read, and the loop stops before the span end.
                for (int i = iSt; i + 1 < iEd; i += 2)
                {
                    // The row is the first value minus 0x20: 0x21 gives row 1 and passes, while
                    // 0x75 gives row 85 and fails.
                    int iKu = datachk[i] - 0x20;
                    if (!((iKu >= 1 && iKu <= 8) || (iKu >= 16 && iKu <= 84))) return -1;
                    // The second value must be a JIS cell value from 0x21 to 0x7E.
                    if (datachk[i + 1] < 0x21 || datachk[i + 1] > 0x7E) return -1;
                }
            }
            return 0;
        }

        #endregion
    }
}
