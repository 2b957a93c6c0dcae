/*
 * Shared helpers that find the solution root, build Firebird databases from scripts, run SQL and
 * queries, and start TiendaOnLine.exe under mono with the ERP's arguments. Shop starts
 * ShopServer.exe on a free loopback port and supplies the URL and key that Settings writes into
 * CONFIGURACION. Tests build a Shop first, pass its Settings to NewDb, then call Tienda and check
 * the output, the log and both stores.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using FirebirdSql.Data.FirebirdClient;
using Xunit;

// Starts TiendaOnLine as the ERP does, on databases the tests make and a shop replacement of its own.
public static class Suite
{
    public static readonly string Root = FindRoot(AppContext.BaseDirectory);
    public static readonly string Bin = Path.Combine(Root, "003_TiendaOnLine", "src", "bin", "Debug", "net48");

    /// <summary>
    /// Walks up from the test binaries until a folder holding Suite.slnx is found. TrimEnd removes
    /// a trailing slash so that GetDirectoryName returns the parent and not the same folder.
    /// </summary>
    static string FindRoot(string d) => File.Exists(Path.Combine(d, "Suite.slnx")) ? d : FindRoot(Path.GetDirectoryName(d.TrimEnd('/')));

    /// <summary>
    /// Every database is reached over TCP on the local server at port 3050, with the UTF8 charset.
    /// </summary>
    public static string Conn(string db) => "User=SYSDBA;Password=<SYSDBA_PASSWORD>;Database=" + db + ";DataSource=127.0.0.1;Port=3050;Charset=UTF8";

    // A new database from a script of db/, then the test's own SQL; returns its connection string.
    public static string NewDb(string script, params string[] sqls)
    {
        // A unique path per call means no two tests share a database.
        string db = "/tmp/suitetest-" + Guid.NewGuid().ToString("N") + ".fdb";
        var p = Process.Start(new ProcessStartInfo("bash", Root + "/scripts/newdb " + db + " " + Root + "/db/" + script) { UseShellExecute = false });
        p.WaitForExit();
        // A failing script stops the test here, before any of its SQL runs.
        Assert.Equal(0, p.ExitCode);
        // The test's statements run in order, after the script, on one connection.
        Exec(Conn(db), sqls);
        return Conn(db);
    }

    public static void Exec(string cs, params string[] sqls)
    {
        using (var c = new FbConnection(cs))
        {
            c.Open();
            foreach (string s in sqls)
                using (var cmd = new FbCommand(s, c))
                    cmd.ExecuteNonQuery();
        }
    }

    public static List<object[]> Rows(string cs, string sql)
    {
        var rows = new List<object[]>();
        using (var c = new FbConnection(cs))
        {
            c.Open();
            // Each row is copied into its own object array, so the values stay usable after the
            // connection closes.
            using (var rd = new FbCommand(sql, c).ExecuteReader())
                while (rd.Read())
                {
                    var v = new object[rd.FieldCount];
                    rd.GetValues(v);
                    rows.Add(v);
                }
        }
        return rows;
    }

    /// <summary>
    /// Takes the first column of the first row; with no rows, indexing the empty list throws.
    /// </summary>
    public static object Scalar(string cs, string sql) => Rows(cs, sql)[0][0];

    // Runs TiendaOnLine.exe with mono in workDir (a new folder when none is given); returns what it
    // printed, then its log.
    public static (string Output, string Log) Tienda(string workDir, params string[] args)
    {
        // A new folder keeps each run's log apart. Passing the same folder again lets a test place
        // an ini file first and read the log afterwards.
        workDir = workDir ?? Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "tienda-" + Guid.NewGuid().ToString("N"))).FullName;
        // Each argument is quoted, so an empty argument still takes its position.
        var info = new ProcessStartInfo("mono", "\"" + Path.Combine(Bin, "TiendaOnLine.exe") + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
        {
            UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, WorkingDirectory = workDir,
            StandardOutputEncoding = Encoding.UTF8,
        };
        // A Spanish UTF-8 locale, and MONO_IOMAP=all so mono can match file paths regardless of
        // case.
        info.EnvironmentVariables["LANG"] = "es_ES.UTF-8";
        info.EnvironmentVariables["MONO_IOMAP"] = "all";
        using (var p = Process.Start(info))
        {
            // Standard error is read asynchronously while standard output is read to the end, so
            // neither pipe can fill and block the program.
            var error = p.StandardError.ReadToEndAsync();
            string output = p.StandardOutput.ReadToEnd();
            // Fails the test if the program runs longer than 120 seconds.
            Assert.True(p.WaitForExit(120000));
            string log = Path.Combine(workDir, "TiendaOnLine.log");
            // Returns standard output followed by standard error, and a null log when the program
            // wrote none.
            return (output + error.Result, File.Exists(log) ? File.ReadAllText(log) : null);
        }
    }
}

// The shop's replacement, on a free port of this machine, for one test.
public sealed class Shop : IDisposable
{
    public const string Key = "CLAVEPRUEBAS";
    public readonly string BaseUrl;
    readonly Process server;

    public Shop()
    {
        // Port 0 lets the system pick a free port; the listener is stopped at once so the server
        // can bind that port.
        var free = new TcpListener(IPAddress.Loopback, 0);
        free.Start();
        int port = ((IPEndPoint)free.LocalEndpoint).Port;
        free.Stop();
        BaseUrl = "http://127.0.0.1:" + port;
        server = Process.Start(new ProcessStartInfo("mono", "\"" + Path.Combine(AppContext.BaseDirectory, "ShopServer.exe") + "\" " + port + " " + Key)
            { UseShellExecute = false, RedirectStandardOutput = true });
        // Waits for the server's first line of output before any test uses it.
        server.StandardOutput.ReadLine();
    }

    public string Api => BaseUrl + "/api";

    // The company database's settings that point at this shop.
    public string Settings => "update CONFIGURACION set TO_BASEURL = '" + BaseUrl + "', TO_CUENTA = '" + Key + "'";

    public void Dispose()
    {
        // Dispose can run twice, because a test may stop the shop early, so the process is killed
        // only while it still runs.
        if (!server.HasExited)
            server.Kill();
        server.WaitForExit();
    }
}
