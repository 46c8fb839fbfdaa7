// Stand-in for the TVAN intermediary service: starts TvanServer on 127.0.0.1 with the port and
// reply delay from App.config (Port, ReplyDelayMs), or from the arguments --port N and --delay-ms N.
using System;
using System.Configuration;
using System.Threading;

namespace TvanStandIn
{
    public static class Program
    {
        public static void Main(string[] args)
        {
            int port = int.Parse(ConfigurationManager.AppSettings["Port"] ?? "8095");
            int delayMs = int.Parse(ConfigurationManager.AppSettings["ReplyDelayMs"] ?? "1000");
            for (int i = 0; i + 1 < args.Length; i++)
            {
                if (args[i] == "--port") port = int.Parse(args[i + 1]);
                if (args[i] == "--delay-ms") delayMs = int.Parse(args[i + 1]);
            }
            using (TvanServer server = new TvanServer(port, TimeSpan.FromMilliseconds(delayMs)))
            {
                Console.WriteLine("TVAN stand-in listening on " + server.Url);
                Thread.Sleep(Timeout.Infinite);
            }
        }
    }
}
