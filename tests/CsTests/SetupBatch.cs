using System.IO;
using System.Text;
using Xunit;

/// <summary>
/// Runs of the ODBC set-up batches (SELBELIA80-109): each on a fresh database, as run.sh starts it.
/// </summary>
public static class SetupBatch
{
    /// <summary>Runs NAME on a fresh DB; it must exit 0 and leave no error file. Returns the rows of sql.</summary>
    public static string[] Run(string name, string db, string errFile, string sql)
    {
        Suite.FreshDb(db);
        Assert.Equal(0, Suite.Run(name));
        Assert.False(File.Exists(Path.Combine(Suite.Out, errFile)));
        return Suite.Query(db, sql);
    }

    /// <summary>Runs NAME once, changes its rows with change, runs it again. Returns the rows of sql.</summary>
    public static string[] RunAgain(string name, string db, string errFile, string change, string sql)
    {
        Run(name, db, errFile, sql);
        Suite.Query(db, change);
        Assert.Equal(0, Suite.Run(name));
        Assert.False(File.Exists(Path.Combine(Suite.Out, errFile)));
        return Suite.Query(db, sql);
    }

    /// <summary>Runs NAME where no DSN is defined; returns its exit code and the error file's text (UTF-8 unless an encoding is given).</summary>
    public static string RunWithoutDsn(string name, string errFile, out int exitCode, Encoding encoding = null)
    {
        Suite.OdbcSysIni = Suite.TempDir();
        try
        {
            exitCode = Suite.Run(name);
        }
        finally
        {
            Suite.OdbcSysIni = null;
        }
        var path = Path.Combine(Suite.Out, errFile);
        var text = File.ReadAllText(path, encoding ?? Encoding.UTF8);
        File.Delete(path);
        return text;
    }

    /// <summary>N1030 rows as DATASBT|PRINTUSEKBN|SYSREGDATE|DUMMY of rows with the batch's fixed columns.</summary>
    public const string N1030 = "SELECT N1030_DATASBT || '|' || N1030_PRINTUSEKBN || '|' || N1030_SYSREGDATE || '|' || N1030_DUMMY FROM N1030_DATASBTTBL " +
        "WHERE N1030_EXCELTEMP = '' AND N1030_CONVUSEKBN = '0' AND N1030_RECSIZE = 0 AND N1030_SYSUSERID = 'NAA01' AND N1030_SYSUPDDATE = N1030_SYSREGDATE " +
        "AND length(N1030_DATASBTNM) > 0 ORDER BY N1030_DATASBT;";

    /// <summary>Blanks the N1030 rows' name and print flag (the second run must write them again).</summary>
    public const string SpoilN1030 = "UPDATE N1030_DATASBTTBL SET N1030_DATASBTNM = '', N1030_PRINTUSEKBN = '9';";
}
