/*
 * Picks a free loopback port and a unique temporary data folder, launches the server executable
 * under mono with them, and polls the port until it accepts TCP connections. ConnectionString
 * reuses the fixed credentials passed on the command line. Dispose ends the process and removes
 * its folder.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace AccessUpload_VALROLIO.Tests
{
    /// <summary>
    /// Test helper (C# twin of tests/Shared/SqlStandIn.vb): starts the SQL Server stand-in
    /// (stubs/SqlServer) with mono on a free port and a fresh temp data folder; Dispose stops it.
    /// </summary>
    public sealed class SqlStandIn : IDisposable
    {
        private Process mProcess;
        public int Port { get; private set; }
        public string DataDir { get; private set; }
        public string User { get { return "sa"; } }
        public string Password { get { return "123"; } }

        public string ConnectionString(string db = "Card3500")
        {
            // Uses the "host,port" form of Data Source that SqlClient understands.
            return "Data Source=127.0.0.1," + Port + ";Initial Catalog=" + db + ";User ID=" + User + ";Password=" + Password + ";Connect Timeout=10";
        }

        public static SqlStandIn Start()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "CardSystem.slnx")))
                dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar));
            string exe = Path.Combine(dir, "stubs", "SqlServer", "bin", "Debug", "net48", "SqlServer.exe");
            // Binding port 0 lets the system choose a free port. The listener is then stopped so
            // the server process can bind that port itself.
            var free = new TcpListener(IPAddress.Loopback, 0);
            free.Start();
            var s = new SqlStandIn { Port = ((IPEndPoint)free.LocalEndpoint).Port };
            free.Stop();
            s.DataDir = Path.Combine(Path.GetTempPath(), "valrolio-" + Guid.NewGuid().ToString("N"));
            // Paths are quoted so folders with spaces stay one argument. Output is redirected and
            // read asynchronously so the child is not held up by a full pipe.
            var psi = new ProcessStartInfo("mono", "\"" + exe + "\" --port " + s.Port + " --data \"" + s.DataDir + "\" --user " + s.User + " --password " + s.Password)
            { UseShellExecute = false, RedirectStandardOutput = true };
            s.mProcess = Process.Start(psi);
            s.mProcess.BeginOutputReadLine();
            // Tries up to 100 times at 100 ms, about ten seconds. A refused connect raises
            // SocketException, which waits and tries again.
            for (int i = 0; i < 100; i++)
            {
                try
                {
                    using (var c = new TcpClient()) { c.Connect(IPAddress.Loopback, s.Port); }
                    return s;
                }
                catch (SocketException) { Thread.Sleep(100); }
            }
            // On timeout the process is stopped and the folder removed before the exception is
            // thrown.
            s.Dispose();
            throw new InvalidOperationException("the SQL Server stand-in did not answer on port " + s.Port);
        }

        public void Dispose()
        {
            if (mProcess != null)
            {
                // Kill throws InvalidOperationException if the process has already exited, and
                // that case is ignored. WaitForExit gives the process up to two seconds to end.
                try { mProcess.Kill(); mProcess.WaitForExit(2000); } catch (InvalidOperationException) { }
                mProcess = null;
            }
            // The folder may be missing or still in use, so any error from the delete is
            // swallowed.
            try { Directory.Delete(DataDir, true); } catch (Exception) { }
        }
    }
}
