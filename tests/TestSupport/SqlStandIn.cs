// Test support: starts the already-built SQL Server stand-in (stubs/SqlServerStandIn) on a free port
// with a temporary data folder, and loads the program's schema (db/local.sql, db/web.sql) into it.
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;

namespace TestSupport
{
    public sealed class SqlStandIn : IDisposable
    {
        readonly Process process;
        /// <summary>
        /// Connection strings returned by CreateDatabase, kept only so Dispose can clear their
        /// connection pools.
        /// </summary>
        readonly List<string> databases = new List<string>();

        public int Port { get; }
        public string DataFolder { get; }

        SqlStandIn(int port, string dataFolder, Process process) { Port = port; DataFolder = dataFolder; this.process = process; }

        public static SqlStandIn Start()
        {
            string dll = Path.Combine(Repo.Root, "stubs", "SqlServerStandIn", "bin", "Debug", "net10.0", "SqlServerStandIn.dll");
            if (!File.Exists(dll)) throw new FileNotFoundException("Build the SQL Server stand-in first: dotnet build stubs/SqlServerStandIn", dll);
            int port = Loopback.FreePort();
            // Each instance gets its own folder; the "N" format gives 32 hex digits with no
            // dashes.
            string data = Path.Combine(Path.GetTempPath(), "sqlstandin-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(data);
            var info = new ProcessStartInfo("dotnet", "\"" + dll + "\" --port " + port + " --data \"" + data + "\"")
            { UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true, CreateNoWindow = true };
            var process = Process.Start(info);
            // Standard output is read and thrown away so the redirected pipe keeps draining;
            // standard error is copied to the test's error stream.
            process.OutputDataReceived += (s, e) => { };
            process.ErrorDataReceived += (s, e) => { if (e.Data != null) Console.Error.WriteLine(e.Data); };
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();
            var standIn = new SqlStandIn(port, data, process);
            // Polls every 100 ms for up to 60 seconds, and a successful TCP connect to the port
            // counts as started.
            for (var deadline = DateTime.Now.AddSeconds(60); ; Thread.Sleep(100))
            {
                // The filtered catch swallows refusals only while the process is alive and before
                // the deadline; otherwise the second catch disposes the instance, which kills the
                // process and deletes the folder, and then throws.
                try { using (var client = new TcpClient()) { client.Connect(IPAddress.Loopback, port); return standIn; } }
                catch (SocketException) when (!process.HasExited && DateTime.Now < deadline) { }
                catch (SocketException) { standIn.Dispose(); throw new InvalidOperationException("The SQL Server stand-in did not start on port " + port); }
            }
        }

        /// <summary>
        /// In SQL Server connection strings the port follows the host after a comma.
        /// </summary>
        public string ConnectionString(string database) =>
            "Data Source=127.0.0.1," + Port + ";Initial Catalog=" + database + ";User ID=sa;Password=standin";

        // Loads db/local.sql or db/web.sql (kind "local" or "web"), batch by batch between GO lines.
        public string CreateDatabase(string name, string kind)
        {
            string cs = ConnectionString(name);
            // Recorded before the script runs, so a database whose script fails still has its pool
            // cleared by Dispose.
            databases.Add(cs);
            string script = File.ReadAllText(Path.Combine(Repo.Root, "db", kind + ".sql"));
            using (var connection = new SqlConnection(cs))
            {
                connection.Open();
                // GO is not T-SQL, so the script is split on lines holding only GO in any case;
                // Multiline makes ^ and $ match at each line, and blank pieces, such as the text
                // after a final GO, are dropped.
                foreach (var batch in Regex.Split(script, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase).Where(b => b.Trim().Length > 0))
                    using (var command = new SqlCommand(batch, connection)) command.ExecuteNonQuery();
            }
            return cs;
        }

        public void Dispose()
        {
            foreach (var cs in databases) using (var c = new SqlConnection(cs)) SqlConnection.ClearPool(c);
            // An InvalidOperationException, as when the process has already exited by the time
            // Kill runs, is ignored.
            try { if (!process.HasExited) { process.Kill(); process.WaitForExit(10000); } } catch (InvalidOperationException) { }
            // Folder deletion failures are ignored so Dispose does not throw.
            try { Directory.Delete(DataFolder, true); } catch (IOException) { } catch (UnauthorizedAccessException) { }
        }
    }

    public static class Repo
    {
        // The folder that holds the solution file or .git, found upwards from the test assembly.
        public static string Root { get; } = Find();

        static string Find()
        {
            // Starts are tried in order: the assembly's file path, the application base folder,
            // then the current folder.
            var starts = new[] { new Uri(typeof(Repo).Assembly.CodeBase).LocalPath, AppDomain.CurrentDomain.BaseDirectory, Environment.CurrentDirectory };
            foreach (var start in starts)
                for (var dir = new DirectoryInfo(Directory.Exists(start) ? start : Path.GetDirectoryName(start)); dir != null; dir = dir.Parent)
                    if (dir.GetFiles("*.sln").Length > 0 || Directory.Exists(Path.Combine(dir.FullName, ".git")) || File.Exists(Path.Combine(dir.FullName, ".git")))
                        return dir.FullName;
            throw new DirectoryNotFoundException("No repository root above " + starts[0]);
        }
    }
}
