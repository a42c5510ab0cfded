/*
 * Drives three logins through one run of the client against ServerStub and keeps each message
 * box's text. It also checks the message shown when no network interface is up.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using jp.co.belbefen.ysa.service.client;
using Xunit;

namespace YsaServiceClient.Tests
{
    /// <summary>
    /// What the login window answers, from the client's start, against the servers' stand-in.
    /// </summary>
    public class LoginOutcomeTests
    {
        public LoginOutcomeTests()
        {
            FormDriver.Install();
        }

        [Fact]
        public void LoginFailsRefusesTheLicenceOrFindsNoServer()
        {
            var messages = new List<string>();
            // Records the message box text, then closes the box so that the login window comes
            // back to the front for the next answer.
            Action<Form> keep = f => { messages.Add(FormDriver.MessageText(f)); f.Close(); };
            using (var server = new ServerStub())
            {
                var driver = new FormDriver();
                driver.Answer("LoginForm2", FormDriver.LoginAs("user1", ""))
                      .Answer("MessageBoxForm", keep)
                      .Answer("LoginForm2", FormDriver.LoginAs("user1", "pass1"))
                      .Answer("MessageBoxForm", keep)
                      .Answer("LoginForm2", f => { server.Stop(); FormDriver.LoginAs("user1", "pass1")(f); })
                      .Answer("MessageBoxForm", keep)
                      .Answer("LoginForm2", FormDriver.Click("btnCancel"));
                driver.RunProgram();
            }

            Assert.Equal(3, messages.Count);
            // An empty password gives a message containing M_LOGIN_FAILD_2. user1 with pass1 gives
            // a refused licence, and the same login against the stopped server gives no response.
            Assert.Contains(YsaRes.M_LOGIN_FAILD_2, messages[0]);
            Assert.Equal(YsaRes.M_LOGIN_not_authorized_to_use, messages[1]);
            Assert.Equal(YsaRes.M_SERVER_NO_RESPONSE, messages[2]);
        }

        [Fact]
        public void WithNoNetworkInterfaceUpLoginSaysSo()
        {
            Assert.Equal(YsaRes.M_NETWORK_IS_DISABLED, Scenarios.RunWithoutNetwork(nameof(Scenarios.LoginAndCancel)));
        }
    }
}
