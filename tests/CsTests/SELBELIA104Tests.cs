/*
 * Checks that SELBELIA104 writes the N1030 rows 3D1 and 3D2, restores them on a second run, and
 * exits 1 when no DSN exists.
 */
using System.Linq;
using Xunit;

/// <summary>SELBELIA104 (018): N1030_DATASBTTBL rows 3D1 and 3D2.</summary>
public class SELBELIA104Tests
{
    static readonly string[] Rows = new[] { "3D1", "3D2" }.Select(k => k + "|0|2018-08-20 00:00:00|年間高額介護サービス費の創設").ToArray();

    [Fact]
    public void WritesItsN1030Rows() => Assert.Equal(Rows, SetupBatch.Run("SELBELIA104", "N_DensoDB", "SELBELIA104.err", SetupBatch.N1030));

    [Fact]
    public void SecondRunUpdatesTheSameRows() => Assert.Equal(Rows, SetupBatch.RunAgain("SELBELIA104", "N_DensoDB", "SELBELIA104.err", SetupBatch.SpoilN1030, SetupBatch.N1030));

    [Fact]
    public void MissingDsnWritesTheErrFileAndExits1()
    {
        // IM002 is the ODBC state for a data source name not found; RunWithoutDsn causes it by
        // pointing ODBCSYSINI at an empty temporary folder.
        Assert.Contains("[IM002]", SetupBatch.RunWithoutDsn("SELBELIA104", "SELBELIA104.err", out int rc));
        Assert.Equal(1, rc);
    }
}
