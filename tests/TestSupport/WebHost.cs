// Test support: the web host of 002 (host/start: nginx with fastcgi-mono-server4, serving every site
// listed in host/sites) on a free port of this machine, against the SQL Server stand-in of the
// connection string the test gives; each site keeps its own database there.
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace TestSupport
{
    public sealed class WebHost : IDisposable
    {
        static readonly string host = Path.Combine(Repo.Root, "002_BRAVOVIAWebServiceDongBo", "host");

        public int Port { get; }

        WebHost(int port) { Port = port; }

        public static WebHost Start(string connectionString)
        {
            int port = Loopback.FreePort();
            Run("start", "--port " + port + " --server \"" + new SqlConnectionStringBuilder(connectionString).DataSource + "\"");
            return new WebHost(port);
        }

        public string Url(string page) => "http://127.0.0.1:" + Port + "/" + page;

        public void Dispose() => Run("stop", "--port " + Port);

        static void Run(string script, string args)
        {
            using (var p = Process.Start(new ProcessStartInfo("bash", "\"" + Path.Combine(host, script) + "\" " + args) { UseShellExecute = false }))
            {
                p.WaitForExit();
                if (p.ExitCode != 0) throw new InvalidOperationException("host/" + script + " " + args + " exited with " + p.ExitCode);
            }
        }
    }

    public static class Loopback
    {
        // A port of 127.0.0.1 that nothing listens on now.
        public static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }
    }
}
