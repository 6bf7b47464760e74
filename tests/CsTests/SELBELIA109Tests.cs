/*
 * Checks that SELBELIA109 sets the texts of error codes N30102 and N30104 in N1040_ERRORCDTBL,
 * sets them again after every text is overwritten with 'x', and exits 1 with an IM002 err file
 * when no DSN exists.
 */
using Xunit;

/// <summary>SELBELIA109 (038): rewrites the error texts N30102 and N30104 of N1040_ERRORCDTBL.</summary>
public class SELBELIA109Tests
{
    /// <summary>
    /// N30199 is queried as well, so the two-row expected result also fails if a row with that code
    /// is present after a run.
    /// </summary>
    const string Sql = "SELECT N1040_NGERRORCD || '|' || N1040_NGERRORIF FROM N1040_ERRORCDTBL WHERE N1040_NGERRORCD IN ('N30102', 'N30104', 'N30199') ORDER BY 1;";

    static readonly string[] Rows =
    {
        "N30102|データ送信電文の添付ファイル名の拡張子（”CSV”または”ZIP”）が誤っています。",
        "N30104|データ送信電文の添付ファイル拡張子が”ZIP”の時、拡張子を除く添付ファイル名の桁数が規定桁（半角２０桁）を超えています。",
    };

    [Fact]
    public void RewritesTheTwoErrorTexts() => Assert.Equal(Rows, SetupBatch.Run("SELBELIA109", "N_DensoDB", "SELBELIA109.err", Sql));

    [Fact]
    public void SecondRunRewritesThemAgainAndAddsNoMissingCode() =>
        Assert.Equal(Rows, SetupBatch.RunAgain("SELBELIA109", "N_DensoDB", "SELBELIA109.err", "UPDATE N1040_ERRORCDTBL SET N1040_NGERRORIF = 'x';", Sql));

    [Fact]
    public void MissingDsnWritesTheErrFileAndExits1()
    {
        Assert.Contains("[IM002]", SetupBatch.RunWithoutDsn("SELBELIA109", "SELBELIA109.err", out int rc));
        Assert.Equal(1, rc);
    }
}
