/*
 * Starts the whole client through its entry point under FormDriver and inspects the login window
 * before cancelling it. The tests check what the window shows from the installed files, the serial
 * file and the saved settings. They also check how Enter and Shift+Enter move focus, and that the
 * client lock is held while the window is open and released after Cancel.
 */
using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using jp.co.belbefen.ysa.service.client;
using jp.co.belbefen.ysa.service.client.Properties;
using jp.co.belbefen.ysa.service.client.sys;
using jp.co.belbefen.ysa.service.commons.sys;
using jp.co.belbefen.ysa.service.commons.utils;
using Xunit;

namespace YsaServiceClient.Tests
{
    /// <summary>
    /// The client's start: the login window and its keys, from Main.
    /// </summary>
    public class LoginFormTests
    {
        public LoginFormTests()
        {
            FormDriver.Install();
            // A fresh start of the client: nothing read yet.
            YsadUtil.serialNo = "";
        }

        [Fact]
        public void LoginWindowShowsVersionsSerialAndLastUser()
        {
            DesCriptUtil.EncryptFile("<YSASSDIRECT><InstallKey>A-12345-B</InstallKey></YSASSDIRECT>", YsaProperty.V_SC_CFG_FILE_INFO_SERIAL);
            // Saving LastUserId from a new Settings instance persists the user-scoped value, which
            // the window is expected to show in userBox.
            var settings = new Settings();
            settings.LastUserId = "lastuser";
            settings.Save();
            string title = null, status = null, serial = null, user = null;
            var driver = new FormDriver();
            driver.Answer("LoginForm2", f =>
            {
                title = f.Text;
                // The status items are joined with |, so the expected text starts with | because
                // the first item is empty.
                status = string.Join("|", FormDriver.Find<StatusStrip>(f, "statusStrip1").Items.Cast<ToolStripItem>().Select(i => i.Text));
                serial = FormDriver.Find<Label>(f, "serialLabel").Text;
                user = FormDriver.Find<TextBox>(f, "userBox").Text;
                FormDriver.Click("btnCancel")(f);
            });
            try
            {
                driver.RunProgram();
            }
            finally
            {
                File.Delete(YsaProperty.V_SC_CFG_FILE_INFO_SERIAL);
            }

            // The version 2.1.0 comes from the installed files, and the serial 12345 is the middle
            // part of the install key A-12345-B.
            Assert.Equal("ログイン version 2.1.0", title);
            Assert.Equal("| [ Verify Server] Service version 1.0.0.0", status);
            Assert.Equal("12345", serial);
            Assert.Equal("lastuser", user);
        }

        [Fact]
        public void EnterMovesToTheNextFieldShiftEnterBackAndCancelReleasesTheLocks()
        {
            File.Delete(YsaProperty.V_SC_CFG_FILE_INFO_SERIAL);
            string serial = null, afterEnter = null, afterShiftEnter = null;
            bool lockedWhileOpen = false;
            var driver = new FormDriver();
            driver.Answer("LoginForm2", f =>
            {
                serial = FormDriver.Find<Label>(f, "serialLabel").Text;
                lockedWhileOpen = YsaLockUtil.ServiceClient.isLocked();
                f.ActiveControl = FormDriver.Find<TextBox>(f, "userBox");
                // The key handler is called directly, as the form's KeyDown event would call it.
                // Return alone moves focus forward, and Return with Shift moves it back.
                FormDriver.Call(f, "LoginForm2_KeyDown", f, new KeyEventArgs(Keys.Return));
                afterEnter = f.ActiveControl.Name;
                FormDriver.Call(f, "LoginForm2_KeyDown", f, new KeyEventArgs(Keys.Return | Keys.Shift));
                afterShiftEnter = f.ActiveControl.Name;
                FormDriver.Click("btnCancel")(f);
            });
            driver.RunProgram();

            // With the serial file deleted, the serial label is empty.
            Assert.Equal("", serial);
            Assert.Equal("passwordBox", afterEnter);
            Assert.Equal("userBox", afterShiftEnter);
            Assert.True(lockedWhileOpen);
            Assert.False(YsaLockUtil.ServiceClient.isLocked());
        }
    }
}
