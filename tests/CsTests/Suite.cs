using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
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
        var psi = Mono(name + ".exe", string.Join(" ", Array.ConvertAll(args, a => "\"" + a + "\"")));
        psi.RedirectStandardOutput = true;
        psi.RedirectStandardError = true;
        using (var p = Process.Start(psi))
        {
            p.StandardOutput.ReadToEndAsync();
            p.StandardError.ReadToEndAsync();
            Wait(p, name);
            return p.ExitCode;
        }
    }

    /// <summary>
    /// Runs the public static method type.method in out/FormHost.exe (a process whose exe is in out/, as the screens'
    /// is) with FORMHOST_ARG = arg; returns what the method returned, or null when the process ended first (a screen's End).
    /// </summary>
    public static string Host(Type type, string method, string arg)
    {
        string result = Path.Combine(TempDir(), "result.txt");
        var psi = Mono("FormHost.exe", "");
        psi.EnvironmentVariables["FORMHOST"] = type.FullName + "." + method;
        psi.EnvironmentVariables["FORMHOST_ASM"] = Path.GetFileName(type.Assembly.Location);
        psi.EnvironmentVariables["FORMHOST_OUT"] = result;
        psi.EnvironmentVariables["FORMHOST_ARG"] = arg;
        using (var p = Process.Start(psi)) Wait(p, method);
        return File.Exists(result) ? File.ReadAllText(result) : null;
    }

    /// <summary>In the process that shows them: a timer that records each message box's text in messages and closes it.</summary>
    public static System.Windows.Forms.Timer CloseMessageBoxes(List<string> messages)
    {
        var t = new System.Windows.Forms.Timer { Interval = 200 };
        t.Tick += (s, e) =>
        {
            var box = System.Windows.Forms.Application.OpenForms.Cast<System.Windows.Forms.Form>().FirstOrDefault(f => f.GetType().Name == "MessageBoxForm");
            if (box == null) return;
            messages.Add((string)box.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(box));
            box.Close();
        };
        t.Start();
        return t;
    }

    private static ProcessStartInfo Mono(string exe, string args)
    {
        var psi = new ProcessStartInfo("mono", "\"" + Path.Combine(Out, exe) + "\" " + args) { UseShellExecute = false, WorkingDirectory = Out };
        psi.EnvironmentVariables["LANG"] = "ja_JP.SJIS";
        psi.EnvironmentVariables["MONO_IOMAP"] = "all";
        psi.EnvironmentVariables["ODBCSYSINI"] = OdbcSysIni ?? Path.Combine(Root, "stubs", "odbc");
        psi.EnvironmentVariables["LD_LIBRARY_PATH"] = Out;
        return psi;
    }

    private static void Wait(Process p, string name)
    {
        if (!p.WaitForExit(120000)) { p.Kill(); throw new TimeoutException(name); }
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
