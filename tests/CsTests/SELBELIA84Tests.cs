/*
 * Checks that SELBELIA84 leaves N9010_CODETBL holding these three code rows, restores their name
 * and count after both are overwritten, and exits 1 with an IM002 err file when no DSN exists.
 */
using Xunit;

/// <summary>SELBELIA84 (040): code rows 4/78 (updated), 504/78 and 521/78 (added) of N9010_CODETBL.</summary>
public class SELBELIA84Tests
{
    /// <summary>
    /// With no WHERE clause, the whole table must hold exactly these rows. A NULL column makes
    /// SQLite's concatenation NULL, and the blank line that prints is dropped by Query, so that row
    /// would go missing.
    /// </summary>
    const string Sql = "SELECT N9010_CODEKBN || '|' || N9010_CODEITEM || '|' || N9010_CODEITEMNM || '|' || N9010_CODEDATA || '|' || N9010_CODENUM || '|' || N9010_CODEKBNNM || '|' || N9010_CODEUPDYMD " +
        "FROM N9010_CODETBL ORDER BY N9010_CODEKBN;";

    /// <summary>
    /// The empty field before 20160411 is N9010_CODEKBNNM, which must be an empty string and not
    /// NULL.
    /// </summary>
    static readonly string[] Rows = { "4|78|地域通所介護|78|0||20160411", "504|78|地域通所介護|78|0||20160411", "521|78|地域通所介護|78|0||20160411" };

    [Fact]
    public void UpdatesRow4And78AndAddsTheOthers() => Assert.Equal(Rows, SetupBatch.Run("SELBELIA84", "N_EntryDB", "SELBELIA84.err", Sql));

    [Fact]
    public void SecondRunUpdatesTheSameRows() =>
        Assert.Equal(Rows, SetupBatch.RunAgain("SELBELIA84", "N_EntryDB", "SELBELIA84.err", "UPDATE N9010_CODETBL SET N9010_CODEITEMNM = 'x', N9010_CODENUM = 5;", Sql));

    [Fact]
    public void MissingDsnWritesTheErrFileAndExits1()
    {
        Assert.Contains("[IM002]", SetupBatch.RunWithoutDsn("SELBELIA84", "SELBELIA84.err", out int rc));
        Assert.Equal(1, rc);
    }
}
