/*
 * Runs the client's message relay end to end. Request files are encrypted into the real-time or
 * batch D2C folders, and the watchers started through YsaApplication send them to ServerStub. The
 * tests then wait for encrypted answers of the same name in the matching C2D folders. The class
 * also checks the network lock, and that the client ends when the process started by
 * YsadUtil.runDirect ends.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using System.Xml;
using jp.co.belbefen.ysa.service.client;
using jp.co.belbefen.ysa.service.client.forms2;
using jp.co.belbefen.ysa.service.client.sys;
using jp.co.belbefen.ysa.service.commons.sys;
using jp.co.belbefen.ysa.service.commons.utils;
using Xunit;

namespace YsaServiceClient.Tests
{
    /// <summary>
    /// Behind the licence check, as LoginForm2 goes on after a login: YsaApplication.init(), then
    /// the message watchers, relaying YSAS-D's request files to the servers' stand-in.
    /// </summary>
    public class MessagingTests
    {
        /// <summary>
        /// Lazy runs install, init and the watcher start once per test process, however many
        /// instances xUnit creates.
        /// </summary>
        private static readonly Lazy<bool> started = new Lazy<bool>(() =>
        {
            FormDriver.Install();
            YsaApplication.init();
            YsaApplication.startMessageWatcher();
            return true;
        });

        public MessagingTests()
        {
            Assert.True(started.Value);
        }

        /// <summary>
        /// Checks done every 200 ms and returns false once more than the given number of seconds
        /// have passed without it becoming true.
        /// </summary>
        public static bool WaitFor(Func<bool> done, int seconds)
        {
            var clock = Stopwatch.StartNew();
            while (!done())
            {
                if (clock.Elapsed.TotalSeconds > seconds) return false;
                Thread.Sleep(200);
            }
            return true;
        }

        public static string Request(string reqtype, string function, string extra = "")
        {
            // extra goes inside the system element after version, where download requests carry
            // downloadPath or downloadFile.
            return "<?xml version=\"1.0\" encoding=\"UTF-8\"?><YsaRequest><info><user-id>user1</user-id><serial-no>12345</serial-no>" +
                   "<savetime>20261215120000</savetime></info><request><system><reqtype>" + reqtype + "</reqtype><target>SV01</target>" +
                   "<function>" + function + "</function><version>1.0</version>" + extra + "</system><param>p</param></request></YsaRequest>";
        }

        private static XmlDocument Answer(string file)
        {
            var doc = new XmlDocument();
            doc.LoadXml(DesCriptUtil.DecryptFile(file));
            return doc;
        }

        [Fact]
        public void RealTimeRequestsAndDownloadsGetTheirAnswers()
        {
            string d2c = YsaProperty.V_SC_CFG_DIR_MSG_REAL_D2C, c2d = YsaProperty.V_SC_CFG_DIR_MSG_REAL_C2D;
            string downloads = ServerStub.TempDir("downloads");
            // No answer left by an earlier, failed run.
            File.Delete(Path.Combine(c2d, "r1.msg"));
            File.Delete(Path.Combine(c2d, "r2.msg"));
            using (var server = new ServerStub())
            {
                File.WriteAllText(Path.Combine(server.Data, "REPORT.csv"), "a,b\n");
                DesCriptUtil.EncryptFile(Request("request", "SVF010"), Path.Combine(d2c, "r1.msg"));
                DesCriptUtil.EncryptFile(Request("download", "REPORT.csv", "<downloadPath>" + downloads + "</downloadPath>"), Path.Combine(d2c, "r2.msg"));

                // Each answer appears in C2D under the same file name as its request in D2C.
                Assert.True(WaitFor(() => File.Exists(Path.Combine(c2d, "r1.msg")) && File.Exists(Path.Combine(c2d, "r2.msg")), 20));
            }
            XmlDocument r1 = Answer(Path.Combine(c2d, "r1.msg"));
            Assert.Equal("true", r1.SelectSingleNode("/YsaResponse/response/status").InnerText);
            Assert.Equal("SVF010", r1.SelectSingleNode("/YsaResponse/response/system/function").InnerText);
            Assert.Equal("user1", r1.SelectSingleNode("/YsaResponse/info/user-id").InnerText);
            XmlDocument r2 = Answer(Path.Combine(c2d, "r2.msg"));
            // For a download, REPORT.csv is copied from the server's data folder into
            // downloadPath, and the answer names the full path of the copy.
            Assert.Equal(Path.Combine(downloads, "REPORT.csv"), r2.SelectSingleNode("/YsaResponse/response/system/downloadFile").InnerText);
            Assert.Equal("a,b\n", File.ReadAllText(Path.Combine(downloads, "REPORT.csv")));
            // Answered real-time requests are removed from D2C.
            Assert.True(WaitFor(() => Directory.GetFiles(d2c, "*.msg").Length == 0, 5));
            File.Delete(Path.Combine(c2d, "r1.msg"));
            File.Delete(Path.Combine(c2d, "r2.msg"));
            Directory.Delete(downloads, true);
        }

        [Fact]
        public void BatchKeepsAFailedRequestForTheNextCycleAndDropsAnUnreadableOne()
        {
            string d2c = YsaProperty.V_SC_CFG_DIR_MSG_BATCH_D2C, c2d = YsaProperty.V_SC_CFG_DIR_MSG_BATCH_C2D;
            File.Delete(Path.Combine(c2d, "b1.msg"));
            using (var server = new ServerStub())
            {
                // The server is stopped before the files appear, so the first batch cycle finds no
                // server.
                server.Stop();
                DesCriptUtil.EncryptFile(Request("request", "SVF020"), Path.Combine(d2c, "b1.msg"));
                File.WriteAllText(Path.Combine(d2c, "bad.msg"), "not encrypted");

                Assert.True(WaitFor(() => File.Exists(Path.Combine(c2d, "b1.msg")) && !File.Exists(Path.Combine(d2c, "bad.msg")), 25));
                XmlDocument failed = Answer(Path.Combine(c2d, "b1.msg"));
                Assert.Equal("false", failed.SelectSingleNode("/YsaResponse/response/status").InnerText);
                // With no server, the answer has status false and errorcode 10, yet b1.msg stays
                // in D2C to be sent again in the next cycle. The unreadable bad.msg is deleted
                // without an answer.
                Assert.Equal("10", failed.SelectSingleNode("/YsaResponse/response/errorcode").InnerText);
                Assert.True(File.Exists(Path.Combine(d2c, "b1.msg")));
                Assert.False(File.Exists(Path.Combine(c2d, "bad.msg")));

                server.Start();
                // After the server restarts, the kept request is sent and removed from D2C, and
                // its answer overwrites the failed one with status true.
                Assert.True(WaitFor(() => !File.Exists(Path.Combine(d2c, "b1.msg")), 25));
            }
            XmlDocument answered = Answer(Path.Combine(c2d, "b1.msg"));
            Assert.Equal("true", answered.SelectSingleNode("/YsaResponse/response/status").InnerText);
            File.Delete(Path.Combine(c2d, "b1.msg"));
        }

        [Fact]
        public void TheNetworkLockIsHeldWhileTheServiceServerAnswers()
        {
            using (var server = new ServerStub())
            {
                YsaNetworkServiceWatcher.start();
                // While ServerStub answers, starting the watcher leads to the network lock being
                // held. After the server stops, another start leads to the lock's release.
                Assert.True(WaitFor(() => YsaLockUtil.NetWork.isLocked(), 10));

                server.Stop();
                YsaNetworkServiceWatcher.start();
                Assert.True(WaitFor(() => !YsaLockUtil.NetWork.isLocked(), 10));
            }
        }

        [Fact]
        public void TheClientEndsWhenYsasDEnds()
        {
            bool ysasdRan = false;
            new FormDriver().Run(() =>
            {
                var login = new LoginForm2();
                login.Shown += (s, e) =>
                {
                    // runDirect starts the process and keeps it in the private static
                    // directProcess. That field is read here by reflection after 500 ms, to see
                    // that the process is still running before kill ends it.
                    YsadUtil.runDirect(login);
                    login.Hide();
                    Thread.Sleep(500);
                    var ysasd = (Process)typeof(YsadUtil).GetField("directProcess", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Static).GetValue(null);
                    ysasdRan = !ysasd.HasExited;
                    YsadUtil.kill();
                };
                // Run only returns when Application.Run does, so the test passes only if ending
                // the process closes the login window. Otherwise FormDriver throws its timeout
                // after 60 seconds.
                Application.Run(login);
            });
            Assert.True(ysasdRan);
        }
    }
}
