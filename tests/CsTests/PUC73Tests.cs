/*
 * Runs the Puc harness against Z42 files for PUC73's ReceiveCheck, and calls PUC73ComUtil's rules
 * directly. DataCheck gets today as its processing date, so the file dates come from the system
 * clock and the income year is last year. The tests cover return codes, report contents, capped
 * error lists, paging, cancelling, and a multi-record dependant count check.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using PUC73;
using Xunit;

/// <summary>
/// PUC73 (044): ReceiveCheck.DataCheck on 年金生活者支援給付金 files (Z42), and PUC73ComUtil's rules. The income
/// year must be last year and the certification date this year (the system clock), so the files are dated today.
/// </summary>
public class PUC73Tests
{
    /// <summary>
    /// The Date and LastYear values are computed once per run from today's clock.
    /// </summary>
    static readonly string Date = DateTime.Today.ToString("yyyyMMdd");
    static readonly string LastYear = (DateTime.Today.Year - 1).ToString();
    /// <summary>
    /// The header carries the income year after the creation date, then 475 blanks, for 500 chars.
    /// </summary>
    static readonly string Header = "1" + "12345" + "501" + "71" + "1" + "4" + Date + LastYear + new string(' ', 475);
    /// <summary>
    /// Offsets used by the tests: 事務区分 at 381, the 3-char field at 397–399, the zero block at
    /// 400–489 (which holds 478 and 480) and the kana address at 135. The record totals 500.
    /// </summary>
    static readonly string Detail = "2" + "12345" + "501" + "71" + " " + "4" + Date + "1234567890" + "    " + "   " + "19500101" + "2"
        + "ﾔﾏﾀﾞ ﾊﾅｺ".PadRight(25) + Puc.Kanji("山田花子", 25) + "0600001" + "ｻﾂﾎﾟﾛｼ".PadRight(80) + Puc.Kanji("札幌市", 80)
        + "10" + "  " + LastYear + Date + "111" + new string('0', 10 + 9 + 54 + 5 + 12) + new string(' ', 10);
    /// <summary>
    /// The trailer's 9-digit field is the record count.
    /// </summary>
    static readonly string Trailer = "3" + "12345" + "501" + "71" + " " + "4" + Date + "000000001" + new string(' ', 470);

    /// <summary>In FormHost: DataCheck(file, report, listCount, 30, ini, scheduleFlg, today); "cancel" presses キャンセル.</summary>
    public static string Scenario()
    {
        string[] a = Environment.GetEnvironmentVariable("FORMHOST_ARG").Split('|');
        // The processing date is today, matching the dates in the files.
        Timer t = a[5] == "cancel" ? Puc.CancelOn<PUCG73>() : null;
        var check = new ReceiveCheck();
        int ret = check.DataCheck(a[0], a[1], int.Parse(a[2]), 30, a[3], int.Parse(a[4]), DateTime.Today);
        return string.Join("|", ret, check.ErrorCd, check.SCheckStYMD, check.SCheckEdYMD);
    }

    static string[] Run(string file, out string[] report, int listCount = 1000, string ini = null, string cancel = "")
    {
        string xcp = Path.Combine(Path.GetDirectoryName(file), "REPORT.xcp");
        // The schedule flag is always 1 here.
        string[] r = Puc.Host("PUC73Tests.Scenario", file, xcp, listCount, ini ?? Path.Combine(Suite.Out, "P_CheckSchedule.ini"), 1, cancel);
        report = File.Exists(xcp) ? Puc.Report(xcp) : null;
        return r;
    }

    [Fact]
    public void CleanFileReturns0AndWritesTheResultList()
    {
        string[] r = Run(Puc.File(Suite.TempDir(), "Z42", Date, Header, Detail, Trailer), out string[] report);
        Assert.Equal("0", r[0]);
        Assert.Equal("\"H1\",\"支援給付金\",\"情報受付チェック処理　処理結果リスト\",\"1　頁\"", report.First(l => l.StartsWith("\"H1\"")));
        Assert.Contains("\"D1\",\"71\",\"3\",\"3\",\"0\",\"0\"", report);
        // A clean file writes no PRR02 error section at all.
        Assert.DoesNotContain("XML_ID=\"PRR02\" XML_File=\"PRR02.xml\"", report);
        Assert.Equal("E", report.Last());
    }

    [Fact]
    public void ItemErrorsReturnMinus1WithOneLinePerErrorUpToListCount()
    {
        // 事務区分 40 (437) and an '@' in the kana address (429)
        string file = Puc.File(Suite.TempDir(), "Z42", Date, Header, Puc.Put(Puc.Put(Detail, 381, "40"), 140, "@"), Trailer);
        string[] r = Run(file, out string[] report);
        Assert.Equal("-1", r[0]);
        // The codes come out in field order: the address error before the 事務区分 error.
        Assert.Equal(new[] { "429", "437" }, Puc.ItemErrors(report));

        Run(file, out report, listCount: 1);
        Assert.Equal(new[] { "429" }, Puc.ItemErrors(report));
        Assert.Contains("全体エラーが1件以上発生しているため", report.Single(l => l.StartsWith("\"T2\"")));
    }

    [Fact]
    public void ScheduleCreationDateAndSortErrors()
    {
        string dir = Suite.TempDir();
        string ini = Path.Combine(dir, "schedule.ini");
        // The only window is tomorrow, so today is outside it and the result is -3, with the
        // window reported in the current year.
        string day = DateTime.Today.AddDays(1).ToString("MMdd");
        File.WriteAllText(ini, "[SCHEDULENO]\r\n71=" + day + "-" + day + "\r\n", Suite.Sjis);
        string[] r = Run(Puc.File(dir, "Z42", Date, Header, Detail, Trailer), out string[] report, ini: ini);
        Assert.Equal(new[] { "-3", "0", DateTime.Today.Year + day, DateTime.Today.Year + day }, r);

        // A creation date 60 days back gives -4 with code 611.
        r = Run(Puc.File(Suite.TempDir(), "Z42", DateTime.Today.AddDays(-60).ToString("yyyyMMdd"), Header, Detail, Trailer), out report);
        Assert.Equal("-4", r[0]);
        Assert.Contains(",\"611\",", report.Single(l => l.StartsWith("\"T2\"")));

        // A detail before the header breaks the sort order.
        r = Run(Puc.File(Suite.TempDir(), "Z42", Date, Detail, Header, Trailer), out report);
        Assert.Equal("-1", r[0]);
        Assert.Contains(",\"602\",\"ソート順が不正です。\",", report.Single(l => l.StartsWith("\"T2\"")));
    }

    [Fact]
    public void DependantTotalIsCheckedInEachRecordAfterANonNumericCount()
    {
        // 1: 控除対象配偶者扶養親族人数 "ab" (482, 483); 2: 表示２ 2 and 0 against 1 老人扶養親族 (497)
        string second = Puc.Put(Puc.Put(Puc.Put(Detail, 21, "1234567891"), 398, "22"), 480, "01");
        // The trailer count is raised to 2 to match the two detail records.
        Run(Puc.File(Suite.TempDir(), "Z42", Date, Header, Puc.Put(Detail, 478, "ab"), second, Puc.Put(Trailer, 21, "000000002")), out string[] report);
        Assert.Equal(new[] { "482", "483", "497" }, Puc.ItemErrors(report));
    }

    /// <summary>In FormHost: MakeReportFileXCP(report, ...) with a result list of count notice codes.</summary>
    public static string ListScenario()
    {
        string[] a = Environment.GetEnvironmentVariable("FORMHOST_ARG").Split('|');
        // Makes count result lines with codes "01" up to count, as in the PUC71 list scenario.
        var list = new ArrayList(Enumerable.Range(1, int.Parse(a[1])).Select(n => new PUC73Com.getListData { TsuchiNaiyou = n.ToString("D2") }).ToArray());
        var ctl = new PUC73Com.getControlData { FileNameType = "Z42", MunicipalityCD = "12345", MediaNo = "001", CreateDate = Date };
        var hd = new PUC73Com.getHeaderData { MediaCD = "1", ErrCode = "", ErrCodeTsu = "", ErrCodeTsu2 = "" };
        return new PUC73MakeReport().MakeReportFileXCP(a[0], ctl, hd, list, DateTime.Today, new Hashtable { { "1", "電送" } }, "", new PUC73Com.fileDbData { err100 = "" }).ToString();
    }

    [Fact]
    public void ResultListStartsAPageEveryEightLines()
    {
        // Pages again hold 8 lines, each opened by an H1 line with the kind.
        Assert.Equal(new[] { "支援給付金", "01", "02", "03", "04", "05", "06", "07", "08", "支援給付金", "09", "10", "11", "12", "13", "14", "15", "16", "支援給付金", "17" },
            Puc.ListPages("PUC73Tests.ListScenario", 17));
    }

    [Fact]
    public void CancelReturnsMinus8WithoutAReport()
    {
        string[] r = Run(Puc.File(Suite.TempDir(), "Z42", Date, Header, Detail, Trailer), out string[] report, cancel: "cancel");
        Assert.Equal("-8", r[0]);
        Assert.Null(report);
    }

    [Fact]
    public void CodeRules()
    {
        Assert.Equal(-1, PUC73ComUtil.MediacdCheck("0"));
        Assert.Equal(-1, PUC73ComUtil.SeibetsuCheck("3"));
        Assert.Equal(-1, PUC73ComUtil.PostNOCheck("06000 1"));
        Assert.Equal(0, PUC73ComUtil.JimuKubunCheck("30"));
        Assert.Equal(-1, PUC73ComUtil.JimuKubunCheck("40"));
    }

    [Fact]
    public void DateRules()
    {
        Assert.Equal(-1, PUC73ComUtil.IsDateCheck("20240431"));
        // A day after the given date counts as future.
        Assert.Equal(-1, PUC73ComUtil.MiraiDateCheck("20240521", new DateTime(2024, 5, 20)));
        // A letter in the date makes it invalid.
        Assert.Equal(-1, PUC73ComUtil.BirthDateCheck("1950010A"));
    }

    [Fact]
    public void CharacterRules()
    {
        char[] words = Detail.ToCharArray();
        Assert.Equal(0, PUC73ComUtil.BadStringCheck(words, 0, 0) + PUC73ComUtil.BadStringCheck(words, 0, 1) + PUC73ComUtil.BadStringCheck(words, 1, 0) + PUC73ComUtil.BadStringCheck(words, 1, 1));
        // '#' at offset 150, in the kana address, fails with flags (0, 1).
        Assert.Equal(-1, PUC73ComUtil.BadStringCheck(Puc.Put(Detail, 150, "#").ToCharArray(), 0, 1));
        Assert.Equal(-1, PUC73ComUtil.BadStringCheck(Puc.Put(Detail, 79, "/!").ToCharArray(), 1, 0));   // 15区: 外字
        Assert.Equal(-1, PUC73ComUtil.SyomonjiCheck("ﾔﾏﾀﾞ ｼｮｳｺ"));
        // A hyphen fails, while the following case shows that Latin letters, digits and single
        // spaces pass.
        Assert.Equal(-1, PUC73ComUtil.EnglishKanaHankakuSpaceCheck("ﾔﾏﾀﾞ-ﾊﾅｺ"));
        Assert.Equal(0, PUC73ComUtil.EnglishKanaHankakuSpaceCheck("YAMADA ﾊﾅｺ 2"));
        // Two spaces in a row fail.
        Assert.Equal(-1, PUC73ComUtil.HankakuSpaceDoubleCheck("ｻﾂﾎﾟﾛｼ  ｷﾀｸ"));
    }
}
