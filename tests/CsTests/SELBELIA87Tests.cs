/*
 * Checks that SELBELIA87 writes seven N1030 rows into a fresh N_DensoDB, writes them again after
 * they are blanked, and exits 1 with an IM002 err file when no DSN exists.
 */
using System.Linq;
using Xunit;

/// <summary>SELBELIA87 (041): N1030_DATASBTTBL rows 335-398.</summary>
public class SELBELIA87Tests
{
    /// <summary>
    /// Each key gets print flag 0 and the same date and text; for example, "335" becomes
    /// "335|0|2016-08-29 00:00:00|" followed by the text.
    /// </summary>
    static readonly string[] Rows = new[] { "335", "342", "354", "355", "362", "397", "398" }.Select(k => k + "|0|2016-08-29 00:00:00|高額介護サービス費の総合事業対応").ToArray();

    [Fact]
    public void WritesItsN1030Rows() => Assert.Equal(Rows, SetupBatch.Run("SELBELIA87", "N_DensoDB", "SELBELIA87.err", SetupBatch.N1030));

    [Fact]
    public void SecondRunUpdatesTheSameRows() => Assert.Equal(Rows, SetupBatch.RunAgain("SELBELIA87", "N_DensoDB", "SELBELIA87.err", SetupBatch.SpoilN1030, SetupBatch.N1030));

    [Fact]
    public void MissingDsnWritesTheErrFileAndExits1()
    {
        Assert.Contains("[IM002]", SetupBatch.RunWithoutDsn("SELBELIA87", "SELBELIA87.err", out int rc));
        Assert.Equal(1, rc);
    }
}
