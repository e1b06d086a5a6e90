/*
 * Starts Python helper scripts from the stubs folder as child processes for tests and ends them on
 * Dispose. The stubs folder is found once, by walking up from the base directory to the first
 * folder holding stubs/terminal.py. Each constructor call waits for one output line before
 * returning. Terminal passes the script a fresh temp path, which Dispose deletes after the process
 * ends.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;

namespace ECR.Tests
{
    /// <summary>
    /// A stand-in of stubs/ started for a test and stopped on Dispose.
    /// </summary>
    public sealed class StandIn : IDisposable
    {
        /// <summary>
        /// Set by the static initializer, so a missing stubs folder makes the first use of StandIn
        /// throw.
        /// </summary>
        public static readonly string Stubs = FindStubs();
        readonly Process process;

        StandIn(string script, string args)
        {
            var start = new ProcessStartInfo("python3", "\"" + System.IO.Path.Combine(Stubs, script) + "\" " + args)
            {
                UseShellExecute = false,
                RedirectStandardOutput = true,
            };
            process = Process.Start(start);
            process.StandardOutput.ReadLine(); // the stand-in's "ready" line
        }

        /// <summary>The serial port at which a terminal stand-in answers.</summary>
        public string Path { get; private set; }

        public static StandIn Terminal(string options = "")
        {
            // The "N" format gives 32 hex digits with no hyphens, so each terminal gets its own
            // path.
            string link = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "ecr-" + Guid.NewGuid().ToString("N"));
            return new StandIn("terminal.py", "\"" + link + "\" " + options) { Path = link };
        }

        public static StandIn BankHost(int port, int tlsPort, string options = "")
        {
            return new StandIn("bankhost.py", string.Format("--port {0} --tls-port {1} {2}", port, tlsPort, options));
        }

        public static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            // Port 0 asks the system for an unused port, which is read back before the listener is
            // stopped.
            int port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public void Dispose()
        {
            if (!process.HasExited) process.Kill();
            // Waiting after Kill makes sure the process has ended before its path is deleted.
            process.WaitForExit();
            if (Path != null) File.Delete(Path);
        }

        static string FindStubs()
        {
            for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
            {
                string stubs = System.IO.Path.Combine(dir.FullName, "stubs");
                if (File.Exists(System.IO.Path.Combine(stubs, "terminal.py"))) return stubs;
            }
            throw new DirectoryNotFoundException("stubs/ not found above " + AppDomain.CurrentDomain.BaseDirectory);
        }
    }
}
