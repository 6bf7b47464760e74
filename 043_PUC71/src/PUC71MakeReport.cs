/*
 * Builds a Shift_JIS report file for a receipt check run: a CapsuleXML block embedding one or two
 * layout templates, then a result-list section and, when item errors exist, an item-error section.
 * Each section is a run of quoted, comma-separated records tagged H1/H2 (headers), D1 (detail),
 * T1/T2 (trailers), and the file ends with "E". Counts come from the control, header and list data
 * passed in, plus the extra counters in fileData. Error lines for the second section are read from
 * an already-written temp file and copied through verbatim, with headers repeated at each page
 * break.
 */
using System;
using System.Collections;
using System.IO;
using System.IO.Compression;
using System.Text;
using System.Windows.Forms;
using static PUC71.PUC71Com;
using System.Globalization;

namespace PUC71
{
    /// <summary>
    /// PUC71MakeReportクラス(帳票作成)
    /// </summary>
    public class PUC71MakeReport
    {
        /// <summary>
        /// Japanese culture with user overrides; MakeReportFileXCP replaces its calendar with
        /// JapaneseCalendar so "gg" formats as the era name and "yy" as the year within that era.
        /// </summary>
        private System.Globalization.CultureInfo culture = new System.Globalization.CultureInfo("ja-JP", true);

        /// <summary>
        /// コンストラクタ
        /// </summary>
        public PUC71MakeReport()
        {
        }

