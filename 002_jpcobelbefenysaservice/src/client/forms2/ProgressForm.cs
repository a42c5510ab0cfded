/*
 * Runs the update while showing its progress. When the form is first shown, it hands showProgress
 * to the update connection as its progress callback. It then runs YsaUpdateService.doUpdate with
 * the stored credentials on a background thread. When the update returns, the form closes itself
 * on the UI thread, with Retry if the result is REBOOT and OK otherwise.
 */
using System;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using jp.co.belbefen.ysa.service.client.update;
using log4net;

namespace jp.co.belbefen.ysa.service.client.forms2
{
    /// <summary>
    /// アップデートの進捗画面クラスです。
    /// 表示されるとアップデートを別スレッドで実行し、再起動が不要なら OK、必要なら Retry で閉じます。
    /// </summary>
    public partial class ProgressForm : Form
    {
        private static readonly ILog logger = LogManager.GetLogger(MethodBase.GetCurrentMethod().DeclaringType);

        private String userId;
        private String password;
        private String serialNo;

        /// <summary>
        /// コンストラクタです。
        /// </summary>
        public ProgressForm(String userId, String password, String serialNo)
        {
            InitializeComponent();

            this.userId = userId;
            this.password = password;
            this.serialNo = serialNo;
        }

        /// <summary>
        /// 進捗の表示 (アップデートのスレッドから呼ばれる)
        /// </summary>
        private void showProgress(int progressPar, string message)
        {
            // The update thread calls this, so the controls are only touched through BeginInvoke
            // on the form's thread. The value is clamped into the bar's range: on the default
            // 0–100 bar, 130 shows as 100 and -5 shows as 0.
            BeginInvoke((MethodInvoker)delegate
            {
                progressBar.Value = Math.Max(progressBar.Minimum, Math.Min(progressBar.Maximum, progressPar));
                lbMessage.Text = message;
            });
        }

        private void ProgressForm_Shown(object sender, EventArgs e)
        {
            YsaApplication.getUpdateConnection().progress = showProgress;

            Thread thread = new Thread(new ThreadStart(delegate
            {
                YsaUpdateServiceResult result = new YsaUpdateService().doUpdate(userId, password, serialNo);
                logger.Info("doUpdate : " + result);
                BeginInvoke((MethodInvoker)delegate
                {
                    DialogResult = (result == YsaUpdateServiceResult.REBOOT) ? DialogResult.Retry : DialogResult.OK;
                    Close();
                });
            }));
            // The thread is a background thread, so an update that is still running does not keep
            // the process alive after the UI ends.
            thread.IsBackground = true;
            thread.Start();
        }
    }
}
