/*
 * Checks that SELBELIA88 writes twenty-seven N1030 rows, six of them with print flag 1, restores
 * them after SpoilN1030 sets every flag to 9, and exits 1 without a DSN.
 */
using System.Linq;
using Xunit;

/// <summary>SELBELIA88 (042): N1030_DATASBTTBL rows of the high-cost total (37M-P18), six of them printed.</summary>
public class SELBELIA88Tests
{
    static readonly string[] Printed = { "37M", "388", "38C", "38H", "38V", "38W" };

    /// <summary>
    /// A key found in Printed gets "|1" and every other key gets "|0", so "37M" becomes
    /// "37M|1|2016-10-24 …" and "377" becomes "377|0|…"; the keys are kept in ORDER BY binary
    /// order.
    /// </summary>
    static readonly string[] Rows = new[] { "377", "37M", "37N", "37S", "387", "388", "38C", "38H", "38N", "38U", "38V", "38W", "38X",
        "EPC", "EPD", "EPE", "EPF", "EPG", "EPH", "EPI", "EPJ", "EPK", "P14", "P15", "P16", "P17", "P18" }
        .Select(k => k + (Printed.Contains(k) ? "|1" : "|0") + "|2016-10-24 00:00:00|高額合算の総合事業対応").ToArray();

    [Fact]
    public void WritesItsN1030Rows() => Assert.Equal(Rows, SetupBatch.Run("SELBELIA88", "N_DensoDB", "SELBELIA88.err", SetupBatch.N1030));

    [Fact]
    public void SecondRunUpdatesTheSameRows() => Assert.Equal(Rows, SetupBatch.RunAgain("SELBELIA88", "N_DensoDB", "SELBELIA88.err", SetupBatch.SpoilN1030, SetupBatch.N1030));

    [Fact]
    public void MissingDsnWritesTheErrFileAndExits1()
    {
        Assert.Contains("[IM002]", SetupBatch.RunWithoutDsn("SELBELIA88", "SELBELIA88.err", out int rc));
        Assert.Equal(1, rc);
    }
}