        /// <summary>
        /// リストＸＣＰファイルを作成します
        /// </summary>
        /// <param name="vRptFolder"></param>
        /// <param name="rCtlData"></param>
        /// <param name="rHdData"></param>
        /// <param name="rLstData"></param>
        /// <param name="ShoriYM"></param>
        /// <param name="hsMediaData"></param>
        /// <param name="tempFile"></param>
        /// <param name="fileData"></param>
        /// <returns>Int</returns>
        public int MakeReportFileXCP(string vRptFolder, getControlData rCtlData, getHeaderData rHdData
            , ArrayList rLstData, DateTime ShoriYM, Hashtable hsMediaData, string tempFile, fileDbData fileData)
        {
            // Returns 0 on success; any failure is logged and rethrown, so callers never see a
            // non-zero return.
            int pageCount = 0;
            int DataCount = 0;

            string ReportData = "";
            string xmlData = "";
            string xmlData2 = "";
            string head1Msg = "";
            string head2Msg = "";
            string encRecord = "";

            StreamWriter writer = null;
            StreamReader sReader = null;
            StreamReader sReader2 = null;
            StreamReader sReaderTemp = null;

            string vMedia = "";                             //媒体情報

            bool isError = false;

            try
            {
                // The media lookup is skipped for error codes 601 and 310. A key missing from the
                // Hashtable yields null, which still passes the later != "" test and leaves
                // encRecord as the code plus a full-width space.
                if (rHdData.ErrCode != "601" && rHdData.ErrCode != "310")
                {
                    vMedia = (string)hsMediaData[rHdData.MediaCD];
                }

                culture.DateTimeFormat.Calendar = new JapaneseCalendar();
                rHdData.ReceiveDate = ShoriYM.ToString("ggyy年M月d日", culture);

                // Taken before any counts are adjusted; it is written only in the item-error
                // section's H2 header.
                DataCount = rHdData.NormalRecordCount + rHdData.ErrRecordCount;

                // Both templates are read from files under the application folder, so they must
                // exist there or an IOException is logged and rethrown.
                using (sReader = new StreamReader(Application.StartupPath + XML_FILE_PATH + FILE_XML_PRR01, Encoding.Default))
                {
                    xmlData = sReader.ReadToEnd();
                }

                using (sReader2 = new StreamReader(Application.StartupPath + XML_FILE_PATH + FILE_XML_PRR02, Encoding.Default))
                {
                    xmlData2 = sReader2.ReadToEnd();
                }

                // Opening with append=false overwrites any existing report at vRptFolder, which is
                // a full file path despite its name.
                using (writer = new StreamWriter(vRptFolder, false, Encoding.GetEncoding("Shift_JIS")))
                {
                    writer.WriteLine("<CapsuleXML>");
                    writer.WriteLine(xmlData);
                    // The second template is embedded only when item errors exist, and isError
                    // records that choice for the later section.
                    if (rHdData.ErrItemCount > 0)
                    {
                        isError = true;
                        writer.WriteLine(xmlData2);
                    }
                    writer.WriteLine("</CapsuleXML>");
                    writer.WriteLine("XML_ID=\"PRR01\" XML_File=\"PRR01.xml\"");

                    string kind = "";
                    // When non-empty, FileNameType needs at least two characters or Substring
                    // throws; its prefix selects the label, Z1 care, Z2 national health insurance,
                    // Z3 late-stage elderly, and a third character of 2 or A appends annual or
                    // monthly.
                    if (rCtlData.FileNameType != "")
                    {
                        if (rCtlData.FileNameType.Substring(0, 2).ToUpper() == "Z1")
                        {
                            kind = "介護";
                        }
                        else if (rCtlData.FileNameType.Substring(0, 2).ToUpper() == "Z2")
                        {
                            kind = "国保";
                        }
                        else if (rCtlData.FileNameType.Substring(0, 2).ToUpper() == "Z3")
                        {
                            kind = "後期高齢";
                        }
                        if (rCtlData.FileNameType == "Z12" || rCtlData.FileNameType == "Z22" || rCtlData.FileNameType == "Z32")
                        {
                            kind += "年次";
                        }
                        if (rCtlData.FileNameType == "Z1A" || rCtlData.FileNameType == "Z2A" || rCtlData.FileNameType == "Z3A")
                        {
                            kind += "月次";
                        }
                    }
                    // The page count is the ceiling of rows divided by PAGE_MAX_LIST, at least 1.
                    // With 45 rows and a page size of 20: 45 % 20 = 5, so 45 / 20 + 1 = 3 pages;
                    // an empty list still gives 1.
                    if (rLstData.Count > 0)
                    {
                        if (rLstData.Count % PAGE_MAX_LIST > 0)
                        {
                            pageCount = (rLstData.Count / PAGE_MAX_LIST) + 1;
                        }
                        else
                        {
                            pageCount = rLstData.Count / PAGE_MAX_LIST;
                        }
                    }
                    else
                    {
                        pageCount = 1;
                    }

                    // The total page count is written into this header, and the same text is
                    // rewritten unchanged at each page break.
                    head1Msg = "\"H1\",\"" + kind + "\",\"" + "情報受付チェック処理　" + "処理結果リスト" + "\","
                        + "\"" + pageCount + "　" + "頁" + "\"";
                    writer.WriteLine(head1Msg);

                    if (rHdData.MediaCD != "" || vMedia != "")
                    {
                        encRecord = rHdData.MediaCD + "　" + vMedia;
                    }
                    string createYmd = "";
                    // CreateDate must hold at least eight characters in year-month-day order; it
                    // becomes four, two and two digits separated by dots.
                    if (rCtlData.CreateDate != "")
                    {
                        createYmd
                            = rCtlData.CreateDate.Substring(0, 4) + "."
                            + rCtlData.CreateDate.Substring(4, 2) + "."
                            + rCtlData.CreateDate.Substring(6, 2);
                    }

                    // Both record counts gain 2 before being written, and the raised file count is
                    // also reused in the item-error header below.
                    rCtlData.FileRecordCount = rCtlData.FileRecordCount + 2;
                    rHdData.RecordCount = rHdData.RecordCount + 2;

                    // Warning counts are added to the normal count, while the format, code,
                    // request and amount counts from fileData are added to the error count.
                    head2Msg = "\"H2\",\"" +
                        rCtlData.MunicipalityCD +
                        "\",\"" + encRecord +
                        "\",\"" + rCtlData.MediaNo +
                        "\",\"" + createYmd +
                        "\",\"" + rCtlData.FileRecordCount.ToString() +      // データ件数は+2
                        "\",\"" + rHdData.RecordCount.ToString() +           // データ件数は+2
                        "\",\"" + (rHdData.NormalRecordCount + fileData.warCount).ToString() +
                        "\",\"" + (rHdData.ErrRecordCount + fileData.fCount + fileData.kCount + fileData.iraiCount + fileData.kingakuCount).ToString() +
                        "\"";

                    writer.WriteLine(head2Msg);

                    for (int i = 0; i < rLstData.Count; i++)
                    {
                        // Headers are repeated before the first row of every page after the first:
                        // with a page size of 20 they precede rows at indexes 20, 40 and so on.
                        if (i + 1 > PAGE_MAX_LIST)
                        {
                            if ((i + 1) % PAGE_MAX_LIST == 1)
                            {
                                writer.WriteLine(head1Msg);
                                writer.WriteLine(head2Msg);
                            }
                        }

                        writer.WriteLine("\"D1\",\"" + ((getListData)rLstData[i]).TsuchiNaiyou +
                            "\",\"" + ((getListData)rLstData[i]).CheckCount.ToString() +
                            "\",\"" + ((getListData)rLstData[i]).RecordCount.ToString() +
                            "\",\"" + ((getListData)rLstData[i]).NormalRecordCount.ToString() +
                            "\",\"" + ((getListData)rLstData[i]).ErrRecordCount.ToString() +
                            "\"");
                    }

                    // The T1 breakdown of the fileData counters is written only when fileData.isDo
                    // is set.
                    if (fileData.isDo == true)
                    {
                        writer.WriteLine("\"T1\",\""
                            + fileData.warCount + "\",\"" + fileData.fCount + "\",\"" + fileData.kCount + "\",\"" + fileData.iraiCount + "\",\"" + fileData.kingakuCount
                            + "\"");
                    }

                    string while100 = "";
                    string while100ri = "";
                    string allEtc = "";
                    string allEtc1 = "";
                    string allEtc2 = "";
                    string allEtc3 = "";
                    string errorCode = "";
                    string errorCodeMsg = "";
                    string errorCodeTsu = "";
                    string errorCodeTsuMsg = "";
                    string errorCodeTsu2 = "";
                    string errorCodeTsu2Msg = "";

                    // The reason text drops the last character of err100, so err100 is expected to
                    // end with a separator.
                    if (fileData.err100 != "")
                    {
                        while100 = "次のエラーは１００件以上発生しているため、１００件以降はエラーリストには表示されておりません。";
                        while100ri = "エラー理由" + fileData.err100.Substring(0, fileData.err100.Length - 1);
                    }
                    if (rHdData.isZenken == true)
                    {
                        allEtc = "全体エラーが" + rHdData.iAll + "件以上発生しているため、" + rHdData.iAll + "件以降のエラー詳細は表示されておりません。";

                    }
                    if (rHdData.ErrCode != "")
                    {
                        errorCode = rHdData.ErrCode;
                        errorCodeMsg = rHdData.ErrMsg;
                    }
                    if (rHdData.ErrCodeTsu != "")
                    {
                        errorCodeTsu = rHdData.ErrCodeTsu;
                        errorCodeTsuMsg = rHdData.ErrMsgTsu;
                    }
                    if (rHdData.ErrCodeTsu2 != "")
                    {
                        errorCodeTsu2 = rHdData.ErrCodeTsu2;
                        errorCodeTsu2Msg = rHdData.ErrMsgTsu2;
                    }

                    // The T2 trailer always has thirteen fields, so unused message slots stay as
                    // empty quoted strings and readers can rely on fixed positions.
                    writer.WriteLine("\"T2\",\"" + while100 + "\",\"" + while100ri + "\",\"" + allEtc + "\",\"" + allEtc1 + "\",\"" + allEtc2 + "\",\"" + allEtc3 + "\",\"" + errorCode + "\",\"" + errorCodeMsg + "\",\"" + errorCodeTsu + "\",\"" + errorCodeTsuMsg + "\",\"" + errorCodeTsu2 + "\",\"" + errorCodeTsu2Msg + "\",\"" + rHdData.ReceiveDate + "\"");

                    if (isError == true)
                    {
                        // This section is written only when item errors exist and is6Err is false;
                        // otherwise the file ends after the list section's trailer.
                        if (rHdData.ErrItemCount > 0 && rHdData.is6Err == false)
                        {
                            if (rHdData.ErrItemCount > 0)
                            {
                                if (rHdData.ErrItemCount % PAGE_MAX_ERROR > 0)
                                {
                                    pageCount = (rHdData.ErrItemCount / PAGE_MAX_ERROR) + 1;
                                }
                                else
                                {
                                    pageCount = rHdData.ErrItemCount / PAGE_MAX_ERROR;
                                }
                            }
                            else
                            {
                                pageCount = 1;
                            }
                            writer.WriteLine("XML_ID=\"PRR02\" XML_File=\"PRR02.xml\"");

                            // Reuses kind, and its page count is the ceiling of ErrItemCount
                            // divided by PAGE_MAX_ERROR.
                            head1Msg = "\"H1\",\"" + kind + "\",\"" + "情報受付チェック処理　" + "項目チェックエラー情報" + "\","
                                + "\"" + pageCount + "　" + "頁" + "\"";
                            writer.WriteLine(head1Msg);

                            if (rHdData.MediaCD != "" || vMedia != "")
                            {
                                encRecord = rHdData.MediaCD + "　" + vMedia;
                            }

                            // Field order differs from the list section's H2: file count, media
                            // number, combined normal and error count, creation date, then error
                            // item count.
                            head2Msg = "\"H2\",\"" +
                                rCtlData.MunicipalityCD + "\",\"" +
                                encRecord + "\",\"" +
                                rCtlData.FileRecordCount.ToString() + "\",\"" +      // データ件数は+2
                                rCtlData.MediaNo + "\",\"" +
                                DataCount.ToString() + "\",\"" +
                                createYmd + "\",\"" +
                                rHdData.ErrItemCount.ToString() +
                                "\"";
                            writer.WriteLine(head2Msg);

                            // The temp file is read as code page 932, the same Shift_JIS encoding
                            // as the output, so its lines are copied byte-compatible. It is opened
                            // outside a using block and closed in finally.
                            sReaderTemp = new StreamReader(tempFile, Encoding.GetEncoding(932));

                            string strPRR002 = "";
                            int i = 0;
                            while ((strPRR002 = sReaderTemp.ReadLine()) != null)
                            {
                                // Page breaks follow the same rule as the detail loop, counting
                                // temp-file lines against PAGE_MAX_ERROR.
                                if (i + 1 > PAGE_MAX_ERROR)
                                {
                                    if ((i + 1) % PAGE_MAX_ERROR == 1)
                                    {
                                        writer.WriteLine(head1Msg);
                                        writer.WriteLine(head2Msg);
                                    }
                                }
                                writer.WriteLine(strPRR002);
                                i++;
                            }

                            // This section's trailer carries only the receive date set at the
                            // start of the method.
                            writer.WriteLine("\"T1\",\"" + rHdData.ReceiveDate + "\"");
                        }
                    }

                    // End marker written in all cases, whether or not the item-error section was
                    // produced.
                    writer.WriteLine("E");
                }

                return 0;
            }
            catch (System.IO.IOException IoEx)
            {   //ディレクトリなしの場合
                PUC71ComUtil.MsgLog("ＸＣＰファイル作成処理でIOエラーが発生しました。");
                throw IoEx;
            }
            catch (Exception ex)
            {
                PUC71ComUtil.MsgLog("ＸＣＰファイル作成処理が異常終了しました。");
                throw ex;
            }

            finally
            {
                // Writer and readers are closed again here, since the using blocks may already
                // have disposed them. This also covers the temp reader, which has no using block,
                // when an exception interrupts the copy loop.
                if (writer != null)
                {
                    writer.Close();
                }

                if (sReader != null)
                {
                    sReader.Close();
                }

                if (sReader2 != null)
                {
                    sReader2.Close();
                }

                if (sReaderTemp != null)
                {
                    sReaderTemp.Close();
                }
            }
        }
    }
}
