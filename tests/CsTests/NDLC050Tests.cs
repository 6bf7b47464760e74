/*
 * Checks NDLC050's AES pair, EncryptProcAES and DecryptProcAES, with the same bool, message and
 * code contract as NDLC040. It covers a byte-exact round trip, code "2" with no output on a wrong
 * password, and "-1" for a missing input.
 */
using System.IO;
using Xunit;
using Zalvonor;

public class NDLC050Tests
{
    [Fact]
    public void EncryptThenDecryptGivesTheOriginalBytes()
    {
        var d = Suite.TempDir();
        var org = Path.Combine(d, "org.dat");
        var data = new byte[1000];
        // 1000 bytes of a wrapping pattern, so the data spans many cipher blocks and is not all
        // one value.
        for (int i = 0; i < data.Length; i++) data[i] = (byte)(i * 7);
        File.WriteAllBytes(org, data);
        string msg = "", code = "";
        Assert.True(NDLC050.EncryptProcAES(org, Path.Combine(d, "cry.dat"), "pass", ref msg, ref code));
        // Only inequality is checked here; no output length is pinned.
        Assert.NotEqual(data, File.ReadAllBytes(Path.Combine(d, "cry.dat")));
        Assert.True(NDLC050.DecryptProcAES(Path.Combine(d, "cry.dat"), Path.Combine(d, "back.dat"), "pass", ref msg, ref code));
        Assert.Equal(data, File.ReadAllBytes(Path.Combine(d, "back.dat")));
    }

    [Fact]
    public void WrongPasswordReportsCode2AndLeavesNoOutput()
    {
        var d = Suite.TempDir();
        File.WriteAllText(Path.Combine(d, "org.dat"), "secret text");
        string msg = "", code = "";
        NDLC050.EncryptProcAES(Path.Combine(d, "org.dat"), Path.Combine(d, "cry.dat"), "right", ref msg, ref code);
        Assert.False(NDLC050.DecryptProcAES(Path.Combine(d, "cry.dat"), Path.Combine(d, "back.dat"), "wrong", ref msg, ref code));
        Assert.Equal("2", code);
        // A failed decryption writes nothing at the target path.
        Assert.False(File.Exists(Path.Combine(d, "back.dat")));
    }

    [Fact]
    public void MissingInputReportsMinus1()
    {
        var d = Suite.TempDir();
        string msg = "", code = "";
        Assert.False(NDLC050.EncryptProcAES(Path.Combine(d, "none.dat"), Path.Combine(d, "cry.dat"), "pass", ref msg, ref code));
        // "-1" means the input file was not found.
        Assert.Equal("-1", code);
    }
}
