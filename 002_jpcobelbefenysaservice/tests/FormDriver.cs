using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using jp.co.belbefen.ysa.service.client;
using jp.co.belbefen.ysa.service.commons.sys;

namespace YsaServiceClient.Tests
{
    /// <summary>
    /// Runs the client's UI on a thread of its own and answers each window that comes up, as its
    /// user would; also lays down the application folder as the installer does.
    /// </summary>
    public class FormDriver
    {
        public readonly List<string> Seen = new List<string>();
        private readonly Queue<KeyValuePair<string, Action<Form>>> steps = new Queue<KeyValuePair<string, Action<Form>>>();

        /// <summary>When the named form (a message box by its type name) is the front window, do this.</summary>
        public FormDriver Answer(string name, Action<Form> act)
        {
            steps.Enqueue(new KeyValuePair<string, Action<Form>>(name, act));
            return this;
        }

        /// <summary>Runs the client's start (Main) until it ends, as a new process: no lock held.</summary>
        public void RunProgram()
        {
            if (YsaLockUtil.ServiceClient != null) YsaLockUtil.clear();
            // Lock files left open by lock items that a later init replaced (an earlier start in
            // this process) are closed only when those items are finalized.
            GC.Collect();
            GC.WaitForPendingFinalizers();
            Run(() => typeof(YsaApplication).Assembly.EntryPoint.Invoke(null, null));
        }

        /// <summary>Runs body on a UI thread with the answers, until it returns.</summary>
        public void Run(Action body)
        {
            Exception failure = null;
            var ui = new Thread(() =>
            {
                try
                {
                    var timer = new System.Windows.Forms.Timer { Interval = 200 };
                    timer.Tick += OnTick;
                    timer.Start();
                    body();
                    timer.Stop();
                }
                catch (Exception e) { failure = e; }
            });
            ui.SetApartmentState(ApartmentState.STA);
            ui.Start();
            if (!ui.Join(60000))
            {
                throw new TimeoutException("the client did not end; seen: " + string.Join(",", Seen));
            }
            if (failure != null) throw failure;
        }

        private void OnTick(object sender, EventArgs e)
        {
            Form front = Application.OpenForms.Cast<Form>().LastOrDefault(f => f.Visible);
            if (front == null || steps.Count == 0) return;
            string name = front.Name != "" ? front.Name : front.GetType().Name;
            if (name != steps.Peek().Key) return;
            Action<Form> act = steps.Dequeue().Value;
            Seen.Add(name);
            // Acted on after the tick returns: a dialog opened by the action blocks, and Mono does
            // not tick a timer whose handler is still running.
            front.BeginInvoke(act, front);
        }

        public static T Find<T>(Form f, string name) where T : Control
        {
            return (T)f.Controls.Find(name, true)[0];
        }

        public static Action<Form> Click(string name)
        {
            return f => Find<Button>(f, name).PerformClick();
        }

        /// <summary>Types the user ID and the password into the login window and clicks its start button.</summary>
        public static Action<Form> LoginAs(string user, string password)
        {
            return f =>
            {
                Find<TextBox>(f, "userBox").Text = user;
                Find<MaskedTextBox>(f, "passwordBox").Text = password;
                Find<Button>(f, "btnStart").PerformClick();
            };
        }

        /// <summary>Answers a message box with the button of that result.</summary>
        public static Action<Form> Choose(DialogResult result)
        {
            return f =>
            {
                Button button = f.Controls.OfType<Button>().FirstOrDefault(b => b.DialogResult == result);
                if (button != null) button.PerformClick();
                else { f.DialogResult = result; f.Close(); }
            };
        }

        /// <summary>A message box's text.</summary>
        public static string MessageText(Form f)
        {
            return (string)f.GetType().GetField("msgbox_text", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(f);
        }

        /// <summary>Calls a private member of the client, as its events do.</summary>
        public static object Call(object target, string method, params object[] args)
        {
            return target.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(target, args);
        }

        /// <summary>The application folder as the installer (stubs/install-ysa.sh) lays it down.</summary>
        public static void Install()
        {
            var p = Process.Start(new ProcessStartInfo("sh", "\"" + Path.Combine(ServerStub.RepoRoot, "stubs", "install-ysa.sh") + "\" \"" + YsaProperty.V_SC_CFG_DIR_APPLICATION + "\"") { UseShellExecute = false });
            p.WaitForExit();
            if (p.ExitCode != 0) throw new Exception("install-ysa.sh failed");
        }
    }
}
