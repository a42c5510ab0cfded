using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using jp.co.belbefen.ysa.service.client;

namespace YsaServiceClient.Tests
{
    /// <summary>
    /// The servers' stand-in (stubs/ysa_servers.py) on the port the client's App.config names,
    /// with a release folder and a data folder of its own.
    /// </summary>
    public sealed class ServerStub : IDisposable
    {
        public readonly string Release = TempDir("release");
        public readonly string Data = TempDir("data");
        private Process process;

        public ServerStub(params string[] options)
        {
            // The release: the files the installer laid down.
            string app = YsaProperty.V_SC_CFG_DIR_APPLICATION;
            // The release gets a subfolder named after the last part of the application folder's
            // path.
            Directory.CreateDirectory(Path.Combine(Release, Path.GetFileName(app)));
            foreach (string name in new[] { YsaProperty.SC_CFG_FILE_DIRECT_EXE, YsaProperty.SC_CFG_FILE_DIRECT_VERSION })
            {
                File.Copy(Path.Combine(app, name), Path.Combine(Release, Path.GetFileName(app), name));
            }
            Start(options);
        }

        public static int Port
        {
            get { return new Uri(YsaProperty.URL_SERVICE_ROOT).Port; }
        }

        public static string RepoRoot
        {
            get
            {
                string dir = AppDomain.CurrentDomain.BaseDirectory;
                while (!Directory.Exists(Path.Combine(dir, "stubs"))) dir = Path.GetDirectoryName(dir.TrimEnd('/'));
                return dir;
            }
        }

        public static string TempDir(string name)
        {
            // The "N" format gives 32 hex digits with no dashes, so every call makes a new folder.
            string dir = Path.Combine(Path.GetTempPath(), "ysa-" + name + "-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        public void Start(params string[] options)
        {
            Stop();
            process = Process.Start(new ProcessStartInfo("python3",
                "\"" + Path.Combine(RepoRoot, "stubs", "ysa_servers.py") + "\" --port " + Port +
                " --release \"" + Release + "\" --data \"" + Data + "\" " + string.Join(" ", options)) { UseShellExecute = false });
            for (int i = 0; i < 100; i++)
            {
                // A connect that succeeds means the port is open; the client is closed at once.
                try { using (new TcpClient("127.0.0.1", Port)) return; }
                catch (SocketException) { Thread.Sleep(100); }
            }
            throw new Exception("the servers' stand-in did not start");
        }

        public void Stop()
        {
            // Does nothing when no process was started or it has already exited.
            if (process != null && !process.HasExited)
            {
                process.Kill();
                process.WaitForExit();
            }
            process = null;
        }

        /// <summary>What the stand-in kept of one kind of report (DUF080, DUF999, ...).</summary>
        public string Kept(string kind)
        {
            string file = Path.Combine(Data, kind + ".log");
            return File.Exists(file) ? File.ReadAllText(file) : "";
        }

        public void Dispose()
        {
            Stop();
            Directory.Delete(Release, true);
            Directory.Delete(Data, true);
        }
    }
}
