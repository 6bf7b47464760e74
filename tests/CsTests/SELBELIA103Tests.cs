/*
 * Checks that SELBELIA103 writes its one N1030 row, writes it again once the row is blanked, and
 * exits 1 with an IM002 err file when no DSN exists.
 */
using System.Linq;
using Xunit;

/// <summary>SELBELIA103 (036): N1030_DATASBTTBL row 295.</summary>
public class SELBELIA103Tests
{
    static readonly string[] Rows = new[] { "295" }.Select(k => k + "|0|2018-07-30 00:00:00|統計用受給者認定情報のデータ連携対応").ToArray();

    [Fact]
    public void WritesItsN1030Rows() => Assert.Equal(Rows, SetupBatch.Run("SELBELIA103", "N_DensoDB", "SELBELIA103.err", SetupBatch.N1030));

    /// <summary>
    /// SpoilN1030 empties the name, which drops the row out of the N1030 query, so it comes back
    /// only if the second run rewrites it.
    /// </summary>
    [Fact]
    public void SecondRunUpdatesTheSameRows() => Assert.Equal(Rows, SetupBatch.RunAgain("SELBELIA103", "N_DensoDB", "SELBELIA103.err", SetupBatch.SpoilN1030, SetupBatch.N1030));

    [Fact]
    public void MissingDsnWritesTheErrFileAndExits1()
    {
        Assert.Contains("[IM002]", SetupBatch.RunWithoutDsn("SELBELIA103", "SELBELIA103.err", out int rc));
        Assert.Equal(1, rc);
    }
}
