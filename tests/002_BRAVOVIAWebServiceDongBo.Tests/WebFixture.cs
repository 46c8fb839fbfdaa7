using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using TestSupport;
using Xunit;

namespace BRAVOVIAWebServiceDongBo.Tests
{
    /// <summary>
    /// The web database on the SQL Server stand-in, and the site served by host/start against it.
    /// The in-process calls use the same database through Common.sqlConnectionString.
    /// </summary>
    public sealed class WebFixture : IDisposable
    {
        public readonly SqlStandIn Sql;
        public readonly string ConnectionString;
        public readonly int Port;
        readonly string host = Path.Combine(Repo.Root, "002_BRAVOVIAWebServiceDongBo", "host");

        public WebFixture()
        {
            Sql = SqlStandIn.Start();
            ConnectionString = Sql.CreateDatabase("WEBDB", "web");
            BRAVOVIA.ServiceDongBo.Common.sqlConnectionString = ConnectionString;
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Run("start", "--port " + Port + " --conn \"" + ConnectionString + "\"");
            Url("DongBoService.asmx?WSDL").Wait(); // the first request starts the application
        }

        public System.Threading.Tasks.Task<string> Url(string path)
        {
            return System.Threading.Tasks.Task.Run(() =>
            {
                for (int i = 0; ; i++)
                {
                    try { using (var web = new WebClient()) return web.DownloadString("http://127.0.0.1:" + Port + "/" + path); }
                    catch (WebException) when (i < 60) { System.Threading.Thread.Sleep(500); }
                }
            });
        }

        void Run(string script, string args)
        {
            var p = Process.Start(new ProcessStartInfo("bash", "\"" + Path.Combine(host, script) + "\" " + args) { UseShellExecute = false });
            p.WaitForExit();
            Assert.Equal(0, p.ExitCode);
        }

        public void Dispose()
        {
            Run("stop", "--port " + Port);
            Sql.Dispose();
        }
    }

    [CollectionDefinition("web")]
    public class WebCollection : ICollectionFixture<WebFixture> { }
}
