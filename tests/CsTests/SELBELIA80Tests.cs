/*
 * Checks that SELBELIA80 creates three tables and two indexes in N_EntryDB, creates nothing when
 * N9011_HIHGSIDOTBL is already there, and writes an IM002 err file when no DSN exists.
 */
using Xunit;

/// <summary>SELBELIA80 (039): creates N9011_HIHGSIDOTBL, N9012_HIHGSTSTBL, N9013_KANKSTTBL and their indexes in N_EntryDB.</summary>
public class SELBELIA80Tests
{
    /// <summary>
    /// Sorting by name places each index after its table, for example N9011_HIHGSIDOTBL before
    /// N9011_TRANSKBN, because 'H' sorts before 'T'.
    /// </summary>
    const string Sql = "SELECT type || '|' || name FROM sqlite_master WHERE name LIKE 'N901%' AND name <> 'N9010_CODETBL' ORDER BY name;";

    static readonly string[] Objects =
    {
        "table|N9011_HIHGSIDOTBL", "index|N9011_TRANSKBN", "table|N9012_HIHGSTSTBL", "index|N9012_TRANSKBN", "table|N9013_KANKSTTBL",
    };

    [Fact]
    public void CreatesTheThreeTablesAndTwoIndexes()
    {
        Assert.Equal(Objects, SetupBatch.Run("SELBELIA80", "N_EntryDB", "SELBELIA80.err", Sql));
        // The new N9011 table must have exactly 104 columns.
        Assert.Equal(new[] { "104" }, Suite.Query("N_EntryDB", "SELECT count(*) FROM pragma_table_info('N9011_HIHGSIDOTBL');"));
    }

    /// <summary>
    /// In SQLite, dropping N9012_HIHGSTSTBL also drops its index, so only N9011_HIHGSIDOTBL is
    /// left; any object the second run recreated would add a row here.
    /// </summary>
    [Fact]
    public void CreatesNothingWhenN9011IsThere() =>
        Assert.Equal(new[] { "table|N9011_HIHGSIDOTBL" },
                     SetupBatch.RunAgain("SELBELIA80", "N_EntryDB", "SELBELIA80.err",
                                         "DROP TABLE N9012_HIHGSTSTBL; DROP TABLE N9013_KANKSTTBL; DROP INDEX N9011_TRANSKBN;", Sql));

    [Fact]
    public void MissingDsnWritesTheErrFile() =>
        Assert.Contains("[IM002]", SetupBatch.RunWithoutDsn("SELBELIA80", "SELBELIA80.err", out int rc));
}
