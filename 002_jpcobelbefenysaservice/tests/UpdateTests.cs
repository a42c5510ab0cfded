/*
 * Runs the update check, the update through ProgressForm and the reports against ServerStub.
 * FormDriver answers each dialog by form name and records which forms it saw. The constructor
 * removes the module info file, so each check starts without one. Tests that need an update
 * rewrite the installed version.csv after ServerStub has copied the released one, so the two
 * differ.
 */
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using Ionic.Zip;
using jp.co.belbefen.ysa.service.client;
using jp.co.belbefen.ysa.service.client.forms2;
using jp.co.belbefen.ysa.service.client.update;
using Xunit;

namespace YsaServiceClient.Tests
{
    /// <summary>
    /// Behind the licence check: the update check, the update and the reports, as LoginForm2 calls
    /// them after a login, against the servers' stand-in.
    /// </summary>
    public class UpdateTests
    {
        private const string User = "user1", Password = "pass1", Serial = "12345";
        private readonly string app = YsaProperty.V_SC_CFG_DIR_APPLICATION;

        public UpdateTests()
        {
            FormDriver.Install();
            // The client's start (YsaApplication.init) makes its tmp folder before any login.
            Directory.CreateDirectory(YsaProperty.V_SC_CFG_DIR_TMP);
            File.Delete(YsaProperty.V_SC_CFG_FILE_INFO_MODULE);
        }

        private static YsaUpdateServiceResult Check(FormDriver driver)
        {
            // Stays OK if driver.Run never runs the call, which makes that case fail every
            // assertion below.
            YsaUpdateServiceResult result = YsaUpdateServiceResult.OK;
            // The check runs inside driver.Run so any dialog it opens is answered by the driver's
            // rules.
            driver.Run(() => result = new YsaUpdateService().doUpdateCheck(User, Password, Serial));
            return result;
        }

        [Fact]
        public void CheckContinuesWhenTheInstalledFilesMatchAndLeavesNoLicence()
        {
            // A licence file is put in place first; the test expects the check to delete it.
            File.WriteAllText(YsaProperty.V_SC_CFG_FILE_INFO_LICENCE, "old");
            using (var server = new ServerStub())
            {
                var driver = new FormDriver();
                Assert.Equal(YsaUpdateServiceResult.CONTINUE, Check(driver));
                // No form may appear when the installed files match the release.
                Assert.Empty(driver.Seen);
            }
            Assert.False(File.Exists(YsaProperty.V_SC_CFG_FILE_INFO_LICENCE));
            // The constructor deleted the module info file, so the check itself must write it.
            Assert.True(File.Exists(YsaProperty.V_SC_CFG_FILE_INFO_MODULE));
        }

        [Fact]
        public void CheckShutsDownWhenARequiredUpdateIsRefused()
        {
            // A module file with release version 1 and no files, served with "--required";
            // refusing the update must give SHUTDOWN.
            File.WriteAllText(YsaProperty.V_SC_CFG_FILE_INFO_MODULE,
                "<ysa-soft-version><relese-version>1</relese-version><files></files></ysa-soft-version>");
            using (var server = new ServerStub("--required"))
            {
                string asked = null;
                var driver = new FormDriver();
                // Records the message text, then answers Cancel.
                driver.Answer("MessageBoxForm", f => { asked = FormDriver.MessageText(f); FormDriver.Choose(DialogResult.Cancel)(f); });
                Assert.Equal(YsaUpdateServiceResult.SHUTDOWN, Check(driver));
                Assert.Equal(YsaRes.M_UP_MUST_UPDATE, asked);
            }
        }

        private static DialogResult RunProgressForm(FormDriver driver, List<string> steps)
        {
            DialogResult result = DialogResult.None;
            driver.Run(() =>
            {
                var form = new ProgressForm(User, Password, Serial);
                Label label = FormDriver.Find<Label>(form, "lbMessage");
                // Subscribed before ShowDialog so every step text is caught; a text can repeat,
                // hence the Distinct below.
                label.TextChanged += (s, e) => steps.Add(label.Text);
                result = form.ShowDialog();
            });
            return result;
        }

