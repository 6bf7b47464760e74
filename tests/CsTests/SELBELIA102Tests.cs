/*
 * Checks that SELBELIA102 writes exactly these eight N1030 rows into a fresh N_DensoDB, writes
 * them again after they are blanked, and exits 1 when no DSN exists.
 */
using System.Linq;
using Xunit;

/// <summary>SELBELIA102 (035): N1030_DATASBTTBL rows of the second-review data types.</summary>
public class SELBELIA102Tests
{
    /// <summary>
    /// The keys are kept in the binary order of the query's ORDER BY, because Assert.Equal compares
    /// the arrays item by item.
    /// </summary>
    static readonly string[] Rows = new[] { "B7M", "B7N", "B81", "B82", "E7M", "E7N", "E81", "E82" }.Select(k => k + "|0|2018-05-21 00:00:00|障害者総合支援の審査基準の見直し対応").ToArray();

    [Fact]
    public void WritesItsN1030Rows() => Assert.Equal(Rows, SetupBatch.Run("SELBELIA102", "N_DensoDB", "SELBELIA102.err", SetupBatch.N1030));

    [Fact]
    public void SecondRunUpdatesTheSameRows() => Assert.Equal(Rows, SetupBatch.RunAgain("SELBELIA102", "N_DensoDB", "SELBELIA102.err", SetupBatch.SpoilN1030, SetupBatch.N1030));

    [Fact]
    public void MissingDsnWritesTheErrFileAndExits1()
    {
        Assert.Contains("[IM002]", SetupBatch.RunWithoutDsn("SELBELIA102", "SELBELIA102.err", out int rc));
        Assert.Equal(1, rc);
    }
}
