/*
 * Starts the example web site with scripts/serve.sh on a loopback port picked by the system, and
 * blocks until the site answers. Dispose stops the server process and any process IDs the script
 * wrote to a "pids" file in its own temporary run directory. It then deletes that directory.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace DrameTec.Calendar.Tests
{
    /// <summary>Serves the calendar example with scripts/serve.sh on a free loopback port.</summary>
    public sealed class ExampleSite : IDisposable
    {
        readonly Process server;
        /// <summary>
        /// A unique directory per instance, handed to the script and read back in Dispose.
        /// </summary>
        readonly string run = Path.Combine(Path.GetTempPath(), "calendar-example-" + Guid.NewGuid().ToString("N"));
        public readonly string Url;

        public ExampleSite()
        {
            string root = AppDomain.CurrentDomain.BaseDirectory;
            // Walks up from the test binaries until it finds the repository root. TrimEnd is
            // needed because GetDirectoryName of "/a/b/" returns "/a/b" rather than its parent.
            while (!File.Exists(Path.Combine(root, "scripts", "serve.sh")))
                root = Path.GetDirectoryName(root.TrimEnd('/'));
            // Port 0 makes the system choose a free port. The listener is stopped at once so the
            // script can bind to that port.
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            Url = "http://127.0.0.1:" + port + "/calendar/";
            Directory.CreateDirectory(run);
            server = Process.Start(new ProcessStartInfo("/bin/sh", "scripts/serve.sh " + port + " " + run)
                { WorkingDirectory = root, UseShellExecute = false });
            // Polls every 500 ms. A WebException is rethrown once two minutes have passed or the
            // server has exited.
            for (DateTime end = DateTime.Now.AddMinutes(2); ; Thread.Sleep(500))
            {
                try { Get(Url); return; }
                catch (WebException) { if (DateTime.Now > end || server.HasExited) throw; }
            }
        }

        public static string Get(string url)
        {
            using (var client = new WebClient()) return client.DownloadString(url);
        }

        public void Dispose()
        {
            string pids = File.Exists(Path.Combine(run, "pids")) ? File.ReadAllText(Path.Combine(run, "pids")) : "";
            // One kill call covers the server and every recorded PID.
            Process.Start("kill", server.Id + " " + pids.Trim()).WaitForExit();
            server.WaitForExit(10000);
            // A directory that cannot be removed is left behind instead of failing the test run.
            try { Directory.Delete(run, true); } catch (IOException) { }
        }
    }
}
