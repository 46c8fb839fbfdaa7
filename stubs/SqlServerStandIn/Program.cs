// Stand-in for SQL Server (part 1 of 3): a small TDS server on 127.0.0.1 that the program's
// System.Data.SqlClient talks to in place of SQL Server, handing the SQL on to SQLite.
//   dotnet SqlServerStandIn.dll --port 1433 --data DIR                       serves until stopped
//   dotnet SqlServerStandIn.dll --data DIR --load db/local.sql --database LOCALDB   loads a T-SQL file (GO-separated) and exits
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text.RegularExpressions;
using System.Threading;

namespace SqlServerStandIn
{
    static class Program
    {
        static int Main(string[] args)
        {
            var settings = new Dictionary<string, string>();
            for (int i = 0; i + 1 < args.Length; i += 2) settings[args[i].TrimStart('-').ToLowerInvariant()] = args[i + 1];
            string data = Path.GetFullPath(settings.TryGetValue("data", out var d) ? d : "data");
            Directory.CreateDirectory(data);
            if (settings.TryGetValue("load", out var file)) return Load(data, file, settings.TryGetValue("database", out var db) ? db : "master");
            int port = int.Parse(settings.TryGetValue("port", out var p) ? p : "1433");
            var listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            Console.WriteLine("SQL Server stand-in listening on 127.0.0.1:" + port + ", data in " + data);
            while (true)
            {
                var client = listener.AcceptTcpClient();
                client.NoDelay = true;
                new Thread(() => new TdsSession(client.GetStream(), data).Serve()) { IsBackground = true }.Start();
            }
        }

        // Runs each GO-separated batch of a T-SQL file on the named database.
        static int Load(string data, string file, string database)
        {
            using (var engine = new Engine(data))
            {
                engine.Open(database);
                foreach (var batch in Regex.Split(File.ReadAllText(file), @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase).Where(b => b.Trim().Length > 0))
                    try { engine.Run(batch, new Dictionary<string, object>()); }
                    catch (Exception e) { Console.Error.WriteLine(e.Message + "\n in: " + batch.Trim()); return 1; }
            }
            Console.WriteLine("Loaded " + file + " into " + database);
            return 0;
        }
    }
}
