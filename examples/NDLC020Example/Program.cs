/*
 * Runs the archive library's calls in the order a host program would: pack the folder into
 * sample.lzh, list its entries and extract them, then the same three steps for sample.zip. It
 * prints each return code, with the OutPut text after each pack and extract. One NDLC020 instance
 * serves all six calls. One count variable is filled by each search call and bounds the listing
 * loop after it. The exit code is 2 for a wrong argument count; otherwise it is 0 or 1, decided by
 * the last ExtractAllZip return code alone.
 */
using System;
using System.IO;
using CALNONOR;

// 例: ./run.sh NDLC020Example フォルダ 出力先
// ホストプログラムと同じ呼び出しで フォルダ を 出力先\sample.lzh と 出力先\sample.zip に圧縮し、
// 中身を一覧して 出力先\lzh\ と 出力先\zip\ に展開する (作業フォルダは 出力先\work)。戻り値と OutPut を表示する。
internal static class NDLC020Example
{
    private static int Main(string[] args)
    {
        if (args.Length != 2)
        {
            Console.WriteLine("usage: NDLC020Example FOLDER OUTDIR");
            return 2;
        }
        // The work folder is created first because every pack and extract call gets it as its
        // working-folder argument; CreateDirectory returns without error when the folder already
        // exists.
        string work = Path.Combine(args[1], "work");
        Directory.CreateDirectory(work);
        var lib = new NDLC020();
        short count = 0;
        int rc = lib.ArchivePackFolder(args[0], Path.Combine(args[1], "sample.lzh"), work, 0, 1);
        Console.WriteLine("ArchivePackFolder: {0} [{1}]", rc, lib.OutPut);
        rc = lib.SearchArcFile(Path.Combine(args[1], "sample.lzh"), ref count);
        Console.WriteLine("SearchArcFile: {0} count={1}", rc, count);
        // Indexes run from 0 to count-1 as the search left them, so a count of 0 prints no entry
        // lines.
        for (short i = 0; i < count; i++)
            Console.WriteLine("  {0}{1} {2} {3} {4} {5} {6} {7} {8}", lib.get_FilePath(i), lib[i], lib.get_FileOriginal(i), lib.get_FilePacked(i),
                lib.get_FileRatio(i), lib.get_FileDate(i), lib.get_FileTime(i), lib.get_FileType(i), lib.get_FileCRC(i));
        rc = lib.ExtractAll(Path.Combine(args[1], "sample.lzh"), Path.Combine(args[1], "lzh"), work, 0, 1);
        Console.WriteLine("ExtractAll: {0} [{1}]", rc, lib.OutPut);
        rc = lib.ArchivePackFolderZip(args[0], Path.Combine(args[1], "sample.zip"), work, 1);
        Console.WriteLine("ArchivePackFolderZip: {0} [{1}]", rc, lib.OutPut);
        // count goes in by ref again, so the zip search overwrites the lzh count before the second
        // loop reads it.
        rc = lib.SearchArcFileZip(Path.Combine(args[1], "sample.zip"), ref count);
        Console.WriteLine("SearchArcFileZip: {0} count={1}", rc, count);
        for (short i = 0; i < count; i++)
            Console.WriteLine("  {0}{1}", lib.get_FilePath(i), lib[i]);
        rc = lib.ExtractAllZip(Path.Combine(args[1], "sample.zip"), Path.Combine(args[1], "zip"), work, 1);
        Console.WriteLine("ExtractAllZip: {0} [{1}]", rc, lib.OutPut);
        return rc == 0 ? 0 : 1;
    }
}
