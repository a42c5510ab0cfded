using System;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;

namespace YsaServiceClient.Tests
{
    /// <summary>
    /// Jobs that need a process of their own (here, one in a network namespace with no interface
    /// up): the test starts this exe with the scenario's name and reads what it prints.
    /// </summary>
    public static class Scenarios
    {
        public static int Main(string[] args)
        {
            try
            {
                Console.WriteLine(typeof(Scenarios).GetMethod(args[0]).Invoke(null, null));
                return 0;
            }
            catch (Exception e)
            {
                Console.WriteLine(e);
                return 1;
            }
        }

        /// <summary>
        /// Runs a scenario in a process of its own in a new network namespace, where only loopback
        /// is up (Mono's X11 driver needs it).
        /// </summary>
        public static string RunWithoutNetwork(string scenario)
        {
            string exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "YsaServiceClient.Tests.exe");
            var info = new ProcessStartInfo("unshare", "-n sh -c 'ip link set lo up && exec mono \"" + exe + "\" " + scenario + "'") { UseShellExecute = false, RedirectStandardOutput = true };
            using (Process p = Process.Start(info))
            {
                string output = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                if (p.ExitCode != 0) throw new Exception(output);
                return output.Trim();
            }
        }

        /// <summary>Logs in from the client's start and returns the message it shows.</summary>
        public static string LoginAndCancel()
        {
            string message = null;
            var driver = new FormDriver();
            driver.Answer("LoginForm2", FormDriver.LoginAs("user1", "pass1"))
                  .Answer("MessageBoxForm", f => { message = FormDriver.MessageText(f); f.Close(); })
                  .Answer("LoginForm2", FormDriver.Click("btnCancel"));
            driver.RunProgram();
            return message;
        }
    }
}
