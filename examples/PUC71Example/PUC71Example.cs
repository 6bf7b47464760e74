/*
 * Reads two required file paths and up to five optional positional settings, then makes one
 * PUC71.ReceiveCheck.DataCheck call. It prints the return value together with the checker's error
 * and schedule-period properties. The exit code is 0 only when DataCheck returns 0.
 */
using System;
using System.Globalization;
using System.IO;

// 例: ./run.sh PUC71Example データファイル 帳票ファイル.xcp [エラーリスト出力件数 判定日数 受付期間INI スケジュールチェック 処理日yyyyMMdd]
// ホストプログラムと同じく ReceiveCheck.DataCheck を呼び、戻り値と ErrorCd, ErrorMSG, SCheckStYMD, SCheckEdYMD を表示する。
// 省略時は 1000件、30日、out/P_CheckSchedule.ini、1(チェックする)、今日。
internal static class PUC71Example
{
    [STAThread]
    private static int Main(string[] args)
    {
        if (args.Length < 2)
        {
            Console.WriteLine("usage: PUC71Example FILE REPORT.xcp [LISTCOUNT HANTEIDATE INIFILE SCHEDULEFLG YYYYMMDD]");
            return 2;
        }
        // The optional arguments are positional, so giving the date means giving all five of them;
        // bad number or date text makes int.Parse or ParseExact throw instead of falling back to
        // the default.
        int listCount = args.Length > 2 ? int.Parse(args[2]) : 1000;
        int hanteiDate = args.Length > 3 ? int.Parse(args[3]) : 30;
        // The default INI path is resolved beside the running assembly, not against the current
        // folder.
        string iniFile = args.Length > 4 ? args[4] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "P_CheckSchedule.ini");
        int scheduleFlg = args.Length > 5 ? int.Parse(args[5]) : 1;
        DateTime shoriYM = args.Length > 6 ? DateTime.ParseExact(args[6], "yyyyMMdd", CultureInfo.InvariantCulture) : DateTime.Today;

        PUC71.ReceiveCheck check = new PUC71.ReceiveCheck();
        // The data and report paths are made absolute against the current folder, but the INI path
        // is passed exactly as given.
        int ret = check.DataCheck(Path.GetFullPath(args[0]), Path.GetFullPath(args[1]), listCount, hanteiDate, iniFile, scheduleFlg, shoriYM);
        Console.WriteLine("DataCheck: {0} ErrorCd={1} ErrorMSG=[{2}] SCheckStYMD=[{3}] SCheckEdYMD=[{4}]", ret, check.ErrorCd, check.ErrorMSG, check.SCheckStYMD, check.SCheckEdYMD);
        return ret == 0 ? 0 : 1;
    }
}
