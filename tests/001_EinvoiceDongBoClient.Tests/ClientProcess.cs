/*
 * Runs the built sync client as a separate process for one job. It copies the client and its two
 * libraries from the test's output folder into a new temporary folder. It writes an app config
 * there with the given database, service URL and file type, plus fixed credentials, a fixed tax
 * code and a batch size of 10. It then starts the client under mono with the job as its argument
 * and returns its standard output once it exits.
 */
using System;
using System.Diagnostics;
using System.IO;

namespace EinvoiceDongBoClient.Tests
{
    /// <summary>
    /// Starts the built client under Mono, as its start command does, from a copy of it whose config
    /// file points at the test's database and web service.
    /// </summary>
    internal static class ClientProcess
    {
        public static string Run(string url, string connectionString, string job, string loaiFileDongBo = "XML")
        {
            var bin = Path.GetDirectoryName(typeof(ClientProcess).Assembly.Location);
            // Each run gets its own GUID-named folder, so runs do not share a config file.
            var dir = Path.Combine(Path.GetTempPath(), "client-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            foreach (var file in new[] { "EinvoiceDongBoClient.exe", "BRAVOVIAWS.dll", "SqlHelper.dll" })
                File.Copy(Path.Combine(bin, file), Path.Combine(dir, file));
            File.WriteAllText(Path.Combine(dir, "EinvoiceDongBoClient.exe.config"),
                "<?xml version=\"1.0\" encoding=\"utf-8\"?><configuration><appSettings>" +
                "<add key=\"conn\" value=\"" + connectionString + "\" /><add key=\"url\" value=\"" + url + "\" />" +
                "<add key=\"UserName\" value=\"user1\" /><add key=\"Password\" value=\"pass1\" /><add key=\"mst\" value=\"0100000000\" />" +
                "<add key=\"SoLuongHoaDonDongBo\" value=\"10\" /><add key=\"LoaiFileDongBo\" value=\"" + loaiFileDongBo + "\" />" +
                "</appSettings></configuration>");
            var start = new ProcessStartInfo("mono", "EinvoiceDongBoClient.exe " + job)
            {
                WorkingDirectory = dir,
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            start.EnvironmentVariables["MONO_IOMAP"] = "all";
            using (var process = Process.Start(start))
            {
                // Reading all output before WaitForExit keeps the child from stalling on a full
                // output pipe.
                var output = process.StandardOutput.ReadToEnd();
                process.WaitForExit();
                Directory.Delete(dir, true);
                return output;
            }
        }
    }
}
