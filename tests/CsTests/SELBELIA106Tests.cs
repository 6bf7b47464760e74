/*
 * Checks that SELBELIA106 writes fourteen N1030 rows under two different texts, writes them again
 * after they are blanked, and exits 1 with an IM002 err file when no DSN exists.
 */
using System.Linq;
using Xunit;

/// <summary>SELBELIA106 (037): N1030_DATASBTTBL rows 324 and FC5-FOA.</summary>
public class SELBELIA106Tests
{
    /// <summary>
    /// Row 324 has its own text and comes first, since digits sort before letters, and the thirteen
    /// F keys follow it in binary order.
    /// </summary>
    static readonly string[] Rows = new[] { "324|0|2018-10-22 00:00:00|介護給付費通知の総合事業対応" }.Concat(new[] { "FC5", "FC6", "FC7", "FCI", "FCJ", "FCK", "FCL", "FCM", "FCN", "FCO", "FMA", "FNA", "FOA" }.Select(k => k + "|0|2018-10-22 00:00:00|障害者総合支援の審査基準の見直し対応")).ToArray();

    [Fact]
    public void WritesItsN1030Rows() => Assert.Equal(Rows, SetupBatch.Run("SELBELIA106", "N_DensoDB", "SELBELIA106.err", SetupBatch.N1030));

    [Fact]
    public void SecondRunUpdatesTheSameRows() => Assert.Equal(Rows, SetupBatch.RunAgain("SELBELIA106", "N_DensoDB", "SELBELIA106.err", SetupBatch.SpoilN1030, SetupBatch.N1030));

    [Fact]
    public void MissingDsnWritesTheErrFileAndExits1()
    {
        Assert.Contains("[IM002]", SetupBatch.RunWithoutDsn("SELBELIA106", "SELBELIA106.err", out int rc));
        Assert.Equal(1, rc);
    }
}
