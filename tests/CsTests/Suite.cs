using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

/// <summary>
/// Test helpers: runs a program of out/ the way run.sh does, and lays fresh databases and folders.
/// </summary>
public static class Suite
{
    public static readonly Encoding Sjis = Encoding.GetEncoding(932);

    /// <summary>out/ (where the test assembly itself is built).</summary>
    public static string Out => Path.GetDirectoryName(typeof(Suite).Assembly.Location);

    public static string Root => Path.GetDirectoryName(Out);

    /// <summary>Another ODBCSYSINI folder for Run (null: stubs/odbc), e.g. one without the DSNs.</summary>
    public static string OdbcSysIni;

    /// <summary>Runs out/NAME.exe under Mono with run.sh's environment; returns the exit code.</summary>
    public static int Run(string name, params string[] args)
    {
        var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(Out, name + ".exe") + "\" " + string.Join(" ", Array.ConvertAll(args, a => "\"" + a + "\"")))
        {
            UseShellExecute = false,
            RedirectStandardOutput = true,
            RedirectStandardError = true,
            WorkingDirectory = Out,
        };
        psi.EnvironmentVariables["LANG"] = "ja_JP.SJIS";
        psi.EnvironmentVariables["MONO_IOMAP"] = "all";
        psi.EnvironmentVariables["ODBCSYSINI"] = OdbcSysIni ?? Path.Combine(Root, "stubs", "odbc");
        psi.EnvironmentVariables["LD_LIBRARY_PATH"] = Out;
        using (var p = Process.Start(psi))
        {
            p.StandardOutput.ReadToEnd();
            p.StandardError.ReadToEnd();
            if (!p.WaitForExit(120000)) { p.Kill(); throw new TimeoutException(name); }
            return p.ExitCode;
        }
    }

    /// <summary>Lays out/NAME.mdb anew from db/NAME.sql (a fresh database for one test).</summary>
    public static void FreshDb(string name)
    {
        var mdb = Path.Combine(Out, name + ".mdb");
        File.Delete(mdb);
        var psi = new ProcessStartInfo("sqlite3", "\"" + mdb + "\"") { UseShellExecute = false, RedirectStandardInput = true };
        using (var p = Process.Start(psi))
        {
            // The sqlite3 shell takes UTF-8, whatever the locale's code page.
            var sql = File.ReadAllBytes(Path.Combine(Root, "db", name + ".sql"));
            p.StandardInput.BaseStream.Write(sql, 0, sql.Length);
            p.StandardInput.Close();
            p.WaitForExit();
        }
    }

    /// <summary>Runs one query on out/NAME.mdb with the sqlite3 shell; rows as lines, columns joined by '|'.</summary>
    public static string[] Query(string name, string sql)
    {
        var psi = new ProcessStartInfo("sqlite3", "\"" + Path.Combine(Out, name + ".mdb") + "\"") { UseShellExecute = false, RedirectStandardInput = true, RedirectStandardOutput = true, StandardOutputEncoding = Encoding.UTF8 };
        using (var p = Process.Start(psi))
        {
            var bytes = Encoding.UTF8.GetBytes(sql);
            p.StandardInput.BaseStream.Write(bytes, 0, bytes.Length);
            p.StandardInput.Close();
            var text = p.StandardOutput.ReadToEnd();
            p.WaitForExit();
            return text.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
        }
    }

    /// <summary>A new empty folder under the system temp folder.</summary>
    public static string TempDir()
    {
        var d = Path.Combine(Path.GetTempPath(), "enterprise-tests", Guid.NewGuid().ToString("N"));
        Directory.CreateDirectory(d);
        return d;
    }
}