        [Fact]
        public void ADifferingFileIsUpdatedThroughTheProgressForm()
        {
            string released = File.ReadAllText(Path.Combine(app, "version.csv"));
            using (var server = new ServerStub())
            {
                // The release copy was taken in the ServerStub constructor, before this write, so
                // version.csv now differs from the released one.
                File.WriteAllText(Path.Combine(app, "version.csv"), "YSASS-D,2.0.0\n");
                var driver = new FormDriver();
                driver.Answer("MessageBoxForm", FormDriver.Choose(DialogResult.OK));
                Assert.Equal(YsaUpdateServiceResult.UPDATE, Check(driver));

                var steps = new List<string>();
                Assert.Equal(DialogResult.OK, RunProgressForm(new FormDriver(), steps));

                // Six distinct steps in order, from "Step 0/5" to "Step 5/5".
                Assert.Equal(new[] { "Step 0/5", "Step 1/5", "Step 2/5", "Step 3/5", "Step 4/5", "Step 5/5" }, steps.Distinct().ToArray());
                Assert.Equal(released, File.ReadAllText(Path.Combine(app, "version.csv")));
                // No .sabk file may remain anywhere under the application folder after a
                // successful update.
                Assert.Empty(Directory.GetFiles(app, "*.sabk", SearchOption.AllDirectories));
                Assert.Contains("NO RESTART! UPDATE OK", server.Kept("DUF080"));
            }
        }

        [Theory]
        [InlineData("damaged")]
        [InlineData("outside")]
        public void AFailingZipPutsTheOldFilesBack(string kind)
        {
            // The zip gets its own temp folder, deleted at the end of the test.
            string zipFile = Path.Combine(ServerStub.TempDir("zip"), "update.zip");
            using (var zip = new ZipFile())
            {
                // With no compression the entry's bytes are stored as written, so "CORRUPT-ME" can
                // be found in the file.
                zip.CompressionLevel = Ionic.Zlib.CompressionLevel.None;
                zip.AddEntry("YsaService/version.csv", "YSASS-D,9.9.9\n");
                // For "outside", the second entry climbs out of the folder it is extracted into.
                zip.AddEntry(kind == "outside" ? "../outside.txt" : "YsaService/YSASS-D", "CORRUPT-ME");
                zip.Save(zipFile);
            }
            if (kind == "damaged")
            {
                byte[] bytes = File.ReadAllBytes(zipFile);
                string text = Encoding.ASCII.GetString(bytes);
                // ASCII maps each byte to one char, so the text index is the byte offset; turning
                // 'C' into 'X' leaves the stored data out of step with its checksum.
                bytes[text.IndexOf("CORRUPT-ME")] = (byte)'X';
                File.WriteAllBytes(zipFile, bytes);
            }
            string ysasd = File.ReadAllText(Path.Combine(app, "YSASS-D"));
            using (var server = new ServerStub("--zip", "\"" + zipFile + "\""))
            {
                File.WriteAllText(Path.Combine(app, "version.csv"), "YSASS-D,2.0.0\n");
                var driver = new FormDriver();
                driver.Answer("MessageBoxForm", FormDriver.Choose(DialogResult.OK));
                Assert.Equal(YsaUpdateServiceResult.UPDATE, Check(driver));

                var failed = new FormDriver();
                failed.Answer("MessageBoxForm", FormDriver.Choose(DialogResult.OK));
                RunProgressForm(failed, new List<string>());

                // The failed update must show only the one error message box.
                Assert.Equal(new[] { "MessageBoxForm" }, failed.Seen.ToArray());
                Assert.Equal("YSASS-D,2.0.0\n", File.ReadAllText(Path.Combine(app, "version.csv")));
                // Both files must be back as they were before the update, and no outside.txt may
                // appear beside the application folder.
                Assert.Equal(ysasd, File.ReadAllText(Path.Combine(app, "YSASS-D")));
                Assert.False(File.Exists(Path.Combine(Path.GetDirectoryName(app), "outside.txt")));
                Assert.Empty(Directory.GetFiles(app, "*.sabk", SearchOption.AllDirectories));
                Assert.Contains("doUpdate.error", server.Kept("DUF999"));
            }
            Directory.Delete(Path.GetDirectoryName(zipFile), true);
        }

        [Fact]
        public void TheRestartNoticeAndErrorReportsReachTheUpdateServer()
        {
            using (var server = new ServerStub())
            {
                var service = new YsaUpdateService();
                // Both reports are sent directly, with no update check before them.
                service.sendUpdateCompleted(User, Password, Serial, "RESTART OK");
                service.sendErrorMessage(User, Password, Serial, "at LoginForm2.login");

                Assert.Contains("send UpdateCompleted :RESTART OK", server.Kept("DUF080"));
                string report = server.Kept("DUF999");
                // The error report must carry the OS version and a user-name line besides the
                // given text.
                Assert.Contains("WinVer: " + System.Environment.OSVersion.Version, report);
                Assert.Contains("user name : ", report);
                Assert.Contains("at LoginForm2.login", report);
            }
        }
    }
}
