using System;
using System.Net;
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
        readonly WebHost host;

        public int Port => host.Port;

        public WebFixture()
        {
            Sql = SqlStandIn.Start();
            ConnectionString = Sql.CreateDatabase("WEBDB", "web");
            BRAVOVIA.ServiceDongBo.Common.sqlConnectionString = ConnectionString;
            host = WebHost.Start(ConnectionString);
            Url("DongBoService.asmx?WSDL").Wait(); // the first request starts the application
        }

        public System.Threading.Tasks.Task<string> Url(string path)
        {
            return System.Threading.Tasks.Task.Run(() =>
            {
                for (int i = 0; ; i++)
                {
                    try { using (var web = new WebClient()) return web.DownloadString(host.Url(path)); }
                    catch (WebException) when (i < 60) { System.Threading.Thread.Sleep(500); }
                }
            });
        }

        public void Dispose()
        {
            host.Dispose();
            Sql.Dispose();
        }
    }

    [CollectionDefinition("web")]
    public class WebCollection : ICollectionFixture<WebFixture> { }
}
