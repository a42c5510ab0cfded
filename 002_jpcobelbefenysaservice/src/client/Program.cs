using System;
using System.Windows.Forms;
using jp.co.belbefen.ysa.service.client.forms2;
using jp.co.belbefen.ysa.service.client.sys;

namespace jp.co.belbefen.ysa.service.client
{
    /// <summary>
    /// サービスクライアントの起動クラスです。
    /// </summary>
    static class Program
    {
        /// <summary>
        /// アプリケーションのメイン エントリ ポイントです。
        /// </summary>
        [STAThread]
        static void Main()
        {
            log4net.Config.XmlConfigurator.Configure();

            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Another running client holds the lock: this one does not start.
            if (!YsaApplication.init()) return;
            YsaNetworkServiceWatcher.start();
            Application.Run(new LoginForm2());
            YsaApplication.clean();
        }
    }
}
