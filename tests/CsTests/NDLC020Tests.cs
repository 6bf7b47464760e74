/*
 * Drives NDLC020's LZH and ZIP methods end to end, one fresh temp folder per test. Each test
 * builds a source tree with Prepare, packs it, and lists it back through SearchArcFile or
 * SearchArcFileZip. That call sets count, and the tests then read entries through the indexed
 * getters (get_FilePath, the indexer, get_FileOriginal and the rest). Then it extracts the archive
 * and compares files. Every call returns 0 on success or -1 on refusal, with the reason left in
 * OutPut. The tests also check that the work folder is left empty and that an archive survives
 * extraction when the work folder is its own folder.
 */
using System;
using System.IO;
using System.Linq;
using System.Text;
using CALNONOR;
using Xunit;

/// <summary>
/// NDLC020 (024): LZH (UnLHA32.DLL stand-in) and ZIP archives through its public methods, as the host program calls them.
/// </summary>
public class NDLC020Tests
{
    /// <summary>
    /// A non-ASCII entry name, so that name encoding is exercised in both archive formats.
    /// </summary>
    private const string Jp = "日本語.txt";

    /// <summary>A folder "src" with 日本語.txt (1500 bytes) and sub\b.txt, and an empty work folder.</summary>
    private static string Prepare(out string src, out string work)
    {
        // The returned root holds src, work, every archive and every extraction target, so tests
        // never touch shared folders.
        var d = Suite.TempDir();
        src = Path.Combine(d, "src");
        work = Path.Combine(d, "work");
        Directory.CreateDirectory(Path.Combine(src, "sub"));
        Directory.CreateDirectory(work);
        // 500 'あ' at 3 UTF-8 bytes each give the 1500 bytes that get_FileOriginal shows as
        // "1,500". The repetition compresses well, which is why the packed size is expected under
        // 100.
        File.WriteAllBytes(Path.Combine(src, Jp), Encoding.UTF8.GetBytes(new string('あ', 500)));
        // A fixed write time, so the listing's date and time getters have known values: "23/04/05"
        // and "06:07:08".
        File.SetLastWriteTime(Path.Combine(src, Jp), new DateTime(2023, 4, 5, 6, 7, 8));
        File.WriteAllText(Path.Combine(src, "sub", "b.txt"), "bbb");
        return d;
    }

    /// <summary>
    /// Joins each entry's folder path with its name and sorts ordinally, so archive order does not
    /// matter. For example, "\日本語.txt" sorts before "sub\b.txt" because '\' (0x5C) is below 's'
    /// (0x73).
    /// </summary>
    private static string[] List(NDLC020 lib, short count) =>
        Enumerable.Range(0, count).Select(i => lib.get_FilePath((short)i) + lib[(short)i]).OrderBy(s => s, StringComparer.Ordinal).ToArray();

