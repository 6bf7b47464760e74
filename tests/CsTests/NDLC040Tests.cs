/*
 * Round-trips files through NDLC040's static EncryptProc and DecryptProc, which return a bool and
 * report a message and a code through ref strings. The tests pin the output as exactly 20 bytes
 * longer than the input. A wrong password gives code "2" and leaves no output file. An empty
 * password gives "1", and a missing input file gives "-1".
 */
using System.IO;
using Xunit;
using Zalvonor;

public class NDLC040Tests
{
    [Theory]
    [InlineData(0)]
    [InlineData(100)]
    [InlineData(700)]
    public void EncryptThenDecryptGivesTheOriginalBytes(int size)
    {
        var d = Suite.TempDir();
        var data = new byte[size];
        // The byte pattern wraps at 256; for example, i = 37 gives 260, stored as 4.
        for (int i = 0; i < data.Length; i++) data[i] = (byte)(i * 7 + 1);
        File.WriteAllBytes(Path.Combine(d, "org.dat"), data);
        string msg = "", code = "";
        // msg is passed as the assertion message so that a failure shows the reported reason.
        Assert.True(NDLC040.EncryptProc(Path.Combine(d, "org.dat"), Path.Combine(d, "cry.dat"), "pass", ref msg, ref code), msg);
        var cry = File.ReadAllBytes(Path.Combine(d, "cry.dat"));
        // The overhead is a fixed 20 bytes whatever the input size: 0 becomes 20 and 700 becomes
        // 720.
        Assert.Equal(size + 20, cry.Length);
        // The first size bytes must differ from the plaintext; this is skipped for size 0, where
        // both would be empty.
        if (size > 0) Assert.NotEqual(data, System.Linq.Enumerable.ToArray(System.Linq.Enumerable.Take(cry, size)));
        Assert.True(NDLC040.DecryptProc(Path.Combine(d, "cry.dat"), Path.Combine(d, "back.dat"), "pass", ref msg, ref code), msg);
        Assert.Equal(data, File.ReadAllBytes(Path.Combine(d, "back.dat")));
    }

    [Fact]
    public void WrongPasswordReportsCode2AndLeavesNoOutput()
    {
        var d = Suite.TempDir();
        File.WriteAllText(Path.Combine(d, "org.dat"), "secret text");
        string msg = "", code = "";
        NDLC040.EncryptProc(Path.Combine(d, "org.dat"), Path.Combine(d, "cry.dat"), "right", ref msg, ref code);
        // The decryption must be refused, not produce wrong bytes.
        Assert.False(NDLC040.DecryptProc(Path.Combine(d, "cry.dat"), Path.Combine(d, "back.dat"), "wrong", ref msg, ref code));
        Assert.Equal("2", code);
        // The refusal also leaves no partial output file.
        Assert.False(File.Exists(Path.Combine(d, "back.dat")));
    }

    [Fact]
    public void EmptyPasswordReports1AndMissingFileMinus1()
    {
        var d = Suite.TempDir();
        File.WriteAllText(Path.Combine(d, "org.dat"), "text");
        string msg = "", code = "";
        Assert.False(NDLC040.EncryptProc(Path.Combine(d, "org.dat"), Path.Combine(d, "cry.dat"), "", ref msg, ref code));
        Assert.Equal("1", code);
        // An empty password is reported as "1" even when the input is not an encrypted file.
        Assert.False(NDLC040.DecryptProc(Path.Combine(d, "org.dat"), Path.Combine(d, "back.dat"), "", ref msg, ref code));
        Assert.Equal("1", code);
        // A missing input gives "-1" with a valid password, in both directions.
        Assert.False(NDLC040.EncryptProc(Path.Combine(d, "none.dat"), Path.Combine(d, "cry.dat"), "pass", ref msg, ref code));
        Assert.Equal("-1", code);
        Assert.False(NDLC040.DecryptProc(Path.Combine(d, "none.dat"), Path.Combine(d, "back.dat"), "pass", ref msg, ref code));
        Assert.Equal("-1", code);
    }
}
