/*
 * Builds 500-character fixed-width reception files and runs ReceiveCheck.DataCheck in a separate
 * host process through Suite.Host. Puc.File writes a count line, two control lines and the records
 * in Shift_JIS. Puc.Host passes a scenario name and '|'-joined arguments to that process; the
 * scenario reads them from FORMHOST_ARG, runs the check and returns its results joined by '|'. The
 * REPORT.xcp written beside the input is read back as Shift_JIS lines and filtered by Report,
 * ListPages and ItemErrors. PUC71Tests also calls PUC71ComUtil's rule functions directly; they
 * return 0 to pass and -1 to fail.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using PUC71;
using Xunit;

/// <summary>
/// Reception-check files and runs shared by the PUC71 and PUC73 tests. DataCheck reads its INI and templates beside
/// the program (Application.StartupPath), so a job runs in tests/FormHost's process (out/FormHost.exe), as the host
/// program would call it.
/// </summary>
public static class Puc
{
    /// <summary>
    /// Code page 50220 is ISO-2022-JP, which wraps JIS X 0208 pairs in escape sequences.
    /// </summary>
    static readonly Encoding Jis = Encoding.GetEncoding(50220);

    /// <summary>A kanji field as the file holds it: ESC $ B, the JIS pairs padded with 全角空白, ESC ( J.</summary>
    public static string Kanji(string text, int chars)
    {
        // Drops the 3-byte escape at each end (hence Length - 6), keeps the ASCII pairs and pads
        // with "!!", the JIS pair for the full-width space. For example, "山田太郎" at 25 chars gives
        // 8 pair chars padded to 50, plus two 3-char escapes, for 56 chars.
        byte[] b = Jis.GetBytes(text);
        string pairs = Encoding.ASCII.GetString(b, 3, b.Length - 6);
        return "\x1b$B" + pairs.PadRight(chars * 2, '!') + "\x1b(J";
    }

    /// <summary>
    /// Overwrites in place, so a 500-char record stays 500 chars; pos + val.Length past the end
    /// makes Substring throw.
    /// </summary>
    public static string Put(string rec, int pos, string val) => rec.Substring(0, pos) + val + rec.Substring(pos + val.Length);

    /// <summary>Writes dir/TYPE_TEST.txt: the count line, two control lines (created on ctlDate), the records.</summary>
    public static string File(string dir, string type, string ctlDate, params string[] records)
    {
        string path = Path.Combine(dir, type + "_TEST.txt");
        // The record count is written as 9 digits, e.g. 3 records give "000000003", and ctlDate
        // becomes the control line's creation date.
        var lines = new[] { "1,0,0001" + records.Length.ToString("D9") + ",\"A\",\"" + type + "\",\"B\",\"12345\"", "2,0,12345 001" + ctlDate, "2,0,CONTROL" }
            .Concat(records.Select(r => { Assert.Equal(500, r.Length); return "2,0," + r; }));
        // Lines are joined with CRLF and end with a final CRLF; every record is asserted to be
        // exactly 500 chars first.
        System.IO.File.WriteAllText(path, string.Join("\r\n", lines) + "\r\n", Suite.Sjis);
        return path;
    }

    /// <summary>Runs scenario (Type.Method) in FormHost with args joined by '|'; returns what it returned.</summary>
    public static string[] Host(string scenario, params object[] args)
    {
        // Splits at the last '.', so the part before it must be a type name found in this test
        // assembly and the part after it the method.
        int i = scenario.LastIndexOf('.');
        return Suite.Host(typeof(Puc).Assembly.GetType(scenario.Substring(0, i)), scenario.Substring(i + 1), string.Join("|", args)).Split('|');
    }

    /// <summary>In FormHost: a timer that presses キャンセル on the progress dialog as soon as it shows.</summary>
    public static Timer CancelOn<T>() where T : Form
    {
        // Interval 1 makes the timer fire again and again; each tick clicks cmdCancel on every
        // open form of type T, so the dialog is cancelled as soon as it appears.
        var t = new Timer { Interval = 1 };
        t.Tick += (s, e) => { foreach (var f in Application.OpenForms.OfType<T>().ToArray()) ((Button)f.Controls["cmdCancel"]).PerformClick(); };
        t.Start();
        return t;
    }

    /// <summary>The report's lines, Shift_JIS.</summary>
    public static string[] Report(string path) => System.IO.File.ReadAllLines(path, Suite.Sjis);

    /// <summary>Runs scenario in FormHost with a result list of count lines; returns the report's H1 kinds and D1 notice codes in order.</summary>
    public static string[] ListPages(string scenario, int count)
    {
        string xcp = Path.Combine(Suite.TempDir(), "REPORT.xcp");
        Host(scenario, xcp, count);
        // Field 1 of an H1 line is the kind and of a D1 line the notice code, so page breaks show
        // up as the kind between codes.
        return Report(xcp).Where(l => l.StartsWith("\"H1\"") || l.StartsWith("\"D1\"")).Select(l => l.Split(',')[1].Trim('"')).ToArray();
    }

    /// <summary>Error codes of the PRR02 D1 lines (after the PRR02 XML_ID line).</summary>
    public static string[] ItemErrors(string[] report) =>
        report.SkipWhile(l => !l.StartsWith("XML_ID=\"PRR02\"")).Where(l => l.StartsWith("\"D1\"")).Select(l => l.Split(',')[7].Trim('"')).ToArray();
}

/// <summary>PUC71 (043): ReceiveCheck.DataCheck on 介護/国保/後期高齢 files, and PUC71ComUtil's rules.</summary>
public class PUC71Tests
{
    /// <summary>
    /// Date is the file's creation date and ShoriYM the processing date, five days later.
    /// </summary>
    const string Date = "20240515";
    const string ShoriYM = "20240520";
    /// <summary>
    /// Header fields add up to 500: 21 chars of common prefix, then 479 blanks.
    /// </summary>
    static readonly string Header = "1" + "12345" + "501" + "01" + "1" + "0" + Date + new string(' ', 479);
    /// <summary>
    /// Offsets used by the tests: 性別 at 46, the kana name at 47–71, the kanji name from 72 (pairs
    /// from 75), the kana address at 135–214 and the kanji address from 215 (pairs from 218). The
    /// record totals 500.
    /// </summary>
    static readonly string Detail = "2" + "12345" + "501" + "01" + " " + "0" + Date + "1234567890" + "1150" + "   " + "19500101" + "1"
        + "ﾔﾏﾀﾞ ﾀﾛｳ".PadRight(25) + Puc.Kanji("山田太郎", 25) + "0600001" + "ｻﾂﾎﾟﾛｼ".PadRight(80) + Puc.Kanji("札幌市", 80)
        + "01" + "00" + "0" + "20240401" + "00000010000" + new string('0', 22) + new string(' ', 73);
    /// <summary>
    /// The trailer's 9-digit field is the record count, here 1, followed by the amount and zero
    /// blocks.
    /// </summary>
    static readonly string Trailer = "3" + "12345" + "501" + "01" + " " + "0" + Date + "000000001" + "00000010000" + new string('0', 22) + new string(' ', 437);

    /// <summary>In FormHost: DataCheck(file, report, listCount, 30, ini, scheduleFlg, ShoriYM); "cancel" presses キャンセル.</summary>
    public static string Scenario()
    {
        // The arguments are file, report, listCount, ini, scheduleFlg and cancel flag; 30 and the
        // processing date are fixed here.
        string[] a = Environment.GetEnvironmentVariable("FORMHOST_ARG").Split('|');
        Timer t = a[5] == "cancel" ? Puc.CancelOn<PUCG71>() : null;
        var check = new ReceiveCheck();
        int ret = check.DataCheck(a[0], a[1], int.Parse(a[2]), 30, a[3], int.Parse(a[4]), DateTime.ParseExact(ShoriYM, "yyyyMMdd", CultureInfo.InvariantCulture));
        // Returns the return code, ErrorCd and the schedule window start and end that the tests
        // compare.
        return string.Join("|", ret, check.ErrorCd, check.SCheckStYMD, check.SCheckEdYMD);
    }

    static string[] Run(string file, out string[] report, int listCount = 1000, string ini = null, int scheduleFlg = 1, string cancel = "")
    {
        string xcp = Path.Combine(Path.GetDirectoryName(file), "REPORT.xcp");
        // Without an explicit ini, the program's own P_CheckSchedule.ini from the build output is
        // used.
        string[] r = Puc.Host("PUC71Tests.Scenario", file, xcp, listCount, ini ?? Path.Combine(Suite.Out, "P_CheckSchedule.ini"), scheduleFlg, cancel);
        // A null report means no report file was written, as after a cancel.
        report = System.IO.File.Exists(xcp) ? Puc.Report(xcp) : null;
        return r;
    }

    [Fact]
    public void CleanFileReturns0AndWritesTheResultList()
    {
        string[] r = Run(Puc.File(Suite.TempDir(), "Z12", Date, Header, Detail, Trailer), out string[] report);
        Assert.Equal("0", r[0]);
        // Compares every line after the closing </CapsuleXML> tag; the T2 line shows the
        // processing date 2024-05-20 in the Japanese era as 令和06年.
        Assert.Equal(new[] { "XML_ID=\"PRR01\" XML_File=\"PRR01.xml\"",
            "\"H1\",\"介護年次\",\"情報受付チェック処理　処理結果リスト\",\"1　頁\"",
            "\"H2\",\"12345\",\"1　電送\",\"001\",\"2024.05.15\",\"5\",\"5\",\"0\",\"0\"",
            "\"D1\",\"01\",\"3\",\"3\",\"0\",\"0\"",
            "\"T2\",\"\",\"\",\"\",\"\",\"\",\"\",\"\",\"\",\"\",\"\",\"\",\"\",\"令和06年5月20日\"", "E" },
            report.SkipWhile(l => l != "</CapsuleXML>").Skip(1));
    }

    [Fact]
    public void ItemErrorsReturnMinus1WithOneLinePerErrorUpToListCount()
    {
        // 性別 3 (421) and an '@' in the kana address (433); the kana name is clean, so it gives nothing
        string bad = Puc.Put(Puc.Put(Detail, 46, "3"), 140, "@");
        string file = Puc.File(Suite.TempDir(), "Z12", Date, Header, bad, Trailer);
        string[] r = Run(file, out string[] report);
        Assert.Equal("-1", r[0]);
        Assert.Equal(new[] { "421", "433" }, Puc.ItemErrors(report));
        // The D1 line shows 2 and 1 where the clean file gives 3 and 0.
        Assert.Contains("\"D1\",\"01\",\"3\",\"2\",\"0\",\"1\"", report);

        // listCount 1 caps the detail list at one error, and T2 then carries the notice that later
        // errors are not shown.
        Run(file, out report, listCount: 1);
        Assert.Equal(new[] { "421" }, Puc.ItemErrors(report));
        Assert.Contains("全体エラーが1件以上発生しているため、1件以降のエラー詳細は表示されておりません。", report.Single(l => l.StartsWith("\"T2\"")));
    }

    [Fact]
    public void ScheduleCreationDateAndSortErrors()
    {
        string dir = Suite.TempDir();
        string ini = Path.Combine(dir, "schedule.ini");
        // Code 01 gets two MMdd windows, Jan 1–10 and Feb 1–10; May 20 is in neither, so the
        // result is -3. The second window, prefixed with the processing year, is the one reported.
        System.IO.File.WriteAllText(ini, "[SCHEDULENO]\r\n01=0101-0110,0201-0210\r\n", Suite.Sjis);
        string[] r = Run(Puc.File(dir, "Z12", Date, Header, Detail, Trailer), out string[] report, ini: ini);
        Assert.Equal(new[] { "-3", "0", "20240201", "20240210" }, r);
        Assert.Contains(",\"607\",\"通知内容コードが国保連合会の受付期間外です。\",", report.Single(l => l.StartsWith("\"T2\"")));

        // A creation date in January, months before processing, gives -4 with code 612.
        r = Run(Puc.File(Suite.TempDir(), "Z12", "20240101", Header, Detail, Trailer), out report);
        Assert.Equal("-4", r[0]);
        Assert.Contains(",\"612\",", report.Single(l => l.StartsWith("\"T2\"")));

        // A trailer before the detail breaks the record sort order, code 602.
        r = Run(Puc.File(Suite.TempDir(), "Z12", Date, Header, Trailer, Detail), out report);
        Assert.Equal("-1", r[0]);
        Assert.Contains(",\"602\",\"ソート順が不正です。\",", report.Single(l => l.StartsWith("\"T2\"")));
    }

    /// <summary>In FormHost: MakeReportFileXCP(report, ...) with a result list of count notice codes.</summary>
    public static string ListScenario()
    {
        string[] a = Environment.GetEnvironmentVariable("FORMHOST_ARG").Split('|');
        // Makes count result lines with notice codes "01" up to count, two digits each.
        var list = new ArrayList(Enumerable.Range(1, int.Parse(a[1])).Select(n => new PUC71Com.getListData { TsuchiNaiyou = n.ToString("D2") }).ToArray());
        var ctl = new PUC71Com.getControlData { FileNameType = "Z12", MunicipalityCD = "12345", MediaNo = "001", CreateDate = Date };
        var hd = new PUC71Com.getHeaderData { MediaCD = "1", ErrCode = "", ErrCodeTsu = "", ErrCodeTsu2 = "" };
        return new PUC71MakeReport().MakeReportFileXCP(a[0], ctl, hd, list, Shori, new Hashtable { { "1", "電送" } }, "", new PUC71Com.fileDbData { err100 = "" }).ToString();
    }

    [Fact]
    public void ResultListStartsAPageEveryEightLines()
    {
        // Each page holds 8 lines, and every new page starts with an H1 line carrying the kind.
        Assert.Equal(new[] { "介護年次", "01", "02", "03", "04", "05", "06", "07", "08", "介護年次", "09", "10", "11", "12", "13", "14", "15", "16", "介護年次", "17" },
            Puc.ListPages("PUC71Tests.ListScenario", 17));
    }

    [Fact]
    public void CancelReturnsMinus8WithoutAReport()
    {
        string[] r = Run(Puc.File(Suite.TempDir(), "Z12", Date, Header, Detail, Trailer), out string[] report, cancel: "cancel");
        // Cancelling the progress dialog returns -8 and writes no report.
        Assert.Equal("-8", r[0]);
        Assert.Null(report);
    }

    static readonly DateTime Shori = new DateTime(2024, 5, 20);

    [Fact]
    public void CodeRules()
    {
        Assert.Equal(0, PUC71ComUtil.TsuchicdCheck("Z12", "01"));
        Assert.Equal(-1, PUC71ComUtil.TsuchicdCheck("Z12", "31"));
        Assert.Equal(0, PUC71ComUtil.TsuchicdCheck("Z2A", "81"));
        Assert.Equal(-1, PUC71ComUtil.TsuchicdCheck("Z2A", "71"));
        // Z3A with code 31 is refused before 2008-04-01 and accepted from that day.
        Assert.Equal(-1, PUC71ComUtil.TsuchicdCheck2("Z3A", "31", new DateTime(2008, 3, 31)));
        Assert.Equal(0, PUC71ComUtil.TsuchicdCheck2("Z3A", "31", new DateTime(2008, 4, 1)));
        // 制度 code 2 is refused in March 2008 and accepted at the 2024 processing date; code 3 is
        // refused.
        Assert.Equal(-1, PUC71ComUtil.SeidocdCheck("2", new DateTime(2008, 3, 1)));
        Assert.Equal(0, PUC71ComUtil.SeidocdCheck("2", Shori));
        Assert.Equal(-1, PUC71ComUtil.SeidocdCheck("3", Shori));
        Assert.Equal(-1, PUC71ComUtil.MediacdCheck("3"));
        Assert.Equal(-1, PUC71ComUtil.SeibetsuCheck("0"));
        Assert.Equal(-1, PUC71ComUtil.PostNOCheck("060-001"));
        Assert.Equal(-1, PUC71ComUtil.KakusyuKubunCheck("01", "00"));
        Assert.Equal(0, PUC71ComUtil.KakusyuKubunCheck("31", "70"));
        Assert.Equal(-1, PUC71ComUtil.KakusyuKubunGetsujiCheck("31", "70"));
        Assert.Equal(0, PUC71ComUtil.KakusyuKubunGetsujiCheck("81", "70"));
        Assert.Equal(0, PUC71ComUtil.KokiIkanCDCheck("Z2A", "1", "1", "31"));
        Assert.Equal(-1, PUC71ComUtil.KokiIkanCDCheck("Z1A", "1", "0", "31"));
        // Differing strings fail unless the second one is all blanks.
        Assert.Equal(-1, PUC71ComUtil.EqualStringCheck2("12346", "12345"));
        Assert.Equal(0, PUC71ComUtil.EqualStringCheck2("12346", "     "));
    }

    [Fact]
    public void DateRules()
    {
        // February 29 is valid only in a leap year.
        Assert.Equal(-1, PUC71ComUtil.IsDateCheck("20230229"));
        Assert.Equal(0, PUC71ComUtil.IsDateCheck("20240229"));
        Assert.Equal(-1, PUC71ComUtil.MiraiDateCheck("20240521", Shori));
        Assert.Equal(-1, PUC71ComUtil.ThisYearCheck("01", "202312", Shori));
        // BirthDateCheck uses the system clock, so tomorrow is always a future date.
        Assert.Equal(-1, PUC71ComUtil.BirthDateCheck(DateTime.Today.AddDays(1).ToString("yyyyMMdd")));
        Assert.Equal(-1, PUC71ComUtil.kakujyuCheck("01", "20231231", Shori));
        // For code 31, exactly one year before the processing date passes and one day earlier
        // fails.
        Assert.Equal(0, PUC71ComUtil.kakujyuCheck("31", "20230520", Shori));
        Assert.Equal(-1, PUC71ComUtil.kakujyuCheck("31", "20230519", Shori));
        Assert.Equal(-1, PUC71FileCheck.CreateDateCheck("416", "20240401", "31501", Shori));
        Assert.Equal(0, PUC71FileCheck.CreateDateCheck("416", "20240201", "31501", Shori));
    }

    [Fact]
    public void AmountRules()
    {
        // A trailing space makes the value non-numeric.
        Assert.Equal(-1, PUC71ComUtil.numCheck("0000001000 "));
        Assert.Equal(-1, PUC71ComUtil.Kingaku1Check("00000000000", "31", "01"));
        Assert.Equal(-1, PUC71ComUtil.Kingaku1Check("00000000001", "41", "00"));
        Assert.Equal(0, PUC71ComUtil.Kingaku1Check("00000000000", "31", ""));
        Assert.Equal(-1, PUC71ComUtil.Kingaku2Check("00000000001", "31", "01", Shori));
        Assert.Equal(0, PUC71ComUtil.Kingaku2Check("00000000001", "01", "01", Shori));
        // A non-zero amount returns -1.
        Assert.Equal(-1, PUC71ComUtil.AllZeroCheck("00000000010"));
    }

    [Fact]
    public void CharacterRules()
    {
        char[] words = Detail.ToCharArray();
        // The unchanged detail must pass all four flag combinations; their results add up to 0.
        Assert.Equal(0, PUC71ComUtil.BadStringCheck(words, 0, 0) + PUC71ComUtil.BadStringCheck(words, 0, 1) + PUC71ComUtil.BadStringCheck(words, 1, 0) + PUC71ComUtil.BadStringCheck(words, 1, 1));
        // '*' at offset 60 lies in the kana name; it fails with flags (0, 0) but passes with (0,
        // 1), so the second flag changes what is rejected.
        Assert.Equal(-1, PUC71ComUtil.BadStringCheck(Puc.Put(Detail, 60, "*").ToCharArray(), 0, 0));
        Assert.Equal(0, PUC71ComUtil.BadStringCheck(Puc.Put(Detail, 60, "*").ToCharArray(), 0, 1));
        Assert.Equal(-1, PUC71ComUtil.BadStringCheck(Puc.Put(Detail, 77, ")!").ToCharArray(), 1, 0));   // 9区: 外字
        // Offset 300 is a pair boundary in the kanji address (300 − 218 = 82, even).
        Assert.Equal(-1, PUC71ComUtil.BadStringCheck(Puc.Put(Detail, 300, "u!").ToCharArray(), 1, 1));  // 85区
        Assert.Equal(-1, PUC71ComUtil.SyomonjiCheck("ｻｯﾎﾟﾛ", "501"));
        Assert.Equal(-1, PUC71ComUtil.SyomonjiCheck("A12345b", "999"));
        Assert.Equal(-1, PUC71ComUtil.HankakuStringCheck("ﾔﾏﾀﾞ　ﾀﾛｳ"));
        Assert.Equal(-1, PUC71ComUtil.HankakuSpaceDoubleCheck("ﾔﾏﾀﾞ  ﾀﾛｳ"));
        Assert.Equal(-1, PUC71ComUtil.HankakuAllSpaceCheck("   x"));
    }

    [Fact]
    public void PensionNumberRules()
    {
        // A blank pension number fails with 684, a filled one passes with 687, and the same number
        // fails with 501.
        Assert.Equal(-1, PUC71ComUtil.NenkinNOCheck("31", new string(' ', 15), "684", Shori));
        Assert.Equal(0, PUC71ComUtil.NenkinNOCheck("31", "123456789012345", "687", Shori));
        Assert.Equal(-1, PUC71ComUtil.NenkinNOCheck("31", "123456789012345", "501", Shori));
    }
}