    [Fact]
    public void LzhOfOneFileListsItAndGivesItBack()
    {
        var d = Prepare(out var src, out var work);
        var lib = new NDLC020();
        Assert.Equal(0, lib.ArchivePackFiles(Path.Combine(src, Jp), Path.Combine(d, "one.lzh"), work, 0, 0));
        // Packing must not leave anything behind in the work folder.
        Assert.Empty(Directory.GetFileSystemEntries(work));
        short count = 0;
        Assert.Equal(0, lib.SearchArcFile(Path.Combine(d, "one.lzh"), ref count));
        Assert.Equal(1, count);
        // A single packed file has a folder path of just a backslash, so the joined listing is
        // "\日本語.txt".
        Assert.Equal(new[] { @"\" + Jp }, List(lib, count));
        // The original size comes with a thousands separator, while the packed size is a plain
        // integer that int.Parse accepts.
        Assert.Equal("1,500", lib.get_FileOriginal(0));
        Assert.True(int.Parse(lib.get_FilePacked(0)) < 100);
        Assert.EndsWith("%", lib.get_FileRatio(0));
        // The date uses a two-digit year, yy/MM/dd, and the time is HH:mm:ss with seconds kept.
        Assert.Equal("23/04/05", lib.get_FileDate(0));
        Assert.Equal("06:07:08", lib.get_FileTime(0));
        Assert.Equal("-lh5-", lib.get_FileType(0));
        // The CRC is shown as exactly four uppercase hex digits.
        Assert.Matches("^[0-9A-F]{4}$", lib.get_FileCRC(0));
        // ExtractFiles puts the file directly under the target folder, with the same bytes.
        Assert.Equal(0, lib.ExtractFiles(Path.Combine(d, "one.lzh"), Path.Combine(d, "out"), work, 0, 0));
        Assert.Equal(File.ReadAllBytes(Path.Combine(src, Jp)), File.ReadAllBytes(Path.Combine(d, "out", Jp)));
        // 作業フォルダが書庫のフォルダでも、書庫はそのまま残る
        Assert.Equal(0, lib.ExtractAll(Path.Combine(d, "one.lzh"), Path.Combine(d, "out2"), d, 0, 0));
        // Searching again proves the archive is still there and still readable after extracting
        // with its own folder as the work folder.
        Assert.Equal(0, lib.SearchArcFile(Path.Combine(d, "one.lzh"), ref count));
        Assert.Equal(1, count);
    }

    [Fact]
    public void LzhOfAFolderKeepsItsFoldersAndExtractFilesFlattensThem()
    {
        var d = Prepare(out var src, out var work);
        var lib = new NDLC020();
        // The source is given with a trailing backslash and the archive without an extension; the
        // later search opens dir.lzh, so ".lzh" is added.
        Assert.Equal(0, lib.ArchivePackFolder(src + @"\", Path.Combine(d, "dir"), work, 0, 0));
        short count = 0;
        Assert.Equal(0, lib.SearchArcFile(Path.Combine(d, "dir.lzh"), ref count));
        // LZH folder entries keep the packed folder's own name as a prefix, "src\".
        Assert.Equal(new[] { @"src\sub\b.txt", @"src\" + Jp }, List(lib, count));
        // Packing a folder leaves the source tree in place.
        Assert.True(Directory.Exists(Path.Combine(src, "sub")));
        Assert.Empty(Directory.GetFileSystemEntries(work));
        // ExtractAll recreates the stored folders, including src itself, under the target.
        Assert.Equal(0, lib.ExtractAll(Path.Combine(d, "dir.lzh"), Path.Combine(d, "all"), work, 0, 0));
        Assert.Equal("bbb", File.ReadAllText(Path.Combine(d, "all", "src", "sub", "b.txt")));
        Assert.True(File.Exists(Path.Combine(d, "all", "src", Jp)));
        // ExtractFiles drops every stored folder, so both files land side by side.
        Assert.Equal(0, lib.ExtractFiles(Path.Combine(d, "dir.lzh"), Path.Combine(d, "flat"), work, 0, 0));
        Assert.Equal(new[] { "b.txt", Jp }, Directory.GetFiles(Path.Combine(d, "flat")).Select(Path.GetFileName).OrderBy(s => s));
    }

    [Fact]
    public void ZipKeepsShiftJisNamesAndFoldersOrFlattensThem()
    {
        var d = Prepare(out var src, out var work);
        var lib = new NDLC020();
        // Unlike the LZH call, the ZIP call takes the full archive name with ".zip" and has one
        // argument fewer.
        Assert.Equal(0, lib.ArchivePackFolderZip(src, Path.Combine(d, "dir.zip"), work, 0));
        // Code page 28591 maps each byte to one char, so the raw archive can be searched for an
        // exact byte sequence.
        Assert.Contains("\u0093\u00fa\u0096\u007b", Encoding.GetEncoding(28591).GetString(File.ReadAllBytes(Path.Combine(d, "dir.zip"))));
        short count = 0;
        Assert.Equal(0, lib.SearchArcFileZip(Path.Combine(d, "dir.zip"), ref count));
        // ZIP entries are relative to the packed folder, with no "src\" prefix; top-level files
        // get a lone backslash as their path.
        Assert.Equal(new[] { @"\" + Jp, @"sub\b.txt" }, List(lib, count));
        Assert.Equal(0, lib.ExtractAllZip(Path.Combine(d, "dir.zip"), Path.Combine(d, "all"), work, 0));
        // ExtractAllZip keeps the "sub" folder.
        Assert.Equal("bbb", File.ReadAllText(Path.Combine(d, "all", "sub", "b.txt")));
        // ExtractFileZip flattens, as ExtractFiles does for LZH.
        Assert.Equal(0, lib.ExtractFileZip(Path.Combine(d, "dir.zip"), Path.Combine(d, "flat"), work, 0));
        Assert.Equal(new[] { "b.txt", Jp }, Directory.GetFiles(Path.Combine(d, "flat")).Select(Path.GetFileName).OrderBy(s => s));
        // 作業フォルダが書庫のフォルダでも、書庫はそのまま残る
        Assert.Equal(0, lib.ExtractFileZip(Path.Combine(d, "dir.zip"), Path.Combine(d, "flat2"), d, 0));
        // A 0 here shows the archive still opens after extracting with its own folder as the work
        // folder.
        Assert.Equal(0, lib.SearchArcFileZip(Path.Combine(d, "dir.zip"), ref count));
        // A single file packed to ZIP loses its folder, so the entry lists as "\b.txt".
        Assert.Equal(0, lib.ArchivePackFilesZip(Path.Combine(src, "sub", "b.txt"), Path.Combine(d, "one.zip"), work, 0));
        Assert.Equal(0, lib.SearchArcFileZip(Path.Combine(d, "one.zip"), ref count));
        Assert.Equal(new[] { @"\b.txt" }, List(lib, count));
        Assert.Empty(Directory.GetFileSystemEntries(work));
    }

    [Fact]
    public void RefusalsReturnMinus1WithTheirMessage()
    {
        var d = Prepare(out var src, out var work);
        var lib = new NDLC020();
        // One-byte files with archive names trigger both the "already exists" refusal and the "not
        // an archive" refusal.
        File.WriteAllText(Path.Combine(d, "old.lzh"), "x");
        File.WriteAllText(Path.Combine(d, "old.zip"), "x");
        // Packing refuses to overwrite an existing archive and reports it in OutPut.
        Assert.Equal(-1, lib.ArchivePackFiles(Path.Combine(src, Jp), Path.Combine(d, "old.lzh"), work, 0, 0));
        Assert.Equal("指定された圧縮先に同名のLZHファイルが存在します。圧縮処理を中断します。", lib.OutPut);
        Assert.Equal(-1, lib.ArchivePackFolderZip(src, Path.Combine(d, "old.zip"), work, 0));
        Assert.Equal("指定された圧縮先に同名のZIPファイルが存在します。圧縮処理を中断します。", lib.OutPut);
        // A missing source file is refused before any archive is written.
        Assert.Equal(-1, lib.ArchivePackFiles(Path.Combine(src, "none.txt"), Path.Combine(d, "new.lzh"), work, 0, 0));
        Assert.Equal("指定されたファイルが存在しません。圧縮処理を中断します。", lib.OutPut);
        Assert.Equal(-1, lib.ArchivePackFolder(Path.Combine(d, "none"), Path.Combine(d, "new.lzh"), work, 0, 0));
        Assert.Equal("指定されたフォルダが存在しません。圧縮処理を中断します。", lib.OutPut);
        short count = 0;
        Assert.Equal(-1, lib.SearchArcFile(Path.Combine(d, "old.lzh"), ref count));
        // The message quotes the path, then a carriage return, then half-width katakana text.
        Assert.Equal("'" + Path.Combine(d, "old.lzh") + "'\rは、圧縮ﾌｧｲﾙではありません。", lib.OutPut);
        Assert.Equal(-1, lib.ExtractAllZip(Path.Combine(d, "none.zip"), d, work, 0));
        Assert.Equal("指定された圧縮ファイルが存在しません。処理を中断します。", lib.OutPut);
        // 展開先に同じ名前があれば、上書きの指定 (1) が無い限り展開しない
        Assert.Equal(0, lib.ArchivePackFiles(Path.Combine(src, "sub", "b.txt"), Path.Combine(d, "b.lzh"), work, 0, 0));
        // The last argument 0 leaves an existing b.txt in the target alone and fails the call.
        Assert.Equal(-1, lib.ExtractFiles(Path.Combine(d, "b.lzh"), Path.Combine(src, "sub"), work, 0, 0));
        Assert.Equal("ﾌｧｲﾙが展開先に既に存在しています。", lib.OutPut);
        // Changing the contents first makes the overwrite with flag 1 observable.
        File.WriteAllText(Path.Combine(src, "sub", "b.txt"), "changed");
        Assert.Equal(0, lib.ExtractFiles(Path.Combine(d, "b.lzh"), Path.Combine(src, "sub"), work, 0, 1));
        // The archived "bbb" replaced "changed", so the overwrite really happened.
        Assert.Equal("bbb", File.ReadAllText(Path.Combine(src, "sub", "b.txt")));
    }
}
